''' <summary>
''' Sub-function 0 echoes its data, so WriteData(0) must come back as DiagnosticResponse.
''' </summary>
Public Class DiagnosticsTests
    <Theory, InlineData("RTU"), InlineData("ASCII"), InlineData("TCP")>
    Public Sub ReturnQueryDataEchoesData(ByVal Protocol As String)
        Dim Comms = Connect(Protocol)
        Comms.SubFunction = 0
        Comms.WriteData = New Integer() {&H1234}
        Assert.Equal(0, CInt(Comms.ModbusTransaction(8)))
        Assert.Equal(&H1234, Comms.DiagnosticResponse)
    End Sub
End Class
