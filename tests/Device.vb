<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The protocol objects set up as the form sets them, for the stand-in device that
''' stubs/with-device starts: RTU on port 1, ASCII on port 2, TCP on 127.0.0.1, all at unit 1.
''' </summary>
Friend Module Device
    Friend Function Connect(ByVal Protocol As String) As ClasssLibraryModbus.Modbus
        Dim Comms As Object
        Select Case Protocol
            Case "RTU"
                Comms = New ClasssLibraryModbus.ModbusRTU
                Comms.Port = 1
            Case "ASCII"
                Comms = New ClasssLibraryModbus.ModbusASCII
                Comms.Port = 2
            Case Else
                Comms = New ClasssLibraryModbus.ModbusTCP
                Comms.IpAddress = "127.0.0.1"
        End Select
        If Protocol <> "TCP" Then
            Comms.Baud = 19200
            Comms.Databits = 8
            Comms.Parity = 0
        End If
        Comms.Address = 1
        Return Comms
    End Function
End Module
