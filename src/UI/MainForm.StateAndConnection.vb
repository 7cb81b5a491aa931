' Handles the main form's theme menu, which controls are enabled while the port is open or a job
' runs, a thread-safe log box, error dialogs, and opening the CAT port and identifying the radio.
' Connecting reads serial settings from the UI, opens _cat, builds a YaesuRadio over it, then
' DetectRadioAsync reads the radio's ID on a worker thread and matches it to a RadioDefinition
' before a first poll. The fields _busy, _cts, _cat and _radio drive UpdateUiState, so long
' operations bracket their work with SetBusy(True) and SetBusy(False). Log marshals itself onto
' the UI thread, so it can be called from any thread.
Imports System.Threading
Imports YaesuCatControl.Cat
Imports YaesuCatControl.Radio

Namespace UI
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Outcome of one menu row within a job; Index and Total give the row's position in the job.
    ''' </summary>
    Private NotInheritable Class RowResult
        Public Property Row As MenuRow
        Public Property Value As String
        Public Property UpdateValue As Boolean
        Public Property Status As String = ""
        Public Property Failed As Boolean
        Public Property TimedOut As Boolean
        Public Property Index As Integer
        Public Property Total As Integer
    End Class

    ''' <summary>
    ''' Tally of a job's results; Cancelled and Aborted are kept separate from the success and
    ''' failure counts.
    ''' </summary>
    Private NotInheritable Class JobSummary
        Public Property Succeeded As Integer
        Public Property Failed As Integer
        Public Property Cancelled As Boolean
        Public Property Aborted As Boolean
    End Class

    ''' <summary>
    ''' Values read in one poll of the radio: both VFO frequencies, the mode code and the power.
    ''' </summary>
    Private NotInheritable Class PollSnapshot
        Public Property FreqA As Long
        Public Property FreqB As Long
        Public Property ModeCode As String = ""
        Public Property Power As Integer
    End Class

