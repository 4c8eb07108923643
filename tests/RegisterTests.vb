<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Write a holding register with function 6, then read it and its neighbours with function 3,
''' against the stand-in device, as the form does on each protocol.
''' </summary>
Public Class RegisterTests
    Friend Shared Function Rtu() As ClasssLibraryModbus.ModbusRTU
        Dim Comms As New ClasssLibraryModbus.ModbusRTU
        Comms.Port = 1
        Comms.Baud = 19200
        Comms.Databits = 8
        Comms.Parity = 0
        Comms.Address = 1
        Return Comms
    End Function

    Friend Shared Function Ascii() As ClasssLibraryModbus.ModbusASCII
        Dim Comms As New ClasssLibraryModbus.ModbusASCII
        Comms.Port = 2
        Comms.Baud = 19200
        Comms.Databits = 8
        Comms.Parity = 0
        Comms.Address = 1
        Return Comms
    End Function

    Friend Shared Function Tcp() As ClasssLibraryModbus.ModbusTCP
        Dim Comms As New ClasssLibraryModbus.ModbusTCP
        Comms.IpAddress = "127.0.0.1"
        Comms.Address = 1
        Return Comms
    End Function

    Private Shared Sub WriteThenRead(ByVal Comms As ClasssLibraryModbus.Modbus)
        Comms.Register = 11
        Comms.WriteData = New Integer() {300}
        Assert.Equal(0, CInt(Comms.ModbusTransaction(6)))
        Assert.Equal(300, Comms.WriteResponse)
        Comms.Register = 10
        Comms.RegisterQuanity = 3
        Assert.Equal(0, CInt(Comms.ModbusTransaction(3)))
        Assert.Equal(New Integer() {0, 300, 0}, Comms.ReadData)
    End Sub

    <Fact>
    Public Sub RtuWritesAndReadsRegisters()
        WriteThenRead(Rtu())
    End Sub

    <Fact>
    Public Sub AsciiWritesAndReadsRegisters()
        WriteThenRead(Ascii())
    End Sub

    <Fact>
    Public Sub TcpWritesAndReadsRegisters()
        WriteThenRead(Tcp())
    End Sub
End Class
