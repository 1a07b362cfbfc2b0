Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(frmMain))
        MainMenuStrip1 = New MenuStrip()
        FileToolStripMenuItem = New ToolStripMenuItem()
        SaveToolStripMenuItem = New ToolStripMenuItem()
        SaveAsToolStripMenuItem = New ToolStripMenuItem()
        ExitToolStripMenuItem = New ToolStripMenuItem()
        CommunicationToolStripMenuItem = New ToolStripMenuItem()
        RefreshToolStripMenuItem = New ToolStripMenuItem()
        ToolsToolStripMenuItem = New ToolStripMenuItem()
        SettingsToolStripMenuItem = New ToolStripMenuItem()
        HelpToolStripMenuItem = New ToolStripMenuItem()
        HelpToolStripMenuItem1 = New ToolStripMenuItem()
        AboutToolStripMenuItem = New ToolStripMenuItem()
        StatusStrip1 = New StatusStrip()
        tssLbAppStatusLabel = New ToolStripStatusLabel()
        tssLblAppStatus = New ToolStripStatusLabel()
        tssLblCommunication = New ToolStripStatusLabel()
        tssCommStatus = New ToolStripStatusLabel()
        tssPrgCommunication = New ToolStripProgressBar()
        ToolStrip1 = New ToolStrip()
        btnConnect = New ToolStripButton()
        btnRefresh = New ToolStripButton()
        ToolStripSeparator1 = New ToolStripSeparator()
        btnSettings = New ToolStripButton()
        ToolStripSeparator2 = New ToolStripSeparator()
        btnHelp = New ToolStripButton()
        SplitContainer1 = New SplitContainer()
        gpbModLink = New GroupBox()
        btnChangeModLinkParameters = New Button()
        txbLinkVersion = New TextBox()
        lblLinkVersion = New Label()
        txbLinkParameters = New TextBox()
        lblLinkParameter = New Label()
        txbLinkMode = New TextBox()
        lblLinkMode = New Label()
        txbLinkStatus = New TextBox()
        lblLinkStatus = New Label()
        gpbRequests = New GroupBox()
        btnRemoveRequest = New Button()
        btnAddRequest = New Button()
        dgvRequests = New DataGridView()
        ContextMenuRequests = New ContextMenuStrip(components)
        AddToolStripMenuItem = New ToolStripMenuItem()
        DuplicateToolStripMenuItem = New ToolStripMenuItem()
        RemoveToolStripMenuItem = New ToolStripMenuItem()
        gpbTelegrams = New GroupBox()
        dgvValues = New DataGridView()
        ContextMenuValues = New ContextMenuStrip(components)
        InfoToolStripMenuItem = New ToolStripMenuItem()
        FileSystemWatcher1 = New IO.FileSystemWatcher()
        RefreshTimer = New Timer(components)
        ImgLstConnect = New ImageList(components)
        CommTimer = New Timer(components)
        pbxBelrarex = New PictureBox()
        MainMenuStrip1.SuspendLayout()
        StatusStrip1.SuspendLayout()
        ToolStrip1.SuspendLayout()
        CType(SplitContainer1, ComponentModel.ISupportInitialize).BeginInit()
        SplitContainer1.Panel1.SuspendLayout()
        SplitContainer1.Panel2.SuspendLayout()
        SplitContainer1.SuspendLayout()
        gpbModLink.SuspendLayout()
        gpbRequests.SuspendLayout()
        CType(dgvRequests, ComponentModel.ISupportInitialize).BeginInit()
        ContextMenuRequests.SuspendLayout()
        gpbTelegrams.SuspendLayout()
        CType(dgvValues, ComponentModel.ISupportInitialize).BeginInit()
        ContextMenuValues.SuspendLayout()
        CType(FileSystemWatcher1, ComponentModel.ISupportInitialize).BeginInit()
        CType(pbxBelrarex, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' MainMenuStrip1
        ' 
        MainMenuStrip1.ImageScalingSize = New Size(20, 20)
        MainMenuStrip1.Items.AddRange(New ToolStripItem() {FileToolStripMenuItem, CommunicationToolStripMenuItem, ToolsToolStripMenuItem, HelpToolStripMenuItem})
        MainMenuStrip1.Location = New Point(0, 0)
        MainMenuStrip1.Name = "MainMenuStrip1"
        MainMenuStrip1.Padding = New Padding(4, 2, 0, 2)
        MainMenuStrip1.Size = New Size(829, 24)
        MainMenuStrip1.TabIndex = 0
        MainMenuStrip1.Text = "MenuStrip1"
        ' 
        ' FileToolStripMenuItem
        ' 
        FileToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {SaveToolStripMenuItem, SaveAsToolStripMenuItem, ExitToolStripMenuItem})
        FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        FileToolStripMenuItem.Size = New Size(37, 20)
        FileToolStripMenuItem.Text = "File"
        ' 
        ' SaveToolStripMenuItem
        ' 
        SaveToolStripMenuItem.Image = My.Resources.Resources.Save16_16
        SaveToolStripMenuItem.Name = "SaveToolStripMenuItem"
        SaveToolStripMenuItem.Size = New Size(123, 22)
        SaveToolStripMenuItem.Text = "Save"
        ' 
        ' SaveAsToolStripMenuItem
        ' 
        SaveAsToolStripMenuItem.Image = My.Resources.Resources.Save16_16
        SaveAsToolStripMenuItem.Name = "SaveAsToolStripMenuItem"
        SaveAsToolStripMenuItem.Size = New Size(123, 22)
        SaveAsToolStripMenuItem.Text = "Save As..."
        SaveAsToolStripMenuItem.Visible = False
        ' 
        ' ExitToolStripMenuItem
        ' 
        ExitToolStripMenuItem.Image = My.Resources.Resources.CloseIcon
        ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        ExitToolStripMenuItem.Size = New Size(123, 22)
        ExitToolStripMenuItem.Text = "Exit"
        ' 
        ' CommunicationToolStripMenuItem
        ' 
        CommunicationToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {RefreshToolStripMenuItem})
        CommunicationToolStripMenuItem.Name = "CommunicationToolStripMenuItem"
        CommunicationToolStripMenuItem.Size = New Size(106, 20)
        CommunicationToolStripMenuItem.Text = "Communication"
        CommunicationToolStripMenuItem.Visible = False
        ' 
        ' RefreshToolStripMenuItem
        ' 
        RefreshToolStripMenuItem.Name = "RefreshToolStripMenuItem"
        RefreshToolStripMenuItem.Size = New Size(113, 22)
        RefreshToolStripMenuItem.Text = "Refresh"
        ' 
        ' ToolsToolStripMenuItem
        ' 
        ToolsToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {SettingsToolStripMenuItem})
        ToolsToolStripMenuItem.Name = "ToolsToolStripMenuItem"
        ToolsToolStripMenuItem.Size = New Size(46, 20)
        ToolsToolStripMenuItem.Text = "Tools"
        ' 
        ' SettingsToolStripMenuItem
        ' 
        SettingsToolStripMenuItem.Image = My.Resources.Resources.Settings2
        SettingsToolStripMenuItem.Name = "SettingsToolStripMenuItem"
        SettingsToolStripMenuItem.Size = New Size(116, 22)
        SettingsToolStripMenuItem.Text = "Settings"
        ' 
        ' HelpToolStripMenuItem
        ' 
        HelpToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {HelpToolStripMenuItem1, AboutToolStripMenuItem})
        HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        HelpToolStripMenuItem.Size = New Size(44, 20)
        HelpToolStripMenuItem.Text = "Help"
        ' 
        ' HelpToolStripMenuItem1
        ' 
        HelpToolStripMenuItem1.Image = My.Resources.Resources.Icon_info
        HelpToolStripMenuItem1.Name = "HelpToolStripMenuItem1"
        HelpToolStripMenuItem1.Size = New Size(107, 22)
        HelpToolStripMenuItem1.Text = "Help"
        ' 
        ' AboutToolStripMenuItem
        ' 
        AboutToolStripMenuItem.Image = My.Resources.Resources.AboutIcon
        AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        AboutToolStripMenuItem.Size = New Size(107, 22)
        AboutToolStripMenuItem.Text = "About"
        ' 
        ' StatusStrip1
        ' 
        StatusStrip1.ImageScalingSize = New Size(20, 20)
        StatusStrip1.Items.AddRange(New ToolStripItem() {tssLbAppStatusLabel, tssLblAppStatus, tssLblCommunication, tssCommStatus, tssPrgCommunication})
        StatusStrip1.Location = New Point(0, 609)
        StatusStrip1.Name = "StatusStrip1"
        StatusStrip1.Size = New Size(829, 35)
        StatusStrip1.TabIndex = 1
        StatusStrip1.Text = "StatusStrip1"
        ' 
        ' tssLbAppStatusLabel
        ' 
        tssLbAppStatusLabel.Name = "tssLbAppStatusLabel"
        tssLbAppStatusLabel.Size = New Size(102, 30)
        tssLbAppStatusLabel.Text = "Application status"
        ' 
        ' tssLblAppStatus
        ' 
        tssLblAppStatus.AutoSize = False
        tssLblAppStatus.BorderSides = ToolStripStatusLabelBorderSides.All
        tssLblAppStatus.ImageScaling = ToolStripItemImageScaling.None
        tssLblAppStatus.Name = "tssLblAppStatus"
        tssLblAppStatus.Size = New Size(160, 30)
        tssLblAppStatus.Text = "Not set"
        tssLblAppStatus.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' tssLblCommunication
        ' 
        tssLblCommunication.Name = "tssLblCommunication"
        tssLblCommunication.Size = New Size(47, 30)
        tssLblCommunication.Text = "Activity"
        ' 
        ' tssCommStatus
        ' 
        tssCommStatus.AutoSize = False
        tssCommStatus.Name = "tssCommStatus"
        tssCommStatus.Size = New Size(270, 30)
        tssCommStatus.Text = "tssCommStatus"
        tssCommStatus.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' tssPrgCommunication
        ' 
        tssPrgCommunication.Name = "tssPrgCommunication"
        tssPrgCommunication.Size = New Size(100, 29)
        tssPrgCommunication.Style = ProgressBarStyle.Continuous
        tssPrgCommunication.Visible = False
        ' 
        ' ToolStrip1
        ' 
        ToolStrip1.ImageScalingSize = New Size(20, 20)
        ToolStrip1.Items.AddRange(New ToolStripItem() {btnConnect, btnRefresh, ToolStripSeparator1, btnSettings, ToolStripSeparator2, btnHelp})
        ToolStrip1.Location = New Point(0, 24)
        ToolStrip1.Name = "ToolStrip1"
        ToolStrip1.Size = New Size(829, 27)
        ToolStrip1.TabIndex = 11
        ToolStrip1.Text = "ToolStrip1"
        ' 
        ' btnConnect
        ' 
        btnConnect.DisplayStyle = ToolStripItemDisplayStyle.Image
        btnConnect.Image = CType(resources.GetObject("btnConnect.Image"), Image)
        btnConnect.ImageTransparentColor = Color.Magenta
        btnConnect.Name = "btnConnect"
        btnConnect.Size = New Size(24, 24)
        btnConnect.Text = "ToolStripButton1"
        btnConnect.ToolTipText = "Connect"
        ' 
        ' btnRefresh
        ' 
        btnRefresh.DisplayStyle = ToolStripItemDisplayStyle.Image
        btnRefresh.Image = CType(resources.GetObject("btnRefresh.Image"), Image)
        btnRefresh.ImageTransparentColor = Color.Magenta
        btnRefresh.Name = "btnRefresh"
        btnRefresh.Size = New Size(24, 24)
        btnRefresh.Text = "Refresh"
        btnRefresh.Visible = False
        ' 
        ' ToolStripSeparator1
        ' 
        ToolStripSeparator1.Name = "ToolStripSeparator1"
        ToolStripSeparator1.Size = New Size(6, 27)
        ' 
        ' btnSettings
        ' 
        btnSettings.DisplayStyle = ToolStripItemDisplayStyle.Image
        btnSettings.Image = CType(resources.GetObject("btnSettings.Image"), Image)
        btnSettings.ImageTransparentColor = Color.Magenta
        btnSettings.Name = "btnSettings"
        btnSettings.Size = New Size(24, 24)
        btnSettings.Text = "Settings"
        ' 
        ' ToolStripSeparator2
        ' 
        ToolStripSeparator2.Name = "ToolStripSeparator2"
        ToolStripSeparator2.Size = New Size(6, 27)
        ' 
        ' btnHelp
        ' 
        btnHelp.DisplayStyle = ToolStripItemDisplayStyle.Image
        btnHelp.Image = CType(resources.GetObject("btnHelp.Image"), Image)
        btnHelp.ImageTransparentColor = Color.Magenta
        btnHelp.Name = "btnHelp"
        btnHelp.Size = New Size(24, 24)
        btnHelp.Text = "Help"
        ' 
        ' SplitContainer1
        ' 
        SplitContainer1.Dock = DockStyle.Fill
        SplitContainer1.Location = New Point(0, 51)
        SplitContainer1.Name = "SplitContainer1"
        SplitContainer1.Orientation = Orientation.Horizontal
        ' 
        ' SplitContainer1.Panel1
        ' 
        SplitContainer1.Panel1.Controls.Add(gpbModLink)
        SplitContainer1.Panel1.Controls.Add(gpbRequests)
        ' 
        ' SplitContainer1.Panel2
        ' 
        SplitContainer1.Panel2.Controls.Add(gpbTelegrams)
        SplitContainer1.Size = New Size(829, 558)
        SplitContainer1.SplitterDistance = 222
        SplitContainer1.TabIndex = 12
        ' 
        ' gpbModLink
        ' 
        gpbModLink.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        gpbModLink.Controls.Add(btnChangeModLinkParameters)
        gpbModLink.Controls.Add(txbLinkVersion)
        gpbModLink.Controls.Add(lblLinkVersion)
        gpbModLink.Controls.Add(txbLinkParameters)
        gpbModLink.Controls.Add(lblLinkParameter)
        gpbModLink.Controls.Add(txbLinkMode)
        gpbModLink.Controls.Add(lblLinkMode)
        gpbModLink.Controls.Add(txbLinkStatus)
        gpbModLink.Controls.Add(lblLinkStatus)
        gpbModLink.Location = New Point(12, 5)
        gpbModLink.Name = "gpbModLink"
        gpbModLink.Size = New Size(804, 44)
        gpbModLink.TabIndex = 13
        gpbModLink.TabStop = False
        gpbModLink.Text = "ModLink"
        ' 
        ' btnChangeModLinkParameters
        ' 
        btnChangeModLinkParameters.Enabled = False
        btnChangeModLinkParameters.Location = New Point(560, 15)
        btnChangeModLinkParameters.Name = "btnChangeModLinkParameters"
        btnChangeModLinkParameters.Size = New Size(75, 23)
        btnChangeModLinkParameters.TabIndex = 8
        btnChangeModLinkParameters.Text = "Change..."
        btnChangeModLinkParameters.UseVisualStyleBackColor = True
        ' 
        ' txbLinkVersion
        ' 
        txbLinkVersion.Location = New Point(711, 17)
        txbLinkVersion.Name = "txbLinkVersion"
        txbLinkVersion.ReadOnly = True
        txbLinkVersion.Size = New Size(87, 20)
        txbLinkVersion.TabIndex = 7
        ' 
        ' lblLinkVersion
        ' 
        lblLinkVersion.AutoSize = True
        lblLinkVersion.Location = New Point(663, 20)
        lblLinkVersion.Name = "lblLinkVersion"
        lblLinkVersion.Size = New Size(42, 13)
        lblLinkVersion.TabIndex = 6
        lblLinkVersion.Text = "Version"
        ' 
        ' txbLinkParameters
        ' 
        txbLinkParameters.Location = New Point(467, 17)
        txbLinkParameters.Name = "txbLinkParameters"
        txbLinkParameters.ReadOnly = True
        txbLinkParameters.Size = New Size(87, 20)
        txbLinkParameters.TabIndex = 5
        ' 
        ' lblLinkParameter
        ' 
        lblLinkParameter.AutoSize = True
        lblLinkParameter.Location = New Point(406, 20)
        lblLinkParameter.Name = "lblLinkParameter"
        lblLinkParameter.Size = New Size(55, 13)
        lblLinkParameter.TabIndex = 4
        lblLinkParameter.Text = "Parameter"
        ' 
        ' txbLinkMode
        ' 
        txbLinkMode.Location = New Point(265, 17)
        txbLinkMode.Name = "txbLinkMode"
        txbLinkMode.ReadOnly = True
        txbLinkMode.Size = New Size(115, 20)
        txbLinkMode.TabIndex = 3
        ' 
        ' lblLinkMode
        ' 
        lblLinkMode.AutoSize = True
        lblLinkMode.Location = New Point(225, 20)
        lblLinkMode.Name = "lblLinkMode"
        lblLinkMode.Size = New Size(34, 13)
        lblLinkMode.TabIndex = 2
        lblLinkMode.Text = "Mode"
        ' 
        ' txbLinkStatus
        ' 
        txbLinkStatus.Location = New Point(71, 17)
        txbLinkStatus.Name = "txbLinkStatus"
        txbLinkStatus.ReadOnly = True
        txbLinkStatus.Size = New Size(115, 20)
        txbLinkStatus.TabIndex = 1
        ' 
        ' lblLinkStatus
        ' 
        lblLinkStatus.AutoSize = True
        lblLinkStatus.Location = New Point(7, 20)
        lblLinkStatus.Name = "lblLinkStatus"
        lblLinkStatus.Size = New Size(58, 13)
        lblLinkStatus.TabIndex = 0
        lblLinkStatus.Text = "Link status"
        ' 
        ' gpbRequests
        ' 
        gpbRequests.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        gpbRequests.Controls.Add(btnRemoveRequest)
        gpbRequests.Controls.Add(btnAddRequest)
        gpbRequests.Controls.Add(dgvRequests)
        gpbRequests.Location = New Point(13, 55)
        gpbRequests.Name = "gpbRequests"
        gpbRequests.Size = New Size(804, 164)
        gpbRequests.TabIndex = 0
        gpbRequests.TabStop = False
        gpbRequests.Text = "Requests"
        ' 
        ' btnRemoveRequest
        ' 
        btnRemoveRequest.Location = New Point(87, 19)
        btnRemoveRequest.Name = "btnRemoveRequest"
        btnRemoveRequest.Size = New Size(75, 23)
        btnRemoveRequest.TabIndex = 16
        btnRemoveRequest.Text = "Remove"
        btnRemoveRequest.UseVisualStyleBackColor = True
        ' 
        ' btnAddRequest
        ' 
        btnAddRequest.Location = New Point(6, 19)
        btnAddRequest.Name = "btnAddRequest"
        btnAddRequest.Size = New Size(75, 23)
        btnAddRequest.TabIndex = 15
        btnAddRequest.Text = "Add"
        btnAddRequest.UseVisualStyleBackColor = True
        ' 
        ' dgvRequests
        ' 
        dgvRequests.AllowUserToAddRows = False
        dgvRequests.AllowUserToResizeRows = False
        dgvRequests.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        dgvRequests.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        dgvRequests.ContextMenuStrip = ContextMenuRequests
        dgvRequests.EditMode = DataGridViewEditMode.EditOnEnter
        dgvRequests.Location = New Point(3, 48)
        dgvRequests.MultiSelect = False
        dgvRequests.Name = "dgvRequests"
        dgvRequests.RowHeadersVisible = False
        dgvRequests.RowHeadersWidth = 51
        dgvRequests.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvRequests.Size = New Size(798, 113)
        dgvRequests.TabIndex = 14
        ' 
        ' ContextMenuRequests
        ' 
        ContextMenuRequests.ImageScalingSize = New Size(20, 20)
        ContextMenuRequests.Items.AddRange(New ToolStripItem() {AddToolStripMenuItem, DuplicateToolStripMenuItem, RemoveToolStripMenuItem})
        ContextMenuRequests.Name = "ContextMenuRequests"
        ContextMenuRequests.Size = New Size(125, 70)
        ' 
        ' AddToolStripMenuItem
        ' 
        AddToolStripMenuItem.Name = "AddToolStripMenuItem"
        AddToolStripMenuItem.Size = New Size(124, 22)
        AddToolStripMenuItem.Text = "Add"
        ' 
        ' DuplicateToolStripMenuItem
        ' 
        DuplicateToolStripMenuItem.Name = "DuplicateToolStripMenuItem"
        DuplicateToolStripMenuItem.Size = New Size(124, 22)
        DuplicateToolStripMenuItem.Text = "Duplicate"
        ' 
        ' RemoveToolStripMenuItem
        ' 
        RemoveToolStripMenuItem.Name = "RemoveToolStripMenuItem"
        RemoveToolStripMenuItem.Size = New Size(124, 22)
        RemoveToolStripMenuItem.Text = "Remove"
        ' 
        ' gpbTelegrams
        ' 
        gpbTelegrams.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        gpbTelegrams.Controls.Add(dgvValues)
        gpbTelegrams.Location = New Point(13, 3)
        gpbTelegrams.Name = "gpbTelegrams"
        gpbTelegrams.Size = New Size(804, 324)
        gpbTelegrams.TabIndex = 1
        gpbTelegrams.TabStop = False
        gpbTelegrams.Text = "Read values"
        ' 
        ' dgvValues
        ' 
        dgvValues.AllowUserToAddRows = False
        dgvValues.AllowUserToDeleteRows = False
        dgvValues.AllowUserToResizeRows = False
        dgvValues.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        dgvValues.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        dgvValues.ContextMenuStrip = ContextMenuValues
        dgvValues.Location = New Point(3, 14)
        dgvValues.Name = "dgvValues"
        dgvValues.RowHeadersVisible = False
        dgvValues.RowHeadersWidth = 51
        dgvValues.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvValues.Size = New Size(798, 315)
        dgvValues.TabIndex = 2
        ' 
        ' ContextMenuValues
        ' 
        ContextMenuValues.ImageScalingSize = New Size(20, 20)
        ContextMenuValues.Items.AddRange(New ToolStripItem() {InfoToolStripMenuItem})
        ContextMenuValues.Name = "ContextMenuValues"
        ContextMenuValues.Size = New Size(181, 48)
        ' 
        ' InfoToolStripMenuItem
        ' 
        InfoToolStripMenuItem.Name = "InfoToolStripMenuItem"
        InfoToolStripMenuItem.Size = New Size(180, 22)
        InfoToolStripMenuItem.Text = "Info..."
        ' 
        ' FileSystemWatcher1
        ' 
        FileSystemWatcher1.EnableRaisingEvents = True
        FileSystemWatcher1.SynchronizingObject = Me
        ' 
        ' RefreshTimer
        ' 
        RefreshTimer.Interval = 200
        ' 
        ' ImgLstConnect
        ' 
        ImgLstConnect.ImageStream = CType(resources.GetObject("ImgLstConnect.ImageStream"), ImageListStreamer)
        ImgLstConnect.TransparentColor = Color.Transparent
        ImgLstConnect.Images.SetKeyName(0, "disconnected.png")
        ImgLstConnect.Images.SetKeyName(1, "connected.png")
        ' 
        ' CommTimer
        ' 
        CommTimer.Interval = 1000
        ' 
        ' pbxBelrarex
        ' 
        pbxBelrarex.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        pbxBelrarex.BackColor = Color.White
        pbxBelrarex.Image = CType(resources.GetObject("pbxBelrarex.Image"), Image)
        pbxBelrarex.InitialImage = Nothing
        pbxBelrarex.Location = New Point(705, 0)
        pbxBelrarex.Name = "pbxBelrarex"
        pbxBelrarex.Size = New Size(124, 23)
        pbxBelrarex.SizeMode = PictureBoxSizeMode.Zoom
        pbxBelrarex.TabIndex = 10
        pbxBelrarex.TabStop = False
        ' 
        ' frmMain
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(829, 644)
        Controls.Add(SplitContainer1)
        Controls.Add(ToolStrip1)
        Controls.Add(pbxBelrarex)
        Controls.Add(StatusStrip1)
        Controls.Add(MainMenuStrip1)
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        Name = "frmMain"
        Text = "Form1"
        MainMenuStrip1.ResumeLayout(False)
        MainMenuStrip1.PerformLayout()
        StatusStrip1.ResumeLayout(False)
        StatusStrip1.PerformLayout()
        ToolStrip1.ResumeLayout(False)
        ToolStrip1.PerformLayout()
        SplitContainer1.Panel1.ResumeLayout(False)
        SplitContainer1.Panel2.ResumeLayout(False)
        CType(SplitContainer1, ComponentModel.ISupportInitialize).EndInit()
        SplitContainer1.ResumeLayout(False)
        gpbModLink.ResumeLayout(False)
        gpbModLink.PerformLayout()
        gpbRequests.ResumeLayout(False)
        CType(dgvRequests, ComponentModel.ISupportInitialize).EndInit()
        ContextMenuRequests.ResumeLayout(False)
        gpbTelegrams.ResumeLayout(False)
        CType(dgvValues, ComponentModel.ISupportInitialize).EndInit()
        ContextMenuValues.ResumeLayout(False)
        CType(FileSystemWatcher1, ComponentModel.ISupportInitialize).EndInit()
        CType(pbxBelrarex, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub
    Friend WithEvents MainMenuStrip1 As MenuStrip
    Friend WithEvents FileToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ExitToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolsToolStripMenuItem As ToolStripMenuItem
End Class
