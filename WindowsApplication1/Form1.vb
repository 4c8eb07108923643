''' <summary>
''' Runs single Modbus transactions from a Windows Forms window through one of three protocol
''' objects: ASCII, RTU or TCP. The checked radio button picks the object. Each click handler copies
''' the address, the register and a value or count from text boxes into that object and calls
''' ModbusTransaction with a function. It then branches on the returned status: normal result,
''' exception text, or a message box for any other code. Both packets are then shown as decimal
''' bytes. Serial settings reach the ASCII or RTU object through the settings handler, which also
''' runs once at load, and the objects keep them between clicks.
''' </summary>
Public Class Form1
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

#Region " My Code"
    ''' <summary>
    ''' The three protocol objects are created with the form and live as long as it does. Port, baud
    ''' and framing values written by ButtonSaveSCPSettings_Click stay on Comms1 or Comms2 until
    ''' that handler runs again for the same protocol.
    ''' </summary>
    Private Comms1 As New ClasssLibraryModbus.ModbusASCII
    Private Comms2 As New ClasssLibraryModbus.ModbusRTU
    Private Comms3 As New ClasssLibraryModbus.ModbusTCP
    Private ModbusFunction As ClasssLibraryModbus.Modbus.ModbusFunction

    ''' <summary>
    ''' Reuses the settings handler so the protocol checked at start-up gets the text boxes' initial
    ''' serial values. Only that one object is configured here. Switching to the other serial
    ''' protocol later needs the settings button pressed before its first transaction.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ButtonSaveSCPSettings_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Writes one value to one holding register with PreSetSingleRegister. The reply to a Modbus
    ''' single-register write echoes the request. An exact byte match between the transmitted and
    ''' received packets is therefore reported as success. Any difference leaves tbReceivedData
    ''' empty and shows no message.
    ''' </summary>
    Private Sub ButtonWrite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonWrite.Click
        Dim i As Integer
        Dim iFirst As Integer
        Dim iLast As Integer
        ' All four output boxes are cleared first. A failed or exception transaction therefore
        ' never leaves results from the previous click on screen.
        tbReceivedData.Text = ""
        tbTranspack.Text = ""
        tbRecvPack.Text = ""
        tbException.Text = ""
        Dim Success As Integer
        Dim RecvPacket As Byte()
        Dim TranPacket As Byte()
        ' Select Case True runs the first Case whose expression is True. The checks go in ASCII,
        ' RTU, TCP order, so one checked radio button selects exactly one block.
        Select Case True
            Case RadioButtonASCII.Checked
                With Comms1
                    ' Convert.ToInt32 throws FormatException on non-numeric text. That happens
                    ' here, before ButtonRead is disabled and before any packet is sent.
                    .Address = Convert.ToInt32(tbAddress.Text)
                    .Register = Convert.ToInt32(tbRegister.Text)
                    ' ReDim makes WriteData a one-element array (index 0), since a single-register
                    ' write carries exactly one value. Any values left in WriteData from earlier
                    ' are dropped.
                    ReDim Comms1.WriteData(0)
                    Comms1.WriteData(0) = Convert.ToInt32(tbWriteValue.Text)
                End With
                ' ButtonRead is disabled while the transaction runs. It is re-enabled at the end
                ' of the handler and in the Case Else exit.
                ButtonRead.Enabled = False
                ' ModbusTransaction returns an integer status. The status is compared against the
                ' library's TransactionSuccessError values to choose the branch below.
                Success = Comms1.ModbusTransaction(ClasssLibraryModbus.Modbus.ModbusFunction.PreSetSingleRegister)
                Select Case Success
                    Case ClasssLibraryModbus.Modbus.TransactionSuccessError.NoError
                        ' Array assignment in VB copies the reference. TranPacket therefore ends
                        ' up referring to the library's TransmittedPacket array, and the array
                        ' allocated by ReDim is replaced.
                        ReDim TranPacket(Comms1.TransmittedPacket.Length - 1)
                        TranPacket = Comms1.TransmittedPacket
                        ReDim RecvPacket(Comms1.ReceivedPacket.Length - 1)
                        RecvPacket = Comms1.ReceivedPacket
                        If TranPacket.SequenceEqual(RecvPacket) Then
                            tbReceivedData.Text = "Write Successful"
                        End If
                    ' On a Modbus exception reply, both packets are still captured so the
                    ' exception frame appears in the packet boxes. ExceptionResponse supplies the
                    ' text for tbException.
                    Case ClasssLibraryModbus.Modbus.TransactionSuccessError.ExceptionError
                        ReDim TranPacket(Comms1.TransmittedPacket.Length - 1)
                        TranPacket = Comms1.TransmittedPacket
                        ReDim RecvPacket(Comms1.ReceivedPacket.Length - 1)
                        RecvPacket = Comms1.ReceivedPacket
                        tbException.Text = Comms1.ExceptionResponse
                    Case Else
                        ' Any other status shows its number and leaves the handler before the
                        ' packet display code. The packet boxes stay empty, and ButtonRead is
                        ' re-enabled here because the final re-enable is skipped.
                        MessageBox.Show("Transaction Error " & Success & " occured!")
                        ButtonRead.Enabled = True
                        Exit Sub
                End Select
            Case RadioButtonRTU.Checked
                With Comms2
                    .Address = Convert.ToInt32(tbAddress.Text)
                    .Register = Convert.ToInt32(tbRegister.Text)
                    ReDim Comms2.WriteData(0)
                    Comms2.WriteData(0) = Convert.ToInt32(tbWriteValue.Text)
                End With
                ButtonRead.Enabled = False
                Success = Comms2.ModbusTransaction(ClasssLibraryModbus.Modbus.ModbusFunction.PreSetSingleRegister)
                Select Case Success
                    Case ClasssLibraryModbus.Modbus.TransactionSuccessError.NoError
                        ReDim TranPacket(Comms2.TransmittedPacket.Length - 1)
                        TranPacket = Comms2.TransmittedPacket
                        ReDim RecvPacket(Comms2.ReceivedPacket.Length - 1)
                        RecvPacket = Comms2.ReceivedPacket
                        If TranPacket.SequenceEqual(RecvPacket) Then
                            tbReceivedData.Text = "Write Successful"
                        End If
                    Case ClasssLibraryModbus.Modbus.TransactionSuccessError.ExceptionError
                        ReDim TranPacket(Comms2.TransmittedPacket.Length - 1)
                        TranPacket = Comms2.TransmittedPacket
                        ReDim RecvPacket(Comms2.ReceivedPacket.Length - 1)
                        RecvPacket = Comms2.ReceivedPacket
                        tbException.Text = Comms2.ExceptionResponse
                    Case Else
                        MessageBox.Show("Transaction Error " & Success & " occured!")
                        ButtonRead.Enabled = True
                        Exit Sub
                End Select
            Case RadioButtonTCP.Checked
                With Comms3
                    ' For TCP, the IP address is read from tbIpAddress on every transaction rather
                    ' than stored by the settings handler. Address and Register are set just as
                    ' for the serial protocols.
                    .IpAddress = tbIpAddress.Text
                    .Address = Convert.ToInt32(tbAddress.Text)
                    .Register = Convert.ToInt32(tbRegister.Text)
                    ReDim Comms3.WriteData(0)
                    Comms3.WriteData(0) = Convert.ToInt32(tbWriteValue.Text)
                End With
                ButtonRead.Enabled = False
                Success = Comms3.ModbusTransaction(ClasssLibraryModbus.Modbus.ModbusFunction.PreSetSingleRegister)
                Select Case Success
                    Case ClasssLibraryModbus.Modbus.TransactionSuccessError.NoError
                        ReDim TranPacket(Comms3.TransmittedPacket.Length - 1)
                        TranPacket = Comms3.TransmittedPacket
                        ReDim RecvPacket(Comms3.ReceivedPacket.Length - 1)
                        RecvPacket = Comms3.ReceivedPacket
                        If TranPacket.SequenceEqual(RecvPacket) Then
                            tbReceivedData.Text = "Write Successful"
                        End If
                    Case ClasssLibraryModbus.Modbus.TransactionSuccessError.ExceptionError
                        ReDim TranPacket(Comms3.TransmittedPacket.Length - 1)
                        TranPacket = Comms3.TransmittedPacket
                        ReDim RecvPacket(Comms3.ReceivedPacket.Length - 1)
                        RecvPacket = Comms3.ReceivedPacket
                        tbException.Text = Comms3.ExceptionResponse
                    Case Else
                        MessageBox.Show("Transaction Error " & Success & " occured!")
                        ButtonRead.Enabled = True
                        Exit Sub
                End Select
        End Select

        ' Each byte is written as its decimal value followed by a space. For example, bytes 1, 6
        ' and 0 give "1 6 0 ". UBound of that three-element array is 2, so the loop covers indices
        ' 0 to 2.
        iFirst = 0
        iLast = UBound(TranPacket)
        For i = iFirst To iLast
            tbTranspack.Text = tbTranspack.Text & CStr(TranPacket(i)) & " "
        Next

        iFirst = 0
        iLast = UBound(RecvPacket)
        For i = iFirst To iLast
            tbRecvPack.Text = tbRecvPack.Text & CStr(RecvPacket(i)) & " "
        Next
        ' This is reached only after the NoError or ExceptionError branch, once both packet boxes
        ' are filled.
        ButtonRead.Enabled = True
    End Sub

    ''' <summary>
    ''' Reads RegisterQuanity holding registers starting at Register with ReadHoldingRegisters. On
    ''' success, the values the library placed in ReadData are listed in tbReceivedData, separated
    ''' by spaces. The status handling and packet display otherwise match ButtonWrite_Click.
    ''' </summary>
    Private Sub ButtonRead_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonRead.Click
        Dim i As Integer
        Dim iFirst As Integer
        Dim iLast As Integer
        tbReceivedData.Text = ""
        tbTranspack.Text = ""
        tbRecvPack.Text = ""
        tbException.Text = ""
        Dim Success As Integer
        Dim RecvPacket As Byte()
        Dim TranPacket As Byte()
        Select Case True
            Case RadioButtonASCII.Checked
                With Comms1
                    .Address = Convert.ToInt32(tbAddress.Text)
                    .Register = Convert.ToInt32(tbRegister.Text)
                    ' RegisterQuanity is spelled as the library property is named. It sets how
                    ' many consecutive registers the request asks for.
                    .RegisterQuanity = Convert.ToInt32(tbRegisterQuanity.Text)
                End With
                ButtonRead.Enabled = False
                Success = Comms1.ModbusTransaction(ClasssLibraryModbus.Modbus.ModbusFunction.ReadHoldingRegisters)
                Select Case Success
                    Case ClasssLibraryModbus.Modbus.TransactionSuccessError.NoError
                        ReDim TranPacket(Comms1.TransmittedPacket.Length - 1)
                        TranPacket = Comms1.TransmittedPacket
                        ReDim RecvPacket(Comms1.ReceivedPacket.Length - 1)
                        RecvPacket = Comms1.ReceivedPacket
                        ' The number of values listed follows the length of ReadData as the
                        ' library filled it. For example, a three-element ReadData gives indices 0
                        ' to 2 and three numbers, each with a trailing space.
                        For i = 0 To UBound(Comms1.ReadData)
                            tbReceivedData.Text = tbReceivedData.Text & CStr(Comms1.ReadData(i)) & " "
                        Next
                    Case ClasssLibraryModbus.Modbus.TransactionSuccessError.ExceptionError
                        ReDim TranPacket(Comms1.TransmittedPacket.Length - 1)
                        TranPacket = Comms1.TransmittedPacket
                        ReDim RecvPacket(Comms1.ReceivedPacket.Length - 1)
                        RecvPacket = Comms1.ReceivedPacket
                        ' No register values are listed on an exception reply. Only the exception
                        ' text and the two packets are shown.
                        tbException.Text = Comms1.ExceptionResponse
                    Case Else
                        MessageBox.Show("Transaction Error " & Success & " occured!")
                        ButtonRead.Enabled = True
                        Exit Sub
                End Select
            Case RadioButtonRTU.Checked
                With Comms2
                    .Address = Convert.ToInt32(tbAddress.Text)
                    .Register = Convert.ToInt32(tbRegister.Text)
                    .RegisterQuanity = Convert.ToInt32(tbRegisterQuanity.Text)
                End With
                ButtonRead.Enabled = False
                Success = Comms2.ModbusTransaction(ClasssLibraryModbus.Modbus.ModbusFunction.ReadHoldingRegisters)
                Select Case Success
                    Case ClasssLibraryModbus.Modbus.TransactionSuccessError.NoError
                        ReDim TranPacket(Comms2.TransmittedPacket.Length - 1)
                        TranPacket = Comms2.TransmittedPacket
                        ReDim RecvPacket(Comms2.ReceivedPacket.Length - 1)
                        RecvPacket = Comms2.ReceivedPacket
                        For i = 0 To UBound(Comms2.ReadData)
                            tbReceivedData.Text = tbReceivedData.Text & CStr(Comms2.ReadData(i)) & " "
                        Next
                    Case ClasssLibraryModbus.Modbus.TransactionSuccessError.ExceptionError
                        ReDim TranPacket(Comms2.TransmittedPacket.Length - 1)
                        TranPacket = Comms2.TransmittedPacket
                        ReDim RecvPacket(Comms2.ReceivedPacket.Length - 1)
                        RecvPacket = Comms2.ReceivedPacket
                        tbException.Text = Comms2.ExceptionResponse
                    Case Else
                        MessageBox.Show("Transaction Error " & Success & " occured!")
                        ButtonRead.Enabled = True
                        Exit Sub
                End Select
            Case RadioButtonTCP.Checked
                With Comms3
                    .IpAddress = tbIpAddress.Text
                    .Address = Convert.ToInt32(tbAddress.Text)
                    .Register = Convert.ToInt32(tbRegister.Text)
                    .RegisterQuanity = Convert.ToInt32(tbRegisterQuanity.Text)
                End With
                ButtonRead.Enabled = False
                Success = Comms3.ModbusTransaction(ClasssLibraryModbus.Modbus.ModbusFunction.ReadHoldingRegisters)
                Select Case Success
                    Case ClasssLibraryModbus.Modbus.TransactionSuccessError.NoError
                        ReDim TranPacket(Comms3.TransmittedPacket.Length - 1)
                        TranPacket = Comms3.TransmittedPacket
                        ReDim RecvPacket(Comms3.ReceivedPacket.Length - 1)
                        RecvPacket = Comms3.ReceivedPacket
                        For i = 0 To UBound(Comms3.ReadData)
                            tbReceivedData.Text = tbReceivedData.Text & CStr(Comms3.ReadData(i)) & " "
                        Next
                    Case ClasssLibraryModbus.Modbus.TransactionSuccessError.ExceptionError
                        ReDim TranPacket(Comms3.TransmittedPacket.Length - 1)
                        TranPacket = Comms3.TransmittedPacket
                        ReDim RecvPacket(Comms3.ReceivedPacket.Length - 1)
                        RecvPacket = Comms3.ReceivedPacket
                        tbException.Text = Comms3.ExceptionResponse
                    Case Else
                        MessageBox.Show("Transaction Error " & Success & " occured!")
                        ButtonRead.Enabled = True
                        Exit Sub
                End Select
        End Select

        ' This shows the request and reply bytes for either successful or exception reads, in the
        ' same decimal, space-separated form as the write handler.
        iFirst = 0
        iLast = UBound(TranPacket)
        For i = iFirst To iLast
            tbTranspack.Text = tbTranspack.Text & CStr(TranPacket(i)) & " "
        Next

        iFirst = 0
        iLast = UBound(RecvPacket)
        For i = iFirst To iLast
            tbRecvPack.Text = tbRecvPack.Text & CStr(RecvPacket(i)) & " "
        Next
        ' The read button is re-enabled only after both packet boxes are filled. The Case Else
        ' branches above re-enable it before their early exit.
        ButtonRead.Enabled = True
    End Sub

    ''' <summary>
    ''' Copies port, baud, data bits, parity and stop bits into the serial protocol object for the checked
    ''' radio button. CInt accepts numeric text such as "19200" and throws InvalidCastException for
    ''' text that is not numeric. The TCP case takes no settings here because its address is set on
    ''' each transaction.
    ''' </summary>
    Private Sub ButtonSaveSCPSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonSaveSCPSettings.Click
        Select Case True
            Case RadioButtonASCII.Checked
                With Comms1
                    .Port = CInt(tbPort.Text)
                    .Baud = CInt(tbBaud.Text)
                    .Databits = CInt(tbDataBits.Text)
                    .Parity = CInt(tbParity.Text)
                    .Stopbits = CInt(tbStopBits.Text)
                End With
            Case RadioButtonRTU.Checked
                With Comms2
                    .Port = CInt(tbPort.Text)
                    .Baud = CInt(tbBaud.Text)
                    .Databits = CInt(tbDataBits.Text)
                    .Parity = CInt(tbParity.Text)
                    .Stopbits = CInt(tbStopBits.Text)
                End With
            ' When TCP is checked, neither serial object is touched. The TCP object takes no
            ' serial values.
            Case RadioButtonTCP.Checked

            ' When no radio button is checked, nothing is saved and both serial objects keep their
            ' current settings.
            Case Else
        End Select
    End Sub

    Private Sub Label8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub TreeView1_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs)

    End Sub
#End Region

End Class
