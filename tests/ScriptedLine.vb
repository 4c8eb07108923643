''' <summary>
''' A serial line of the test's own: a socat pseudo-terminal pair linked as COM3, whose far end the
''' test answers from, for replies that the stand-in device never gives, late ones and noise.
''' </summary>
Friend Class ScriptedLine
    Implements IDisposable

    Private ReadOnly Relay As Process
    Private ReadOnly FarEnd As New IO.Ports.SerialPort("FAR3")

    Public Sub New()
        Dim Start As New ProcessStartInfo("socat", "pty,raw,echo=0,link=COM3 pty,raw,echo=0,link=FAR3")
        Start.UseShellExecute = False
        Relay = Process.Start(Start)
        Do Until IO.File.Exists("COM3") And IO.File.Exists("FAR3")
            Threading.Thread.Sleep(50)
        Loop
        FarEnd.Open()
    End Sub

    ''' <summary>
    ''' In the background, reads a request of Length bytes, waits Delay milliseconds and sends
    ''' what Reply makes of the request.
    ''' </summary>
    Public Sub Answer(ByVal Length As Integer, ByVal Delay As Integer, ByVal Reply As Func(Of Byte(), Byte()))
        Task.Run(Sub()
                     Dim Request(Length - 1) As Byte
                     Dim Count As Integer
                     Do While Count < Length
                         Count += FarEnd.Read(Request, Count, Length - Count)
                     Loop
                     Threading.Thread.Sleep(Delay)
                     Dim Bytes = Reply(Request)
                     FarEnd.Write(Bytes, 0, Bytes.Length)
                 End Sub)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        FarEnd.Close()
        Relay.Kill()
        Relay.WaitForExit()
        IO.File.Delete("COM3")
        IO.File.Delete("FAR3")
    End Sub
End Class
