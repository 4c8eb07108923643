Public Class SerialPortTests
    <Fact>
    Public Sub ReadOnMissingPortReturnsSerialPortError()
        Dim Comms As New ClasssLibraryModbus.ModbusASCII
        Comms.Port = 9
        Comms.Address = 1
        Comms.Register = 0
        Comms.RegisterQuanity = 1
        Dim Success As Integer = Comms.ModbusTransaction(3)
        Assert.Equal(7, Success)
        Assert.NotEmpty(Comms.ErrorMessageText)
    End Sub
End Class
