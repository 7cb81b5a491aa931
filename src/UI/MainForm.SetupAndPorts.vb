' Handles the form's construction, its load and close, the round trip between saved settings and
' the controls, and keeping the COM-port list current. The constructor builds the grid, menus and
' tooltips and wires the CAT traffic and port-scan handlers. Load fills the serial-option combos,
' reads radio definitions from a folder beside the executable, refreshes the ports, applies the
' saved settings and reselects the last model. Device-change messages restart a one-second timer,
' and its tick re-reads the ports, logs what changed and disconnects if the open port vanished.
' Closing is refused while _busy is set, and otherwise writes the controls back into _settings
' before disposing _cat.
Imports System.IO
Imports System.IO.Ports
Imports System.Threading
Imports YaesuCatControl.Cat
Imports YaesuCatControl.Radio

Namespace UI
    Partial Public Class MainForm
        Inherits System.Windows.Forms.Form

#Region "State"

        Private ReadOnly _cat As New CatPort()
        ''' <summary>
        ''' Loaded when the field is initialised, before the constructor body runs, so ApplyTheme in
        ''' the constructor and ApplySettingsToUi in Load can both read it.
        ''' </summary>
        Private _settings As AppSettings = AppSettings.Load()
        ''' <summary>
        ''' Empty until Load replaces it with the definitions found on disk.
        ''' </summary>
        Private _definitions As New List(Of RadioDefinition)()
        Private ReadOnly _binding As New BindingSource()
        Private _allRows As New List(Of MenuRow)()
        Private _loadedFileName As String = ""
        Private _connStateText As String
        Private _connStateColor As Color = Color.Firebrick

        Private ReadOnly _presetButtons As New List(Of Button)()

        ''' <summary>
        ''' Columns bind to row properties through DataPropertyName. Only colValue is left without
        ''' ReadOnly, so it is the one editable cell in each row.
        ''' </summary>
        Private ReadOnly colNumber As New DataGridViewTextBoxColumn() With {
            .Name = "colNumber", .DataPropertyName = "Number", .HeaderText = "Menu #", .ReadOnly = True}
        Private ReadOnly colGroup As New DataGridViewTextBoxColumn() With {
            .Name = "colGroup", .DataPropertyName = "Group", .HeaderText = "Group", .ReadOnly = True}
        Private ReadOnly colName As New DataGridViewTextBoxColumn() With {
            .Name = "colName", .DataPropertyName = "Name", .HeaderText = "Function", .ReadOnly = True}
        Private ReadOnly colValue As New DataGridViewTextBoxColumn() With {
            .Name = "colValue", .DataPropertyName = "Value", .HeaderText = "Value (P2)"}
        Private ReadOnly colStatus As New DataGridViewTextBoxColumn() With {
            .Name = "colStatus", .DataPropertyName = "Status", .HeaderText = "Status", .ReadOnly = True}
        Private ReadOnly colDescription As New DataGridViewTextBoxColumn() With {
            .Name = "colDescription", .DataPropertyName = "Description", .HeaderText = "Parameter (from manual)",
            .ReadOnly = True, .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill}

        ''' <summary>
        ''' Acts as a debounce. WndProc restarts it on every device event, so it ticks once, one
        ''' second after the last event in a burst.
        ''' </summary>
        Private ReadOnly tmrPortScan As New System.Windows.Forms.Timer() With {.Interval = 1000}

#End Region

#Region "Setup"

        Public Sub New()
            InitializeComponent()

            ' If no resource has this exact manifest name, the stream is Nothing and the form
            ' keeps its default icon.
            Using s = GetType(MainForm).Assembly.GetManifestResourceStream("YaesuCatControl.AppIcon.ico")
                If s IsNot Nothing Then Me.Icon = New Icon(s)
            End Using

            BuildGridColumns()
            SetCueBanner(txtFilter, "number, name, group or status")
            SetCueBanner(txtFreqA, "MHz, e.g. 14.074")
            SetCueBanner(txtFreqB, "MHz, e.g. 7.074")
            BuildPresetBar()
            BuildHelpMenu()
            BuildThemeMenu()
            ApplyTheme(_settings.ThemeName)

            AddHandler _cat.Traffic, AddressOf OnCatTraffic
            AddHandler tmrPortScan.Tick, AddressOf tmrPortScan_Tick

            gridMenu.DataSource = _binding
            ' DoubleBuffered is a protected member of Control, so it is reached through reflection
            ' with the NonPublic flag. The ?. skips the call if the property is not found.
            Dim dbProp = GetType(DataGridView).GetProperty(
                "DoubleBuffered",
                Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            dbProp?.SetValue(gridMenu, True)

            tipMain.SetToolTip(chkSkipComm,
                "CAT RATE / CAT TOT / CAT RTS / 232C items are not written." & Environment.NewLine &
                "Writing a different CAT RATE would change the baud rate in the middle of the restore.")
            tipMain.SetToolTip(chkVerify, "After each item is written it is read back and compared.")
            tipMain.SetToolTip(chkDtr, "Leave off unless required. DTR/RTS can be assigned to PTT or CW keying in the radio menu.")
            tipMain.SetToolTip(chkRts, "Leave off unless required. DTR/RTS can be assigned to PTT or CW keying in the radio menu.")
            tipMain.SetToolTip(nudDelay, "Pause after every command, in milliseconds. Increase if the radio misses commands.")
            tipMain.SetToolTip(nudTimeout, "How long to wait for the radio to answer, in milliseconds.")
            tipMain.SetToolTip(btnRefreshPorts, "Re-read the COM ports (the list also updates by itself when a port is added or removed).")
            tipMain.SetToolTip(btnDetect, "Sends ID; and selects the matching radio model.")
            tipMain.SetToolTip(btnSetPower, "Sends PCnnn; - the radio may limit the power further by band or mode.")
            tipMain.SetToolTip(trkPower, "Choose the power, then click Set Power (or press Enter in the number box).")
        End Sub

        Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
            ' Baud rates and data bits are added as strings so that the ToString values assigned
            ' in ApplySettingsToUi match them. Parity and Handshake are added as boxed enum
            ' values, which SelectedItem matches by equality.
            cboBaud.Items.AddRange(BaudRates.Select(Of Object)(Function(b) b.ToString()).ToArray())
            cboDataBits.Items.AddRange(New Object() {"7", "8"})
            cboParity.Items.AddRange([Enum].GetValues(GetType(Parity)).Cast(Of Object)().ToArray())
            ' StopBits.None is not offered, so a saved None falls back to Two in
            ' ApplySettingsToUi.
            cboStopBits.Items.AddRange(New Object() {StopBits.One, StopBits.Two, StopBits.OnePointFive})
            cboHandshake.Items.AddRange([Enum].GetValues(GetType(Handshake)).Cast(Of Object)().ToArray())

            Dim errors As New List(Of String)()
            ' Problems are collected into errors rather than stopping the load, and each message
            ' is logged below.
            _definitions = RadioDefinition.LoadAll(Path.Combine(AppContext.BaseDirectory, "RadioDefinitions"), errors)
            For Each err As String In errors
                Log("Definition error: " & err)
            Next
            cboModel.Items.AddRange(_definitions.Cast(Of Object)().ToArray())
            Log($"Loaded {_definitions.Count} radio definition(s): " &
                String.Join(", ", _definitions.Select(Function(d) $"{d.Model} ({d.MenuItems.Count} menu items)")))

            RefreshPorts()
            ApplySettingsToUi()

            ' The model is matched by Model name. If LastModel is missing, for example with three
            ' definitions none of which match, idx becomes 0. With no definitions at all, the
            ' combo stays unselected.
            Dim idx = _definitions.FindIndex(Function(d) d.Model = _settings.LastModel)
            If idx < 0 AndAlso _definitions.Count > 0 Then idx = 0
            If idx >= 0 Then cboModel.SelectedIndex = idx

            UpdateUiState()
        End Sub

        Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
            ' The close is cancelled and cancellation is requested, so the user must close again.
            ' Nothing is saved on this attempt.
            If _busy Then
                _cts?.Cancel()
                e.Cancel = True
                MessageBox.Show(Me, "A transfer is in progress and is being cancelled. Close the window " &
                                "again when it has stopped.", "Yaesu CAT Control", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            ' The poll timer is stopped before _cat is disposed, so it raises no further ticks
            ' after disposal.
            tmrPoll.Stop()
            SaveUiToSettings()
            _settings.Save()
            _cat.Dispose()
        End Sub

        ''' <summary>
        ''' Each combo falls back to a default when the saved value is not among its items: 8 data
        ''' bits, no parity, two stop bits, no handshake. Baud goes through Text, so a rate absent
        ''' from the list is still shown.
        ''' </summary>
        Private Sub ApplySettingsToUi()
            Dim s = _settings.Serial
            cboBaud.Text = s.BaudRate.ToString()
            cboDataBits.SelectedItem = s.DataBits.ToString()
            If cboDataBits.SelectedIndex < 0 Then cboDataBits.SelectedItem = "8"
            cboParity.SelectedItem = s.Parity
            If cboParity.SelectedIndex < 0 Then cboParity.SelectedItem = Parity.None
            cboStopBits.SelectedItem = s.StopBits
            If cboStopBits.SelectedIndex < 0 Then cboStopBits.SelectedItem = StopBits.Two
            cboHandshake.SelectedItem = s.Handshake
            If cboHandshake.SelectedIndex < 0 Then cboHandshake.SelectedItem = Handshake.None
            chkDtr.Checked = s.DtrEnable
            chkRts.Checked = s.RtsEnable
            ' NumericUpDown throws if Value is set outside Minimum..Maximum, so saved numbers are
            ' clamped first.
            nudTimeout.Value = Clamp(s.TimeoutMs, nudTimeout)
            nudDelay.Value = Clamp(s.CommandDelayMs, nudDelay)
            ' Only takes effect if the saved port is among the items RefreshPorts added earlier in
            ' Load. Otherwise RefreshPorts' own choice stays.
            SelectPortByName(s.PortName)

            chkSkipComm.Checked = _settings.SkipCommSettings
            chkVerify.Checked = _settings.VerifyAfterWrite
            chkLogTraffic.Checked = _settings.LogTraffic
            nudPollMs.Value = Clamp(_settings.PollIntervalMs, nudPollMs)
        End Sub

        Private Sub SaveUiToSettings()
            ' If SerialSettingsFromUi throws FormatException, the previous serial settings are
            ' kept while the remaining options are still saved.
            Try
                _settings.Serial = SerialSettingsFromUi()
            Catch ex As FormatException
            End Try
            _settings.SkipCommSettings = chkSkipComm.Checked
            _settings.VerifyAfterWrite = chkVerify.Checked
            _settings.LogTraffic = chkLogTraffic.Checked
            _settings.PollIntervalMs = CInt(nudPollMs.Value)
            If _currentDefinition IsNot Nothing Then
                _settings.LastModel = _currentDefinition.Model
            End If
        End Sub

        ''' <summary>
        ''' Example: 5000 against a Maximum of 2000 gives 2000, and -1 against a Minimum of 0 gives
        ''' 0. The result is Decimal because the control's bounds are Decimal.
        ''' </summary>
        Private Shared Function Clamp(value As Integer, nud As NumericUpDown) As Decimal
            Return Math.Max(nud.Minimum, Math.Min(nud.Maximum, value))
        End Function

