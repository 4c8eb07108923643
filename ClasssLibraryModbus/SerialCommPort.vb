''' <summary>
''' The serial port that ModbusRTU and ModbusASCII send and receive on, over
''' System.IO.Ports.SerialPort. Open does not throw: when the port can't be opened, IsOpen stays
''' False and SerialCommPortError holds the reason.
''' </summary>
Public Class SerialCommPort
    ''' <summary>
    ''' Numbered as System.IO.Ports.Parity numbers them, so a number from the form maps directly.
    ''' </summary>
    Public Enum DataParity As Integer
        Parity_None = 0
        Parity_Odd = 1
        Parity_Even = 2
        Parity_Mark = 3
    End Enum
    ''' <summary>
    ''' The values are the bit counts, which ModbusRTU adds into its character time.
    ''' </summary>
    Public Enum DataStopBit As Integer
        StopBit_1 = 1
        StopBit_2 = 2
    End Enum

    Private _SerialPort As New IO.Ports.SerialPort
    Private _InputStream(0) As Byte
    Private _SerialCommPortError As String = ""

    Public WriteOnly Property Port() As Integer
        'Port N is the port named COMN
        Set(ByVal Value As Integer)
            _SerialPort.PortName = "COM" & Value
        End Set
    End Property
    Public WriteOnly Property BaudRate() As Integer
        Set(ByVal Value As Integer)
            _SerialPort.BaudRate = Value
        End Set
    End Property
    Public WriteOnly Property DataBit() As Integer
        Set(ByVal Value As Integer)
            _SerialPort.DataBits = Value
        End Set
    End Property
    Public WriteOnly Property Parity() As DataParity
        Set(ByVal Value As DataParity)
            _SerialPort.Parity = CType(Value, IO.Ports.Parity)
        End Set
    End Property
    Public WriteOnly Property StopBit() As DataStopBit
        Set(ByVal Value As DataStopBit)
            _SerialPort.StopBits = CType(Value, IO.Ports.StopBits)
        End Set
    End Property
    Public ReadOnly Property IsOpen() As Boolean
        Get
            Return _SerialPort.IsOpen
        End Get
    End Property
    Public ReadOnly Property InputStream() As Byte()
        'Bytes taken by the last Read
        Get
            Return _InputStream
        End Get
    End Property
    Public ReadOnly Property SerialCommPortError() As String
        Get
            Return _SerialCommPortError
        End Get
    End Property

    Public Sub Open()
        Try
            _SerialPort.Open()
        Catch ex As Exception
            _SerialCommPortError = ex.Message
        End Try
    End Sub
    Public Sub Close()
        _SerialPort.Close()
    End Sub
    Public Sub Write(ByVal Buffer() As Byte)
        _SerialPort.Write(Buffer, 0, Buffer.Length)
    End Sub
    ''' <summary>
    ''' Returns 0 at once when fewer than Count bytes are waiting, else reads them into InputStream
    ''' and returns how many were read.
    ''' </summary>
    Public Function Read(ByVal Count As Integer) As Integer
        If _SerialPort.BytesToRead < Count Then Return 0
        ReDim _InputStream(Count - 1)
        Return _SerialPort.Read(_InputStream, 0, Count)
    End Function
End Class
