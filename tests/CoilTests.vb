''' <summary>
''' Coil and input reads give one ReadData element per reply byte, eight bits packed in each.
''' </summary>
Public Class CoilTests
    ''' <summary>
    ''' Function 2 reads discrete inputs and function 1 reads coils, both returned as packed bytes.
    ''' </summary>
    <Theory, InlineData("RTU"), InlineData("ASCII"), InlineData("TCP")>
    Public Sub ReadsPackedCoilsAndDiscreteInputs(ByVal Protocol As String)
        Dim Comms = Connect(Protocol)
        Comms.Register = 0
        Comms.RegisterQuanity = 16
        Assert.Equal(0, CInt(Comms.ModbusTransaction(2)))
        ' Bit 0 holds the lowest address, so &HAA, &HAA means inputs 1, 3, 5 and so on up to 15
        ' are on.
        Assert.Equal(New Integer() {&HAA, &HAA}, Comms.ReadData)
        Comms.Register = 90
        Comms.RegisterQuanity = 8
        ' Eight coils fill exactly one byte, so ReadData has one element.
        Assert.Equal(0, CInt(Comms.ModbusTransaction(1)))
        Assert.Equal(New Integer() {0}, Comms.ReadData)
    End Sub

    <Theory, InlineData("RTU"), InlineData("ASCII"), InlineData("TCP")>
    Public Sub ForcesSingleCoilThenReadsIt(ByVal Protocol As String)
        Dim Comms = Connect(Protocol)
        Comms.Register = 20
        ' &HFF00 is the Modbus value that turns a coil on.
        Comms.WriteData = New Integer() {&HFF00}
        Assert.Equal(0, CInt(Comms.ModbusTransaction(5)))
        Comms.Register = 16
        Comms.RegisterQuanity = 8
        Assert.Equal(0, CInt(Comms.ModbusTransaction(1)))
        ' Coil 20 is bit 4 of the byte for coils 16 to 23, so the read gives 16.
        Assert.Equal(New Integer() {16}, Comms.ReadData)
    End Sub

    ''' <summary>
    ''' WriteData holds the coils packed, one entry per byte, as coil reads return them.
    ''' </summary>
    <Theory, InlineData("RTU"), InlineData("ASCII"), InlineData("TCP")>
    Public Sub ForcesMultipleCoilsThenReadsThem(ByVal Protocol As String)
        Dim Comms = Connect(Protocol)
        Comms.Register = 40
        Comms.RegisterQuanity = 10
        ' &HB sets coils 40, 41 and 43, and &H2 sets coil 49.
        Comms.WriteData = New Integer() {&HB, &H2}
        Assert.Equal(0, CInt(Comms.ModbusTransaction(15)))
        ' The reply echoes the coil quantity, not the data.
        Assert.Equal(10, Comms.WriteResponse)
        Comms.RegisterQuanity = 16
        Assert.Equal(0, CInt(Comms.ModbusTransaction(1)))
        ' Coils 50 to 55 are expected off, so the second byte is still 2.
        Assert.Equal(New Integer() {&HB, &H2}, Comms.ReadData)
    End Sub
End Class
