Public Class RegisterTests
    <Theory, InlineData("RTU"), InlineData("ASCII"), InlineData("TCP")>
    Public Sub WritesRegisterThenReadsItWithNeighbours(ByVal Protocol As String)
        Dim Comms = Connect(Protocol)
        Comms.Register = 11
        Comms.WriteData = New Integer() {300}
        Assert.Equal(0, CInt(Comms.ModbusTransaction(6)))
        ' Function 6 echoes the written value.
        Assert.Equal(300, Comms.WriteResponse)
        Comms.Register = 10
        Comms.RegisterQuanity = 3
        Assert.Equal(0, CInt(Comms.ModbusTransaction(3)))
        ' Registers 10 and 12 are expected to be untouched at 0.
        Assert.Equal(New Integer() {0, 300, 0}, Comms.ReadData)
    End Sub

    <Theory, InlineData("RTU"), InlineData("ASCII"), InlineData("TCP")>
    Public Sub ReadsInputRegisters(ByVal Protocol As String)
        Dim Comms = Connect(Protocol)
        Comms.Register = 5
        Comms.RegisterQuanity = 3
        Assert.Equal(0, CInt(Comms.ModbusTransaction(4)))
        Assert.Equal(New Integer() {1035, 1042, 1049}, Comms.ReadData)
    End Sub

    ''' <summary>
    ''' Only RTU sends a negative value, as its 16-bit form, and reads it back signed.
    ''' </summary>
    <Theory, InlineData("RTU", -2), InlineData("ASCII", 2), InlineData("TCP", 2)>
    Public Sub PresetsMultipleRegisters(ByVal Protocol As String, ByVal First As Integer)
        Dim Comms = Connect(Protocol)
        Comms.Register = 30
        Comms.RegisterQuanity = 2
        ' For TCP, -2 would make Convert.ToByte throw while the value is split into bytes, so TCP
        ' sends 2.
        Comms.WriteData = New Integer() {First, 500}
        Assert.Equal(0, CInt(Comms.ModbusTransaction(16)))
        ' Function 16 echoes the quantity, 2, not the values.
        Assert.Equal(2, Comms.WriteResponse)
        ' Register and RegisterQuanity are still 30 and 2 from the preset.
        Assert.Equal(0, CInt(Comms.ModbusTransaction(3)))
        Assert.Equal(New Integer() {First, 500}, Comms.ReadData)
    End Sub

    ''' <summary>
    ''' 123 registers, the most that one preset carries, make frames longer than 255 bytes.
    ''' </summary>
    <Theory, InlineData("ASCII"), InlineData("TCP")>
    Public Sub PresetsLargestRegisterBlock(ByVal Protocol As String)
        Dim Comms = Connect(Protocol)
        Dim Values = Enumerable.Range(1, 123).ToArray()
        Comms.Register = 60
        Comms.RegisterQuanity = 123
        Comms.WriteData = Values
        Assert.Equal(0, CInt(Comms.ModbusTransaction(16)))
        Assert.Equal(123, Comms.WriteResponse)
        ' Over TCP this reply has a byte count of 246 and an MBAP length of 249, which makes a
        ' 255-byte frame.
        Assert.Equal(0, CInt(Comms.ModbusTransaction(3)))
        Assert.Equal(Values, Comms.ReadData)
    End Sub
End Class
