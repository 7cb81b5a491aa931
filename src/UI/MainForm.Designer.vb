Namespace UI
Partial Class MainForm
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        grpConnection = New GroupBox()
        lblConnState = New Label()
        btnDetect = New Button()
        btnConnect = New Button()
        nudDelay = New NumericUpDown()
        lblDelay = New Label()
        nudTimeout = New NumericUpDown()
        lblTimeout = New Label()
        chkRts = New CheckBox()
        chkDtr = New CheckBox()
        cboHandshake = New ComboBox()
        lblHandshake = New Label()
        cboStopBits = New ComboBox()
        lblStopBits = New Label()
        cboParity = New ComboBox()
        lblParity = New Label()
        cboDataBits = New ComboBox()
        lblDataBits = New Label()
        cboBaud = New ComboBox()
        lblBaud = New Label()
        btnRefreshPorts = New Button()
        cboPort = New ComboBox()
        lblPort = New Label()
        cboModel = New ComboBox()
        lblModel = New Label()
        splitMain = New SplitContainer()
        tabMain = New TabControl()
        tabMenu = New TabPage()
        gridMenu = New DataGridView()
        pnlMenuTop = New Panel()
        lblSummary = New Label()
        txtFilter = New TextBox()
        lblFilter = New Label()
        chkVerify = New CheckBox()
        chkSkipComm = New CheckBox()
        btnCancel = New Button()
        btnSaveFile = New Button()
        btnOpenFile = New Button()
        btnWriteSelected = New Button()
        btnWriteAll = New Button()
        btnReadAll = New Button()
        tabPanel = New TabPage()
        grpRaw = New GroupBox()
        lblRawHint = New Label()
        btnSendRaw = New Button()
        chkExpectReply = New CheckBox()
        txtRaw = New TextBox()
        btnReadNow = New Button()
        lblPollMs = New Label()
        nudPollMs = New NumericUpDown()
        chkPoll = New CheckBox()
        btnSetPower = New Button()
        lblPowerUnit = New Label()
        nudPower = New NumericUpDown()
        trkPower = New TrackBar()
        lblPower = New Label()
        lblPowerCaption = New Label()
        btnSetMode = New Button()
        cboMode = New ComboBox()
        lblMode = New Label()
        lblModeCaption = New Label()
        btnSetFreqB = New Button()
        txtFreqB = New TextBox()
        lblFreqB = New Label()
        lblVfoBCaption = New Label()
        btnSetFreqA = New Button()
        txtFreqA = New TextBox()
        lblFreqA = New Label()
        lblVfoACaption = New Label()
        txtLog = New TextBox()
        pnlLogTop = New Panel()
        btnClearLog = New Button()
        chkLogTraffic = New CheckBox()
        stsMain = New StatusStrip()
        lblStatus = New ToolStripStatusLabel()
        prgMain = New ToolStripProgressBar()
        tmrPoll = New Timer(components)
        tipMain = New ToolTip(components)
        mnuMain = New MenuStrip()
        mnuOptions = New ToolStripMenuItem()
        mnuTheme = New ToolStripMenuItem()
        grpConnection.SuspendLayout()
        CType(nudDelay, ComponentModel.ISupportInitialize).BeginInit()
        CType(nudTimeout, ComponentModel.ISupportInitialize).BeginInit()
        CType(splitMain, ComponentModel.ISupportInitialize).BeginInit()
        splitMain.Panel1.SuspendLayout()
        splitMain.Panel2.SuspendLayout()
        splitMain.SuspendLayout()
        tabMain.SuspendLayout()
        tabMenu.SuspendLayout()
        CType(gridMenu, ComponentModel.ISupportInitialize).BeginInit()
        pnlMenuTop.SuspendLayout()
        tabPanel.SuspendLayout()
        grpRaw.SuspendLayout()
        CType(nudPollMs, ComponentModel.ISupportInitialize).BeginInit()
        CType(nudPower, ComponentModel.ISupportInitialize).BeginInit()
        CType(trkPower, ComponentModel.ISupportInitialize).BeginInit()
        pnlLogTop.SuspendLayout()
        stsMain.SuspendLayout()
        mnuMain.SuspendLayout()
        SuspendLayout()
        ' 
        ' grpConnection
        ' 
        grpConnection.Controls.Add(lblConnState)
        grpConnection.Controls.Add(btnDetect)
        grpConnection.Controls.Add(btnConnect)
        grpConnection.Controls.Add(nudDelay)
        grpConnection.Controls.Add(lblDelay)
        grpConnection.Controls.Add(nudTimeout)
        grpConnection.Controls.Add(lblTimeout)
        grpConnection.Controls.Add(chkRts)
        grpConnection.Controls.Add(chkDtr)
        grpConnection.Controls.Add(cboHandshake)
        grpConnection.Controls.Add(lblHandshake)
        grpConnection.Controls.Add(cboStopBits)
        grpConnection.Controls.Add(lblStopBits)
        grpConnection.Controls.Add(cboParity)
        grpConnection.Controls.Add(lblParity)
        grpConnection.Controls.Add(cboDataBits)
        grpConnection.Controls.Add(lblDataBits)
        grpConnection.Controls.Add(cboBaud)
        grpConnection.Controls.Add(lblBaud)
        grpConnection.Controls.Add(btnRefreshPorts)
        grpConnection.Controls.Add(cboPort)
        grpConnection.Controls.Add(lblPort)
        grpConnection.Controls.Add(cboModel)
        grpConnection.Controls.Add(lblModel)
        grpConnection.Dock = DockStyle.Top
        grpConnection.Location = New Point(0, 0)
        grpConnection.Margin = New Padding(4, 5, 4, 5)
        grpConnection.Name = "grpConnection"
        grpConnection.Padding = New Padding(11, 13, 11, 13)
        grpConnection.Size = New Size(1691, 167)
        grpConnection.TabIndex = 0
        grpConnection.TabStop = False
        grpConnection.Text = "Connection"
        ' 
        ' lblConnState
        ' 
        lblConnState.AutoSize = True
        lblConnState.Font = New Font("Segoe UI", 9F, FontStyle.Bold)
        lblConnState.ForeColor = Color.Firebrick
        lblConnState.Location = New Point(1445, 47)
        lblConnState.Margin = New Padding(4, 0, 4, 0)
        lblConnState.Name = "lblConnState"
        lblConnState.Size = New Size(127, 25)
        lblConnState.TabIndex = 7
        lblConnState.Text = "Disconnected"
        ' 
        ' btnDetect
        ' 
        btnDetect.Location = New Point(1287, 34)
        btnDetect.Margin = New Padding(4, 5, 4, 5)
        btnDetect.Name = "btnDetect"
        btnDetect.Size = New Size(143, 45)
        btnDetect.TabIndex = 6
        btnDetect.Text = "Detect Radio"
        btnDetect.UseVisualStyleBackColor = True
        ' 
        ' btnConnect
        ' 
        btnConnect.Location = New Point(1135, 34)
        btnConnect.Margin = New Padding(4, 5, 4, 5)
        btnConnect.Name = "btnConnect"
        btnConnect.Size = New Size(143, 45)
        btnConnect.TabIndex = 5
        btnConnect.Text = "Connect"
        btnConnect.UseVisualStyleBackColor = True
        ' 
        ' nudDelay
        ' 
        nudDelay.Location = New Point(1574, 100)
        nudDelay.Margin = New Padding(4, 5, 4, 5)
        nudDelay.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        nudDelay.Name = "nudDelay"
        nudDelay.Size = New Size(79, 31)
        nudDelay.TabIndex = 23
        nudDelay.Value = New Decimal(New Integer() {20, 0, 0, 0})
        ' 
        ' lblDelay
        ' 
        lblDelay.AutoSize = True
        lblDelay.Location = New Point(1472, 107)
        lblDelay.Margin = New Padding(4, 0, 4, 0)
        lblDelay.Name = "lblDelay"
        lblDelay.Size = New Size(98, 25)
        lblDelay.TabIndex = 22
        lblDelay.Text = "Cmd delay:"
        ' 
        ' nudTimeout
        ' 
        nudTimeout.Increment = New Decimal(New Integer() {100, 0, 0, 0})
        nudTimeout.Location = New Point(1364, 100)
        nudTimeout.Margin = New Padding(4, 5, 4, 5)
        nudTimeout.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        nudTimeout.Minimum = New Decimal(New Integer() {100, 0, 0, 0})
        nudTimeout.Name = "nudTimeout"
        nudTimeout.Size = New Size(90, 31)
        nudTimeout.TabIndex = 21
        nudTimeout.Value = New Decimal(New Integer() {1000, 0, 0, 0})
        ' 
        ' lblTimeout
        ' 
        lblTimeout.AutoSize = True
        lblTimeout.Location = New Point(1282, 107)
        lblTimeout.Margin = New Padding(4, 0, 4, 0)
        lblTimeout.Name = "lblTimeout"
        lblTimeout.Size = New Size(78, 25)
        lblTimeout.TabIndex = 20
        lblTimeout.Text = "Timeout:"
        ' 
        ' chkRts
        ' 
        chkRts.AutoSize = True
        chkRts.Location = New Point(1200, 103)
        chkRts.Margin = New Padding(4, 5, 4, 5)
        chkRts.Name = "chkRts"
        chkRts.Size = New Size(63, 29)
        chkRts.TabIndex = 19
        chkRts.Text = "RTS"
        chkRts.UseVisualStyleBackColor = True
        ' 
        ' chkDtr
        ' 
        chkDtr.AutoSize = True
        chkDtr.Location = New Point(1128, 103)
        chkDtr.Margin = New Padding(4, 5, 4, 5)
        chkDtr.Name = "chkDtr"
        chkDtr.Size = New Size(66, 29)
        chkDtr.TabIndex = 18
        chkDtr.Text = "DTR"
        chkDtr.UseVisualStyleBackColor = True
        ' 
        ' cboHandshake
        ' 
        cboHandshake.DropDownStyle = ComboBoxStyle.DropDownList
        cboHandshake.FormattingEnabled = True
        cboHandshake.Location = New Point(920, 100)
        cboHandshake.Margin = New Padding(4, 5, 4, 5)
        cboHandshake.Name = "cboHandshake"
        cboHandshake.Size = New Size(190, 33)
        cboHandshake.TabIndex = 17
        ' 
        ' lblHandshake
        ' 
        lblHandshake.AutoSize = True
        lblHandshake.Location = New Point(811, 107)
        lblHandshake.Margin = New Padding(4, 0, 4, 0)
        lblHandshake.Name = "lblHandshake"
        lblHandshake.Size = New Size(104, 25)
        lblHandshake.TabIndex = 16
        lblHandshake.Text = "Handshake:"
        ' 
        ' cboStopBits
        ' 
        cboStopBits.DropDownStyle = ComboBoxStyle.DropDownList
        cboStopBits.FormattingEnabled = True
        cboStopBits.Location = New Point(662, 100)
        cboStopBits.Margin = New Padding(4, 5, 4, 5)
        cboStopBits.Name = "cboStopBits"
        cboStopBits.Size = New Size(130, 33)
        cboStopBits.TabIndex = 15
        ' 
        ' lblStopBits
        ' 
        lblStopBits.AutoSize = True
        lblStopBits.Location = New Point(571, 107)
        lblStopBits.Margin = New Padding(4, 0, 4, 0)
        lblStopBits.Name = "lblStopBits"
        lblStopBits.Size = New Size(87, 25)
        lblStopBits.TabIndex = 14
        lblStopBits.Text = "Stop bits:"
        ' 
        ' cboParity
        ' 
        cboParity.DropDownStyle = ComboBoxStyle.DropDownList
        cboParity.FormattingEnabled = True
        cboParity.Location = New Point(447, 100)
        cboParity.Margin = New Padding(4, 5, 4, 5)
        cboParity.Name = "cboParity"
        cboParity.Size = New Size(105, 33)
        cboParity.TabIndex = 13
        ' 
        ' lblParity
        ' 
        lblParity.AutoSize = True
        lblParity.Location = New Point(383, 107)
        lblParity.Margin = New Padding(4, 0, 4, 0)
        lblParity.Name = "lblParity"
        lblParity.Size = New Size(59, 25)
        lblParity.TabIndex = 12
        lblParity.Text = "Parity:"
        ' 
        ' cboDataBits
        ' 
        cboDataBits.DropDownStyle = ComboBoxStyle.DropDownList
        cboDataBits.FormattingEnabled = True
        cboDataBits.Location = New Point(301, 100)
        cboDataBits.Margin = New Padding(4, 5, 4, 5)
        cboDataBits.Name = "cboDataBits"
        cboDataBits.Size = New Size(63, 33)
        cboDataBits.TabIndex = 11
        ' 
        ' lblDataBits
        ' 
        lblDataBits.AutoSize = True
        lblDataBits.Location = New Point(210, 107)
        lblDataBits.Margin = New Padding(4, 0, 4, 0)
        lblDataBits.Name = "lblDataBits"
        lblDataBits.Size = New Size(87, 25)
        lblDataBits.TabIndex = 10
        lblDataBits.Text = "Data bits:"
        ' 
        ' cboBaud
        ' 
        cboBaud.FormattingEnabled = True
        cboBaud.Location = New Point(78, 100)
        cboBaud.Margin = New Padding(4, 5, 4, 5)
        cboBaud.Name = "cboBaud"
        cboBaud.Size = New Size(113, 33)
        cboBaud.TabIndex = 9
        ' 
        ' lblBaud
        ' 
        lblBaud.AutoSize = True
        lblBaud.Location = New Point(17, 107)
        lblBaud.Margin = New Padding(4, 0, 4, 0)
        lblBaud.Name = "lblBaud"
        lblBaud.Size = New Size(56, 25)
        lblBaud.TabIndex = 8
        lblBaud.Text = "Baud:"
        ' 
        ' btnRefreshPorts
        ' 
        btnRefreshPorts.Location = New Point(318, 38)
        btnRefreshPorts.Margin = New Padding(4, 5, 4, 5)
        btnRefreshPorts.Name = "btnRefreshPorts"
        btnRefreshPorts.Size = New Size(93, 42)
        btnRefreshPorts.TabIndex = 3
        btnRefreshPorts.Text = "Refresh"
        btnRefreshPorts.UseVisualStyleBackColor = True
        ' 
        ' cboPort
        ' 
        cboPort.FormattingEnabled = True
        cboPort.Location = New Point(418, 40)
        cboPort.Margin = New Padding(4, 5, 4, 5)
        cboPort.Name = "cboPort"
        cboPort.DropDownStyle = ComboBoxStyle.DropDownList
        cboPort.Size = New Size(700, 33)
        cboPort.TabIndex = 4
        ' 
        ' lblPort
        ' 
        lblPort.AutoSize = True
        lblPort.Location = New Point(264, 47)
        lblPort.Margin = New Padding(4, 0, 4, 0)
        lblPort.Name = "lblPort"
        lblPort.Size = New Size(48, 25)
        lblPort.TabIndex = 2
        lblPort.Text = "Port:"
        ' 
        ' cboModel
        ' 
        cboModel.DropDownStyle = ComboBoxStyle.DropDownList
        cboModel.FormattingEnabled = True
        cboModel.Location = New Point(86, 40)
        cboModel.Margin = New Padding(4, 5, 4, 5)
        cboModel.Name = "cboModel"
        cboModel.Size = New Size(155, 33)
        cboModel.TabIndex = 1
        ' 
        ' lblModel
        ' 
        lblModel.AutoSize = True
        lblModel.Location = New Point(17, 47)
        lblModel.Margin = New Padding(4, 0, 4, 0)
        lblModel.Name = "lblModel"
        lblModel.Size = New Size(62, 25)
        lblModel.TabIndex = 0
        lblModel.Text = "Radio:"
        ' 
        ' splitMain
        ' 
        splitMain.Dock = DockStyle.Fill
        splitMain.Location = New Point(0, 167)
        splitMain.Margin = New Padding(4, 5, 4, 5)
        splitMain.Name = "splitMain"
        splitMain.Orientation = Orientation.Horizontal
        ' 
        ' splitMain.Panel1
        ' 
        splitMain.Panel1.Controls.Add(tabMain)
        ' 
        ' splitMain.Panel2
        ' 
        splitMain.Panel2.Controls.Add(txtLog)
        splitMain.Panel2.Controls.Add(pnlLogTop)
        splitMain.Size = New Size(1691, 971)
        splitMain.SplitterDistance = 729
        splitMain.SplitterWidth = 7
        splitMain.TabIndex = 1
        ' 
        ' tabMain
        ' 
        tabMain.Controls.Add(tabPanel)
        tabMain.Controls.Add(tabMenu)
        tabMain.Dock = DockStyle.Fill
        tabMain.Location = New Point(0, 0)
        tabMain.Margin = New Padding(4, 5, 4, 5)
        tabMain.Name = "tabMain"
        tabMain.SelectedIndex = 0
        tabMain.Size = New Size(1691, 729)
        tabMain.TabIndex = 0
        ' 
        ' tabMenu
        ' 
        tabMenu.Controls.Add(gridMenu)
        tabMenu.Controls.Add(pnlMenuTop)
        tabMenu.Location = New Point(4, 34)
        tabMenu.Margin = New Padding(4, 5, 4, 5)
        tabMenu.Name = "tabMenu"
        tabMenu.Padding = New Padding(4, 5, 4, 5)
        tabMenu.Size = New Size(1683, 691)
        tabMenu.TabIndex = 1
        tabMenu.Text = "Menu Settings (EX)"
        tabMenu.UseVisualStyleBackColor = True
        ' 
        ' gridMenu
        ' 
        gridMenu.AllowUserToAddRows = False
        gridMenu.AllowUserToDeleteRows = False
        gridMenu.AllowUserToResizeRows = False
        gridMenu.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        gridMenu.Dock = DockStyle.Fill
        gridMenu.Location = New Point(4, 125)
        gridMenu.Margin = New Padding(4, 5, 4, 5)
        gridMenu.Name = "gridMenu"
        gridMenu.RowHeadersWidth = 24
        gridMenu.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridMenu.Size = New Size(1675, 561)
        gridMenu.TabIndex = 1
        ' 
        ' pnlMenuTop
        ' 
        pnlMenuTop.Controls.Add(lblSummary)
        pnlMenuTop.Controls.Add(txtFilter)
        pnlMenuTop.Controls.Add(lblFilter)
        pnlMenuTop.Controls.Add(chkVerify)
        pnlMenuTop.Controls.Add(chkSkipComm)
        pnlMenuTop.Controls.Add(btnCancel)
        pnlMenuTop.Controls.Add(btnSaveFile)
        pnlMenuTop.Controls.Add(btnOpenFile)
        pnlMenuTop.Controls.Add(btnWriteSelected)
        pnlMenuTop.Controls.Add(btnWriteAll)
        pnlMenuTop.Controls.Add(btnReadAll)
        pnlMenuTop.Dock = DockStyle.Top
        pnlMenuTop.Location = New Point(4, 5)
        pnlMenuTop.Margin = New Padding(4, 5, 4, 5)
        pnlMenuTop.Name = "pnlMenuTop"
        pnlMenuTop.Size = New Size(1675, 120)
        pnlMenuTop.TabIndex = 0
        ' 
        ' lblSummary
        ' 
        lblSummary.AutoSize = True
        lblSummary.Location = New Point(1023, 75)
        lblSummary.Margin = New Padding(4, 0, 4, 0)
        lblSummary.Name = "lblSummary"
        lblSummary.Size = New Size(0, 25)
        lblSummary.TabIndex = 10
        ' 
        ' txtFilter
        ' 
        txtFilter.Location = New Point(711, 68)
        txtFilter.Margin = New Padding(4, 5, 4, 5)
        txtFilter.Name = "txtFilter"
        txtFilter.Size = New Size(284, 31)
        txtFilter.TabIndex = 9
        ' 
        ' lblFilter
        ' 
        lblFilter.AutoSize = True
        lblFilter.Location = New Point(651, 75)
        lblFilter.Margin = New Padding(4, 0, 4, 0)
        lblFilter.Name = "lblFilter"
        lblFilter.Size = New Size(54, 25)
        lblFilter.TabIndex = 8
        lblFilter.Text = "Filter:"
        ' 
        ' chkVerify
        ' 
        chkVerify.AutoSize = True
        chkVerify.Checked = True
        chkVerify.CheckState = CheckState.Checked
        chkVerify.Location = New Point(366, 73)
        chkVerify.Margin = New Padding(4, 5, 4, 5)
        chkVerify.Name = "chkVerify"
        chkVerify.Size = New Size(254, 29)
        chkVerify.TabIndex = 7
        chkVerify.Text = "Verify (read back) after write"
        chkVerify.UseVisualStyleBackColor = True
        ' 
        ' chkSkipComm
        ' 
        chkSkipComm.AutoSize = True
        chkSkipComm.Checked = True
        chkSkipComm.CheckState = CheckState.Checked
        chkSkipComm.Location = New Point(11, 73)
        chkSkipComm.Margin = New Padding(4, 5, 4, 5)
        chkSkipComm.Name = "chkSkipComm"
        chkSkipComm.Size = New Size(320, 29)
        chkSkipComm.TabIndex = 6
        chkSkipComm.Text = "Don't write CAT / serial port settings"
        chkSkipComm.UseVisualStyleBackColor = True
        ' 
        ' btnCancel
        ' 
        btnCancel.Enabled = False
        btnCancel.Location = New Point(971, 10)
        btnCancel.Margin = New Padding(4, 5, 4, 5)
        btnCancel.Name = "btnCancel"
        btnCancel.Size = New Size(114, 47)
        btnCancel.TabIndex = 5
        btnCancel.Text = "Cancel"
        btnCancel.UseVisualStyleBackColor = True
        ' 
        ' btnSaveFile
        ' 
        btnSaveFile.Location = New Point(803, 10)
        btnSaveFile.Margin = New Padding(4, 5, 4, 5)
        btnSaveFile.Name = "btnSaveFile"
        btnSaveFile.Size = New Size(143, 47)
        btnSaveFile.TabIndex = 4
        btnSaveFile.Text = "Save File..."
        btnSaveFile.UseVisualStyleBackColor = True
        ' 
        ' btnOpenFile
        ' 
        btnOpenFile.Location = New Point(651, 10)
        btnOpenFile.Margin = New Padding(4, 5, 4, 5)
        btnOpenFile.Name = "btnOpenFile"
        btnOpenFile.Size = New Size(143, 47)
        btnOpenFile.TabIndex = 3
        btnOpenFile.Text = "Open File..."
        btnOpenFile.UseVisualStyleBackColor = True
        ' 
        ' btnWriteSelected
        ' 
        btnWriteSelected.FlatAppearance.BorderSize = 5
        btnWriteSelected.Location = New Point(454, 10)
        btnWriteSelected.Margin = New Padding(4, 5, 4, 5)
        btnWriteSelected.Name = "btnWriteSelected"
        btnWriteSelected.Size = New Size(171, 47)
        btnWriteSelected.TabIndex = 2
        btnWriteSelected.Text = "Write Selected"
        btnWriteSelected.UseVisualStyleBackColor = True
        ' 
        ' btnWriteAll
        ' 
        btnWriteAll.Location = New Point(231, 10)
        btnWriteAll.Margin = New Padding(4, 5, 4, 5)
        btnWriteAll.Name = "btnWriteAll"
        btnWriteAll.Size = New Size(214, 47)
        btnWriteAll.TabIndex = 1
        btnWriteAll.Text = "Write All to Radio"
        btnWriteAll.UseVisualStyleBackColor = True
        ' 
        ' btnReadAll
        ' 
        btnReadAll.Location = New Point(9, 10)
        btnReadAll.Margin = New Padding(4, 5, 4, 5)
        btnReadAll.Name = "btnReadAll"
        btnReadAll.Size = New Size(214, 47)
        btnReadAll.TabIndex = 0
        btnReadAll.Text = "Read All from Radio"
        btnReadAll.UseVisualStyleBackColor = True
        ' 
        ' tabPanel
        ' 
        tabPanel.Controls.Add(grpRaw)
        tabPanel.Controls.Add(btnReadNow)
        tabPanel.Controls.Add(lblPollMs)
        tabPanel.Controls.Add(nudPollMs)
        tabPanel.Controls.Add(chkPoll)
        tabPanel.Controls.Add(btnSetPower)
        tabPanel.Controls.Add(lblPowerUnit)
        tabPanel.Controls.Add(nudPower)
        tabPanel.Controls.Add(trkPower)
        tabPanel.Controls.Add(lblPower)
        tabPanel.Controls.Add(lblPowerCaption)
        tabPanel.Controls.Add(btnSetMode)
        tabPanel.Controls.Add(cboMode)
        tabPanel.Controls.Add(lblMode)
        tabPanel.Controls.Add(lblModeCaption)
        tabPanel.Controls.Add(btnSetFreqB)
        tabPanel.Controls.Add(txtFreqB)
        tabPanel.Controls.Add(lblFreqB)
        tabPanel.Controls.Add(lblVfoBCaption)
        tabPanel.Controls.Add(btnSetFreqA)
        tabPanel.Controls.Add(txtFreqA)
        tabPanel.Controls.Add(lblFreqA)
        tabPanel.Controls.Add(lblVfoACaption)
        tabPanel.Location = New Point(4, 34)
        tabPanel.Margin = New Padding(4, 5, 4, 5)
        tabPanel.Name = "tabPanel"
        tabPanel.Padding = New Padding(4, 5, 4, 5)
        tabPanel.Size = New Size(1683, 691)
        tabPanel.TabIndex = 0
        tabPanel.Text = "Control Panel"
        tabPanel.UseVisualStyleBackColor = True
        ' 
        ' grpRaw
        ' 
        grpRaw.Controls.Add(lblRawHint)
        grpRaw.Controls.Add(btnSendRaw)
        grpRaw.Controls.Add(chkExpectReply)
        grpRaw.Controls.Add(txtRaw)
        grpRaw.Location = New Point(29, 472)
        grpRaw.Margin = New Padding(4, 5, 4, 5)
        grpRaw.Name = "grpRaw"
        grpRaw.Padding = New Padding(4, 5, 4, 5)
        grpRaw.Size = New Size(894, 153)
        grpRaw.TabIndex = 22
        grpRaw.TabStop = False
        grpRaw.Text = "Raw CAT command"
        ' 
        ' lblRawHint
        ' 
        lblRawHint.AutoSize = True
        lblRawHint.ForeColor = Color.DimGray
        lblRawHint.Location = New Point(20, 100)
        lblRawHint.Margin = New Padding(4, 0, 4, 0)
        lblRawHint.Name = "lblRawHint"
        lblRawHint.Size = New Size(521, 25)
        lblRawHint.TabIndex = 3
        lblRawHint.Text = "Examples: FA;   MD0;   ID;   EX030108;   (the closing ; is optional)"
        ' 
        ' btnSendRaw
        ' 
        btnSendRaw.Location = New Point(614, 40)
        btnSendRaw.Margin = New Padding(4, 5, 4, 5)
        btnSendRaw.Name = "btnSendRaw"
        btnSendRaw.Size = New Size(129, 45)
        btnSendRaw.TabIndex = 2
        btnSendRaw.Text = "Send"
        btnSendRaw.UseVisualStyleBackColor = True
        ' 
        ' chkExpectReply
        ' 
        chkExpectReply.AutoSize = True
        chkExpectReply.Checked = True
        chkExpectReply.CheckState = CheckState.Checked
        chkExpectReply.Location = New Point(466, 47)
        chkExpectReply.Margin = New Padding(4, 5, 4, 5)
        chkExpectReply.Name = "chkExpectReply"
        chkExpectReply.Size = New Size(129, 29)
        chkExpectReply.TabIndex = 1
        chkExpectReply.Text = "Expect reply"
        chkExpectReply.UseVisualStyleBackColor = True
        ' 
        ' txtRaw
        ' 
        txtRaw.Font = New Font("Consolas", 10F)
        txtRaw.Location = New Point(20, 43)
        txtRaw.Margin = New Padding(4, 5, 4, 5)
        txtRaw.Name = "txtRaw"
        txtRaw.Size = New Size(427, 31)
        txtRaw.TabIndex = 0
        ' 
        ' btnReadNow
        ' 
        btnReadNow.Location = New Point(360, 395)
        btnReadNow.Margin = New Padding(4, 5, 4, 5)
        btnReadNow.Name = "btnReadNow"
        btnReadNow.Size = New Size(129, 45)
        btnReadNow.TabIndex = 21
        btnReadNow.Text = "Read Now"
        btnReadNow.UseVisualStyleBackColor = True
        ' 
        ' lblPollMs
        ' 
        lblPollMs.AutoSize = True
        lblPollMs.Location = New Point(303, 405)
        lblPollMs.Margin = New Padding(4, 0, 4, 0)
        lblPollMs.Name = "lblPollMs"
        lblPollMs.Size = New Size(36, 25)
        lblPollMs.TabIndex = 20
        lblPollMs.Text = "ms"
        ' 
        ' nudPollMs
        ' 
        nudPollMs.Increment = New Decimal(New Integer() {100, 0, 0, 0})
        nudPollMs.Location = New Point(203, 398)
        nudPollMs.Margin = New Padding(4, 5, 4, 5)
        nudPollMs.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        nudPollMs.Minimum = New Decimal(New Integer() {200, 0, 0, 0})
        nudPollMs.Name = "nudPollMs"
        nudPollMs.Size = New Size(93, 31)
        nudPollMs.TabIndex = 19
        nudPollMs.Value = New Decimal(New Integer() {1000, 0, 0, 0})
        ' 
        ' chkPoll
        ' 
        chkPoll.AutoSize = True
        chkPoll.Location = New Point(34, 402)
        chkPoll.Margin = New Padding(4, 5, 4, 5)
        chkPoll.Name = "chkPoll"
        chkPoll.Size = New Size(155, 29)
        chkPoll.TabIndex = 18
        chkPoll.Text = "Poll radio every"
        chkPoll.UseVisualStyleBackColor = True
        ' 
        ' btnSetPower
        ' 
        btnSetPower.Location = New Point(794, 312)
        btnSetPower.Margin = New Padding(4, 5, 4, 5)
        btnSetPower.Name = "btnSetPower"
        btnSetPower.Size = New Size(129, 45)
        btnSetPower.TabIndex = 17
        btnSetPower.Text = "Set Power"
        btnSetPower.UseVisualStyleBackColor = True
        ' 
        ' lblPowerUnit
        ' 
        lblPowerUnit.AutoSize = True
        lblPowerUnit.Location = New Point(706, 322)
        lblPowerUnit.Margin = New Padding(4, 0, 4, 0)
        lblPowerUnit.Name = "lblPowerUnit"
        lblPowerUnit.Size = New Size(29, 25)
        lblPowerUnit.TabIndex = 16
        lblPowerUnit.Text = "W"
        ' 
        ' nudPower
        ' 
        nudPower.Location = New Point(600, 315)
        nudPower.Margin = New Padding(4, 5, 4, 5)
        nudPower.Minimum = New Decimal(New Integer() {5, 0, 0, 0})
        nudPower.Name = "nudPower"
        nudPower.Size = New Size(100, 31)
        nudPower.TabIndex = 15
        nudPower.Value = New Decimal(New Integer() {5, 0, 0, 0})
        ' 
        ' trkPower
        ' 
        trkPower.LargeChange = 10
        trkPower.Location = New Point(306, 300)
        trkPower.Margin = New Padding(4, 5, 4, 5)
        trkPower.Maximum = 100
        trkPower.Minimum = 5
        trkPower.Name = "trkPower"
        trkPower.Size = New Size(280, 66)
        trkPower.TabIndex = 14
        trkPower.TickFrequency = 5
        trkPower.Value = 5
        ' 
        ' lblPower
        ' 
        lblPower.Font = New Font("Consolas", 18F, FontStyle.Bold)
        lblPower.ForeColor = Color.DarkRed
        lblPower.Location = New Point(129, 302)
        lblPower.Margin = New Padding(4, 0, 4, 0)
        lblPower.Name = "lblPower"
        lblPower.Size = New Size(171, 60)
        lblPower.TabIndex = 13
        lblPower.Text = "--- W"
        ' 
        ' lblPowerCaption
        ' 
        lblPowerCaption.AutoSize = True
        lblPowerCaption.Font = New Font("Segoe UI", 12F, FontStyle.Bold)
        lblPowerCaption.Location = New Point(29, 315)
        lblPowerCaption.Margin = New Padding(4, 0, 4, 0)
        lblPowerCaption.Name = "lblPowerCaption"
        lblPowerCaption.Size = New Size(85, 32)
        lblPowerCaption.TabIndex = 12
        lblPowerCaption.Text = "Power"
        ' 
        ' btnSetMode
        ' 
        btnSetMode.Location = New Point(794, 220)
        btnSetMode.Margin = New Padding(4, 5, 4, 5)
        btnSetMode.Name = "btnSetMode"
        btnSetMode.Size = New Size(129, 45)
        btnSetMode.TabIndex = 11
        btnSetMode.Text = "Set Mode"
        btnSetMode.UseVisualStyleBackColor = True
        ' 
        ' cboMode
        ' 
        cboMode.DropDownStyle = ComboBoxStyle.DropDownList
        cboMode.FormattingEnabled = True
        cboMode.Location = New Point(600, 223)
        cboMode.Margin = New Padding(4, 5, 4, 5)
        cboMode.Name = "cboMode"
        cboMode.Size = New Size(184, 33)
        cboMode.TabIndex = 10
        ' 
        ' lblMode
        ' 
        lblMode.Font = New Font("Consolas", 18F, FontStyle.Bold)
        lblMode.ForeColor = Color.DarkGreen
        lblMode.Location = New Point(129, 210)
        lblMode.Margin = New Padding(4, 0, 4, 0)
        lblMode.Name = "lblMode"
        lblMode.Size = New Size(429, 60)
        lblMode.TabIndex = 9
        lblMode.Text = "---"
        ' 
        ' lblModeCaption
        ' 
        lblModeCaption.AutoSize = True
        lblModeCaption.Font = New Font("Segoe UI", 12F, FontStyle.Bold)
        lblModeCaption.Location = New Point(29, 223)
        lblModeCaption.Margin = New Padding(4, 0, 4, 0)
        lblModeCaption.Name = "lblModeCaption"
        lblModeCaption.Size = New Size(80, 32)
        lblModeCaption.TabIndex = 8
        lblModeCaption.Text = "Mode"
        ' 
        ' btnSetFreqB
        ' 
        btnSetFreqB.Location = New Point(794, 128)
        btnSetFreqB.Margin = New Padding(4, 5, 4, 5)
        btnSetFreqB.Name = "btnSetFreqB"
        btnSetFreqB.Size = New Size(129, 45)
        btnSetFreqB.TabIndex = 7
        btnSetFreqB.Text = "Set VFO-B"
        btnSetFreqB.UseVisualStyleBackColor = True
        ' 
        ' txtFreqB
        ' 
        txtFreqB.Location = New Point(600, 132)
        txtFreqB.Margin = New Padding(4, 5, 4, 5)
        txtFreqB.Name = "txtFreqB"
        txtFreqB.Size = New Size(184, 31)
        txtFreqB.TabIndex = 6
        ' 
        ' lblFreqB
        ' 
        lblFreqB.Font = New Font("Consolas", 24F, FontStyle.Bold)
        lblFreqB.ForeColor = Color.DimGray
        lblFreqB.Location = New Point(129, 112)
        lblFreqB.Margin = New Padding(4, 0, 4, 0)
        lblFreqB.Name = "lblFreqB"
        lblFreqB.Size = New Size(429, 70)
        lblFreqB.TabIndex = 5
        lblFreqB.Text = "---.---.---"
        ' 
        ' lblVfoBCaption
        ' 
        lblVfoBCaption.AutoSize = True
        lblVfoBCaption.Font = New Font("Segoe UI", 12F, FontStyle.Bold)
        lblVfoBCaption.Location = New Point(29, 132)
        lblVfoBCaption.Margin = New Padding(4, 0, 4, 0)
        lblVfoBCaption.Name = "lblVfoBCaption"
        lblVfoBCaption.Size = New Size(85, 32)
        lblVfoBCaption.TabIndex = 4
        lblVfoBCaption.Text = "VFO-B"
        ' 
        ' btnSetFreqA
        ' 
        btnSetFreqA.Location = New Point(794, 37)
        btnSetFreqA.Margin = New Padding(4, 5, 4, 5)
        btnSetFreqA.Name = "btnSetFreqA"
        btnSetFreqA.Size = New Size(129, 45)
        btnSetFreqA.TabIndex = 3
        btnSetFreqA.Text = "Set VFO-A"
        btnSetFreqA.UseVisualStyleBackColor = True
        ' 
        ' txtFreqA
        ' 
        txtFreqA.Location = New Point(600, 40)
        txtFreqA.Margin = New Padding(4, 5, 4, 5)
        txtFreqA.Name = "txtFreqA"
        txtFreqA.Size = New Size(184, 31)
        txtFreqA.TabIndex = 2
        ' 
        ' lblFreqA
        ' 
        lblFreqA.Font = New Font("Consolas", 24F, FontStyle.Bold)
        lblFreqA.ForeColor = Color.DarkBlue
        lblFreqA.Location = New Point(129, 20)
        lblFreqA.Margin = New Padding(4, 0, 4, 0)
        lblFreqA.Name = "lblFreqA"
        lblFreqA.Size = New Size(429, 70)
        lblFreqA.TabIndex = 1
        lblFreqA.Text = "---.---.---"
        ' 
        ' lblVfoACaption
        ' 
        lblVfoACaption.AutoSize = True
        lblVfoACaption.Font = New Font("Segoe UI", 12F, FontStyle.Bold)
        lblVfoACaption.Location = New Point(29, 40)
        lblVfoACaption.Margin = New Padding(4, 0, 4, 0)
        lblVfoACaption.Name = "lblVfoACaption"
        lblVfoACaption.Size = New Size(87, 32)
        lblVfoACaption.TabIndex = 0
        lblVfoACaption.Text = "VFO-A"
        ' 
        ' txtLog
        ' 
        txtLog.BackColor = SystemColors.Window
        txtLog.Dock = DockStyle.Fill
        txtLog.Font = New Font("Consolas", 9F)
        txtLog.Location = New Point(0, 50)
        txtLog.Margin = New Padding(4, 5, 4, 5)
        txtLog.Multiline = True
        txtLog.Name = "txtLog"
        txtLog.ReadOnly = True
        txtLog.ScrollBars = ScrollBars.Vertical
        txtLog.Size = New Size(1691, 185)
        txtLog.TabIndex = 1
        txtLog.WordWrap = False
        ' 
        ' pnlLogTop
        ' 
        pnlLogTop.Controls.Add(btnClearLog)
        pnlLogTop.Controls.Add(chkLogTraffic)
        pnlLogTop.Dock = DockStyle.Top
        pnlLogTop.Location = New Point(0, 0)
        pnlLogTop.Margin = New Padding(4, 5, 4, 5)
        pnlLogTop.Name = "pnlLogTop"
        pnlLogTop.Size = New Size(1691, 50)
        pnlLogTop.TabIndex = 0
        ' 
        ' btnClearLog
        ' 
        btnClearLog.Location = New Point(286, 5)
        btnClearLog.Margin = New Padding(4, 5, 4, 5)
        btnClearLog.Name = "btnClearLog"
        btnClearLog.Size = New Size(114, 42)
        btnClearLog.TabIndex = 1
        btnClearLog.Text = "Clear Log"
        btnClearLog.UseVisualStyleBackColor = True
        ' 
        ' chkLogTraffic
        ' 
        chkLogTraffic.AutoSize = True
        chkLogTraffic.Location = New Point(11, 10)
        chkLogTraffic.Margin = New Padding(4, 5, 4, 5)
        chkLogTraffic.Name = "chkLogTraffic"
        chkLogTraffic.Size = New Size(247, 29)
        chkLogTraffic.TabIndex = 0
        chkLogTraffic.Text = "Log raw CAT traffic (TX/RX)"
        chkLogTraffic.UseVisualStyleBackColor = True
        ' 
        ' stsMain
        ' 
        stsMain.ImageScalingSize = New Size(24, 24)
        stsMain.Items.AddRange(New ToolStripItem() {lblStatus, prgMain})
        stsMain.Location = New Point(0, 1138)
        stsMain.Name = "stsMain"
        stsMain.Padding = New Padding(1, 0, 20, 0)
        stsMain.Size = New Size(1691, 32)
        stsMain.TabIndex = 2
        ' 
        ' lblStatus
        ' 
        lblStatus.Name = "lblStatus"
        lblStatus.Size = New Size(1382, 25)
        lblStatus.Spring = True
        lblStatus.Text = "Ready"
        lblStatus.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' prgMain
        ' 
        prgMain.Name = "prgMain"
        prgMain.Size = New Size(286, 24)
        ' 
        ' tmrPoll
        ' 
        tmrPoll.Interval = 1000
        ' 
        ' mnuMain
        ' 
        mnuMain.ImageScalingSize = New Size(24, 24)
        mnuMain.Items.AddRange(New ToolStripItem() {mnuOptions})
        mnuMain.Location = New Point(0, 0)
        mnuMain.Name = "mnuMain"
        mnuMain.Size = New Size(1691, 33)
        mnuMain.TabIndex = 3
        mnuMain.Text = "Main menu"
        ' 
        ' mnuOptions
        ' 
        mnuOptions.DropDownItems.AddRange(New ToolStripItem() {mnuTheme})
        mnuOptions.Name = "mnuOptions"
        mnuOptions.Size = New Size(92, 29)
        mnuOptions.Text = "&Options"
        ' 
        ' mnuTheme
        ' 
        mnuTheme.Name = "mnuTheme"
        mnuTheme.Size = New Size(270, 34)
        mnuTheme.Text = "Color &Theme"
        ' 
        ' MainForm
        ' 
        AutoScaleDimensions = New SizeF(10F, 25F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1691, 1170)
        Controls.Add(splitMain)
        Controls.Add(grpConnection)
        Controls.Add(stsMain)
        Controls.Add(mnuMain)
        MainMenuStrip = mnuMain
        Margin = New Padding(4, 5, 4, 5)
        MinimumSize = New Size(1715, 964)
        Name = "MainForm"
        StartPosition = FormStartPosition.CenterScreen
        Text = "Yaesu CAT Control - Menu Backup / Restore"
        grpConnection.ResumeLayout(False)
        grpConnection.PerformLayout()
        CType(nudDelay, ComponentModel.ISupportInitialize).EndInit()
        CType(nudTimeout, ComponentModel.ISupportInitialize).EndInit()
        splitMain.Panel1.ResumeLayout(False)
        splitMain.Panel2.ResumeLayout(False)
        splitMain.Panel2.PerformLayout()
        CType(splitMain, ComponentModel.ISupportInitialize).EndInit()
        splitMain.ResumeLayout(False)
        tabMain.ResumeLayout(False)
        tabMenu.ResumeLayout(False)
        CType(gridMenu, ComponentModel.ISupportInitialize).EndInit()
        pnlMenuTop.ResumeLayout(False)
        pnlMenuTop.PerformLayout()
        tabPanel.ResumeLayout(False)
        tabPanel.PerformLayout()
        grpRaw.ResumeLayout(False)
        grpRaw.PerformLayout()
        CType(nudPollMs, ComponentModel.ISupportInitialize).EndInit()
        CType(nudPower, ComponentModel.ISupportInitialize).EndInit()
        CType(trkPower, ComponentModel.ISupportInitialize).EndInit()
        pnlLogTop.ResumeLayout(False)
        pnlLogTop.PerformLayout()
        stsMain.ResumeLayout(False)
        stsMain.PerformLayout()
        mnuMain.ResumeLayout(False)
        mnuMain.PerformLayout()
        ResumeLayout(False)
        PerformLayout()
    End Sub

End Class
End Namespace