#Region "Theme menu"

    ''' <summary>
    ''' Adds one item per palette, then a separator and the Windows-default item; each item's Tag
    ''' holds the name that ThemeMenuItem_Click passes to ApplyTheme.
    ''' </summary>
    Private Sub BuildThemeMenu()
        mnuTheme.DropDownItems.Clear()
        For Each palette In Theme.Palettes
            mnuTheme.DropDownItems.Add(New ToolStripMenuItem(palette.Name, Nothing, AddressOf ThemeMenuItem_Click) With {
                .Tag = palette.Name
            })
        Next
        mnuTheme.DropDownItems.Add(New ToolStripSeparator())
        mnuTheme.DropDownItems.Add(New ToolStripMenuItem(Theme.WindowsDefaultName, Nothing, AddressOf ThemeMenuItem_Click) With {
            .Tag = Theme.WindowsDefaultName
        })
    End Sub

    Private Sub ThemeMenuItem_Click(sender As Object, e As EventArgs)
        Dim item = TryCast(sender, ToolStripMenuItem)
        If item Is Nothing Then Return
        ApplyTheme(CStr(item.Tag))
    End Sub

    ''' <summary>
    ''' The Windows-default name (case-insensitive) leaves palette as Nothing, which Theme.Apply
    ''' receives as is. An unknown name falls back to DefaultThemeName. If that lookup also fails,
    ''' the palette stays Nothing and the Windows default is stored and checked.
    ''' </summary>
    Private Sub ApplyTheme(name As String)
        Dim palette As ThemePalette = Nothing
        If Not String.Equals(name, Theme.WindowsDefaultName, StringComparison.OrdinalIgnoreCase) Then
            palette = Theme.FindPalette(name)
            If palette Is Nothing Then palette = Theme.FindPalette(Theme.DefaultThemeName)
        End If

        Theme.Apply(Me, palette)

        Dim canonicalName = If(palette Is Nothing, Theme.WindowsDefaultName, palette.Name)
        _settings.ThemeName = canonicalName

        ' OfType skips the separator. Checking against canonicalName means a fallback ticks the
        ' theme that was actually applied, not the one requested.
        For Each item In mnuTheme.DropDownItems.OfType(Of ToolStripMenuItem)()
            item.Checked = String.Equals(CStr(item.Tag), canonicalName, StringComparison.OrdinalIgnoreCase)
        Next

        ' Re-apply the connection-state colour.
        SetConnState(lblConnState.Text, _connStateColor)
        ' Repaints the grid so it picks up the new palette colours.
        gridMenu.Invalidate()
    End Sub

#End Region

#Region "Busy state"

    ''' <summary>
    ''' A Nothing status leaves the label unchanged. Leaving the busy state resets the progress bar
    ''' to zero.
    ''' </summary>
    Private Sub SetBusy(busy As Boolean, Optional status As String = Nothing)
        _busy = busy
        If status IsNot Nothing Then lblStatus.Text = status
        If Not busy Then prgMain.Value = 0
        Me.UseWaitCursor = busy
        UpdateUiState()
    End Sub

    ''' <summary>
    ''' Serial settings are locked while the port is open. Radio actions need the port open and no
    ''' job running. File and preset buttons depend only on the busy flag.
    ''' </summary>
    Private Sub UpdateUiState()
        Dim open = _cat.IsOpen

        btnConnect.Text = If(open, "Disconnect", "Connect")
        For Each c As Control In New Control() {cboPort, btnRefreshPorts, cboBaud, cboDataBits,
                                                cboParity, cboStopBits, cboHandshake,
                                                chkDtr, chkRts, nudTimeout, nudDelay}
            c.Enabled = Not open
        Next

        btnConnect.Enabled = Not _busy
        cboModel.Enabled = Not _busy
        btnDetect.Enabled = open AndAlso Not _busy
        btnReadAll.Enabled = open AndAlso Not _busy
        btnWriteAll.Enabled = open AndAlso Not _busy
        btnWriteSelected.Enabled = open AndAlso Not _busy
        btnOpenFile.Enabled = Not _busy
        For Each btn In _presetButtons
            btn.Enabled = Not _busy
        Next
        btnSaveFile.Enabled = Not _busy
        ' Cancel is usable only when a job has created a CancellationTokenSource.
        btnCancel.Enabled = _busy AndAlso _cts IsNot Nothing

        For Each c As Control In New Control() {btnSetFreqA, btnSetFreqB, btnSetMode,
                                                btnSetPower, trkPower, nudPower,
                                                btnReadNow, btnSendRaw, chkPoll}
            c.Enabled = open AndAlso Not _busy
        Next
    End Sub

    Private Sub chkLogTraffic_CheckedChanged(sender As Object, e As EventArgs) Handles chkLogTraffic.CheckedChanged
        _logTraffic = chkLogTraffic.Checked
    End Sub

    Private Sub btnClearLog_Click(sender As Object, e As EventArgs) Handles btnClearLog.Click
        txtLog.Clear()
    End Sub

#End Region

#Region "Logging"

    ''' <summary>
    ''' Drops traffic unless logging is switched on, and prefixes each line with its direction.
    ''' </summary>
    Private Sub OnCatTraffic(sender As Object, e As CatTrafficEventArgs)
        If Not _logTraffic Then Return
        Log((If(e.IsTransmit, "TX  ", "RX  ")) & e.Text)
    End Sub

    ''' <summary>
    ''' Off the UI thread, the method re-posts itself through BeginInvoke and returns at once. A
    ''' call made during or after disposal is ignored.
    ''' </summary>
    Private Sub Log(message As String)
        If IsDisposed OrElse Disposing Then Return
        If Me.InvokeRequired Then
            Try
                Me.BeginInvoke(New Action(Of String)(AddressOf Log), message)
            Catch ex As InvalidOperationException
                ' Form handle gone (closing) - drop the message.
            End Try
        Else
            ' Keeps the box bounded: past 300000 characters the oldest 150000 are dropped, so
            ' 300001 characters become 150001 before the new line is appended.
            If txtLog.TextLength > 300000 Then
                txtLog.Text = txtLog.Text.Substring(150000)
            End If
            txtLog.AppendText($"{Date.Now:HH:mm:ss.fff}  {message}{Environment.NewLine}")
        End If
    End Sub

#End Region

