Partial Class Form1

#Region " Windows Form Designer generated code "

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents tbTranspack As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.ButtonWrite = New System.Windows.Forms.Button
        Me.ButtonRead = New System.Windows.Forms.Button
        Me.GroupBoxModbusInterface = New System.Windows.Forms.GroupBox
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.RadioButtonTCP = New System.Windows.Forms.RadioButton
        Me.RadioButtonRTU = New System.Windows.Forms.RadioButton
        Me.RadioButtonASCII = New System.Windows.Forms.RadioButton
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.ButtonSaveSCPSettings = New System.Windows.Forms.Button
        Me.Label14 = New System.Windows.Forms.Label
        Me.tbStopBits = New System.Windows.Forms.TextBox
        Me.Label13 = New System.Windows.Forms.Label
        Me.Label12 = New System.Windows.Forms.Label
        Me.Label11 = New System.Windows.Forms.Label
        Me.tbPort = New System.Windows.Forms.TextBox
        Me.Label10 = New System.Windows.Forms.Label
        Me.tbBaud = New System.Windows.Forms.TextBox
        Me.tbParity = New System.Windows.Forms.TextBox
        Me.Label15 = New System.Windows.Forms.Label
        Me.tbDataBits = New System.Windows.Forms.TextBox
        Me.GroupBoxParameterTag = New System.Windows.Forms.GroupBox
        Me.Label8 = New System.Windows.Forms.Label
        Me.tbException = New System.Windows.Forms.TextBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.tbReceivedData = New System.Windows.Forms.TextBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.tbRecvPack = New System.Windows.Forms.TextBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.tbTranspack = New System.Windows.Forms.TextBox
        Me.Label9 = New System.Windows.Forms.Label
        Me.tbIpAddress = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.tbRegisterQuanity = New System.Windows.Forms.TextBox
        Me.tbWriteValue = New System.Windows.Forms.TextBox
        Me.tbRegister = New System.Windows.Forms.TextBox
        Me.tbAddress = New System.Windows.Forms.TextBox
        Me.GroupBoxModbusInterface.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBoxParameterTag.SuspendLayout()
        Me.SuspendLayout()
        '
        'ButtonWrite
        '
        Me.ButtonWrite.Location = New System.Drawing.Point(672, 464)
        Me.ButtonWrite.Name = "ButtonWrite"
        Me.ButtonWrite.Size = New System.Drawing.Size(120, 23)
        Me.ButtonWrite.TabIndex = 0
        Me.ButtonWrite.Text = "Write Register"
        '
        'ButtonRead
        '
        Me.ButtonRead.Location = New System.Drawing.Point(672, 424)
        Me.ButtonRead.Name = "ButtonRead"
        Me.ButtonRead.Size = New System.Drawing.Size(120, 23)
        Me.ButtonRead.TabIndex = 1
        Me.ButtonRead.Text = "Read Register"
        '
        'GroupBoxModbusInterface
        '
        Me.GroupBoxModbusInterface.Controls.AddRange(New System.Windows.Forms.Control() {Me.GroupBox1, Me.GroupBox2})
        Me.GroupBoxModbusInterface.Location = New System.Drawing.Point(264, 432)
        Me.GroupBoxModbusInterface.Name = "GroupBoxModbusInterface"
        Me.GroupBoxModbusInterface.Size = New System.Drawing.Size(368, 224)
        Me.GroupBoxModbusInterface.TabIndex = 24
        Me.GroupBoxModbusInterface.TabStop = False
        Me.GroupBoxModbusInterface.Text = "Modbus Interface"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.AddRange(New System.Windows.Forms.Control() {Me.RadioButtonTCP, Me.RadioButtonRTU, Me.RadioButtonASCII})
        Me.GroupBox1.Location = New System.Drawing.Point(8, 24)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(120, 112)
        Me.GroupBox1.TabIndex = 22
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Protocol"
        '
        'RadioButtonTCP
        '
        Me.RadioButtonTCP.Appearance = System.Windows.Forms.Appearance.Button
        Me.RadioButtonTCP.Location = New System.Drawing.Point(8, 80)
        Me.RadioButtonTCP.Name = "RadioButtonTCP"
        Me.RadioButtonTCP.TabIndex = 22
        Me.RadioButtonTCP.Text = "ModbusTCP"
        '
        'RadioButtonRTU
        '
        Me.RadioButtonRTU.Appearance = System.Windows.Forms.Appearance.Button
        Me.RadioButtonRTU.Checked = True
        Me.RadioButtonRTU.Location = New System.Drawing.Point(8, 48)
        Me.RadioButtonRTU.Name = "RadioButtonRTU"
        Me.RadioButtonRTU.TabIndex = 21
        Me.RadioButtonRTU.TabStop = True
        Me.RadioButtonRTU.Text = "ModbusRTU"
        '
        'RadioButtonASCII
        '
        Me.RadioButtonASCII.Appearance = System.Windows.Forms.Appearance.Button
        Me.RadioButtonASCII.Location = New System.Drawing.Point(8, 16)
        Me.RadioButtonASCII.Name = "RadioButtonASCII"
        Me.RadioButtonASCII.TabIndex = 20
        Me.RadioButtonASCII.Text = "ModbusASCII"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.AddRange(New System.Windows.Forms.Control() {Me.ButtonSaveSCPSettings, Me.Label14, Me.tbStopBits, Me.Label13, Me.Label12, Me.Label11, Me.tbPort, Me.Label10, Me.tbBaud, Me.tbParity, Me.Label15, Me.tbDataBits})
        Me.GroupBox2.Location = New System.Drawing.Point(144, 24)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(200, 192)
        Me.GroupBox2.TabIndex = 21
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Comm Settings"
        '
        'ButtonSaveSCPSettings
        '
        Me.ButtonSaveSCPSettings.Location = New System.Drawing.Point(56, 160)
        Me.ButtonSaveSCPSettings.Name = "ButtonSaveSCPSettings"
        Me.ButtonSaveSCPSettings.Size = New System.Drawing.Size(104, 23)
        Me.ButtonSaveSCPSettings.TabIndex = 10
        Me.ButtonSaveSCPSettings.Text = "Save Settings"
        '
        'Label14
        '
        Me.Label14.Location = New System.Drawing.Point(8, 128)
        Me.Label14.Name = "Label14"
        Me.Label14.TabIndex = 9
        Me.Label14.Text = "Stop Bits"
        '
        'tbStopBits
        '
        Me.tbStopBits.Location = New System.Drawing.Point(112, 128)
        Me.tbStopBits.Name = "tbStopBits"
        Me.tbStopBits.Size = New System.Drawing.Size(72, 20)
        Me.tbStopBits.TabIndex = 8
        Me.tbStopBits.Text = "1"
        Me.tbStopBits.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label13
        '
        Me.Label13.Location = New System.Drawing.Point(8, 96)
        Me.Label13.Name = "Label13"
        Me.Label13.TabIndex = 7
        Me.Label13.Text = "Parity"
        '
        'Label12
        '
        Me.Label12.Location = New System.Drawing.Point(8, 64)
        Me.Label12.Name = "Label12"
        Me.Label12.TabIndex = 5
        Me.Label12.Text = "Data Bits"
        '
        'Label11
        '
        Me.Label11.Location = New System.Drawing.Point(8, 16)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(100, 16)
        Me.Label11.TabIndex = 3
        Me.Label11.Text = "Port"
        '
        'tbPort
        '
        Me.tbPort.Location = New System.Drawing.Point(112, 16)
        Me.tbPort.Name = "tbPort"
        Me.tbPort.Size = New System.Drawing.Size(72, 20)
        Me.tbPort.TabIndex = 2
        Me.tbPort.Text = "1"
        Me.tbPort.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label10
        '
        Me.Label10.Location = New System.Drawing.Point(8, 40)
        Me.Label10.Name = "Label10"
        Me.Label10.TabIndex = 1
        Me.Label10.Text = "Baud"
        '
        'tbBaud
        '
        Me.tbBaud.Location = New System.Drawing.Point(112, 40)
        Me.tbBaud.Name = "tbBaud"
        Me.tbBaud.Size = New System.Drawing.Size(72, 20)
        Me.tbBaud.TabIndex = 0
        Me.tbBaud.Text = "19200"
        Me.tbBaud.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'tbParity
        '
        Me.tbParity.Location = New System.Drawing.Point(112, 96)
        Me.tbParity.Name = "tbParity"
        Me.tbParity.Size = New System.Drawing.Size(72, 20)
        Me.tbParity.TabIndex = 6
        Me.tbParity.Text = "0"
        Me.tbParity.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label15
        '
        Me.Label15.Location = New System.Drawing.Point(8, 64)
        Me.Label15.Name = "Label15"
        Me.Label15.TabIndex = 5
        Me.Label15.Text = "Data Bits"
        '
        'tbDataBits
        '
        Me.tbDataBits.Location = New System.Drawing.Point(112, 64)
        Me.tbDataBits.Name = "tbDataBits"
        Me.tbDataBits.Size = New System.Drawing.Size(72, 20)
        Me.tbDataBits.TabIndex = 4
        Me.tbDataBits.Text = "8"
        Me.tbDataBits.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'GroupBoxParameterTag
        '
        Me.GroupBoxParameterTag.Controls.AddRange(New System.Windows.Forms.Control() {Me.Label8, Me.tbException, Me.Label7, Me.tbReceivedData, Me.Label6, Me.tbRecvPack, Me.Label5, Me.tbTranspack, Me.Label9, Me.tbIpAddress, Me.Label4, Me.Label3, Me.Label2, Me.Label1, Me.tbRegisterQuanity, Me.tbWriteValue, Me.tbRegister, Me.tbAddress})
        Me.GroupBoxParameterTag.Location = New System.Drawing.Point(232, 16)
        Me.GroupBoxParameterTag.Name = "GroupBoxParameterTag"
        Me.GroupBoxParameterTag.Size = New System.Drawing.Size(656, 392)
        Me.GroupBoxParameterTag.TabIndex = 25
        Me.GroupBoxParameterTag.TabStop = False
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(352, 192)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(144, 23)
        Me.Label8.TabIndex = 40
        Me.Label8.Text = "Exception Response"
        '
        'tbException
        '
        Me.tbException.Location = New System.Drawing.Point(504, 192)
        Me.tbException.Name = "tbException"
        Me.tbException.Size = New System.Drawing.Size(88, 20)
        Me.tbException.TabIndex = 39
        Me.tbException.Text = ""
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(16, 168)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(144, 23)
        Me.Label7.TabIndex = 38
        Me.Label7.Text = "Received Data"
        '
        'tbReceivedData
        '
        Me.tbReceivedData.Location = New System.Drawing.Point(16, 192)
        Me.tbReceivedData.Name = "tbReceivedData"
        Me.tbReceivedData.Size = New System.Drawing.Size(304, 20)
        Me.tbReceivedData.TabIndex = 37
        Me.tbReceivedData.Text = ""
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(16, 280)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(144, 23)
        Me.Label6.TabIndex = 36
        Me.Label6.Text = "Received Packet bytes"
        '
        'tbRecvPack
        '
        Me.tbRecvPack.Location = New System.Drawing.Point(16, 304)
        Me.tbRecvPack.Multiline = True
        Me.tbRecvPack.Name = "tbRecvPack"
        Me.tbRecvPack.Size = New System.Drawing.Size(616, 64)
        Me.tbRecvPack.TabIndex = 35
        Me.tbRecvPack.Text = ""
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(16, 224)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(144, 23)
        Me.Label5.TabIndex = 34
        Me.Label5.Text = "Transmitted Packet bytes"
        '
        'tbTranspack
        '
        Me.tbTranspack.Location = New System.Drawing.Point(16, 248)
        Me.tbTranspack.Name = "tbTranspack"
        Me.tbTranspack.Size = New System.Drawing.Size(616, 20)
        Me.tbTranspack.TabIndex = 33
        Me.tbTranspack.Text = ""
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(448, 24)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(64, 16)
        Me.Label9.TabIndex = 32
        Me.Label9.Text = "Ip Address"
        '
        'tbIpAddress
        '
        Me.tbIpAddress.Location = New System.Drawing.Point(512, 24)
        Me.tbIpAddress.Name = "tbIpAddress"
        Me.tbIpAddress.Size = New System.Drawing.Size(80, 20)
        Me.tbIpAddress.TabIndex = 31
        Me.tbIpAddress.Text = "10.3.37.177"
        Me.tbIpAddress.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(432, 152)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(96, 16)
        Me.Label4.TabIndex = 30
        Me.Label4.Text = "Register Quanity"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(448, 120)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(80, 23)
        Me.Label3.TabIndex = 29
        Me.Label3.Text = "Write Value"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(448, 88)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(80, 23)
        Me.Label2.TabIndex = 28
        Me.Label2.Text = "Register"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(432, 56)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(96, 23)
        Me.Label1.TabIndex = 27
        Me.Label1.Text = "Modbus Address"
        '
        'tbRegisterQuanity
        '
        Me.tbRegisterQuanity.Location = New System.Drawing.Point(536, 152)
        Me.tbRegisterQuanity.Name = "tbRegisterQuanity"
        Me.tbRegisterQuanity.Size = New System.Drawing.Size(56, 20)
        Me.tbRegisterQuanity.TabIndex = 26
        Me.tbRegisterQuanity.Text = "1"
        Me.tbRegisterQuanity.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'tbWriteValue
        '
        Me.tbWriteValue.Location = New System.Drawing.Point(536, 120)
        Me.tbWriteValue.Name = "tbWriteValue"
        Me.tbWriteValue.Size = New System.Drawing.Size(56, 20)
        Me.tbWriteValue.TabIndex = 25
        Me.tbWriteValue.Text = "75"
        Me.tbWriteValue.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'tbRegister
        '
        Me.tbRegister.Location = New System.Drawing.Point(536, 88)
        Me.tbRegister.Name = "tbRegister"
        Me.tbRegister.Size = New System.Drawing.Size(56, 20)
        Me.tbRegister.TabIndex = 24
        Me.tbRegister.Text = "0"
        Me.tbRegister.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'tbAddress
        '
        Me.tbAddress.Location = New System.Drawing.Point(536, 56)
        Me.tbAddress.Name = "tbAddress"
        Me.tbAddress.Size = New System.Drawing.Size(56, 20)
        Me.tbAddress.TabIndex = 23
        Me.tbAddress.Text = "1"
        Me.tbAddress.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(896, 701)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.GroupBoxParameterTag, Me.GroupBoxModbusInterface, Me.ButtonRead, Me.ButtonWrite})
        Me.Name = "Form1"
        Me.Text = "Form1"
        Me.GroupBoxModbusInterface.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBoxParameterTag.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

#End Region

    Friend WithEvents tbRecvPack As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents ButtonRead As System.Windows.Forms.Button
    Friend WithEvents tbReceivedData As System.Windows.Forms.TextBox
    Friend WithEvents ButtonWrite As System.Windows.Forms.Button
    Friend WithEvents GroupBoxModbusInterface As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents ButtonSaveSCPSettings As System.Windows.Forms.Button
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents tbStopBits As System.Windows.Forms.TextBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents tbException As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents tbPort As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents tbBaud As System.Windows.Forms.TextBox
    Friend WithEvents tbParity As System.Windows.Forms.TextBox
    Friend WithEvents tbAddress As System.Windows.Forms.TextBox
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents tbDataBits As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButtonTCP As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonRTU As System.Windows.Forms.RadioButton
    Friend WithEvents tbRegister As System.Windows.Forms.TextBox
    Friend WithEvents RadioButtonASCII As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBoxParameterTag As System.Windows.Forms.GroupBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents tbWriteValue As System.Windows.Forms.TextBox
    Friend WithEvents tbIpAddress As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents tbRegisterQuanity As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label

End Class
