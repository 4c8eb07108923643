''' <summary>
''' Form1 shown as the program starts it, driven through its controls against the stand-in device.
''' </summary>
Public Class FormTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance per test, so each test gets a fresh Form1, which Dispose closes.
    ''' </summary>
    Private ReadOnly Form As New WindowsApplication1.Form1

    Public Sub New()
        Form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Close()
    End Sub

    Private Function Item(ByVal Name As String) As Control
        ' Find searches nested containers, and a name that no control has makes the index throw.
        Return Form.Controls.Find(Name, True)(0)
    End Function

    Private Sub Click(ByVal Name As String)
        CType(Item(Name), Button).PerformClick()
    End Sub

    ''' <summary>
    ''' Presets the device with function 16 through a separate library object, so the form then
    ''' reads known values.
    ''' </summary>
    Private Sub Preset(ByVal Protocol As String, ByVal Register As Integer, ByVal Values() As Integer)
        Dim Comms = Connect(Protocol)
        Comms.Register = Register
        Comms.RegisterQuanity = Values.Length
        Comms.WriteData = Values
        Assert.Equal(0, CInt(Comms.ModbusTransaction(16)))
    End Sub

    <Fact>
    Public Sub ReadsOverRtuAsStarted()
        Preset("RTU", 60, New Integer() {7, 800})
        Item("tbRegister").Text = "60"
        Item("tbRegisterQuanity").Text = "2"
        Click("ButtonRead")
        ' No protocol control is touched, so this runs with the form's startup settings, and each
        ' shown value is followed by a space.
        Assert.Equal("7 800 ", Item("tbReceivedData").Text)
        Item("tbWriteValue").Text = "9"
        Click("ButtonWrite")
        Assert.Equal("Write Successful", Item("tbReceivedData").Text)
    End Sub

    <Fact>
    Public Sub WritesAndReadsOverAsciiAfterSaveSettings()
        CType(Item("RadioButtonASCII"), RadioButton).Checked = True
        Item("tbPort").Text = "2"
        Click("ButtonSaveSCPSettings")
        Item("tbRegister").Text = "70"
        Item("tbWriteValue").Text = "1234"
        Click("ButtonWrite")
        Assert.Equal("Write Successful", Item("tbReceivedData").Text)
        Assert.NotEmpty(Item("tbTranspack").Text)
        ' A single-register write reply echoes the request, so both packet boxes match.
        Assert.Equal(Item("tbTranspack").Text, Item("tbRecvPack").Text)
        Click("ButtonRead")
        ' The quantity is left as the form starts it, and a single value comes back.
        Assert.Equal("1234 ", Item("tbReceivedData").Text)
    End Sub

    <Fact>
    Public Sub ReadsSeveralRegistersOverTcp()
        Preset("TCP", 80, New Integer() {1, 2, 3})
        CType(Item("RadioButtonTCP"), RadioButton).Checked = True
        Item("tbIpAddress").Text = "127.0.0.1"
        Item("tbRegister").Text = "80"
        Item("tbRegisterQuanity").Text = "3"
        Click("ButtonRead")
        Assert.Equal("1 2 3 ", Item("tbReceivedData").Text)
        Item("tbWriteValue").Text = "9"
        Click("ButtonWrite")
        Assert.Equal("Write Successful", Item("tbReceivedData").Text)
    End Sub

    <Fact>
    Public Sub ReadBeyondDeviceShowsExceptionCode()
        Item("tbRegister").Text = "200"
        Click("ButtonRead")
        ' Register 200 is beyond the device, which replies with exception code 2, illegal data
        ' address.
        Assert.Equal("2", Item("tbException").Text)
    End Sub
End Class
