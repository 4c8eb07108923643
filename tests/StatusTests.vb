''' <summary>
''' Checks the status each failure or special case returns: an exception reply, a broadcast, a late
''' reply, noise, an unreachable host and a missing port. Two cases switch to port 3, where
''' ScriptedLine answers with chosen bytes after a chosen delay. The rest keep Connect's settings
''' except the one changed to cause the case.
''' </summary>
Public Class StatusTests
    <Theory, InlineData("RTU"), InlineData("ASCII"), InlineData("TCP")>
    Public Sub ReadBeyondDeviceGivesExceptionReply(ByVal Protocol As String)
        Dim Comms = Connect(Protocol)
        Comms.Register = 200
        Comms.RegisterQuanity = 1
        Assert.Equal(3, CInt(Comms.ModbusTransaction(3)))
        ' Exception code 2 is illegal data address.
        Assert.Equal(2, CInt(Comms.ExceptionResponse))
    End Sub

    ''' <summary>
    ''' A broadcast waits less than the response timeout, as no reply comes.
    ''' </summary>
    <Theory, InlineData("RTU"), InlineData("ASCII")>
    Public Sub BroadcastGetsNoReplyButIsWritten(ByVal Protocol As String)
        Dim Comms As Object = Connect(Protocol)
        Comms.Address = 0
        Comms.Register = 40
        Comms.WriteData = New Integer() {4321}
        Dim Watch = Diagnostics.Stopwatch.StartNew()
        ' Address 0 is a broadcast, so no reply comes and status 1 is expected.
        Assert.Equal(1, CInt(Comms.ModbusTransaction(6)))
        Assert.True(Watch.Elapsed.TotalSeconds < Comms.ResponseTimeout)
        Comms.Address = 1
        Comms.RegisterQuanity = 1
        ' Register 40 is read back at unit 1 to show that the broadcast write landed.
        Assert.Equal(0, CInt(Comms.ModbusTransaction(3)))
        Assert.Equal(New Integer() {4321}, Comms.ReadData)
    End Sub

    ''' <summary>
    ''' The reply comes after the one second that the ASCII reader waits between characters.
    ''' </summary>
    <Fact>
    Public Sub AsciiWaitsItsResponseTimeoutForALateReply()
        Using Line As New ScriptedLine
            Dim Comms As Object = Connect("ASCII")
            Comms.Port = 3
            Comms.ResponseTimeout = 3
            Comms.Register = 40
            Comms.WriteData = New Integer() {17}
            ' An ASCII function 6 request is 17 characters, and echoing it back after 1500 ms is a
            ' valid reply.
            Line.Answer(17, 1500, Function(Request) Request)
            Assert.Equal(0, CInt(Comms.ModbusTransaction(6)))
            Assert.Equal(17, Comms.WriteResponse)
        End Using
    End Sub

    <Fact>
    Public Sub RtuNoiseInsteadOfReplyGivesCrcError()
        Using Line As New ScriptedLine
            Dim Comms As Object = Connect("RTU")
            Comms.Port = 3
            Comms.Register = 0
            Comms.RegisterQuanity = 1
            ' An RTU read request is 8 bytes, and one byte of noise comes back instead of a reply.
            Line.Answer(8, 0, Function(Request) New Byte() {&H55})
            Assert.Equal(2, CInt(Comms.ModbusTransaction(3)))
        End Using
    End Sub

    <Fact>
    Public Sub TcpWithNothingListeningGivesConnectionError()
        Dim Comms As Object = Connect("TCP")
        Comms.IpAddress = "127.0.0.2"
        Comms.Register = 0
        Comms.RegisterQuanity = 1
        ' Nothing listens there, so Connect fails, and its catch sets status 6 and stores the
        ' exception text.
        Assert.Equal(6, CInt(Comms.ModbusTransaction(3)))
        Assert.NotEmpty(Comms.ErrorMessageText)
    End Sub

    <Fact>
    Public Sub MissingSerialPortGivesSerialPortError()
        Dim Comms As Object = Connect("ASCII")
        Comms.Port = 9
        Comms.Register = 0
        Comms.RegisterQuanity = 1
        ' With no COM9 present, opening fails, so the test expects status 7 and an error text.
        Assert.Equal(7, CInt(Comms.ModbusTransaction(3)))
        Assert.NotEmpty(Comms.ErrorMessageText)
    End Sub
End Class