#Region "Dialog helpers"

    ''' <summary>
    ''' Returns True only when the user presses OK.
    ''' </summary>
    Private Function ConfirmDiscard(question As String) As Boolean
        Return MessageBox.Show(Me, question, "Yaesu CAT Control",
                               MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK
    End Function

    Private Sub ShowError(title As String, ex As Exception)
        ShowError(title, ex.Message)
    End Sub

    Private Sub ShowError(title As String, message As String)
        Log($"{title}: {message}")
        MessageBox.Show(Me, message, title, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

#End Region

#Region "CAT connection"

    ''' <summary>
    ''' The button toggles: when the port is open, a click disconnects instead.
    ''' </summary>
    Private Async Sub btnConnect_Click(sender As Object, e As EventArgs) Handles btnConnect.Click
        If _cat.IsOpen Then
            Disconnect()
            Return
        End If

        Dim settings As SerialSettings = Nothing
        Try
            settings = SerialSettingsFromUi()
            ' An empty port is raised as an exception so it goes through the same error dialog as
            ' a failed open.
            If String.IsNullOrEmpty(settings.PortName) Then Throw New FormatException("Select a COM port.")
            _cat.Open(settings)
        Catch ex As Exception
            ShowError("Could not open the port", ex)
            Return
        End Try

        ' The serial settings are saved only after the port opened successfully.
        _settings.Serial = settings
        ' A new YaesuRadio is built for each connection, bound to the model currently selected.
        _radio = New YaesuRadio(_cat, _currentDefinition)
        Log($"Opened {settings}.")
        SetConnState("Port open", Color.DarkOrange)
        UpdateUiState()

        ' Detection runs quietly here, so a silent radio is logged without a dialog. A poll
        ' follows only when detection succeeds.
        If Await DetectRadioAsync(quiet:=True) Then
            Await PollOnceAsync(False)
        End If
    End Sub

    Private Async Sub btnDetect_Click(sender As Object, e As EventArgs) Handles btnDetect.Click
        If Await DetectRadioAsync(quiet:=False) Then
            Await PollOnceAsync(False)
        End If
    End Sub

    ''' <summary>
    ''' Returns False at once when there is no radio or the port is closed. The local copy pins the
    ''' radio instance used by the worker thread.
    ''' </summary>
    Private Async Function DetectRadioAsync(quiet As Boolean) As Task(Of Boolean)
        If _radio Is Nothing OrElse Not _cat.IsOpen Then Return False
        Dim radio = _radio
        SetBusy(True, "Detecting radio...")
        Try
            ' ReadId runs on the thread pool so the form stays responsive while waiting for the
            ' answer.
            Dim answer = Await Task.Run(Function() radio.ReadId())
            Dim def As RadioDefinition = _definitions.FirstOrDefault(Function(d) d.Id = answer)
            ' An ID with no matching definition still counts as connected, and the current model
            ' is kept.
            If def Is Nothing Then
                Log($"Radio answered ID{answer}; - no matching radio definition, keeping {_currentDefinition}.")
                SetConnState($"Connected (ID {answer})", Color.DarkOrange)
                Return True
            End If

            Log($"Radio answered ID{answer}; = {def.Model}")
            If def IsNot _currentDefinition Then
                ' Switching models when rows hold values needs confirmation; declining keeps the
                ' selected model and logs a warning.
                If _allRows.Any(Function(r) r.HasValue) AndAlso
                   Not ConfirmDiscard($"The connected radio is an {def.Model}. Switch the model?") Then
                    Log($"WARNING: connected radio is {def.Model} but {_currentDefinition} is selected.")
                Else
                    SetDefinition(def)
                End If
            End If
            SetConnState($"Connected: {def.Model}", Color.DarkGreen)
            Return True
        Catch ex As Exception
            Log("No answer to ID; - " & ex.Message)
            SetConnState("Port open - radio not answering", Color.DarkOrange)
            If Not quiet Then ShowError("Radio not answering",
                "The radio did not answer." & Environment.NewLine & Environment.NewLine &
                "Check the COM port (use the 'Enhanced' port of the Silicon Labs USB driver), that the baud rate matches the radio's CAT RATE menu setting, and the cable." &
                Environment.NewLine & Environment.NewLine & ex.Message)
            Return False
        Finally
            SetBusy(False)
        End Try
    End Function

#End Region

End Class
End Namespace
