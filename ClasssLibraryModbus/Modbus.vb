Imports System.Windows.Forms

Public MustInherit Class Modbus
    'Protected variables:
    Protected _Address As Integer
    Protected _CommandType As Byte                          'Modbus function code 
    Protected _Register As Integer                          'Modbus register
    Protected _RegisterQuanity As Integer                   'Quantity of regsiters to read. 
    Protected _WriteData() As Integer                       'Data to be written to the modbus registers
    Protected _SubFunction As Integer
    Protected _ReadData() As Integer                        'Data that is read from the modbus registers
    Protected _TransmittedPacket() As Byte                  'Data to be send
    Protected _ReceivedPacket() As Byte                     'Contains data and crc bytes received from serial port
    Protected _TransactionSuccess As Integer                'Indicates success or failure of the transaction
    ''' <summary>
    ''' 0 means no exception code has been received.
    ''' </summary>
    Protected _ExceptionResponse As Byte = &H0                   'Contains exception response code
    Protected _WriteResponse As Integer
    Protected _DiagnosticResponse As Integer
    Protected _ErrorMessageText As String = ""

    ''' <summary>
    ''' VB.NET Long is 64 bits, which matches the counter values these Kernel32 calls fill in.
    ''' </summary>
    Public Declare Function QueryPerformanceCounter Lib "Kernel32" (ByRef X As Long) As Short
    Public Declare Function QueryPerformanceFrequency Lib "Kernel32" (ByRef X As Long) As Short

    Protected MustOverride Sub BuildModbusMessage()         'Builds the message to be transmitted
    Protected MustOverride Sub TransceiveModbusMessage()    'Transmit and receive modbus message
    Protected MustOverride Sub DecodeModbusMessage()        'Decode the received message

    ''' <summary>
    ''' Values after LrcError count on from 2, so ExceptionError is 3 and SerialPortError is 7.
    ''' CrcError and LrcError share the value 2, so a status of 2 alone cannot tell them apart.
    ''' </summary>
    Public Enum TransactionSuccessError As Integer
        NoError = 0
        NoResponseTimeoutError
        CrcError
        LrcError = 2
        ExceptionError
        IncorrectAddressError
        IncompletePacketError
        TcpConnectionError
        SerialPortError
    End Enum

    Enum ModbusFunction As Byte
        ReadCoilStatus = 1
        ReadInputStatus = 2
        ReadHoldingRegisters = 3
        ReadInputRegisters = 4
        ForceSingleCoil = 5
        PreSetSingleRegister = 6
        ReadExceptionStatus = 7
        Diagnostics = 8
        ForceMultipleCoils = 15
        PresetMultipleRegisters = 16
    End Enum

    Enum ExceptionResponses As Byte
        IllegalFunction = 1
        IllegalDataAddress = 2
        IllegalDataValue = 3
    End Enum


    ''' <summary>
    ''' Returns seconds and also writes them to Time, e.g. 30,000,000 ticks at 10,000,000 ticks per
    ''' second gives 3.0.
    ''' </summary>
    Protected Function GetCurrentTime(ByRef Time As Double) As Double
        Dim Frequency As Long           ' Number of ticks per second
        Dim TickCount As Long           ' Current counter value

        QueryPerformanceFrequency(Frequency)
        QueryPerformanceCounter(TickCount)
        Time = TickCount / Frequency
        Return Time
    End Function

    ''' <summary>
    ''' Data bytes in a multiple write: two per register, or the coils packed eight to a byte, one
    ''' WriteData entry per byte as coil reads return them.
    ''' </summary>
    Protected Function WriteByteCount() As Integer
        If _CommandType = ModbusFunction.ForceMultipleCoils Then Return (_RegisterQuanity + 7) \ 8
        Return 2 * _RegisterQuanity
    End Function

    Public Property Address() As Integer
        Get
            Return _Address
        End Get
        Set(ByVal value As Integer)
            ' 1 to 247 are device addresses and 0 is the Modbus broadcast address. An invalid
            ' value only shows a message box and keeps the previous address; no exception is
            ' raised.
            Select Case value
                Case 0 To 247, &HFF
                    _Address = value
                Case Else
                    MessageBox.Show("Invalid modbus address value!", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Select
        End Set
    End Property

    Public Property Register() As Integer
        'Represents the modbus register number. See representations of register numbers in the help file
        Get
            Return _Register
        End Get
        Set(ByVal value As Integer)
            ' The range matches the 16-bit register field. An invalid value keeps the previous
            ' register.
            Select Case value
                Case 0 To 65535
                    _Register = value
                Case Else
                    MessageBox.Show("Invalid modbus register value!", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Select
        End Set
    End Property

    Public Property RegisterQuanity() As Integer
        'Represents the number of modbus registers on which the modbus operation will be performed.
        Get
            Return _RegisterQuanity
        End Get
        Set(ByVal value As Integer)
            ' 125 is the Modbus limit for one register read. An invalid count keeps the previous
            ' value.
            Select Case value
                Case 1 To 125
                    _RegisterQuanity = value
                Case Else
                    MessageBox.Show("Invalid quanity of modbus registers!", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Select
        End Set
    End Property

    Public Property WriteData() As Integer()
        'Data to be written to the modbus registers
        Get
            Return _WriteData
        End Get
        Set(ByVal value As Integer())
            ' The array reference is stored, not copied, so later changes the caller makes to it
            ' are sent.
            _WriteData = value
        End Set
    End Property

    Public ReadOnly Property ReadData() As Integer()
        'Values read from the modbus registers after a successful operation
        Get
            Return _ReadData
        End Get
    End Property

    Public Property SubFunction() As Integer
        'Subfunction as defined by modbus.org
        Get
            Return _SubFunction
        End Get
        Set(ByVal value As Integer)
            _SubFunction = value
        End Set
    End Property

    Public Property TransmittedPacket() As Byte()
        'Content of the packet sent to the slave device
        Get
            Return _TransmittedPacket
        End Get
        Set(ByVal value() As Byte)
            _TransmittedPacket = value
        End Set
    End Property

    Public Property ReceivedPacket() As Byte()
        'Content of the packet received from the slave device
        Get
            Return _ReceivedPacket
        End Get
        Set(ByVal value() As Byte)
            _ReceivedPacket = value
        End Set
    End Property

    Public ReadOnly Property ExceptionResponse() As Byte
        Get
            Return _ExceptionResponse
        End Get
    End Property

    Public ReadOnly Property WriteResponse() As Integer
        Get
            Return _WriteResponse
        End Get
    End Property

    Public ReadOnly Property DiagnosticResponse() As Integer
        Get
            Return _DiagnosticResponse
        End Get
    End Property

    ''' <summary>
    ''' Every read of this default property runs a complete transaction again, so read it once and
    ''' keep the returned status.
    ''' </summary>
    Default Public ReadOnly Property ModbusTransaction(ByVal CommandType As Byte) As Object
        'Returns the status of the modbus transaction. Zero is returned as confirmation of 
        'successful transaction
        Get
            _ModbusTransaction(CommandType)
            Return _TransactionSuccess
        End Get
    End Property

    Public ReadOnly Property ErrorMessageText() As String
        'This property returns a text message that describes recent errors in an easily readable format
        Get
            Return _ErrorMessageText
        End Get
    End Property

    ''' <summary>
    ''' Order matters: the status is reset to 0 before each run, so a failure from Build or
    ''' Transceive stops the decode and is not masked by an earlier result.
    ''' </summary>
    Private Sub _ModbusTransaction(ByVal Command As Byte)
        'Address and register validations were carried out by the property definitions above.
        _CommandType = Command
        _TransactionSuccess = TransactionSuccessError.NoError
        BuildModbusMessage()
        TransceiveModbusMessage()
        If _TransactionSuccess <> TransactionSuccessError.NoError Then Exit Sub
        DecodeModbusMessage()
    End Sub
End Class
