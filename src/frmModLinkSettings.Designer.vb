<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmModLinkSettings
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmModLinkSettings))
        Me.gpbOverride = New System.Windows.Forms.GroupBox()
        Me.lblUpdating = New System.Windows.Forms.Label()
        Me.btnOverride = New System.Windows.Forms.Button()
        Me.txbOverrideRetries = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblTimeoutUnit = New System.Windows.Forms.Label()
        Me.txbOverrideTimeoutMS = New System.Windows.Forms.TextBox()
        Me.lblTimeout = New System.Windows.Forms.Label()
        Me.cmbOverrideUART = New System.Windows.Forms.ComboBox()
        Me.lblConnUART = New System.Windows.Forms.Label()
        Me.cmbOverrideBaud = New System.Windows.Forms.ComboBox()
        Me.lblConnBaud = New System.Windows.Forms.Label()
        Me.btnRestore = New System.Windows.Forms.Button()
        Me.gpbOriginal = New System.Windows.Forms.GroupBox()
        Me.txbOrigBaud = New System.Windows.Forms.TextBox()
        Me.txbOrigUART = New System.Windows.Forms.TextBox()
        Me.txbOrigRetries = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txbOrigTimeout = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.gpbOverride.SuspendLayout()
        Me.gpbOriginal.SuspendLayout()
        Me.SuspendLayout()
        '
        'gpbOverride
        '
        Me.gpbOverride.Controls.Add(Me.lblUpdating)
        Me.gpbOverride.Controls.Add(Me.btnOverride)
        Me.gpbOverride.Controls.Add(Me.txbOverrideRetries)
        Me.gpbOverride.Controls.Add(Me.Label2)
        Me.gpbOverride.Controls.Add(Me.lblTimeoutUnit)
        Me.gpbOverride.Controls.Add(Me.txbOverrideTimeoutMS)
        Me.gpbOverride.Controls.Add(Me.lblTimeout)
        Me.gpbOverride.Controls.Add(Me.cmbOverrideUART)
        Me.gpbOverride.Controls.Add(Me.lblConnUART)
        Me.gpbOverride.Controls.Add(Me.cmbOverrideBaud)
        Me.gpbOverride.Controls.Add(Me.lblConnBaud)
        Me.gpbOverride.Location = New System.Drawing.Point(218, 12)
        Me.gpbOverride.Name = "gpbOverride"
        Me.gpbOverride.Size = New System.Drawing.Size(224, 156)
        Me.gpbOverride.TabIndex = 0
        Me.gpbOverride.TabStop = False
        Me.gpbOverride.Text = "Override settings"
        '
        'lblUpdating
        '
        Me.lblUpdating.AutoSize = True
        Me.lblUpdating.BackColor = System.Drawing.Color.DarkOrange
        Me.lblUpdating.Location = New System.Drawing.Point(6, 132)
        Me.lblUpdating.Name = "lblUpdating"
        Me.lblUpdating.Size = New System.Drawing.Size(117, 13)
        Me.lblUpdating.TabIndex = 21
        Me.lblUpdating.Text = "Updating parameters ..."
        Me.lblUpdating.Visible = False
        '
        'btnOverride
        '
        Me.btnOverride.Location = New System.Drawing.Point(128, 127)
        Me.btnOverride.Name = "btnOverride"
        Me.btnOverride.Size = New System.Drawing.Size(90, 23)
        Me.btnOverride.TabIndex = 20
        Me.btnOverride.Text = "Override"
        Me.btnOverride.UseVisualStyleBackColor = True
        '
        'txbOverrideRetries
        '
        Me.txbOverrideRetries.Location = New System.Drawing.Point(93, 99)
        Me.txbOverrideRetries.Name = "txbOverrideRetries"
        Me.txbOverrideRetries.Size = New System.Drawing.Size(46, 20)
        Me.txbOverrideRetries.TabIndex = 19
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(42, 102)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(40, 13)
        Me.Label2.TabIndex = 18
        Me.Label2.Text = "Retries"
        '
        'lblTimeoutUnit
        '
        Me.lblTimeoutUnit.AutoSize = True
        Me.lblTimeoutUnit.Location = New System.Drawing.Point(145, 76)
        Me.lblTimeoutUnit.Name = "lblTimeoutUnit"
        Me.lblTimeoutUnit.Size = New System.Drawing.Size(20, 13)
        Me.lblTimeoutUnit.TabIndex = 17
        Me.lblTimeoutUnit.Text = "ms"
        '
        'txbOverrideTimeoutMS
        '
        Me.txbOverrideTimeoutMS.Location = New System.Drawing.Point(93, 73)
        Me.txbOverrideTimeoutMS.Name = "txbOverrideTimeoutMS"
        Me.txbOverrideTimeoutMS.Size = New System.Drawing.Size(46, 20)
        Me.txbOverrideTimeoutMS.TabIndex = 16
        '
        'lblTimeout
        '
        Me.lblTimeout.AutoSize = True
        Me.lblTimeout.Location = New System.Drawing.Point(42, 76)
        Me.lblTimeout.Name = "lblTimeout"
        Me.lblTimeout.Size = New System.Drawing.Size(45, 13)
        Me.lblTimeout.TabIndex = 15
        Me.lblTimeout.Text = "Timeout"
        '
        'cmbOverrideUART
        '
        Me.cmbOverrideUART.FormattingEnabled = True
        Me.cmbOverrideUART.Items.AddRange(New Object() {"8-N-1", "8-O-1", "8-E-1", "8-N-2", "8-O-2", "8-E-2"})
        Me.cmbOverrideUART.Location = New System.Drawing.Point(93, 46)
        Me.cmbOverrideUART.Name = "cmbOverrideUART"
        Me.cmbOverrideUART.Size = New System.Drawing.Size(121, 21)
        Me.cmbOverrideUART.TabIndex = 9
        '
        'lblConnUART
        '
        Me.lblConnUART.AutoSize = True
        Me.lblConnUART.Location = New System.Drawing.Point(6, 49)
        Me.lblConnUART.Name = "lblConnUART"
        Me.lblConnUART.Size = New System.Drawing.Size(73, 13)
        Me.lblConnUART.TabIndex = 8
        Me.lblConnUART.Text = "Bit-Parity-Stop"
        '
        'cmbOverrideBaud
        '
        Me.cmbOverrideBaud.FormattingEnabled = True
        Me.cmbOverrideBaud.Items.AddRange(New Object() {"1200 bps", "9600 bps", "19200 bps", "38400 bps", "115200 bps"})
        Me.cmbOverrideBaud.Location = New System.Drawing.Point(93, 19)
        Me.cmbOverrideBaud.Name = "cmbOverrideBaud"
        Me.cmbOverrideBaud.Size = New System.Drawing.Size(121, 21)
        Me.cmbOverrideBaud.TabIndex = 7
        '
        'lblConnBaud
        '
        Me.lblConnBaud.AutoSize = True
        Me.lblConnBaud.Location = New System.Drawing.Point(6, 22)
        Me.lblConnBaud.Name = "lblConnBaud"
        Me.lblConnBaud.Size = New System.Drawing.Size(50, 13)
        Me.lblConnBaud.TabIndex = 6
        Me.lblConnBaud.Text = "Baudrate"
        '
        'btnRestore
        '
        Me.btnRestore.Location = New System.Drawing.Point(93, 127)
        Me.btnRestore.Name = "btnRestore"
        Me.btnRestore.Size = New System.Drawing.Size(101, 23)
        Me.btnRestore.TabIndex = 21
        Me.btnRestore.Text = "Restore"
        Me.btnRestore.UseVisualStyleBackColor = True
        '
        'gpbOriginal
        '
        Me.gpbOriginal.Controls.Add(Me.txbOrigBaud)
        Me.gpbOriginal.Controls.Add(Me.txbOrigUART)
        Me.gpbOriginal.Controls.Add(Me.txbOrigRetries)
        Me.gpbOriginal.Controls.Add(Me.Label6)
        Me.gpbOriginal.Controls.Add(Me.Label1)
        Me.gpbOriginal.Controls.Add(Me.txbOrigTimeout)
        Me.gpbOriginal.Controls.Add(Me.btnRestore)
        Me.gpbOriginal.Controls.Add(Me.Label3)
        Me.gpbOriginal.Controls.Add(Me.Label5)
        Me.gpbOriginal.Controls.Add(Me.Label4)
        Me.gpbOriginal.Location = New System.Drawing.Point(12, 12)
        Me.gpbOriginal.Name = "gpbOriginal"
        Me.gpbOriginal.Size = New System.Drawing.Size(200, 156)
        Me.gpbOriginal.TabIndex = 1
        Me.gpbOriginal.TabStop = False
        Me.gpbOriginal.Text = "Original settings"
        '
        'txbOrigBaud
        '
        Me.txbOrigBaud.Enabled = False
        Me.txbOrigBaud.Location = New System.Drawing.Point(93, 19)
        Me.txbOrigBaud.Name = "txbOrigBaud"
        Me.txbOrigBaud.Size = New System.Drawing.Size(72, 20)
        Me.txbOrigBaud.TabIndex = 27
        '
        'txbOrigUART
        '
        Me.txbOrigUART.Enabled = False
        Me.txbOrigUART.Location = New System.Drawing.Point(93, 47)
        Me.txbOrigUART.Name = "txbOrigUART"
        Me.txbOrigUART.Size = New System.Drawing.Size(72, 20)
        Me.txbOrigUART.TabIndex = 26
        '
        'txbOrigRetries
        '
        Me.txbOrigRetries.Enabled = False
        Me.txbOrigRetries.Location = New System.Drawing.Point(93, 99)
        Me.txbOrigRetries.Name = "txbOrigRetries"
        Me.txbOrigRetries.Size = New System.Drawing.Size(46, 20)
        Me.txbOrigRetries.TabIndex = 25
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(145, 76)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(20, 13)
        Me.Label6.TabIndex = 22
        Me.Label6.Text = "ms"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(42, 102)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(40, 13)
        Me.Label1.TabIndex = 24
        Me.Label1.Text = "Retries"
        '
        'txbOrigTimeout
        '
        Me.txbOrigTimeout.Enabled = False
        Me.txbOrigTimeout.Location = New System.Drawing.Point(93, 73)
        Me.txbOrigTimeout.Name = "txbOrigTimeout"
        Me.txbOrigTimeout.Size = New System.Drawing.Size(46, 20)
        Me.txbOrigTimeout.TabIndex = 21
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(42, 76)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(45, 13)
        Me.Label3.TabIndex = 23
        Me.Label3.Text = "Timeout"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(6, 22)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(50, 13)
        Me.Label5.TabIndex = 21
        Me.Label5.Text = "Baudrate"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(6, 49)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(73, 13)
        Me.Label4.TabIndex = 22
        Me.Label4.Text = "Bit-Parity-Stop"
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(346, 175)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(91, 23)
        Me.btnClose.TabIndex = 22
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'frmModLinkSettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(450, 210)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.gpbOriginal)
        Me.Controls.Add(Me.gpbOverride)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Name = "frmModLinkSettings"
        Me.Text = "frmModLinkSettings"
        Me.gpbOverride.ResumeLayout(False)
        Me.gpbOverride.PerformLayout()
        Me.gpbOriginal.ResumeLayout(False)
        Me.gpbOriginal.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents gpbOverride As GroupBox
    Friend WithEvents cmbOverrideBaud As ComboBox
    Friend WithEvents lblConnBaud As Label
    Friend WithEvents cmbOverrideUART As ComboBox
    Friend WithEvents lblConnUART As Label
    Friend WithEvents txbOverrideRetries As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents lblTimeoutUnit As Label
    Friend WithEvents txbOverrideTimeoutMS As TextBox
    Friend WithEvents lblTimeout As Label
    Friend WithEvents btnRestore As Button
    Friend WithEvents btnOverride As Button
    Friend WithEvents gpbOriginal As GroupBox
    Friend WithEvents btnClose As Button
    Friend WithEvents txbOrigBaud As TextBox
    Friend WithEvents txbOrigUART As TextBox
    Friend WithEvents txbOrigRetries As TextBox
    Friend WithEvents Label6 As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents txbOrigTimeout As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents lblUpdating As Label
End Class
