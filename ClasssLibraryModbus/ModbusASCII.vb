Imports System.Windows.Forms

''' <summary>
''' ASCII framing of the same Modbus requests. Each byte goes out as two hex characters between ':'
''' and CR LF, checked by an LRC.
''' </summary>
Public Class ModbusASCII
    Inherits Modbus

    'Dimension a new serial comm port
    Protected Scp As New SerialCommPort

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
    ''' <summary>
    ''' These are character positions for GetAsciiBytes. Character1 covers the two hex digits of a
    ''' byte or of a value's high byte, and Character2 covers those of a value's low byte.
    ''' </summary>
    Public Enum Character1 As Byte
        HighByte = 0
        LowByte = 1
    End Enum
    Public Enum Character2 As Byte
        HighByte = 2
        LowByte = 3
    End Enum

    'Set the default byte delay time to an arbitrary value
    Private _ByteDelay As Double = 1
    Private _ResponseTimeout As Double = 2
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
            ' An invalid value only shows a message box and keeps the previous setting.
            Select Case Value
                Case 1200, 4800, 9600, 19200, 38400, 115200
                    _Baud = Value
                    Scp.BaudRate = Value
                    _ByteDelay = 1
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
        End Set
    End Property
    Public Property Stopbits() As SerialCommPort.DataStopBit
        Get
            Return _Stopbits
        End Get
        Set(ByVal Value As SerialCommPort.DataStopBit)
            _Stopbits = Value
            Scp.StopBit = Value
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
        Dim RegisterIndex As Integer
        Dim PacketLocation As Integer = 0
        Dim MessageLength As Integer
        Dim TempBuildArray() As Byte
        'Determine the length of the Modbus message based on the command type
        Select Case _CommandType
            Case ModbusFunction.ForceSingleCoil, ModbusFunction.PreSetSingleRegister, ModbusFunction.ReadCoilStatus, ModbusFunction.ReadInputStatus, ModbusFunction.ReadHoldingRegisters, ModbusFunction.ReadInputRegisters, ModbusFunction.ReadExceptionStatus, ModbusFunction.Diagnostics
                ' This gives 17 characters: ':' plus 7 bytes as 14 hex characters, plus CR LF.
                MessageLength = 16
                ' Seven binary bytes: address, command, four data bytes and the LRC in the last
                ' slot.
                ReDim TempBuildArray(6)
            Case ModbusFunction.PresetMultipleRegisters, ModbusFunction.ForceMultipleCoils
                ' With 2 registers, 18 + 8 = 26 gives 27 characters, matching ':' + 12 bytes x 2 +
                ' CR LF.
                MessageLength = 18 + 2 * WriteByteCount()
                ReDim TempBuildArray(7 + WriteByteCount())
        End Select
        'Resize the transmitted packet according to the length of the Modbus message
        ReDim _TransmittedPacket(MessageLength)
        ' Index 0 holds the start character. The hex characters begin at index 1.
        _TransmittedPacket(ByteLocation.AddressByte) = Asc(":")
        TempBuildArray(ByteLocation.AddressByte) = Convert.ToByte(_Address)
        TempBuildArray(ByteLocation.CommandByte) = _CommandType
        'Place the register number high and low byte, the register data high and low byte, the register quanity,
        'and the diagnostic code in the Modbus message
        Select Case _CommandType
            Case ModbusFunction.ReadCoilStatus, ModbusFunction.ReadInputStatus, ModbusFunction.ReadHoldingRegisters, ModbusFunction.ReadInputRegisters
                TempBuildArray(ByteLocation.RegisterByteHigh) = Convert.ToByte(_Register \ 256)
                TempBuildArray(ByteLocation.RegisterByteLow) = Convert.ToByte(_Register - (_Register \ 256) * 256)
                TempBuildArray(4) = Convert.ToByte(_RegisterQuanity \ 256)
                TempBuildArray(5) = Convert.ToByte(_RegisterQuanity - (_RegisterQuanity \ 256) * 256)
            Case ModbusFunction.PreSetSingleRegister, ModbusFunction.ForceSingleCoil
                TempBuildArray(ByteLocation.RegisterByteHigh) = Convert.ToByte(_Register \ 256)
                TempBuildArray(ByteLocation.RegisterByteLow) = Convert.ToByte(_Register - (_Register \ 256) * 256)
                ' Values must be 0 to 65535 here. Unlike the RTU builder, negatives are not
                ' converted, and Convert.ToByte throws for them.
                TempBuildArray(ByteLocation.WriteDataByteHigh) = Convert.ToByte(_WriteData(0) \ 256)
                TempBuildArray(ByteLocation.WriteDataByteLow) = Convert.ToByte(_WriteData(0) - (_WriteData(0) \ 256) * 256)
            Case ModbusFunction.PresetMultipleRegisters, ModbusFunction.ForceMultipleCoils
                TempBuildArray(ByteLocation.RegisterByteHigh) = Convert.ToByte(_Register \ 256)
                TempBuildArray(ByteLocation.RegisterByteLow) = Convert.ToByte(_Register - (_Register \ 256) * 256)
                TempBuildArray(4) = Convert.ToByte(_RegisterQuanity \ 256)
                TempBuildArray(5) = Convert.ToByte(_RegisterQuanity - (_RegisterQuanity \ 256) * 256)
                ' The byte count is twice the quantity, or for coils one byte per eight.
                TempBuildArray(6) = Convert.ToByte(WriteByteCount())
                If _CommandType = ModbusFunction.ForceMultipleCoils Then
                    For RegisterIndex = 0 To WriteByteCount() - 1
                        TempBuildArray(RegisterIndex + 7) = Convert.ToByte(_WriteData(RegisterIndex))
                    Next
                    Exit Select
                End If
                For RegisterIndex = 0 To _RegisterQuanity - 1
                    TempBuildArray(RegisterIndex * 2 + 7) = Convert.ToByte(_WriteData(RegisterIndex) \ 256)
                    TempBuildArray(RegisterIndex * 2 + 8) = Convert.ToByte(_WriteData(RegisterIndex) - (_WriteData(RegisterIndex) \ 256) * 256)
                Next
            Case ModbusFunction.Diagnostics
                TempBuildArray(ByteLocation.RegisterByteHigh) = Convert.ToByte(_SubFunction \ 256)
                TempBuildArray(ByteLocation.RegisterByteLow) = Convert.ToByte(_SubFunction - (_SubFunction \ 256) * 256)
                TempBuildArray(ByteLocation.WriteDataByteHigh) = Convert.ToByte(_WriteData(0) \ 256)
                TempBuildArray(ByteLocation.WriteDataByteLow) = Convert.ToByte(_WriteData(0) - (_WriteData(0) \ 256) * 256)
        End Select
        'Compute the LRC value and add the LRC to the transmitted Modbus packet
        TempBuildArray(TempBuildArray.Length - 1) = CalculateLRC(TempBuildArray)
        'Convert each data byte into HI and LOW ASCII characters and build the Modbus message
        PacketLocation = 1
        For RegisterIndex = 0 To TempBuildArray.Length - 1
            ' Each binary byte becomes two hex characters, high digit first, so &H1A is sent as
            ' "1" then "A".
            _TransmittedPacket(PacketLocation) = GetAsciiBytes(TempBuildArray(RegisterIndex), Character1.HighByte)
            PacketLocation += 1
            _TransmittedPacket(PacketLocation) = GetAsciiBytes(TempBuildArray(RegisterIndex), Character1.LowByte)
            PacketLocation += 1
        Next
        'Add the end of message characters
        _TransmittedPacket(UBound(_TransmittedPacket) - 1) = Convert.ToByte(ControlChars.Cr)
        ' CR and LF take the last two slots, after the 2 x TempBuildArray.Length hex characters.
        _TransmittedPacket(UBound(_TransmittedPacket)) = Convert.ToByte(ControlChars.Lf)
    End Sub
    ''' <summary>
    ''' Sends at once with no silent gap, then reads characters until an LF arrives or a one-second
    ''' gap occurs, and closes the port.
    ''' </summary>
    Protected Overrides Sub TransceiveModbusMessage()
        Dim PortOpen As Boolean = True
        Dim BytesReceived As Integer = -1
        Dim TotalCharacters As Integer
        Dim ReceiveTimeout As Double, CurrentRcvTime As Double, ReceiveEndTime As Double
        Dim NextByteTimeout As Double, CurrentByteTime As Double
        ' One zero element lets the LF check below index the array before any byte arrives. The
        ' first byte overwrites it.
        _ReceivedPacket = New Byte(0) {}
        'Determine the length of delay for the response timeout and set the transaction success flag to no response
        If _Address = 0 Then
            ' Address 0 is a broadcast that no slave answers. The wait is short, NoResponse is
            ' preset and no TimeoutError is raised.
            ReceiveTimeout = 0.2
            _TransactionSuccess = TransactionSuccessError.NoResponseTimeoutError
        Else
            ' Replies to other addresses get ResponseTimeout seconds for their first character.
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
        'Write the data to the serial port
        Scp.Write(_TransmittedPacket)
        ReceiveEndTime = GetCurrentTime(CurrentRcvTime) + ReceiveTimeout
        Do While BytesReceived < 0 And GetCurrentTime(CurrentRcvTime) < ReceiveEndTime
            NextByteTimeout = GetCurrentTime(CurrentByteTime) + _ByteDelay
            ' The frame ends as soon as the newest byte is LF (10).
            Do While GetCurrentTime(CurrentByteTime) < NextByteTimeout And Not (_ReceivedPacket(_ReceivedPacket.Length - 1) = 10)
                TotalCharacters = Scp.Read(1)
                If TotalCharacters > 0 Then
                    BytesReceived = BytesReceived + 1
                    ' The array grows by one for each character, with no upper limit.
                    ReDim Preserve _ReceivedPacket(BytesReceived)
                    _ReceivedPacket(BytesReceived) = Scp.InputStream(0)
                    NextByteTimeout = GetCurrentTime(CurrentByteTime) + _ByteDelay
                Else
                    'Do nothing
                End If
            Loop
            'Loop until a response is received or until the response timeout occurs
        Loop
        'If no bytes are received before a timeout period expires the report the timeout and set the transaction success flag
        If BytesReceived < 0 And _Address <> 0 Then
            _TransactionSuccess = TransactionSuccessError.NoResponseTimeoutError
        End If
        'Close the serial port
        Scp.Close()
    End Sub
    ''' <summary>
    ''' Checks CR LF, converts the hex pairs to bytes, checks the LRC and address, then decodes
    ''' fields as the RTU decoder does. _ReadData keeps -99999 unless read data is decoded.
    ''' </summary>
    Protected Overrides Sub DecodeModbusMessage()
        Dim CharIndex As Int32
        Dim ByteIndex As Integer
        Dim LastDataByte As Integer
        Dim LastReceivedPacketByte As Integer
        Dim DataIndex As Byte
        Dim HexString As String
        Dim ConvertedData() As Byte
        'Redim the read data variable with a single data point equal to the error value
        ReDim _ReadData(0)
        _ReadData(0) = -99999
        'Check that the packet ends with the end of message characters ([CR] + [LF])
        If _ReceivedPacket(_ReceivedPacket.Length - 2) <> Asc(vbCr) Or _ReceivedPacket(_ReceivedPacket.Length - 1) <> Asc(vbLf) Then
            'If the end of message characters are missing then set the transaction success flag accordingly
            _TransactionSuccess = TransactionSuccessError.IncompletePacketError
            Exit Sub
        End If
        'Convert the ASCII data to decimal data
        LastReceivedPacketByte = 0
        ReDim ConvertedData(LastReceivedPacketByte)
        ' Takes hex pairs between the ':' at index 0 and the trailing CR LF. A frame of k bytes
        ' has 2k + 3 characters and gives k iterations.
        For CharIndex = 1 To _ReceivedPacket.Length - 3 Step 2
            HexString = Chr(_ReceivedPacket(CharIndex)) + Chr(_ReceivedPacket(CharIndex + 1))
            ConvertedData(LastReceivedPacketByte) = Convert.ToByte(HexToDec(HexString))
            LastReceivedPacketByte += 1
            ' The array is grown after every write, so it ends with one extra zero element after
            ' the received LRC.
            ReDim Preserve ConvertedData(LastReceivedPacketByte)
        Next
        'If the LRC values are equal then compare the slave address in the packet with the sent slave address
        'and set the appropriate transaction success flag
        Dim LRC As Byte = CalculateLRC(ConvertedData)
        ' The sum covers data, the received LRC and the zero pad. A valid frame sums to 0 mod 256,
        ' so the LRC of it is 0, which equals the pad at UBound. A bad LRC is reported as
        ' CRCError.
        If LRC = ConvertedData(UBound(ConvertedData)) Then
            If ConvertedData(ByteLocation.AddressByte) <> _Address Then
                _TransactionSuccess = TransactionSuccessError.IncorrectAddressError
                Exit Sub
            End If
            'If the function code in the packet is not an exception function code then decode the packet data
            If (ConvertedData(ByteLocation.CommandByte) And &H80) = 0 Then
                Select Case ConvertedData(ByteLocation.CommandByte)
                    Case ModbusFunction.ReadCoilStatus, ModbusFunction.ReadInputStatus
                        'Read the coil status in the packet
                        LastDataByte = Math.Min(CInt(ConvertedData(ByteLocation.ReadDataByteCount)) + ByteLocation.FirstReadDataByte - 1, UBound(ConvertedData) - 2)
                        For ByteIndex = ByteLocation.FirstReadDataByte To LastDataByte
                            ReDim Preserve _ReadData(DataIndex)
                            _ReadData(DataIndex) = ConvertedData(ByteIndex)
                            DataIndex += 1
                        Next
                    Case ModbusFunction.ReadHoldingRegisters, ModbusFunction.ReadInputRegisters
                        'Read the holding register status in the packet
                        LastDataByte = Math.Min(CInt(ConvertedData(ByteLocation.ReadDataByteCount)) + ByteLocation.FirstReadDataByte - 1, UBound(ConvertedData) - 2)
                        For ByteIndex = ByteLocation.FirstReadDataByte To LastDataByte - 1 Step 2
                            ReDim Preserve _ReadData(DataIndex)
                            _ReadData(DataIndex) = ConvertedData(ByteIndex) * 256 + ConvertedData(ByteIndex + 1)
                            If _ReadData(DataIndex) > 32767 Then
                                _ReadData(DataIndex) = _ReadData(DataIndex) - 65536
                            End If
                            DataIndex += 1
                        Next
                    Case ModbusFunction.ForceSingleCoil, ModbusFunction.PreSetSingleRegister
                        'Read the register number and data value in the packet
                        _WriteResponse = ConvertedData(ByteLocation.WriteDataByteHigh) * 256 + ConvertedData(ByteLocation.WriteDataByteLow)
                        If _WriteResponse > 32767 Then
                            _WriteResponse = _WriteResponse - 65536
                        End If
                    Case ModbusFunction.PresetMultipleRegisters, ModbusFunction.ForceMultipleCoils
                        'Read the register number and number of registers written
                        _WriteResponse = ConvertedData(ByteLocation.WriteDataByteHigh) * 256 + ConvertedData(ByteLocation.WriteDataByteLow)
                    Case ModbusFunction.Diagnostics
                        'Read the diagnostic code returned
                        _DiagnosticResponse = ConvertedData(ByteLocation.WriteDataByteHigh) * 256 + ConvertedData(ByteLocation.WriteDataByteLow)
                End Select
            Else
                'If the command byte was an exception byte then read the error code and set the transaction success flag accordingly
                _ExceptionResponse = ConvertedData(ByteLocation.ExceptionByte)
                _TransactionSuccess = TransactionSuccessError.ExceptionError
            End If
        Else
            'If the LRC values don't match then set the transaction success flag accordingly
            _TransactionSuccess = TransactionSuccessError.CrcError
        End If
    End Sub
    ''' <summary>
    ''' Two's complement of the 8-bit sum. For 01 03 00 00 00 0A the sum is 14, giving 256 - 14 =
    ''' 242 (&amp;HF2). When building, the LRC slot is still zero from ReDim, so it adds nothing to
    ''' the sum.
    ''' </summary>
    Private Function CalculateLRC(ByVal Packet() As Byte) As Byte
        Dim ByteIndex As Integer
        Dim LRCValue As Integer = 0
        'Sum all the bytes in the packet
        For ByteIndex = 0 To Packet.Length - 1
            LRCValue = (LRCValue + Packet(ByteIndex)) And &HFF
        Next
        'Invert the bytes
        LRCValue = 255 - LRCValue
        'Add 1 to the inverted value
        LRCValue = (LRCValue + 1) And &HFF
        'Return the LRC value
        Return Convert.ToByte(LRCValue)
    End Function
    ''' <summary>
    ''' Position 0 returns the ASCII code of the first hex digit and position 1 the second, so
    ''' &amp;H0A gives "0" and "A".
    ''' </summary>
    Private Function GetAsciiBytes(ByVal character As Byte, ByVal BytePosition As Byte) As Byte
        Dim TempStr As String
        Select Case BytePosition
            Case Character1.HighByte
                TempStr = HexByte(character)
                Return CByte(Asc(Mid(TempStr, 1, 1)))
            Case Character1.LowByte
                TempStr = HexByte(character)
                Return CByte(Asc(Mid(TempStr, 2, 1)))
        End Select
    End Function
    ''' <summary>
    ''' Splits a 16-bit value into four hex characters. For &amp;H1234, positions 0 to 3 give "1",
    ''' "2", "3", "4". Values outside 0 to 65535 make Convert.ToByte throw.
    ''' </summary>
    Private Function GetAsciiBytes(ByVal character As Int32, ByVal BytePosition As Byte) As Byte
        Dim tempByte As Byte
        Dim TempStr As String
        Select Case BytePosition
            Case Character1.HighByte
                tempByte = Convert.ToByte(character \ 256)
                TempStr = HexByte(tempByte)
                Return CByte(Asc(Mid(TempStr, 1, 1)))
            Case Character1.LowByte
                tempByte = Convert.ToByte(character \ 256)
                TempStr = HexByte(tempByte)
                Return CByte(Asc(Mid(TempStr, 2, 1)))
            Case Character2.HighByte
                tempByte = Convert.ToByte(character - (character \ 256) * 256)
                TempStr = HexByte(tempByte)
                Return CByte(Asc(Mid(TempStr, 1, 1)))
            Case Character2.LowByte
                tempByte = Convert.ToByte(character - (character \ 256) * 256)
                TempStr = HexByte(tempByte)
                Return CByte(Asc(Mid(TempStr, 2, 1)))
        End Select
    End Function
    ''' <summary>
    ''' Pads to two digits, so 10 gives "0A". A Byte never needs more than two.
    ''' </summary>
    Private Function HexByte(ByVal character As Byte) As String
        Dim HexStr As String
        HexStr = Hex(character)
        If HexStr.Length <> 2 Then
            HexStr = "0" + HexStr
        End If
        Return HexStr
    End Function
    ''' <summary>
    ''' Parses hex with an optional "&amp;H" prefix, so "3F" gives 3 x 16 + 15 = 63.
    ''' </summary>
    Private Function HexToDec(ByVal HexNum As String) As Long
        Dim ThisValue As Integer
        Dim TotalValue As Long
        Dim i As Integer
        Dim x As String
        If UCase(Mid(HexNum, 1, 2)) = "&H" Then
            HexNum = Mid(HexNum, 3)
        End If
        For i = Len(HexNum) To 1 Step -1
            x = Mid(HexNum, i, 1)
            Select Case UCase(x)
                Case "A"
                    ThisValue = 10
                Case "B"
                    ThisValue = 11
                Case "C"
                    ThisValue = 12
                Case "D"
                    ThisValue = 13
                Case "E"
                    ThisValue = 14
                Case "F"
                    ThisValue = 15
                Case "0" To "9"
                    ThisValue = CInt(Val(x))
                Case Else
                    ' A non-hex character shows a message and returns 0, so the caller stores 0
                    ' for that byte.
                    MsgBox("Error in Hex string! (" & HexNum & ")")
                    Exit Function
            End Select
            TotalValue = TotalValue + ThisValue * 16 ^ (Len(HexNum) - i)
        Next
        HexToDec = TotalValue
    End Function

End Class
