<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmSettings
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSettings))
        Me.gpbModbus = New System.Windows.Forms.GroupBox()
        Me.ckbModbusOffset = New System.Windows.Forms.CheckBox()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.gpbView = New System.Windows.Forms.GroupBox()
        Me.ckbViewVal2Byte = New System.Windows.Forms.CheckBox()
        Me.lblLittleEndian = New System.Windows.Forms.Label()
        Me.ckbViewFFP_BE = New System.Windows.Forms.CheckBox()
        Me.ckbViewFFP_LE = New System.Windows.Forms.CheckBox()
        Me.ckbViewRaw = New System.Windows.Forms.CheckBox()
        Me.ckbViewIEEE_BE = New System.Windows.Forms.CheckBox()
        Me.ckbViewInt32US_BE = New System.Windows.Forms.CheckBox()
        Me.ckbViewInt32S_BE = New System.Windows.Forms.CheckBox()
        Me.ckbViewIEEE_LE = New System.Windows.Forms.CheckBox()
        Me.ckbViewInt32US_LE = New System.Windows.Forms.CheckBox()
        Me.ckbViewInt32S_LE = New System.Windows.Forms.CheckBox()
        Me.ckbViewASCII = New System.Windows.Forms.CheckBox()
        Me.ckbViewBinary = New System.Windows.Forms.CheckBox()
        Me.ckbViewHexa = New System.Windows.Forms.CheckBox()
        Me.ckbViewInt16US = New System.Windows.Forms.CheckBox()
        Me.ckbViewInt16S = New System.Windows.Forms.CheckBox()
        Me.ckbViewMediaAddress = New System.Windows.Forms.CheckBox()
        Me.ckbViewIndex = New System.Windows.Forms.CheckBox()
        Me.gpbConnection = New System.Windows.Forms.GroupBox()
        Me.cmbConnCOMPort = New System.Windows.Forms.ComboBox()
        Me.lblConnCOMPort = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txbDirectTimeoutMS = New System.Windows.Forms.TextBox()
        Me.lblDirectTimeout = New System.Windows.Forms.Label()
        Me.txbPollIntervalMS = New System.Windows.Forms.TextBox()
        Me.lblDirectTimeoutUnit = New System.Windows.Forms.Label()
        Me.lblPollInterval = New System.Windows.Forms.Label()
        Me.txbConnPort = New System.Windows.Forms.TextBox()
        Me.lblConnPort = New System.Windows.Forms.Label()
        Me.cmbConnHardware = New System.Windows.Forms.ComboBox()
        Me.lblConnHardware = New System.Windows.Forms.Label()
        Me.cmbConnUART = New System.Windows.Forms.ComboBox()
        Me.lblConnUART = New System.Windows.Forms.Label()
        Me.cmbConnBaud = New System.Windows.Forms.ComboBox()
        Me.lblConnBaud = New System.Windows.Forms.Label()
        Me.cmbConnProtocol = New System.Windows.Forms.ComboBox()
        Me.lblConnProtocol = New System.Windows.Forms.Label()
        Me.rbtConnDirect = New System.Windows.Forms.RadioButton()
        Me.rbtConnGateway = New System.Windows.Forms.RadioButton()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.ckbFBoxDisconnectInfoOnConnect = New System.Windows.Forms.CheckBox()
        Me.gpbModbus.SuspendLayout()
        Me.gpbView.SuspendLayout()
        Me.gpbConnection.SuspendLayout()
        Me.SuspendLayout()
        '
        'gpbModbus
        '
        Me.gpbModbus.Controls.Add(Me.ckbModbusOffset)
        Me.gpbModbus.Location = New System.Drawing.Point(12, 12)
        Me.gpbModbus.Name = "gpbModbus"
        Me.gpbModbus.Size = New System.Drawing.Size(412, 45)
        Me.gpbModbus.TabIndex = 1
        Me.gpbModbus.TabStop = False
        Me.gpbModbus.Text = "Modbus"
        '
        'ckbModbusOffset
        '
        Me.ckbModbusOffset.AutoSize = True
        Me.ckbModbusOffset.Location = New System.Drawing.Point(6, 19)
        Me.ckbModbusOffset.Name = "ckbModbusOffset"
        Me.ckbModbusOffset.Size = New System.Drawing.Size(330, 17)
        Me.ckbModbusOffset.TabIndex = 0
        Me.ckbModbusOffset.Text = "Default offset -1 for media addresses (address 1 transmitted as 0)"
        Me.ckbModbusOffset.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(268, 484)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(349, 484)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 3
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'gpbView
        '
        Me.gpbView.Controls.Add(Me.ckbViewVal2Byte)
        Me.gpbView.Controls.Add(Me.lblLittleEndian)
        Me.gpbView.Controls.Add(Me.ckbViewFFP_BE)
        Me.gpbView.Controls.Add(Me.ckbViewFFP_LE)
        Me.gpbView.Controls.Add(Me.ckbViewRaw)
        Me.gpbView.Controls.Add(Me.ckbViewIEEE_BE)
        Me.gpbView.Controls.Add(Me.ckbViewInt32US_BE)
        Me.gpbView.Controls.Add(Me.ckbViewInt32S_BE)
        Me.gpbView.Controls.Add(Me.ckbViewIEEE_LE)
        Me.gpbView.Controls.Add(Me.ckbViewInt32US_LE)
        Me.gpbView.Controls.Add(Me.ckbViewInt32S_LE)
        Me.gpbView.Controls.Add(Me.ckbViewASCII)
        Me.gpbView.Controls.Add(Me.ckbViewBinary)
        Me.gpbView.Controls.Add(Me.ckbViewHexa)
        Me.gpbView.Controls.Add(Me.ckbViewInt16US)
        Me.gpbView.Controls.Add(Me.ckbViewInt16S)
        Me.gpbView.Controls.Add(Me.ckbViewMediaAddress)
        Me.gpbView.Controls.Add(Me.ckbViewIndex)
        Me.gpbView.Location = New System.Drawing.Point(12, 63)
        Me.gpbView.Name = "gpbView"
        Me.gpbView.Size = New System.Drawing.Size(412, 222)
        Me.gpbView.TabIndex = 2
        Me.gpbView.TabStop = False
        Me.gpbView.Text = "View"
        '
        'ckbViewVal2Byte
        '
        Me.ckbViewVal2Byte.AutoSize = True
        Me.ckbViewVal2Byte.Location = New System.Drawing.Point(139, 132)
        Me.ckbViewVal2Byte.Name = "ckbViewVal2Byte"
        Me.ckbViewVal2Byte.Size = New System.Drawing.Size(68, 17)
        Me.ckbViewVal2Byte.TabIndex = 20
        Me.ckbViewVal2Byte.Text = "Val2Byte"
        Me.ckbViewVal2Byte.UseVisualStyleBackColor = True
        '
        'lblLittleEndian
        '
        Me.lblLittleEndian.AutoSize = True
        Me.lblLittleEndian.Location = New System.Drawing.Point(282, 112)
        Me.lblLittleEndian.Name = "lblLittleEndian"
        Me.lblLittleEndian.Size = New System.Drawing.Size(65, 13)
        Me.lblLittleEndian.TabIndex = 19
        Me.lblLittleEndian.Text = "Little Endian"
        '
        'ckbViewFFP_BE
        '
        Me.ckbViewFFP_BE.AutoSize = True
        Me.ckbViewFFP_BE.Location = New System.Drawing.Point(285, 88)
        Me.ckbViewFFP_BE.Name = "ckbViewFFP_BE"
        Me.ckbViewFFP_BE.Size = New System.Drawing.Size(91, 17)
        Me.ckbViewFFP_BE.TabIndex = 11
        Me.ckbViewFFP_BE.Text = "FFP float (BE)"
        Me.ckbViewFFP_BE.UseVisualStyleBackColor = True
        '
        'ckbViewFFP_LE
        '
        Me.ckbViewFFP_LE.AutoSize = True
        Me.ckbViewFFP_LE.Location = New System.Drawing.Point(285, 199)
        Me.ckbViewFFP_LE.Name = "ckbViewFFP_LE"
        Me.ckbViewFFP_LE.Size = New System.Drawing.Size(90, 17)
        Me.ckbViewFFP_LE.TabIndex = 15
        Me.ckbViewFFP_LE.Text = "FFP float (LE)"
        Me.ckbViewFFP_LE.UseVisualStyleBackColor = True
        '
        'ckbViewRaw
        '
        Me.ckbViewRaw.AutoSize = True
        Me.ckbViewRaw.Location = New System.Drawing.Point(6, 65)
        Me.ckbViewRaw.Name = "ckbViewRaw"
        Me.ckbViewRaw.Size = New System.Drawing.Size(77, 17)
        Me.ckbViewRaw.TabIndex = 2
        Me.ckbViewRaw.Text = "Raw value"
        Me.ckbViewRaw.UseVisualStyleBackColor = True
        '
        'ckbViewIEEE_BE
        '
        Me.ckbViewIEEE_BE.AutoSize = True
        Me.ckbViewIEEE_BE.Location = New System.Drawing.Point(285, 65)
        Me.ckbViewIEEE_BE.Name = "ckbViewIEEE_BE"
        Me.ckbViewIEEE_BE.Size = New System.Drawing.Size(96, 17)
        Me.ckbViewIEEE_BE.TabIndex = 10
        Me.ckbViewIEEE_BE.Text = "IEEE float (BE)"
        Me.ckbViewIEEE_BE.UseVisualStyleBackColor = True
        '
        'ckbViewInt32US_BE
        '
        Me.ckbViewInt32US_BE.AutoSize = True
        Me.ckbViewInt32US_BE.Location = New System.Drawing.Point(285, 42)
        Me.ckbViewInt32US_BE.Name = "ckbViewInt32US_BE"
        Me.ckbViewInt32US_BE.Size = New System.Drawing.Size(119, 17)
        Me.ckbViewInt32US_BE.TabIndex = 9
        Me.ckbViewInt32US_BE.Text = "Int32 unsigned (BE)"
        Me.ckbViewInt32US_BE.UseVisualStyleBackColor = True
        '
        'ckbViewInt32S_BE
        '
        Me.ckbViewInt32S_BE.AutoSize = True
        Me.ckbViewInt32S_BE.Location = New System.Drawing.Point(285, 19)
        Me.ckbViewInt32S_BE.Name = "ckbViewInt32S_BE"
        Me.ckbViewInt32S_BE.Size = New System.Drawing.Size(107, 17)
        Me.ckbViewInt32S_BE.TabIndex = 8
        Me.ckbViewInt32S_BE.Text = "Int32 signed (BE)"
        Me.ckbViewInt32S_BE.UseVisualStyleBackColor = True
        '
        'ckbViewIEEE_LE
        '
        Me.ckbViewIEEE_LE.AutoSize = True
        Me.ckbViewIEEE_LE.Location = New System.Drawing.Point(285, 176)
        Me.ckbViewIEEE_LE.Name = "ckbViewIEEE_LE"
        Me.ckbViewIEEE_LE.Size = New System.Drawing.Size(95, 17)
        Me.ckbViewIEEE_LE.TabIndex = 14
        Me.ckbViewIEEE_LE.Text = "IEEE float (LE)"
        Me.ckbViewIEEE_LE.UseVisualStyleBackColor = True
        '
        'ckbViewInt32US_LE
        '
        Me.ckbViewInt32US_LE.AutoSize = True
        Me.ckbViewInt32US_LE.Location = New System.Drawing.Point(285, 153)
        Me.ckbViewInt32US_LE.Name = "ckbViewInt32US_LE"
        Me.ckbViewInt32US_LE.Size = New System.Drawing.Size(118, 17)
        Me.ckbViewInt32US_LE.TabIndex = 13
        Me.ckbViewInt32US_LE.Text = "Int32 unsigned (LE)"
        Me.ckbViewInt32US_LE.UseVisualStyleBackColor = True
        '
        'ckbViewInt32S_LE
        '
        Me.ckbViewInt32S_LE.AutoSize = True
        Me.ckbViewInt32S_LE.Location = New System.Drawing.Point(285, 130)
        Me.ckbViewInt32S_LE.Name = "ckbViewInt32S_LE"
        Me.ckbViewInt32S_LE.Size = New System.Drawing.Size(106, 17)
        Me.ckbViewInt32S_LE.TabIndex = 12
        Me.ckbViewInt32S_LE.Text = "Int32 signed (LE)"
        Me.ckbViewInt32S_LE.UseVisualStyleBackColor = True
        '
        'ckbViewASCII
        '
        Me.ckbViewASCII.AutoSize = True
        Me.ckbViewASCII.Location = New System.Drawing.Point(139, 111)
        Me.ckbViewASCII.Name = "ckbViewASCII"
        Me.ckbViewASCII.Size = New System.Drawing.Size(53, 17)
        Me.ckbViewASCII.TabIndex = 7
        Me.ckbViewASCII.Text = "ASCII"
        Me.ckbViewASCII.UseVisualStyleBackColor = True
        '
        'ckbViewBinary
        '
        Me.ckbViewBinary.AutoSize = True
        Me.ckbViewBinary.Location = New System.Drawing.Point(139, 88)
        Me.ckbViewBinary.Name = "ckbViewBinary"
        Me.ckbViewBinary.Size = New System.Drawing.Size(55, 17)
        Me.ckbViewBinary.TabIndex = 6
        Me.ckbViewBinary.Text = "Binary"
        Me.ckbViewBinary.UseVisualStyleBackColor = True
        '
        'ckbViewHexa
        '
        Me.ckbViewHexa.AutoSize = True
        Me.ckbViewHexa.Location = New System.Drawing.Point(139, 65)
        Me.ckbViewHexa.Name = "ckbViewHexa"
        Me.ckbViewHexa.Size = New System.Drawing.Size(87, 17)
        Me.ckbViewHexa.TabIndex = 5
        Me.ckbViewHexa.Text = "Hexadecimal"
        Me.ckbViewHexa.UseVisualStyleBackColor = True
        '
        'ckbViewInt16US
        '
        Me.ckbViewInt16US.AutoSize = True
        Me.ckbViewInt16US.Location = New System.Drawing.Point(139, 42)
        Me.ckbViewInt16US.Name = "ckbViewInt16US"
        Me.ckbViewInt16US.Size = New System.Drawing.Size(96, 17)
        Me.ckbViewInt16US.TabIndex = 4
        Me.ckbViewInt16US.Text = "Int16 unsigned"
        Me.ckbViewInt16US.UseVisualStyleBackColor = True
        '
        'ckbViewInt16S
        '
        Me.ckbViewInt16S.AutoSize = True
        Me.ckbViewInt16S.Location = New System.Drawing.Point(139, 19)
        Me.ckbViewInt16S.Name = "ckbViewInt16S"
        Me.ckbViewInt16S.Size = New System.Drawing.Size(84, 17)
        Me.ckbViewInt16S.TabIndex = 3
        Me.ckbViewInt16S.Text = "Int16 signed"
        Me.ckbViewInt16S.UseVisualStyleBackColor = True
        '
        'ckbViewMediaAddress
        '
        Me.ckbViewMediaAddress.AutoSize = True
        Me.ckbViewMediaAddress.Location = New System.Drawing.Point(6, 42)
        Me.ckbViewMediaAddress.Name = "ckbViewMediaAddress"
        Me.ckbViewMediaAddress.Size = New System.Drawing.Size(95, 17)
        Me.ckbViewMediaAddress.TabIndex = 1
        Me.ckbViewMediaAddress.Text = "Media address"
        Me.ckbViewMediaAddress.UseVisualStyleBackColor = True
        '
        'ckbViewIndex
        '
        Me.ckbViewIndex.AutoSize = True
        Me.ckbViewIndex.Location = New System.Drawing.Point(6, 19)
        Me.ckbViewIndex.Name = "ckbViewIndex"
        Me.ckbViewIndex.Size = New System.Drawing.Size(81, 17)
        Me.ckbViewIndex.TabIndex = 0
        Me.ckbViewIndex.Text = "Value index"
        Me.ckbViewIndex.UseVisualStyleBackColor = True
        '
        'gpbConnection
        '
        Me.gpbConnection.Controls.Add(Me.ckbFBoxDisconnectInfoOnConnect)
        Me.gpbConnection.Controls.Add(Me.cmbConnCOMPort)
        Me.gpbConnection.Controls.Add(Me.lblConnCOMPort)
        Me.gpbConnection.Controls.Add(Me.Label1)
        Me.gpbConnection.Controls.Add(Me.txbDirectTimeoutMS)
        Me.gpbConnection.Controls.Add(Me.lblDirectTimeout)
        Me.gpbConnection.Controls.Add(Me.txbPollIntervalMS)
        Me.gpbConnection.Controls.Add(Me.lblDirectTimeoutUnit)
        Me.gpbConnection.Controls.Add(Me.lblPollInterval)
        Me.gpbConnection.Controls.Add(Me.txbConnPort)
        Me.gpbConnection.Controls.Add(Me.lblConnPort)
        Me.gpbConnection.Controls.Add(Me.cmbConnHardware)
        Me.gpbConnection.Controls.Add(Me.lblConnHardware)
        Me.gpbConnection.Controls.Add(Me.cmbConnUART)
        Me.gpbConnection.Controls.Add(Me.lblConnUART)
        Me.gpbConnection.Controls.Add(Me.cmbConnBaud)
        Me.gpbConnection.Controls.Add(Me.lblConnBaud)
        Me.gpbConnection.Controls.Add(Me.cmbConnProtocol)
        Me.gpbConnection.Controls.Add(Me.lblConnProtocol)
        Me.gpbConnection.Controls.Add(Me.rbtConnDirect)
        Me.gpbConnection.Controls.Add(Me.rbtConnGateway)
        Me.gpbConnection.Location = New System.Drawing.Point(12, 291)
        Me.gpbConnection.Name = "gpbConnection"
        Me.gpbConnection.Size = New System.Drawing.Size(412, 187)
        Me.gpbConnection.TabIndex = 0
        Me.gpbConnection.TabStop = False
        Me.gpbConnection.Text = "General"
        '
        'cmbConnCOMPort
        '
        Me.cmbConnCOMPort.FormattingEnabled = True
        Me.cmbConnCOMPort.Location = New System.Drawing.Point(285, 104)
        Me.cmbConnCOMPort.Name = "cmbConnCOMPort"
        Me.cmbConnCOMPort.Size = New System.Drawing.Size(121, 21)
        Me.cmbConnCOMPort.TabIndex = 8
        '
        'lblConnCOMPort
        '
        Me.lblConnCOMPort.AutoSize = True
        Me.lblConnCOMPort.Location = New System.Drawing.Point(198, 107)
        Me.lblConnCOMPort.Name = "lblConnCOMPort"
        Me.lblConnCOMPort.Size = New System.Drawing.Size(53, 13)
        Me.lblConnCOMPort.TabIndex = 18
        Me.lblConnCOMPort.Text = "COM Port"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(138, 22)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(20, 13)
        Me.Label1.TabIndex = 17
        Me.Label1.Text = "ms"
        '
        'txbDirectTimeoutMS
        '
        Me.txbDirectTimeoutMS.Location = New System.Drawing.Point(105, 123)
        Me.txbDirectTimeoutMS.Name = "txbDirectTimeoutMS"
        Me.txbDirectTimeoutMS.Size = New System.Drawing.Size(46, 20)
        Me.txbDirectTimeoutMS.TabIndex = 5
        Me.txbDirectTimeoutMS.Visible = False
        '
        'lblDirectTimeout
        '
        Me.lblDirectTimeout.AutoSize = True
        Me.lblDirectTimeout.Location = New System.Drawing.Point(24, 126)
        Me.lblDirectTimeout.Name = "lblDirectTimeout"
        Me.lblDirectTimeout.Size = New System.Drawing.Size(72, 13)
        Me.lblDirectTimeout.TabIndex = 4
        Me.lblDirectTimeout.Text = "Direct timeout"
        Me.lblDirectTimeout.Visible = False
        '
        'txbPollIntervalMS
        '
        Me.txbPollIntervalMS.Location = New System.Drawing.Point(86, 19)
        Me.txbPollIntervalMS.Name = "txbPollIntervalMS"
        Me.txbPollIntervalMS.Size = New System.Drawing.Size(46, 20)
        Me.txbPollIntervalMS.TabIndex = 1
        '
        'lblDirectTimeoutUnit
        '
        Me.lblDirectTimeoutUnit.AutoSize = True
        Me.lblDirectTimeoutUnit.Location = New System.Drawing.Point(157, 126)
        Me.lblDirectTimeoutUnit.Name = "lblDirectTimeoutUnit"
        Me.lblDirectTimeoutUnit.Size = New System.Drawing.Size(20, 13)
        Me.lblDirectTimeoutUnit.TabIndex = 14
        Me.lblDirectTimeoutUnit.Text = "ms"
        Me.lblDirectTimeoutUnit.Visible = False
        '
        'lblPollInterval
        '
        Me.lblPollInterval.AutoSize = True
        Me.lblPollInterval.Location = New System.Drawing.Point(5, 22)
        Me.lblPollInterval.Name = "lblPollInterval"
        Me.lblPollInterval.Size = New System.Drawing.Size(75, 13)
        Me.lblPollInterval.TabIndex = 0
        Me.lblPollInterval.Text = "Polling interval"
        '
        'txbConnPort
        '
        Me.txbConnPort.Location = New System.Drawing.Point(285, 78)
        Me.txbConnPort.Name = "txbConnPort"
        Me.txbConnPort.Size = New System.Drawing.Size(121, 20)
        Me.txbConnPort.TabIndex = 7
        '
        'lblConnPort
        '
        Me.lblConnPort.AutoSize = True
        Me.lblConnPort.Location = New System.Drawing.Point(198, 81)
        Me.lblConnPort.Name = "lblConnPort"
        Me.lblConnPort.Size = New System.Drawing.Size(82, 13)
        Me.lblConnPort.TabIndex = 10
        Me.lblConnPort.Text = "Destination Port"
        '
        'cmbConnHardware
        '
        Me.cmbConnHardware.FormattingEnabled = True
        Me.cmbConnHardware.Items.AddRange(New Object() {"RS 232", "RS 485"})
        Me.cmbConnHardware.Location = New System.Drawing.Point(286, 78)
        Me.cmbConnHardware.Name = "cmbConnHardware"
        Me.cmbConnHardware.Size = New System.Drawing.Size(121, 21)
        Me.cmbConnHardware.TabIndex = 9
        '
        'lblConnHardware
        '
        Me.lblConnHardware.AutoSize = True
        Me.lblConnHardware.Location = New System.Drawing.Point(198, 81)
        Me.lblConnHardware.Name = "lblConnHardware"
        Me.lblConnHardware.Size = New System.Drawing.Size(76, 13)
        Me.lblConnHardware.TabIndex = 8
        Me.lblConnHardware.Text = "Hardware type"
        '
        'cmbConnUART
        '
        Me.cmbConnUART.FormattingEnabled = True
        Me.cmbConnUART.Items.AddRange(New Object() {"8-N-1", "8-O-1", "8-E-1", "8-N-2", "8-O-2", "8-E-2"})
        Me.cmbConnUART.Location = New System.Drawing.Point(285, 158)
        Me.cmbConnUART.Name = "cmbConnUART"
        Me.cmbConnUART.Size = New System.Drawing.Size(121, 21)
        Me.cmbConnUART.TabIndex = 10
        '
        'lblConnUART
        '
        Me.lblConnUART.AutoSize = True
        Me.lblConnUART.Location = New System.Drawing.Point(198, 161)
        Me.lblConnUART.Name = "lblConnUART"
        Me.lblConnUART.Size = New System.Drawing.Size(73, 13)
        Me.lblConnUART.TabIndex = 6
        Me.lblConnUART.Text = "Bit-Parity-Stop"
        '
        'cmbConnBaud
        '
        Me.cmbConnBaud.FormattingEnabled = True
        Me.cmbConnBaud.Items.AddRange(New Object() {"1200 bps", "9600 bps", "19200 bps", "38400 bps", "115200 bps"})
        Me.cmbConnBaud.Location = New System.Drawing.Point(285, 131)
        Me.cmbConnBaud.Name = "cmbConnBaud"
        Me.cmbConnBaud.Size = New System.Drawing.Size(121, 21)
        Me.cmbConnBaud.TabIndex = 9
        '
        'lblConnBaud
        '
        Me.lblConnBaud.AutoSize = True
        Me.lblConnBaud.Location = New System.Drawing.Point(198, 134)
        Me.lblConnBaud.Name = "lblConnBaud"
        Me.lblConnBaud.Size = New System.Drawing.Size(50, 13)
        Me.lblConnBaud.TabIndex = 4
        Me.lblConnBaud.Text = "Baudrate"
        '
        'cmbConnProtocol
        '
        Me.cmbConnProtocol.FormattingEnabled = True
        Me.cmbConnProtocol.Items.AddRange(New Object() {"Modbus RTU", "Modbus TCP", "Modbus UDP"})
        Me.cmbConnProtocol.Location = New System.Drawing.Point(285, 19)
        Me.cmbConnProtocol.Name = "cmbConnProtocol"
        Me.cmbConnProtocol.Size = New System.Drawing.Size(121, 21)
        Me.cmbConnProtocol.TabIndex = 6
        '
        'lblConnProtocol
        '
        Me.lblConnProtocol.AutoSize = True
        Me.lblConnProtocol.Location = New System.Drawing.Point(198, 22)
        Me.lblConnProtocol.Name = "lblConnProtocol"
        Me.lblConnProtocol.Size = New System.Drawing.Size(46, 13)
        Me.lblConnProtocol.TabIndex = 2
        Me.lblConnProtocol.Text = "Protocol"
        '
        'rbtConnDirect
        '
        Me.rbtConnDirect.AutoSize = True
        Me.rbtConnDirect.Enabled = False
        Me.rbtConnDirect.Location = New System.Drawing.Point(8, 100)
        Me.rbtConnDirect.Name = "rbtConnDirect"
        Me.rbtConnDirect.Size = New System.Drawing.Size(109, 17)
        Me.rbtConnDirect.TabIndex = 3
        Me.rbtConnDirect.TabStop = True
        Me.rbtConnDirect.Text = "Direct connection"
        Me.rbtConnDirect.UseVisualStyleBackColor = True
        Me.rbtConnDirect.Visible = False
        '
        'rbtConnGateway
        '
        Me.rbtConnGateway.AutoSize = True
        Me.rbtConnGateway.Enabled = False
        Me.rbtConnGateway.Location = New System.Drawing.Point(8, 77)
        Me.rbtConnGateway.Name = "rbtConnGateway"
        Me.rbtConnGateway.Size = New System.Drawing.Size(92, 17)
        Me.rbtConnGateway.TabIndex = 2
        Me.rbtConnGateway.TabStop = True
        Me.rbtConnGateway.Text = "PCD Gateway"
        Me.rbtConnGateway.UseVisualStyleBackColor = True
        Me.rbtConnGateway.Visible = False
        '
        'Timer1
        '
        '
        'ckbFBoxDisconnectInfoOnConnect
        '
        Me.ckbFBoxDisconnectInfoOnConnect.AutoSize = True
        Me.ckbFBoxDisconnectInfoOnConnect.Location = New System.Drawing.Point(8, 45)
        Me.ckbFBoxDisconnectInfoOnConnect.Name = "ckbFBoxDisconnectInfoOnConnect"
        Me.ckbFBoxDisconnectInfoOnConnect.Size = New System.Drawing.Size(306, 17)
        Me.ckbFBoxDisconnectInfoOnConnect.TabIndex = 19
        Me.ckbFBoxDisconnectInfoOnConnect.Text = "Show info about Station FBox disconnect when connecting"
        Me.ckbFBoxDisconnectInfoOnConnect.UseVisualStyleBackColor = True
        '
        'frmSettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(440, 401)
        Me.Controls.Add(Me.gpbConnection)
        Me.Controls.Add(Me.gpbView)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.gpbModbus)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MaximumSize = New System.Drawing.Size(456, 440)
        Me.MinimumSize = New System.Drawing.Size(456, 440)
        Me.Name = "frmSettings"
        Me.Text = "frmSettings"
        Me.gpbModbus.ResumeLayout(False)
        Me.gpbModbus.PerformLayout()
        Me.gpbView.ResumeLayout(False)
        Me.gpbView.PerformLayout()
        Me.gpbConnection.ResumeLayout(False)
        Me.gpbConnection.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents gpbModbus As GroupBox
    Friend WithEvents ckbModbusOffset As System.Windows.Forms.CheckBox
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents gpbView As GroupBox
    Friend WithEvents ckbViewMediaAddress As CheckBox
    Friend WithEvents ckbViewIndex As CheckBox
    Friend WithEvents ckbViewASCII As CheckBox
    Friend WithEvents ckbViewBinary As CheckBox
    Friend WithEvents ckbViewHexa As CheckBox
    Friend WithEvents ckbViewInt16US As CheckBox
    Friend WithEvents ckbViewInt16S As CheckBox
    Friend WithEvents ckbViewIEEE_BE As CheckBox
    Friend WithEvents ckbViewInt32US_BE As CheckBox
    Friend WithEvents ckbViewInt32S_BE As CheckBox
    Friend WithEvents ckbViewIEEE_LE As CheckBox
    Friend WithEvents ckbViewInt32US_LE As CheckBox
    Friend WithEvents ckbViewInt32S_LE As CheckBox
    Friend WithEvents gpbConnection As GroupBox
    Friend WithEvents txbConnPort As TextBox
    Friend WithEvents lblConnPort As Label
    Friend WithEvents cmbConnHardware As ComboBox
    Friend WithEvents lblConnHardware As Label
    Friend WithEvents cmbConnUART As ComboBox
    Friend WithEvents lblConnUART As Label
    Friend WithEvents cmbConnBaud As ComboBox
    Friend WithEvents lblConnBaud As Label
    Friend WithEvents cmbConnProtocol As ComboBox
    Friend WithEvents lblConnProtocol As Label
    Friend WithEvents rbtConnDirect As RadioButton
    Friend WithEvents rbtConnGateway As RadioButton
    Friend WithEvents Timer1 As Timer
    Friend WithEvents lblDirectTimeoutUnit As Label
    Friend WithEvents txbDirectTimeoutMS As TextBox
    Friend WithEvents lblDirectTimeout As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents txbPollIntervalMS As TextBox
    Friend WithEvents lblPollInterval As Label
    Friend WithEvents cmbConnCOMPort As ComboBox
    Friend WithEvents lblConnCOMPort As Label
    Friend WithEvents ckbViewRaw As CheckBox
    Friend WithEvents ckbViewFFP_BE As CheckBox
    Friend WithEvents ckbViewFFP_LE As CheckBox
    Friend WithEvents lblLittleEndian As Label
    Friend WithEvents ckbViewVal2Byte As CheckBox
    Friend WithEvents ckbFBoxDisconnectInfoOnConnect As CheckBox
End Class
