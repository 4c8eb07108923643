' Frames Modbus requests for TCP, sends them to a device and decodes the replies, filling in the
' transport steps that the base class Modbus declares as overridable. BuildModbusMessage turns the
' base-class request fields into _TransmittedPacket, with an MBAP header in front of the unit
' address and function code. TransceiveModbusMessage opens a new TCP connection for each
' transaction, writes that packet, and reads the reply one byte at a time until the length in its
' header is reached. It stores the result in _ReceivedPacket. DecodeModbusMessage parses only that
' stored reply, so it gives a meaningful result only after a transceive. It fills _ReadData,
' _WriteResponse, _DiagnosticResponse or _ExceptionResponse and sets _TransactionSuccess.
Option Explicit On
Option Strict On
Imports System.Net.Sockets
Imports System.Byte
Imports System.Windows.Forms
Public Class ModbusTCP
    Inherits Modbus
#Region " Class Members"
    ' Class Enums ----------------------------------------------------
    ''' <summary>
    ''' Offsets into the frame: bytes 0 to 5 are the MBAP header (transaction id, protocol id,
    ''' length), 6 is the unit address and 7 the function code. Request and reply fields share
    ''' values where they use the same slot in different frame types.
    ''' </summary>
    Public Enum ByteLocation As Byte
        AddressByte = 6
        CommandByte = 7
        RegisterByteHigh = 8
        RegisterByteLow = 9
        ReadDataByteCount = 8
        FirstReadDataByte = 9
        WriteDataByteCount = 9
        WriteDataByteHigh = 10
        WriteDataByteLow = 11
        ExceptionByte = 8
    End Enum

    ' Class Fields ---------------------------------------------------
    Private _TcpIdentifier As Byte
    Private _IpAddress As String
    ''' <summary>
    ''' The default is the standard Modbus TCP port.
    ''' </summary>
    Private _TcpPort As Integer = 502
    Private MbTcpnetworkStream As NetworkStream
    ''' <summary>
    ''' In seconds. It is used both as the socket receive timeout (times 1000 for milliseconds) and
    ''' as the overall deadline of the read loop.
    ''' </summary>
    Private _MbTcpTimeout As Double = 2

    ' Class Properties -----------------------------------------------
    Public Property IpAddress() As String
        Get
            Return _IpAddress
        End Get
        Set(ByVal Value As String)
            _IpAddress = Value
        End Set
    End Property
#End Region

#Region " Modbus Protocol Modules"


    ' Modbus Protocol Modules ----------------------------------------
    Protected Overrides Sub BuildModbusMessage()
        Dim i As Integer

        Dim msgLength As Integer

        ' Determine message length

        Select Case _CommandType
            ' The fixed-size requests all carry two 16-bit fields after the function code. That is
            ' 12 bytes in all, so the upper bound is 11.
            Case ModbusFunction.ReadCoilStatus, ModbusFunction.ReadInputStatus, ModbusFunction.ReadHoldingRegisters, ModbusFunction.ReadInputRegisters, ModbusFunction.ForceSingleCoil, ModbusFunction.PresetSingleRegister, ModbusFunction.ReadExceptionStatus, ModbusFunction.Diagnostics
                msgLength = 11
            Case ModbusFunction.PresetMultipleRegisters, ModbusFunction.ForceMultipleCoils
                msgLength = 12 + WriteByteCount()
        End Select

        ' ReDim takes an upper bound, so the frame is msgLength + 1 bytes: 12 for fixed-size
        ' requests, 13 + the data bytes for multiple writes. Any other function code leaves
        ' msgLength at 0 and the header writes below run past a one-element array.
        ReDim Preserve _TransmittedPacket(msgLength)
        _TransmittedPacket(0) = 0
        ' Byte arithmetic throws on overflow, so the id is reset to 0 explicitly instead of
        ' incrementing past 255.
        If _TcpIdentifier = 255 Then
            _TcpIdentifier = 0
        Else
            _TcpIdentifier += CByte(1)
        End If
        _TransmittedPacket(1) = _TcpIdentifier
        _TransmittedPacket(2) = 0
        _TransmittedPacket(3) = 0
        _TransmittedPacket(4) = 0
        ' The length field counts the unit address, function code and data, which are the bytes
        ' after index 5. For a fixed request with msgLength 11 it is 6. For a multiple write with
        ' WriteByteCount 4 it is 16 - 5 = 11. Bytes 2-4 stay zero, so the protocol id is 0 and the
        ' length high byte is 0.
        _TransmittedPacket(5) = CByte(msgLength - 5)
        _TransmittedPacket(ByteLocation.AddressByte) = Convert.ToByte(_Address)
        _TransmittedPacket(ByteLocation.CommandByte) = _CommandType

        Select Case _CommandType
            Case ModbusFunction.ReadCoilStatus, ModbusFunction.ReadInputStatus, ModbusFunction.ReadHoldingRegisters, ModbusFunction.ReadInputRegisters
                ' Splits the 16-bit start address into high and low bytes, so 300 gives 1 and 44.
                ' Convert.ToByte throws on results outside 0-255, so _Register must lie in
                ' 0-65535.
                _TransmittedPacket(ByteLocation.RegisterByteHigh) = Convert.ToByte(_Register \ 256)
                _TransmittedPacket(ByteLocation.RegisterByteLow) = Convert.ToByte(_Register - (_Register \ 256) * 256)
                _TransmittedPacket(10) = Convert.ToByte(_RegisterQuanity \ 256)
                _TransmittedPacket(11) = Convert.ToByte(_RegisterQuanity - (_RegisterQuanity \ 256) * 256)

            Case ModbusFunction.ForceSingleCoil, ModbusFunction.PresetSingleRegister
                _TransmittedPacket(ByteLocation.RegisterByteHigh) = Convert.ToByte(_Register \ 256)
                _TransmittedPacket(ByteLocation.RegisterByteLow) = Convert.ToByte(_Register - (_Register \ 256) * 256)
                ' The single write value is split the same way, so _WriteData(0) must also be
                ' within 0-65535.
                _TransmittedPacket(ByteLocation.WriteDataByteHigh) = Convert.ToByte(_WriteData(0) \ 256)
                _TransmittedPacket(ByteLocation.WriteDataByteLow) = Convert.ToByte(_WriteData(0) - (_WriteData(0) \ 256) * 256)

            Case ModbusFunction.PresetMultipleRegisters, ModbusFunction.ForceMultipleCoils
                _TransmittedPacket(ByteLocation.RegisterByteHigh) = Convert.ToByte(_Register \ 256)
                _TransmittedPacket(ByteLocation.RegisterByteLow) = Convert.ToByte(_Register - (_Register \ 256) * 256)
                ' In this request, slots 10 and 11 hold the quantity. A byte count and two bytes
                ' per value follow, or the coils packed one byte per eight. _WriteData must hold
                ' at least _RegisterQuanity entries, or one per byte for coils.
                _TransmittedPacket(ByteLocation.WriteDataByteHigh) = Convert.ToByte(_RegisterQuanity \ 256)
                _TransmittedPacket(ByteLocation.WriteDataByteLow) = Convert.ToByte(_RegisterQuanity - (_RegisterQuanity \ 256) * 256)
                _TransmittedPacket(12) = Convert.ToByte(WriteByteCount())
                ' For coils, _WriteData already holds packed bytes, which are copied as they are.
                ' Exit Select skips the two-bytes-per-register loop below.
                If _CommandType = ModbusFunction.ForceMultipleCoils Then
                    For i = 0 To WriteByteCount() - 1
                        _TransmittedPacket(i + 13) = Convert.ToByte(_WriteData(i))
                    Next i
                    Exit Select
                End If
                ' Register i lands at 13 + 2i (high byte) and 14 + 2i (low byte). For example, two
                ' registers fill bytes 13 to 16.
                For i = 0 To _RegisterQuanity - 1
                    _TransmittedPacket(2 * i + 13) = Convert.ToByte(_WriteData(i) \ 256)
                    _TransmittedPacket(i * 2 + 14) = Convert.ToByte(_WriteData(i) - (_WriteData(i) \ 256) * 256)
                Next i

            Case ModbusFunction.Diagnostics
                ' For Diagnostics, the sub-function code takes the slot that the start address
                ' uses in other requests. The data word goes in bytes 10-11.
                _TransmittedPacket(ByteLocation.RegisterByteHigh) = Convert.ToByte(_SubFunction \ 256)
                _TransmittedPacket(ByteLocation.RegisterByteLow) = Convert.ToByte(_SubFunction - (_SubFunction \ 256) * 256)
                _TransmittedPacket(ByteLocation.WriteDataByteHigh) = Convert.ToByte(_WriteData(0) \ 256)
                _TransmittedPacket(ByteLocation.WriteDataByteLow) = Convert.ToByte(_WriteData(0) - (_WriteData(0) \ 256) * 256)
        End Select
    End Sub

    Protected Overrides Sub TransceiveModbusMessage()

        Dim nMbTcpReadbytes, nMbTcpNumberOfBytesRead, nMbTcpDesiredNumberOfBytes As Integer
        Dim MbTcp As MyTcpClient


        Dim TempReceivedPacket(300) As Byte
        Dim TempReceivedAsmPacket(300) As Byte
        nMbTcpDesiredNumberOfBytes = -1
        nMbTcpNumberOfBytesRead = 0
        Dim TempReceivedAsmPacketNumber As Integer
        TempReceivedAsmPacketNumber = -1

        ' Clears any earlier reply. After a failed connect, DecodeModbusMessage then finds no
        ' function-code byte and reports a timeout rather than decoding stale data.
        ReDim _ReceivedPacket(0)

        ' Open the Modbus TCP connection... 

        MbTcp = New MyTcpClient
        ' Read blocks up to this limit, so the deadline below is only checked between bytes. A
        ' silent device ends in the IOException caught below after _MbTcpTimeout.
        MbTcp.ReceiveTimeout = CInt(_MbTcpTimeout * 1000)
        MbTcp.SendTimeout = 10000
        Try
            MbTcp.Connect(_IpAddress, _TcpPort)
            MbTcpnetworkStream = MbTcp.GetStream()
            MbTcp.NoDelay = True
        Catch ex As Exception
            _ErrorMessageText = Convert.ToString(ex)
            MbTcp.Close()
            _TransactionSuccess = TransactionSuccessError.TcpConnectionError
            Return
        End Try

        ' Begin initiating communication 
        Try
            If MbTcpnetworkStream.CanWrite And MbTcpnetworkStream.CanRead Then
                ' Write the data to the Modbus TCP channel
                MbTcpnetworkStream.Write(_TransmittedPacket, 0, _TransmittedPacket.Length)
                ' Now, let's read in the response...
                ' _MbTcpTimeout controls how long to wait for a response before giving up
                Dim SecondsToWaitForTimeout As Double
                Dim DesiredTime As Double
                ' The deadline is the current time plus _MbTcpTimeout, on the same scale that
                ' GetCurrentTime returns.
                SecondsToWaitForTimeout = GetCurrentTime(DesiredTime) + _MbTcpTimeout
                ' nMbTcpDesiredNumberOfBytes stays -1 until the header is read, so the count can
                ' never match it early. The loop then runs until exactly the announced frame has
                ' arrived or the deadline passes.
                While GetCurrentTime(DesiredTime) < SecondsToWaitForTimeout And nMbTcpNumberOfBytesRead <> nMbTcpDesiredNumberOfBytes
                    ' Reads one byte at a time so that nothing past the announced frame is
                    ' consumed. A return of 0 adds nothing, and the loop keeps polling until the
                    ' deadline.
                    nMbTcpReadbytes = MbTcpnetworkStream.Read(TempReceivedPacket, 0, 1)
                    nMbTcpNumberOfBytesRead += nMbTcpReadbytes
                    For i As Integer = 0 To nMbTcpReadbytes - 1
                        TempReceivedAsmPacketNumber += 1
                        TempReceivedAsmPacket(TempReceivedAsmPacketNumber) = TempReceivedPacket(i)
                    Next
                    ' After six bytes, byte 5 (the MBAP length low byte) gives the rest of the
                    ' frame. For a reply with two registers it is 7 (unit, function, count, 4 data
                    ' bytes), so 13 bytes are expected. The buffer holds at most 301 bytes.
                    If nMbTcpNumberOfBytesRead >= 6 And nMbTcpDesiredNumberOfBytes = -1 Then 'Retrieve the number of bytes
                        nMbTcpDesiredNumberOfBytes = TempReceivedAsmPacket(5) + 6
                    End If
                End While

                ' A reply counts as complete only when exactly the announced number of bytes was
                ' read. Anything shorter is a timeout.
                If nMbTcpNumberOfBytesRead = nMbTcpDesiredNumberOfBytes Then
                    ReDim Preserve TempReceivedAsmPacket(nMbTcpDesiredNumberOfBytes - 1)
                    ReDim _ReceivedPacket(nMbTcpDesiredNumberOfBytes - 1)
                    ' _ReceivedPacket now refers to the trimmed buffer, so its Length equals the
                    ' frame size that HasReceivedByte checks against.
                    _ReceivedPacket = TempReceivedAsmPacket
                    _TransactionSuccess = TransactionSuccessError.NoError
                Else
                    _TransactionSuccess = TransactionSuccessError.NoResponseTimeoutError
                End If
            Else
                If Not MbTcpnetworkStream.CanRead Then
                    MbTcp.Close()
                    MbTcpnetworkStream.Close()
                ElseIf Not MbTcpnetworkStream.CanWrite Then
                    MbTcp.Close()
                    MbTcpnetworkStream.Close()
                End If
            End If
            MbTcp.Close()
            MbTcpnetworkStream.Close()

        Catch ex As Exception
            ' Any failure during send or receive, including a read that reaches the receive
            ' timeout, is shown in a message box and reported as a connection error.
            MessageBox.Show(Convert.ToString(ex))
            MbTcp.Close()
            MbTcpnetworkStream.Close()
            _TransactionSuccess = TransactionSuccessError.TcpConnectionError

        End Try

    End Sub

    Protected Overrides Sub DecodeModbusMessage()

        Dim i, nMbTcpReadDataLength, nMbTcpReadDataLocation As Integer
        Dim nMbTcpReadDataIndexValue As Integer
        ' -99999 in the single element marks that no data was decoded when the method returns
        ' early.
        ReDim _ReadData(0)
        _ReadData(0) = -99999

        If Not HasReceivedByte(ByteLocation.CommandByte) Then
            _TransactionSuccess = TransactionSuccessError.NoResponseTimeoutError
            Return
        End If

        ' A reply from a different unit address is rejected before its function code is looked at.
        If _ReceivedPacket(ByteLocation.AddressByte) <> _Address Then
            _TransactionSuccess = TransactionSuccessError.IncorrectAddressError
            Return
        End If

        ' A set high bit in the function code marks an exception reply. Otherwise the code selects
        ' how the data bytes are decoded.
        If (_ReceivedPacket(ByteLocation.CommandByte) And &H80) = 0 Then
            ' Process a normal response
            Select Case _ReceivedPacket(ByteLocation.CommandByte)
                Case ModbusFunction.ReadCoilStatus, ModbusFunction.ReadInputStatus
                    nMbTcpReadDataLocation = ByteLocation.FirstReadDataByte
                    If Not HasReceivedByte(ByteLocation.ReadDataByteCount) Then
                        _TransactionSuccess = TransactionSuccessError.NoResponseTimeoutError
                        Return
                    End If
                    ' Index of the last data byte: the byte count plus 9 minus 1. A count of 2
                    ' covers bytes 9 and 10.
                    nMbTcpReadDataLength = _ReceivedPacket(ByteLocation.ReadDataByteCount) + nMbTcpReadDataLocation - 1
                    If Not HasReceivedByte(nMbTcpReadDataLength) Then
                        _TransactionSuccess = TransactionSuccessError.NoResponseTimeoutError
                        Return
                    End If
                    ' Coil and input states are returned as the raw packed bytes, one _ReadData
                    ' entry per byte. They are not unpacked into single bits.
                    For nMbTcpReadDataIndexValue = nMbTcpReadDataLocation To nMbTcpReadDataLength
                        ReDim Preserve _ReadData(i)
                        _ReadData(i) = _ReceivedPacket(nMbTcpReadDataIndexValue)
                        i += 1
                    Next nMbTcpReadDataIndexValue

                Case ModbusFunction.ReadInputRegisters, ModbusFunction.ReadHoldingRegisters
                    nMbTcpReadDataLocation = ByteLocation.FirstReadDataByte
                    If Not HasReceivedByte(ByteLocation.ReadDataByteCount) Then
                        _TransactionSuccess = TransactionSuccessError.NoResponseTimeoutError
                        Return
                    End If
                    nMbTcpReadDataLength = _ReceivedPacket(ByteLocation.ReadDataByteCount) + nMbTcpReadDataLocation - 1
                    ' For an odd byte count, one more byte must exist so that the pair read below
                    ' stays within the array. A count of 4 gives pairs (9,10) and (11,12) and two
                    ' values.
                    If Not HasReceivedByte(nMbTcpReadDataLength + (_ReceivedPacket(ByteLocation.ReadDataByteCount) Mod 2)) Then
                        _TransactionSuccess = TransactionSuccessError.NoResponseTimeoutError
                        Return
                    End If
                    For nMbTcpReadDataIndexValue = nMbTcpReadDataLocation To nMbTcpReadDataLength Step +2
                        ReDim Preserve _ReadData(i)
                        _ReadData(i) = _ReceivedPacket(nMbTcpReadDataIndexValue) * 256 + _ReceivedPacket(nMbTcpReadDataIndexValue + 1)
                        ' Each register is read as a signed 16-bit value, so 65534 becomes -2.
                        If _ReadData(i) > 32767 Then _ReadData(i) -= 65536
                        i += 1
                    Next nMbTcpReadDataIndexValue

                Case ModbusFunction.ForceSingleCoil, ModbusFunction.PresetSingleRegister
                    If Not HasReceivedByte(ByteLocation.WriteDataByteLow) Then
                        _TransactionSuccess = TransactionSuccessError.NoResponseTimeoutError
                        Return
                    End If
                    ' A single write reply echoes the written value in bytes 10-11, which is
                    ' returned signed like the register reads.
                    _WriteResponse = _ReceivedPacket(ByteLocation.WriteDataByteHigh) * 256 + _ReceivedPacket(ByteLocation.WriteDataByteLow)
                    If _WriteResponse > 32767 Then _WriteResponse -= 65536

                Case ModbusFunction.ForceMultipleCoils, ModbusFunction.PresetMultipleRegisters
                    If Not HasReceivedByte(ByteLocation.WriteDataByteLow) Then
                        _TransactionSuccess = TransactionSuccessError.NoResponseTimeoutError
                        Return
                    End If
                    ' For multiple writes, bytes 10-11 hold the quantity written. It is kept
                    ' unsigned.
                    _WriteResponse = _ReceivedPacket(ByteLocation.WriteDataByteHigh) * 256 + _ReceivedPacket(ByteLocation.WriteDataByteLow)

                Case ModbusFunction.Diagnostics
                    If Not HasReceivedByte(ByteLocation.WriteDataByteLow) Then
                        _TransactionSuccess = TransactionSuccessError.NoResponseTimeoutError
                        Return
                    End If
                    ' The diagnostic data word from bytes 10-11 is kept unsigned.
                    _DiagnosticResponse = _ReceivedPacket(ByteLocation.WriteDataByteHigh) * 256 + _ReceivedPacket(ByteLocation.WriteDataByteLow)
            End Select
        Else
            If Not HasReceivedByte(ByteLocation.ExceptionByte) Then
                _TransactionSuccess = TransactionSuccessError.NoResponseTimeoutError
                Return
            End If
            ' The exception code in byte 8 is kept for the caller, and the transaction is marked
            ' as an exception.
            _ExceptionResponse = _ReceivedPacket(ByteLocation.ExceptionByte)
            _TransactionSuccess = TransactionSuccessError.ExceptionError
        End If

    End Sub

    ''' <summary>
    ''' Every read of _ReceivedPacket in the decoder goes through this bounds check, so a short or
    ''' empty reply is reported as a timeout instead of throwing.
    ''' </summary>
    Private Function HasReceivedByte(ByVal index As Integer) As Boolean
        Return _ReceivedPacket IsNot Nothing AndAlso index >= 0 AndAlso index < _ReceivedPacket.Length
    End Function

    ''' <summary>
    ''' Exposes the protected Active and Client members of TcpClient to callers.
    ''' </summary>
    Public Class MyTcpClient
        Inherits TcpClient
        Public Function ConnectionActive() As Boolean
            Return Me.Active
        End Function
        Public Function GetSocket() As Socket
            Return Me.Client
        End Function
    End Class
#End Region
End Class