#End Region

#Region "Ports"

        Private ReadOnly Property SelectedDefinition As RadioDefinition
            Get
                Return TryCast(cboModel.SelectedItem, RadioDefinition)
            End Get
        End Property

        ''' <summary>
        ''' Selection preference is the previously selected port, then the first enhanced port, then
        ''' the first port. With no ports, the box is cleared. quiet suppresses the log line because
        ''' the timer tick logs only the differences.
        ''' </summary>
        Private Sub RefreshPorts(Optional quiet As Boolean = False)
            ' Captured before Items.Clear, which discards the current selection.
            Dim previous = SelectedPortName()
            Dim ports = CatPort.GetPorts()
            cboPort.BeginUpdate()
            cboPort.Items.Clear()
            cboPort.Items.AddRange(ports.Cast(Of Object)().ToArray())
            cboPort.EndUpdate()

            Dim target = ports.FirstOrDefault(Function(p) p.PortName = previous)
            If target Is Nothing Then target = ports.FirstOrDefault(Function(p) p.IsEnhanced)
            If target Is Nothing AndAlso ports.Count > 0 Then target = ports(0)
            If target IsNot Nothing Then
                cboPort.SelectedItem = target
            Else
                cboPort.SelectedIndex = -1
                cboPort.Text = ""
            End If

            ' Widen the drop-down if its long texts - e.g.
            ' "COM3 (Silicon Labs CP210x USB to UART Bridge)" - are wider than it.
            Dim ddWidth = cboPort.Width
            For Each p In ports
                ' Example: a text measuring 250 px plus a 17 px scrollbar plus 8 gives 275. That
                ' value is used only if it exceeds the box's own width.
                ddWidth = Math.Max(ddWidth,
                    TextRenderer.MeasureText(p.ToString(), cboPort.Font).Width +
                    SystemInformation.VerticalScrollBarWidth + 8)
            Next
            cboPort.DropDownWidth = ddWidth
            UpdatePortToolTip()
            If Not quiet Then
                Log("COM ports: " & If(ports.Count = 0, "none found",
                    String.Join(", ", ports.Select(Function(p) If(p.Description.Length = 0, p.PortName, $"{p.PortName} ({p.Description})")))))
            End If
        End Sub

        Private Function SelectedPortName() As String
            Dim p = TryCast(cboPort.SelectedItem, PortInfo)
            Return If(p Is Nothing, "", p.PortName)
        End Function

        Private Sub SelectPortByName(name As String)
            If String.IsNullOrEmpty(name) Then Return
            ' Requires an exact PortName match among the current items. An unknown name leaves the
            ' selection unchanged.
            Dim p = cboPort.Items.OfType(Of PortInfo)().FirstOrDefault(Function(x) x.PortName = name)
            If p IsNot Nothing Then cboPort.SelectedItem = p
        End Sub

        ''' <summary>
        ''' Shows the selected port's full description (e.g. the USB-to-UART
        ''' bridge chip) as a tooltip - useful when the drop-down list is
        ''' narrower than the text.
        ''' </summary>
        Private Sub UpdatePortToolTip()
            Dim p = TryCast(cboPort.SelectedItem, PortInfo)
            tipMain.SetToolTip(cboPort,
                If(p Is Nothing OrElse p.Description.Length = 0, "",
                   $"{p.PortName}: {p.Description}"))
        End Sub

        Private Sub cboPort_SelectedIndexChanged(sender As Object, e As EventArgs) _
            Handles cboPort.SelectedIndexChanged
            UpdatePortToolTip()
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)
            ' The base handler runs first, so normal message processing is unaffected. Stop then
            ' Start restarts the full interval.
            MyBase.WndProc(m)
            If m.Msg = WM_DEVICECHANGE Then
                ' Windows sends a burst of notifications for one plug/unplug; the
                ' one-second debounce collapses them into a single port re-read.
                Dim ev = m.WParam.ToInt64()
                If ev = DBT_DEVICEARRIVAL OrElse ev = DBT_DEVICEREMOVECOMPLETE OrElse ev = DBT_DEVNODES_CHANGED Then
                    tmrPortScan.Stop()
                    tmrPortScan.Start()
                End If
            End If
        End Sub

        Private Sub tmrPortScan_Tick(sender As Object, e As EventArgs)
            tmrPortScan.Stop()
            ' The timer is re-armed to retry after another second instead of dropping the rescan.
            If _busy Then
                ' Don't repopulate the port list out from under a running
                ' operation; check again shortly.
                tmrPortScan.Start()
                Return
            End If
            ' Names are compared case-insensitively. Example: before COM3 and COM4, after COM4 and
            ' COM7, gives added COM7 and removed COM3. If nothing differs, nothing is logged,
            ' though RefreshPorts has still re-selected.
            Dim before = cboPort.Items.OfType(Of PortInfo)().Select(Function(p) p.PortName).ToList()
            RefreshPorts(quiet:=True)
            Dim after = cboPort.Items.OfType(Of PortInfo)().Select(Function(p) p.PortName).ToList()
            Dim added = after.Except(before, StringComparer.OrdinalIgnoreCase).ToList()
            Dim removed = before.Except(after, StringComparer.OrdinalIgnoreCase).ToList()
            If added.Count = 0 AndAlso removed.Count = 0 Then Return

            If added.Count > 0 Then Log("COM port(s) added: " & String.Join(", ", added))
            If removed.Count > 0 Then Log("COM port(s) removed: " & String.Join(", ", removed))

            ' Disconnects only when the port currently open is among those removed. Changes to
            ' other ports are just logged.
            If _cat.IsOpen AndAlso removed.Contains(_cat.Settings.PortName,
                                                    StringComparer.OrdinalIgnoreCase) Then
                Log($"The radio's port {_cat.Settings.PortName} disappeared - disconnecting.")
                Disconnect()
                SetConnState("Radio disconnected (USB)", Color.Firebrick)
            End If
        End Sub

#End Region

    End Class
End Namespace
