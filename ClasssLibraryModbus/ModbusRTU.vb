Imports System.Windows.Forms

''' <summary>
''' RTU framing of the Modbus requests. Each transaction builds a binary frame ending in a CRC,
''' sends it on SerialCommPort and decodes the reply into the base-class result fields.
''' </summary>
Public Class ModbusRTU
    Inherits Modbus

    'Dimension a SerialCommPort object
    Protected Scp As New SerialCommPort
    ''' <summary>
    ''' Several names share a value because requests and replies use the same offsets for different
    ''' fields. Offset 2 is the register high byte in a request, but the byte count or exception
    ''' code in a reply.
    ''' </summary>
    Public Enum ByteLocation As Byte
        AddressByte = 0
        CommandByte = 1
        RegisterByteHigh = 2
        RegisterByteLow = 3
        ReadDataByteCount = 2
        FirstReadDataByte = 3
        WriteDataByteCount = 3
        WriteDataByteHigh = 4
        WriteDataByteLow = 5
        ExceptionByte = 2
    End Enum

    'Set the default byte delay time to an arbitrary value
    Private _ByteDelay As Double = 0.000572
    ''' <summary>
    ''' Seconds to wait for the first reply byte. It only applies to nonzero addresses.
    ''' </summary>
    Private _ResponseTimeout As Double = 0.5
    Private _Port As Integer
    Private _Baud As Integer
    Private _Databits As Integer
    Private _Parity As SerialCommPort.DataParity
    Private _Stopbits As SerialCommPort.DataStopBit

    Public Property Port() As Integer
        Get
            Return _Port
        End Get
        Set(ByVal Value As Integer)
            ' An invalid value only shows a message box and keeps the previous setting. No
            ' exception reaches the caller.
            Select Case Value
                Case 1 To 16
                    _Port = Value
                    Scp.Port = Value
                Case Else
                    MessageBox.Show("Invalid port number!", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Select
        End Set
    End Property
    Public Property Baud() As Integer
        Get
            Return _Baud
        End Get
        Set(ByVal Value As Integer)
            ' Accepted rates also recompute the character time used for the frame gaps.
            Select Case Value
                Case 1200, 4800, 9600, 19200, 38400, 115200
                    _Baud = Value
                    Scp.BaudRate = Value
                    SetByteDelay()
                Case Else
                    MessageBox.Show("Invalid baud rate!", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Select
        End Set
    End Property
    Public Property Databits() As Integer
        Get
            Return _Databits
        End Get
        Set(ByVal Value As Integer)
            Select Case Value
                Case 7, 8
                    _Databits = Value
                    Scp.DataBit = Value
                    SetByteDelay()
                Case Else
                    MessageBox.Show("Invalid data bits!", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Select
        End Set
    End Property
    Public Property Parity() As SerialCommPort.DataParity
        Get
            Return _Parity
        End Get
        Set(ByVal Value As SerialCommPort.DataParity)
            _Parity = Value
            Scp.Parity = Value
            SetByteDelay()
        End Set
    End Property
    Public Property Stopbits() As SerialCommPort.DataStopBit
        Get
            Return _Stopbits
        End Get
        Set(ByVal Value As SerialCommPort.DataStopBit)
            _Stopbits = Value
            Scp.StopBit = Value
            SetByteDelay()
        End Set
    End Property
    Public Property ResponseTimeout() As Double
        Get
            Return _ResponseTimeout
        End Get
        Set(ByVal Value As Double)
            _ResponseTimeout = Value
        End Set
    End Property
    Protected Overrides Sub BuildModbusMessage()
        Dim MessageLength As Byte
        Dim RegisterIndex As Integer
        Dim CRCBytes(1) As Byte
        'Determine the length of the Modbus message based on the command type
        Select Case _CommandType
            Case ModbusFunction.ForceSingleCoil, ModbusFunction.PreSetSingleRegister, ModbusFunction.ReadCoilStatus, ModbusFunction.ReadInputStatus, ModbusFunction.ReadHoldingRegisters, ModbusFunction.ReadInputRegisters, ModbusFunction.ReadExceptionStatus, ModbusFunction.Diagnostics
                ' ReDim takes an upper bound, so 7 gives 8 bytes: address, command, four data
                ' bytes and two CRC bytes.
                MessageLength = 7
            Case ModbusFunction.ForceMultipleCoils, ModbusFunction.PresetMultipleRegisters
                ' With 2 registers, 8 + 4 = 12 gives 13 bytes: address, command, register,
                ' quantity, count byte, 4 data bytes and the CRC.
                MessageLength = 8 + WriteByteCount()
        End Select

        'Resize the transmitted packet according to the length of the Modbus message
        ReDim Preserve _TransmittedPacket(MessageLength)

        'Place the address and command in the Modbus massage
        _TransmittedPacket(ByteLocation.AddressByte) = Convert.ToByte(_Address)
        _TransmittedPacket(ByteLocation.CommandByte) = _CommandType

        'Place the register number high and low byte, the register data high and low byte, the register quanity,
        'and the diagnostic code in the Modbus message
        Select Case _CommandType
            Case ModbusFunction.ReadCoilStatus, ModbusFunction.ReadInputStatus, ModbusFunction.ReadHoldingRegisters, ModbusFunction.ReadInputRegisters
                ' The register and quantity must be 0 to 65535, or Convert.ToByte throws. The low
                ' byte is the value less its high part, so 300 gives 1 and 44.
                _TransmittedPacket(ByteLocation.RegisterByteHigh) = Convert.ToByte(_Register \ 256)
                _TransmittedPacket(ByteLocation.RegisterByteLow) = Convert.ToByte(_Register - (_Register \ 256) * 256)
                _TransmittedPacket(4) = Convert.ToByte(_RegisterQuanity \ 256)
                _TransmittedPacket(5) = Convert.ToByte(_RegisterQuanity - (_RegisterQuanity \ 256) * 256)
            Case ModbusFunction.PreSetSingleRegister, ModbusFunction.ForceSingleCoil
                _TransmittedPacket(ByteLocation.RegisterByteHigh) = Convert.ToByte(_Register \ 256)
                _TransmittedPacket(ByteLocation.RegisterByteLow) = Convert.ToByte(_Register - (_Register \ 256) * 256)
                ' A negative value becomes its unsigned 16-bit form, so -1 is sent as FF FF. The
                ' converted value is written back into _WriteData.
                If _WriteData(0) < 0 Then
                    _WriteData(0) = _WriteData(0) + 65536
                End If
                _TransmittedPacket(ByteLocation.WriteDataByteHigh) = Convert.ToByte(_WriteData(0) \ 256)
                _TransmittedPacket(ByteLocation.WriteDataByteLow) = Convert.ToByte(_WriteData(0) - (_WriteData(0) \ 256) * 256)
            Case ModbusFunction.ForceMultipleCoils, ModbusFunction.PresetMultipleRegisters
                _TransmittedPacket(ByteLocation.RegisterByteHigh) = Convert.ToByte(_Register \ 256)
                _TransmittedPacket(ByteLocation.RegisterByteLow) = Convert.ToByte(_Register - (_Register \ 256) * 256)
                _TransmittedPacket(4) = Convert.ToByte(_RegisterQuanity \ 256)
                _TransmittedPacket(5) = Convert.ToByte(_RegisterQuanity - (_RegisterQuanity \ 256) * 256)
                ' The byte count is twice the quantity, or for coils one byte per eight.
                _TransmittedPacket(6) = Convert.ToByte(WriteByteCount())
                If _CommandType = ModbusFunction.ForceMultipleCoils Then
                    For RegisterIndex = 0 To WriteByteCount() - 1
                        _TransmittedPacket(RegisterIndex + 7) = Convert.ToByte(_WriteData(RegisterIndex))
                    Next
                    Exit Select
                End If
                For RegisterIndex = 0 To _RegisterQuanity - 1
                    If _WriteData(RegisterIndex) < 0 Then
                        _WriteData(RegisterIndex) = _WriteData(RegisterIndex) + 65536
                    End If
                    _TransmittedPacket(RegisterIndex * 2 + 7) = Convert.ToByte(_WriteData(RegisterIndex) \ 256)
                    _TransmittedPacket(RegisterIndex * 2 + 8) = Convert.ToByte(_WriteData(RegisterIndex) - (_WriteData(RegisterIndex) \ 256) * 256)
                Next
            Case ModbusFunction.Diagnostics
                _TransmittedPacket(ByteLocation.RegisterByteHigh) = Convert.ToByte(_SubFunction \ 256)
                _TransmittedPacket(ByteLocation.RegisterByteLow) = Convert.ToByte(_SubFunction - (_SubFunction \ 256) * 256)
                If _WriteData(0) < 0 Then
                    _WriteData(0) = _WriteData(0) + 65536
                End If
                _TransmittedPacket(ByteLocation.WriteDataByteHigh) = Convert.ToByte(_WriteData(0) \ 256)
                _TransmittedPacket(ByteLocation.WriteDataByteLow) = Convert.ToByte(_WriteData(0) - (_WriteData(0) \ 256) * 256)
        End Select

        'Compute the CRC value and add the CRC to the transmitted Modbus packet
        CRCBytes = CalculateCRC(_TransmittedPacket)
        ' The CRC goes low byte first. CalculateCRC skips these last two slots, so whatever ReDim
        ' Preserve left in them does not affect the sum.
        _TransmittedPacket(UBound(_TransmittedPacket) - 1) = CRCBytes(0)
        _TransmittedPacket(UBound(_TransmittedPacket)) = CRCBytes(1)
    End Sub
    ''' <summary>
    ''' Opens the port and sends with RTU silent gaps. It then collects one reply frame, ended by a
    ''' gap of 1.5 characters, and closes the port.
    ''' </summary>
    Protected Overrides Sub TransceiveModbusMessage()
        Dim PortOpen As Boolean = True
        Dim BytesReceived As Integer = -1
        Dim TotalCharacters As Integer
        Dim ReceiveTimeout As Double, CurrentRcvTime As Double, ReceiveEndTime As Double
        Dim NextByteTimeout As Double, CurrentByteTime As Double
        Dim ByteDelayTimeout As Double, CurrentDelayTime As Double
        _ReceivedPacket = New Byte(255) {}

        'Determine the length of delay for the response timeout and set the transaction success flag to no response
        If _Address = 0 Then
            ' Address 0 is a broadcast that no slave answers. The wait is kept short and
            ' NoResponse is preset, so no TimeoutError is raised for it.
            ReceiveTimeout = 0.2
            _TransactionSuccess = TransactionSuccessError.NoResponseTimeoutError
        Else
            ReceiveTimeout = _ResponseTimeout
        End If

        'Open the com port
        Scp.Open()

        'If the com port doesn't open report the error and exit the function
        If Scp.IsOpen <> PortOpen Then
            _TransactionSuccess = TransactionSuccessError.SerialPortError
            _ErrorMessageText = Scp.SerialCommPortError
            Exit Sub
        End If

        'Wait for the required modbus time before sending the message
        ByteDelayTimeout = GetCurrentTime(CurrentDelayTime) + _ByteDelay * 3.5
        Do While ByteDelayTimeout > GetCurrentTime(CurrentDelayTime)
            'Do nothing
        Loop

        'Write the data to the serial port
        Scp.Write(_TransmittedPacket)

        'Wait for the required modbus time before receiving the message
        ByteDelayTimeout = GetCurrentTime(CurrentDelayTime) + _ByteDelay * _TransmittedPacket.Length + _ByteDelay * 3.5
        Do While ByteDelayTimeout > GetCurrentTime(CurrentDelayTime)
            'Do nothing
        Loop

        'Read the packet from the serial port
        ReceiveEndTime = GetCurrentTime(CurrentRcvTime) + ReceiveTimeout
        Do While BytesReceived < 0 And ReceiveEndTime > GetCurrentTime(CurrentRcvTime)
            ' The first byte may take the whole ReceiveTimeout. After each byte the limit shrinks
            ' to 1.5 characters, so a longer silence ends the frame.
            NextByteTimeout = GetCurrentTime(CurrentByteTime) + ReceiveTimeout
            Do While NextByteTimeout > GetCurrentTime(CurrentByteTime)
                TotalCharacters = Scp.Read(1)
                If TotalCharacters > 0 Then
                    ByteDelayTimeout = GetCurrentTime(CurrentDelayTime) + _ByteDelay * 1.2
                    Do While ByteDelayTimeout > GetCurrentTime(CurrentDelayTime)
                        'Do nothing
                    Loop
                    ' Bytes past index 255 are dropped, but they still keep the frame open.
                    If BytesReceived < UBound(_ReceivedPacket) Then
                        BytesReceived = BytesReceived + 1
                        _ReceivedPacket(BytesReceived) = Scp.InputStream(0)
                    End If
                    NextByteTimeout = GetCurrentTime(CurrentByteTime) + _ByteDelay * 1.5
                Else
                    'Do nothing
                End If
            Loop
        Loop

        'If no bytes are received before a timeout period expires the report the timeout and set the transaction success flag
        If BytesReceived < 0 And _Address <> 0 Then
            ' With nothing received, BytesReceived stays -1 and the resize below leaves an empty
            ' array.
            _TransactionSuccess = TransactionSuccessError.NoResponseTimeoutError
        End If

        'Resize the array to the number of received data elements
        ReDim Preserve _ReceivedPacket(BytesReceived)

        'Close the serial port
        Scp.Close()

    End Sub
    ''' <summary>
    ''' Checks the CRC, then the slave address, then the exception bit, and decodes fields according
    ''' to the reply's function code. _ReadData keeps the single value -99999 unless read data is
    ''' decoded.
    ''' </summary>
    Protected Overrides Sub DecodeModbusMessage()

        Dim ByteIndex As Byte
        Dim DataIndex As Byte
        Dim CRCBytes(1) As Byte
        Dim LastDataByte As Integer

        'Redim the read data variable with a single data point equal to the error value
        ReDim _ReadData(0)
        _ReadData(0) = -99999

        'Compute the CRC value and compare it to the CRC value in the packet
        CRCBytes = CalculateCRC(_ReceivedPacket)
        ' The CRC is compared before any field is trusted. A bad CRC leaves the address and data
        ' unread, and a reply of one byte has no CRC to compare.
        If UBound(_ReceivedPacket) > 0 AndAlso CRCBytes(0) = _ReceivedPacket(UBound(_ReceivedPacket) - 1) And CRCBytes(1) = _ReceivedPacket(UBound(_ReceivedPacket)) Then

            'If the CRC values are equal then compare the slave address in the packet with the sent slave address
            'and set the appropriate transaction success flag
            If _ReceivedPacket(ByteLocation.AddressByte) <> _Address Then
                _TransactionSuccess = TransactionSuccessError.IncorrectAddressError
                Exit Sub
            End If

            'If the function code in the packet is not an exception function code then decode the packet data
            If (_ReceivedPacket(ByteLocation.CommandByte) And &H80) = 0 Then

                'Decode the data based on the function code
                Select Case _ReceivedPacket(ByteLocation.CommandByte)
                    Case ModbusFunction.ReadCoilStatus, ModbusFunction.ReadInputStatus
                        'Read the coil status in the packet
                        LastDataByte = Math.Min(CInt(_ReceivedPacket(ByteLocation.ReadDataByteCount)) + ByteLocation.FirstReadDataByte - 1, UBound(_ReceivedPacket) - 2)
                        For ByteIndex = ByteLocation.FirstReadDataByte To LastDataByte
                            ReDim Preserve _ReadData(DataIndex)
                            ' Each element is one reply byte of packed coil bits, not one coil.
                            _ReadData(DataIndex) = _ReceivedPacket(ByteIndex)
                            DataIndex = DataIndex + 1
                        Next
                    Case ModbusFunction.ReadHoldingRegisters, ModbusFunction.ReadInputRegisters
                        'Read the holding register status in the packet
                        LastDataByte = Math.Min(CInt(_ReceivedPacket(ByteLocation.ReadDataByteCount)) + ByteLocation.FirstReadDataByte - 1, UBound(_ReceivedPacket) - 2)
                        ' Registers are read as big-endian pairs, so count 4 gives bytes 3-4 and
                        ' 5-6. An odd trailing byte is ignored.
                        For ByteIndex = ByteLocation.FirstReadDataByte To LastDataByte - 1 Step 2
                            ReDim Preserve _ReadData(DataIndex)
                            _ReadData(DataIndex) = _ReceivedPacket(ByteIndex) * 256 + _ReceivedPacket(ByteIndex + 1)
                            ' The value is read as signed 16-bit, so 65535 becomes -1.
                            If _ReadData(DataIndex) > 32767 Then
                                _ReadData(DataIndex) = _ReadData(DataIndex) - 65536
                            End If
                            DataIndex = DataIndex + 1
                        Next
                    Case ModbusFunction.ForceSingleCoil, ModbusFunction.PreSetSingleRegister
                        'Read the register number and data value in the packet
                        _WriteResponse = _ReceivedPacket(ByteLocation.WriteDataByteHigh) * 256 + _ReceivedPacket(ByteLocation.WriteDataByteLow)
                        If _WriteResponse > 32767 Then
                            _WriteResponse = _WriteResponse - 65536
                        End If
                    Case ModbusFunction.PresetMultipleRegisters, ModbusFunction.ForceMultipleCoils
                        'Read the register number and number of registers written
                        _WriteResponse = _ReceivedPacket(ByteLocation.WriteDataByteHigh) * 256 + _ReceivedPacket(ByteLocation.WriteDataByteLow)
                    Case ModbusFunction.Diagnostics
                        'Read the diagnostic code returned
                        _DiagnosticResponse = _ReceivedPacket(ByteLocation.WriteDataByteHigh) * 256 + _ReceivedPacket(ByteLocation.WriteDataByteLow)
                End Select
            Else
                'If the command byte was an exception byte then read the error code and set the transaction success flag accordingly
                _ExceptionResponse = _ReceivedPacket(ByteLocation.ExceptionByte)
                _TransactionSuccess = TransactionSuccessError.ExceptionError
            End If
        Else
            'If the CRC values don't match then set the transaction success flag accordingly
            _TransactionSuccess = TransactionSuccessError.CrcError
        End If

    End Sub
    ''' <summary>
    ''' Character time is (data + stop + parity + 1 start bit) / baud. With 8 data bits, no parity
    ''' and a stop-bit value of 1 at 9600 baud, that is 10/9600, about 1.04 ms. _Baud is zero until
    ''' Baud is set, and the default delay is kept until then.
    ''' </summary>
    Private Sub SetByteDelay()

        Dim ParityBit As Integer

        If _Baud = 0 Then Exit Sub

        'Determine if a parity bit is used
        If _Parity = SerialCommPort.DataParity.Parity_None Then
            ParityBit = 0
        Else
            ParityBit = 1
        End If

        'Calculate the byte length
        _ByteDelay = 1 / _Baud * (_Databits + _Stopbits + ParityBit + 1)

    End Sub
    ''' <summary>
    ''' CRC-16 starting at &amp;HFFFF over all but the last two bytes, which hold the CRC. It
    ''' returns the low byte at index 0 and the high byte at index 1.
    ''' </summary>
    Private Function CalculateCRC(ByVal Packet() As Byte) As Byte()

        Dim BitIndex As Integer
        Dim ByteIndex As Integer
        Dim CRCWord As Integer
        Dim CRCBytes(1) As Byte

        'Intialize the CRC value
        CRCWord = &HFFFF

        'Sum bytes until the last two CRC bytes are omitted
        For ByteIndex = 0 To UBound(Packet) - 2

            'Exclusive or the byte with the CRC value
            CRCWord = CRCWord Xor Convert.ToInt32(Packet(ByteIndex))

            'Shift the CRC and exclusive or the result with 40961
            'if the LSB was '1'
            For BitIndex = 1 To 8
                ' 40961 is &HA001, the bit-reversed Modbus CRC-16 polynomial. It is applied after
                ' each right shift that drops a 1 bit.
                If (CRCWord And &H1) <> 0 Then
                    CRCWord = CRCWord \ 2
                    CRCWord = CRCWord Xor 40961
                Else
                    CRCWord = CRCWord \ 2
                End If
            Next
        Next

        'Ensure that only the two least significant bytes are used
        CRCWord = CRCWord And &HFFFF

        'Parce the CRC low and high bytes
        CRCBytes(1) = CRCWord \ 256
        ' Low byte, the same as CRCWord Mod 256.
        CRCBytes(0) = CRCWord - (CRCWord \ 256) * 256

        'Return the CRC low and high bytes
        Return CRCBytes

    End Function

End Class
