' Backs the main window's connection group, menu grid, backup files, power selector, preset
' buttons and help menu. Choosing a model, or opening a backup, goes through SetDefinition. It
' rebuilds _allRows from the definition's menu items and rebinds the grid through ApplyFilter. The
' grid shows a filtered list of the same MenuRow objects, so edits and loaded values change
' _allRows directly, and UpdateSummary counts from there. ReadOneRow and WriteOneRow turn radio
' calls into RowResult objects, which ApplyResult copies onto the row, the progress bar and the
' log. _suppressModelChange guards the model combo whenever code sets its selection, so only user
' changes prompt.
Option Strict On
Imports System.ComponentModel
Imports YaesuCatControl.Backup
Imports YaesuCatControl.Cat
Imports YaesuCatControl.Radio

Namespace UI
Partial Public Class MainForm
    Inherits Form

#Region "Connection"

    ''' <summary>
    ''' Serial settings as chosen in the Connection group.
    ''' </summary>
    Private Function SerialSettingsFromUi() As SerialSettings
        ' The baud combo is read as text, so a typed rate works as well as a listed one. A rate
        ' that won't parse, or is zero or negative, throws FormatException instead of returning
        ' settings.
        Dim baud As Integer
        If Not Integer.TryParse(cboBaud.Text.Trim(), baud) OrElse baud <= 0 Then
            Throw New FormatException("Enter a valid baud rate.")
        End If
        ' The remaining combos are cast straight from SelectedItem, so they must hold Integer and
        ' Parity/StopBits/Handshake items respectively.
        Return New SerialSettings() With {
            .PortName = SelectedPortName(),
            .BaudRate = baud,
            .DataBits = CInt(cboDataBits.SelectedItem),
            .Parity = CType(cboParity.SelectedItem, IO.Ports.Parity),
            .StopBits = CType(cboStopBits.SelectedItem, IO.Ports.StopBits),
            .Handshake = CType(cboHandshake.SelectedItem, IO.Ports.Handshake),
            .DtrEnable = chkDtr.Checked,
            .RtsEnable = chkRts.Checked,
            .TimeoutMs = CInt(nudTimeout.Value),
            .CommandDelayMs = CInt(nudDelay.Value)}
    End Function

    Private Sub btnRefreshPorts_Click(sender As Object, e As EventArgs) Handles btnRefreshPorts.Click
        RefreshPorts(False)
    End Sub

    ''' <summary>
    ''' Closes the port and drops back to "disconnected".
    ''' </summary>
    Private Sub Disconnect()
        ' Polling is switched off before the port closes. Clearing chkPoll runs
        ' chkPoll_CheckedChanged, which disables the timer, and Stop makes sure of it even if the
        ' box was already clear.
        chkPoll.Checked = False
        tmrPoll.Stop()
        _cat.Close()
        ' A Nothing _radio marks the disconnected state; SetDefinition, for one, only passes a new
        ' definition on when _radio is set.
        _radio = Nothing
        ' The next power read is allowed to set the slider again.
        _powerSliderInitialized = False
        lblPower.Text = "--- W"
        Log("Port closed.")
        SetConnState("Disconnected", Color.Firebrick)
        UpdateUiState()
    End Sub

    ''' <summary>
    ''' Shows the connection state. The state colour is kept apart from the
    ''' text colour; Readable() maps it to a readable shade for the theme.
    ''' </summary>
    Private Sub SetConnState(text As String, color As Color)
        ' _connStateColor keeps the unmapped colour, while the label itself gets the
        ' theme-adjusted shade from Readable.
        _connStateColor = color
        lblConnState.Text = text
        lblConnState.ForeColor = Theme.Readable(color)
    End Sub

#End Region

#Region "Model"

    Private Sub cboModel_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboModel.SelectedIndexChanged
        ' Set while code changes cboModel.SelectedItem, so those programmatic changes neither
        ' prompt nor reload.
        If _suppressModelChange Then Return
        Dim newDefinition = SelectedDefinition
        ' Reselecting the model already loaded changes nothing.
        If newDefinition Is Nothing OrElse newDefinition Is _currentDefinition Then Return
        ' The prompt only appears when at least one row holds a value. On refusal the previous
        ' model is put back under suppression, so this handler doesn't run again for the restore.
        If _allRows.Any(Function(r) r.HasValue) _
                AndAlso Not ConfirmDiscard("Changing the radio model clears the values shown. Continue?") Then
            _suppressModelChange = True
            cboModel.SelectedItem = _currentDefinition
            _suppressModelChange = False
            Return
        End If
        SetDefinition(newDefinition)
    End Sub

    ''' <summary>
    ''' Fills the menu grid with all items of the given definition.
    ''' </summary>
    Private Sub SetDefinition(def As RadioDefinition)
        _currentDefinition = def
        ' Each switch builds fresh MenuRow objects, so all values and statuses from the previous
        ' model are dropped. _loadedFileName is cleared so the summary stops naming a file.
        _allRows = def.MenuItems.Select(Function(m) New MenuRow(m)).ToList()
        _loadedFileName = ""

        ' A connected radio follows the new definition at once.
        If _radio IsNot Nothing Then _radio.Definition = def

        ' The mode list is replaced by the new model's modes.
        cboMode.Items.Clear()
        cboMode.Items.AddRange(def.Modes.Cast(Of Object)().ToArray())

        ' Power selector limits per model.
        ApplyPowerRange(def)

        ' When the switch comes from a backup file, the combo may still show the old model; it is
        ' updated under suppression so the change handler doesn't prompt a second time.
        If cboModel.SelectedItem IsNot def Then
            _suppressModelChange = True
            cboModel.SelectedItem = def
            _suppressModelChange = False
        End If
        ' The model is remembered in the settings, and the window title names it.
        _settings.LastModel = def.Model
        Text = $"Yaesu CAT Control - {def.Model}"
        ' Rebinds the grid to the new rows, keeping whatever filter text is typed.
        ApplyFilter()
    End Sub

    Private Sub ApplyFilter()
        Dim term As String = txtFilter.Text.Trim()
        ' MenuRow.Matches also searches the status, so 'MISMATCH' or 'Rejected' finds failed rows.
        Dim list = _allRows.Where(Function(r) r.Matches(term)).ToList()
        ' The BindingList holds the same MenuRow objects as _allRows, so edits in a filtered view
        ' reach _allRows. An empty term shows every row.
        ' The binding keeps its position across a new list, and Mono's grid then moves to that
        ' row of the new, maybe shorter list and throws; starting at the first row avoids it.
        _binding.Position = 0
        _binding.DataSource = New BindingList(Of MenuRow)(list)
        UpdateSummary()
    End Sub

    Private Sub txtFilter_TextChanged(sender As Object, e As EventArgs) Handles txtFilter.TextChanged
        ApplyFilter()
    End Sub

    Private Sub UpdateSummary()
        ' Example: 120 rows with 35 filled and no file gives "120 menu items, 35 with values";
        ' after a save or open, three spaces and "File: name" are appended.
        Dim filled = _allRows.Where(Function(r) r.HasValue).Count()
        Dim fileInfo = If(String.IsNullOrEmpty(_loadedFileName), "", $"   File: {_loadedFileName}")
        lblSummary.Text = $"{_allRows.Count} menu items, {filled} with values{fileInfo}"
    End Sub

#End Region

#Region "Grid"

    Private Sub gridMenu_CellBeginEdit(sender As Object, e As DataGridViewCellCancelEventArgs) _
            Handles gridMenu.CellBeginEdit
        ' Editing is refused while an operation runs (_busy), for a grid row with no MenuRow
        ' behind it, and for any item whose access isn't ReadWrite.
        Dim row = RowAt(e.RowIndex)
        If _busy OrElse row Is Nothing OrElse row.Definition.Access <> MenuAccess.ReadWrite Then
            e.Cancel = True
        End If
    End Sub

    Private Sub gridMenu_CellValidating(sender As Object, e As DataGridViewCellValidatingEventArgs) _
            Handles gridMenu.CellValidating
        ' Only the value column is checked.
        If e.ColumnIndex <> colValue.Index Then Exit Sub
        ' A Nothing formatted value is treated as empty text.
        Dim txt = If(e.FormattedValue?.ToString(), "")
        ' A value containing ';' is refused. e.Cancel keeps the cell in edit mode with the row's
        ' error icon until the text is changed; valid text clears the error.
        If txt.Contains(";") Then
            gridMenu.Rows(e.RowIndex).ErrorText = "The value may not contain ';'."
            e.Cancel = True
        Else
            gridMenu.Rows(e.RowIndex).ErrorText = ""
        End If
    End Sub

    Private Sub gridMenu_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) _
            Handles gridMenu.CellEndEdit
        ' Only an edited value marks the row.
        If e.ColumnIndex <> colValue.Index Then Exit Sub
        Dim row = RowAt(e.RowIndex)
        If row Is Nothing Then Exit Sub
        Dim digits = row.Definition.Digits
        ' Digits of 0 means no length rule. Example: Digits 3 and value "12" gives "Edited -
        ' manual says 3 digit(s)". A cleared value has no HasValue, so it gets plain "Edited".
        ' Both start with "Edited" and are drawn yellow by gridMenu_CellFormatting.
        If digits > 0 AndAlso row.HasValue AndAlso row.Value.Length <> digits Then
            row.Status = $"Edited - manual says {digits} digit(s)"
        Else
            row.Status = "Edited"
        End If
        UpdateSummary()
    End Sub

    Private Sub gridMenu_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs) _
            Handles gridMenu.CellFormatting
        Dim row = RowAt(e.RowIndex)
        If row Is Nothing OrElse e.CellStyle Is Nothing Then Exit Sub
        ' Row colours follow status prefixes, so the status texts set in ReadOneRow, WriteOneRow
        ' and gridMenu_CellEndEdit must keep these prefixes. "Timeout on verify" matches "Timeout"
        ' and "Not accepted by radio" matches "Not accepted", so both are red. "Written +
        ' verified" is green. "Read" and "From file" keep the default colour.
        Dim status As String = If(row.Status, "")
        If status.StartsWith("MISMATCH") OrElse status.StartsWith("Rejected") _
                OrElse status.StartsWith("Timeout") OrElse status.StartsWith("Not accepted") Then
            e.CellStyle.BackColor = Theme.StatusBack(Color.MistyRose)
        ElseIf status.StartsWith("Written") Then
            e.CellStyle.BackColor = Theme.StatusBack(Color.Honeydew)
        ElseIf status.StartsWith("Edited") Then
            e.CellStyle.BackColor = Theme.StatusBack(Color.LightYellow)
        End If
        ' Rows that can't be written are greyed, matching the edit block in
        ' gridMenu_CellBeginEdit.
        If row.Definition.Access <> MenuAccess.ReadWrite Then
            e.CellStyle.ForeColor = Theme.Readable(Color.Gray)
        End If
    End Sub

    Private Function RowAt(rowIndex As Integer) As MenuRow
        ' Returns Nothing for the header index -1, an index past the last row, or a row not bound
        ' to a MenuRow, so each handler can test for Nothing only.
        If rowIndex < 0 OrElse rowIndex >= gridMenu.Rows.Count Then Return Nothing
        Return TryCast(gridMenu.Rows(rowIndex).DataBoundItem, MenuRow)
    End Function

#End Region

#Region "Reading and writing"

    Private Function ReadOneRow(row As MenuRow) As RowResult
        ' UpdateValue is set, so ApplyResult copies r.Value onto the row even on failure, when
        ' this method never assigned it.
        Dim r As New RowResult() With {.Row = row, .UpdateValue = True}
        ' Only rejections and timeouts become failed results; any other exception leaves this
        ' method.
        Try
            r.Value = _radio.ReadMenu(row.Definition)
            r.Status = "Read"
        Catch ex As CatRejectedException
            r.Status = "Not accepted by radio (?;)"
            r.Failed = True
        Catch ex As CatTimeoutException
            r.Status = "Timeout"
            r.Failed = True : r.TimedOut = True
        End Try
        Return r
    End Function

    Private Function WriteOneRow(row As MenuRow, value As String, verify As Boolean) As RowResult
        ' UpdateValue stays False, so writing never changes the value shown in the grid, only the
        ' status.
        Dim r As New RowResult() With {.Row = row}
        Try
            _radio.WriteMenu(row.Definition, value)
            ' Verification reads the item back and compares exact strings. Example: writing "05"
            ' and reading back "5" gives "MISMATCH - radio has 5" and a failed result.
            If verify Then
                Dim check = _radio.ReadMenu(row.Definition)
                If check = value Then
                    r.Status = "Written + verified"
                Else
                    r.Status = $"MISMATCH - radio has {check}"
                    r.Failed = True
                End If
            Else
                r.Status = "Written"
            End If
        Catch ex As CatRejectedException
            r.Status = "Rejected by radio (?;)"
            r.Failed = True
        Catch ex As CatTimeoutException
            r.Status = "Timeout on verify"
            r.Failed = True : r.TimedOut = True
        End Try
        Return r
    End Function

    Private Sub ApplyResult(r As RowResult)
        If r.UpdateValue Then r.Row.Value = r.Value
        r.Row.Status = r.Status
        ' The progress bar is only moved while Index is within its Maximum, since a larger Value
        ' would throw.
        If r.Index <= prgMain.Maximum Then prgMain.Value = r.Index
        lblStatus.Text = $"{r.Index} / {r.Total}   {r.Row.Number}  {r.Row.Definition.Name}"
        ' Only failures go to the log; every result updates the status line.
        If r.Failed Then Log($"{r.Row.Number} {r.Row.Definition.Name}: {r.Status}")
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' _cts may be Nothing when nothing is running, so the button does nothing then.
        _cts?.Cancel()
    End Sub

#End Region

#Region "Save and open file"

    Private Sub btnSaveFile_Click(sender As Object, e As EventArgs) Handles btnSaveFile.Click
        SaveBackupInteractive()
    End Sub

    ''' <summary>
    ''' Writes the values in the grid to an XML file (asks for the file name).
    ''' </summary>
    Private Sub SaveBackupInteractive()
        If _currentDefinition Is Nothing Then Exit Sub
        ' Commits a cell still being edited, so the typed value is included in the save.
        gridMenu.EndEdit()
        ' Only rows with a value are written to the file.
        Dim values = _allRows.Where(Function(r) r.HasValue).ToList()
        If values.Count = 0 Then
            MessageBox.Show(Me, "There are no values to save. Read the settings from the radio first.",
                            "Save", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Using dlg As New SaveFileDialog()
            dlg.Filter = "Yaesu menu backup (*.xml)|*.xml|All files (*.*)|*.*"
            ' The suggested name is the model, "_Menu_", and the current date and time to the
            ' minute.
            dlg.FileName = $"{_currentDefinition.Model}_Menu_{DateTime.Now:yyyy-MM-dd_HHmm}.xml"
            dlg.InitialDirectory = InitialFolder()
            dlg.OverwritePrompt = True
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

            Dim file As New MenuBackupFile() With {
                .Model = _currentDefinition.Model,
                .RadioId = _currentDefinition.Id,
                .Created = DateTime.Now,
                .CreatedBy = $"YaesuCatControl {GetType(MainForm).Assembly.GetName().Version}"
            }
            file.Items.AddRange(values.Select(Function(r) New MenuBackupItem() With {
                .Number = r.Number,
                .Group = r.Group,
                .Name = r.Definition.Name,
                .Value = r.Value
            }))
            ' On a failed save the error is shown, and the file name and last folder stay as they
            ' were.
            Try
                file.Save(dlg.FileName)
            Catch ex As Exception
                ShowError("Could not save the file", ex)
                Exit Sub
            End Try

            ' After a successful save, the summary names the file and the next dialog starts in
            ' its folder.
            _loadedFileName = IO.Path.GetFileName(dlg.FileName)
            _settings.LastFolder = IO.Path.GetDirectoryName(dlg.FileName)
            UpdateSummary()
            Log($"Saved {file.Items.Count} item(s) to {dlg.FileName}")
        End Using
    End Sub

    Private Sub btnOpenFile_Click(sender As Object, e As EventArgs) Handles btnOpenFile.Click
        Using dlg As New OpenFileDialog()
            dlg.Filter = "Yaesu menu backup (*.xml)|*.xml|All files (*.*)|*.*"
            ' The dialog opens in the last used folder when it still exists.
            dlg.InitialDirectory = InitialFolder()
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            LoadBackup(dlg.FileName)
        End Using
    End Sub

    ''' <summary>
    ''' Reads a file into the grid. The radio model is switched as well if
    ''' the file was saved from a different type.
    ''' </summary>
    Private Sub LoadBackup(fileName As String)
        Dim backup As MenuBackupFile
        ' A file that can't be read shows an error and leaves the grid untouched.
        Try
            backup = MenuBackupFile.Load(fileName)
        Catch ex As Exception
            ShowError("Could not read the file", ex)
            Exit Sub
        End Try

        ' The file's model text is matched against the known definitions; without a match nothing
        ' is loaded.
        Dim def = _definitions.FirstOrDefault(Function(d) d.Model = backup.Model)
        If def Is Nothing Then
            MessageBox.Show(Me, $"This file was saved from an '{backup.Model}', which has no radio definition.",
                            "Open", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' A model switch clears the grid anyway, so its question replaces the discard
        ' confirmation. For the same model, confirmation is only asked when some row has a value.
        If Not ReferenceEquals(def, _currentDefinition) Then
            If MessageBox.Show(Me, $"This file was saved from an {backup.Model}. Switch the radio model to {backup.Model}?",
                               "Open", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub
        ElseIf _allRows.Any(Function(r) r.HasValue) Then
            If Not ConfirmDiscard("Opening a file replaces the values shown. Continue?") Then Exit Sub
        End If

        FillGridFromBackup(def, backup, fileName)
    End Sub

    Private Sub FillGridFromBackup(def As RadioDefinition, backup As MenuBackupFile, fileName As String)
        ' SetDefinition runs even for the same model, so rows missing from the file end up empty
        ' rather than keeping old values.
        SetDefinition(def)
        ' ToDictionary throws on a repeated Number, so menu numbers must be unique within a
        ' definition.
        Dim byNumber = _allRows.ToDictionary(Function(r) r.Number)
        Dim applied As Integer = 0
        For Each item In backup.Items
            Dim row As MenuRow = Nothing
            ' Items whose number isn't in the definition are logged and skipped. A number repeated
            ' in the file overwrites the earlier value and counts twice in applied.
            If byNumber.TryGetValue(item.Number, row) Then
                row.Value = item.Value
                row.Status = "From file"
                applied += 1
            Else
                Log($"File item {item.Number} {item.Name} is not in the {def.Model} definition - ignored.")
            End If
        Next
        ' Set after SetDefinition, which cleared it.
        _loadedFileName = IO.Path.GetFileName(fileName)
        _settings.LastFolder = IO.Path.GetDirectoryName(fileName)
        UpdateSummary()
        Log($"Opened {fileName}: {applied} item(s), saved {backup.Created:g}.")
    End Sub

    Private Function InitialFolder() As String
        If Not String.IsNullOrEmpty(_settings.LastFolder) AndAlso IO.Directory.Exists(_settings.LastFolder) Then
            Return _settings.LastFolder
        End If
        ' Falls back to the user's personal documents folder when no folder was saved or it no
        ' longer exists.
        Return Environment.GetFolderPath(Environment.SpecialFolder.Personal)
    End Function

#End Region

#Region "Status readout and power"

    Private Sub chkPoll_CheckedChanged(sender As Object, e As EventArgs) Handles chkPoll.CheckedChanged
        tmrPoll.Interval = CInt(nudPollMs.Value)
        ' The timer only runs while the box is checked and the port is open; ticking the box while
        ' disconnected leaves it stopped.
        tmrPoll.Enabled = chkPoll.Checked AndAlso _cat.IsOpen
    End Sub

    Private Sub nudPollMs_ValueChanged(sender As Object, e As EventArgs) Handles nudPollMs.ValueChanged
        ' The interval follows the box even while the timer runs.
        tmrPoll.Interval = CInt(nudPollMs.Value)
    End Sub

    Private Sub nudPower_KeyDown(sender As Object, e As KeyEventArgs) Handles nudPower.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Enter applies the typed power through the Set button; SuppressKeyPress keeps the key
            ' from reaching the box.
            e.SuppressKeyPress = True : btnSetPower.PerformClick()
        End If
    End Sub

    ''' <summary>
    ''' Moves both power controls together: the slider drives the number box
    ''' and the number box drives the slider.
    ''' </summary>
    Private Sub trkPower_Scroll(sender As Object, e As EventArgs) Handles trkPower.Scroll
        nudPower.Value = trkPower.Value
    End Sub

    Private Sub nudPower_ValueChanged(sender As Object, e As EventArgs) Handles nudPower.ValueChanged
        Dim w As Integer = CInt(nudPower.Value)
        ' The range check avoids the exception a TrackBar throws for an out-of-range Value, and
        ' the inequality check skips a needless set.
        If w >= trkPower.Minimum AndAlso w <= trkPower.Maximum AndAlso trkPower.Value <> w Then
            trkPower.Value = w
        End If
    End Sub

    ''' <summary>
    ''' Sets the number box to the given power, clamped to its range.
    ''' </summary>
    Private Sub SetPowerSelector(watts As Integer)
        ' Example: with a range of 5 to 100, 200 becomes 100 and 1 becomes 5.
        nudPower.Value = Math.Max(nudPower.Minimum, Math.Min(nudPower.Maximum, watts))
    End Sub

    ''' <summary>
    ''' Reshapes slider and number box to the loaded model's range and lets
    ''' the next power read set the slider freely.
    ''' </summary>
    Private Sub ApplyPowerRange(def As RadioDefinition)
        ' The current watts are kept so they can be clamped into the new range. Example: 100 W and
        ' a new range of 5 to 50 leaves 50.
        Dim watts = CInt(nudPower.Value)
        nudPower.Minimum = def.PowerMin
        nudPower.Maximum = def.PowerMax
        trkPower.Minimum = def.PowerMin
        trkPower.Maximum = def.PowerMax
        SetPowerSelector(watts)
        ' Reads may set the slider freely for the new radio.
        _powerSliderInitialized = False
    End Sub

#End Region

#Region "Raw commands"

    Private Sub txtRaw_KeyDown(sender As Object, e As KeyEventArgs) Handles txtRaw.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Enter sends the raw command through the Send button, as with the power box.
            e.SuppressKeyPress = True : btnSendRaw.PerformClick()
        End If
    End Sub

#End Region

#Region "Menu presets"

    ''' <summary>
    ''' The favourites bar: six preset buttons on the panel. Left click
    ''' writes, right click opens the configuration.
    ''' </summary>
    Private Sub BuildPresetBar()
        ' The preset group is built in code, not by the designer.
        grpPresets = New GroupBox() With {
            .Name = "grpPresets",
            .Text = "Menu Presets",
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Padding = New Padding(LogicalToDeviceUnits(8))}
        ' Two columns of three, each button a shortcut target for Ctrl+1..Ctrl+6.
        Dim layout As New TableLayoutPanel() With {
            .ColumnCount = 2,
            .RowCount = 3,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Dock = DockStyle.Fill}
        For i = 0 To AppSettings.PresetCount - 1
            ' A new variable on each pass, so every handler keeps its own preset index rather than
            ' the loop's last value.
            Dim index As Integer = i
            Dim b As New Button() With {
                .Name = $"btnPreset{index + 1}",
                .Size = New Size(LogicalToDeviceUnits(150), LogicalToDeviceUnits(34)),
                .Margin = New Padding(LogicalToDeviceUnits(4)),
                .UseVisualStyleBackColor = True}
            ' Left click runs the preset asynchronously; the handler is Async Sub, so the button
            ' returns to the message loop while the write runs.
            AddHandler b.Click, Async Sub() Await RunPresetAsync(index)
            AddHandler b.MouseUp, Sub(s, e) PresetMouseUp(index, e)
            _presetButtons.Add(b)
            ' Buttons fill left to right, then down: index 0 is column 0 row 0, index 1 column 1
            ' row 0, index 5 column 1 row 2.
            layout.Controls.Add(b, index Mod 2, index \ 2)
        Next
        grpPresets.Controls.Add(layout)
        ' Mono sizes an auto-size group from its docked table's current bounds, not its preferred
        ' size, so the group is given room for both columns.
        grpPresets.MinimumSize = layout.PreferredSize + grpPresets.Size - grpPresets.DisplayRectangle.Size
        ' Right of the VFO A frequency controls.
        grpPresets.Location = New Point(btnSetFreqA.Right + LogicalToDeviceUnits(30), lblFreqA.Top)
        tabPanel.Controls.Add(grpPresets)
        ' The Options menu entry opens the configuration with the first preset in focus.
        mnuOptions.DropDownItems.Insert(0, New ToolStripMenuItem("&Preset Buttons...", Nothing,
            Sub(s, e) ShowPresetConfig(0)))
        UpdatePresetButtons()
    End Sub

    Private Sub PresetMouseUp(index As Integer, e As MouseEventArgs)
        ' A right click opens that preset's configuration.
        If e.Button = MouseButtons.Right Then ShowPresetConfig(index)
    End Sub

    ''' <summary>
    ''' Sets the six buttons' captions and tooltips from the settings.
    ''' </summary>
    Private Sub UpdatePresetButtons()
        ' _settings.Presets needs an entry for every button, since both lists are read by the same
        ' index.
        For i = 0 To _presetButtons.Count - 1
            Dim p = _settings.Presets(i)
            Dim b = _presetButtons(i)
            If p.IsAssigned Then
                b.Text = p.Label
                tipMain.SetToolTip(b, $"Ctrl+{i + 1}: write {p.FilePath} to the radio.{Environment.NewLine}" &
                                      "Right-click to change.")
            Else
                b.Text = $"Preset {i + 1} (empty)"
                tipMain.SetToolTip(b, "Not set up yet - click or right-click to assign a menu backup file.")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Opens the configuration dialog; the settings change only on OK.
    ''' </summary>
    Private Sub ShowPresetConfig(focusIndex As Integer)
        ' The presets can't be changed while an operation runs.
        If _busy Then Return
        Using dlg As New PresetConfigForm(_settings.Presets, _settings.ConfirmPresetWrite,
                                          InitialFolder(), focusIndex)
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            ' The dialog's list is copied and EnsurePresets runs before saving, so the settings on
            ' disk are updated at once.
            _settings.Presets = dlg.Presets.ToList()
            _settings.EnsurePresets()
            _settings.ConfirmPresetWrite = dlg.ConfirmBeforeWrite
            _settings.Save()
        End Using
        ' Captions are refreshed after the dialog is disposed.
        UpdatePresetButtons()
        Log("Preset buttons updated.")
    End Sub

    ' Ctrl+1..Ctrl+6 click the matching preset button.
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Dim key = keyData And Keys.KeyCode
        ' Only Ctrl alone matches, so Ctrl+Shift+1 falls through. D1 to D6 map to indexes 0 to 5,
        ' which needs at least six preset buttons.
        If (keyData And Keys.Modifiers) = Keys.Control AndAlso key >= Keys.D1 AndAlso key <= Keys.D6 Then
            Dim index = key - Keys.D1
            If _presetButtons(index).Enabled Then _presetButtons(index).PerformClick()
            ' The key counts as handled even when the button is disabled, so the shortcut never
            ' reaches other controls.
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

#End Region

#Region "Layout helpers"

    ' Cue banner text for a textbox (greyed hint shown while the box is empty),
    ' sent as EM_SETCUEBANNER.
    Private Shared Sub SetCueBanner(box As TextBox, hint As String)
        ' SendMessage lives in user32, which only Windows has.
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Return
        ' Without a handle the message can't be sent yet, so it waits for HandleCreated; that
        ' handler stays attached, so a recreated handle gets the hint again.
        If box.IsHandleCreated Then
            SendMessage(box.Handle, &H1501, IntPtr.Zero, hint)
        Else
            AddHandler box.HandleCreated, Sub() SendMessage(box.Handle, &H1501, IntPtr.Zero, hint)
        End If
    End Sub

#End Region

#Region "Grid layout"

    ''' <summary>
    ''' The menu grid's columns with their widths (pixels at 96 DPI).
    ''' </summary>
    Private Sub BuildGridColumns()
        ' With auto-generation off, only the designer's columns appear, in this order, and none
        ' are added for other MenuRow properties.
        gridMenu.AutoGenerateColumns = False
        gridMenu.Columns.Clear()
        ' Widths are logical pixels scaled to the current DPI; colDescription keeps its designer
        ' width.
        colNumber.Width = LogicalToDeviceUnits(70)
        colGroup.Width = LogicalToDeviceUnits(210)
        colName.Width = LogicalToDeviceUnits(200)
        colValue.Width = LogicalToDeviceUnits(90)
        colValue.DefaultCellStyle.Font = New Font("Consolas", 9.75F, FontStyle.Bold)
        colStatus.Width = LogicalToDeviceUnits(160)
        gridMenu.Columns.AddRange(New DataGridViewColumn() {
            colNumber, colGroup, colName, colValue, colStatus, colDescription})
    End Sub

    ''' <summary>
    ''' Help menu with the user guide (F1) and an About box with version info.
    ''' </summary>
    Private Sub BuildHelpMenu()
        Dim mnuHelp As New ToolStripMenuItem("&Help")
        Dim miGuide As New ToolStripMenuItem("&User Guide", Nothing,
            Sub(s, e) ShowUserGuide()) With {.ShortcutKeys = Keys.F1}
        Dim miAbout As New ToolStripMenuItem("&About Yaesu CAT Control...", Nothing,
            Sub(s, e) ShowAbout())
        mnuHelp.DropDownItems.AddRange(New ToolStripItem() {
            miGuide, New ToolStripSeparator(), miAbout})
        ' Help is appended after the existing top-level menus.
        mnuMain.Items.Add(mnuHelp)
    End Sub

    ''' <summary>
    ''' Opens the HTML user guide in the system browser. The guide ships next
    ''' to the application (Docs folder).
    ''' </summary>
    Private Sub ShowUserGuide()
        ' The guide is looked up in a Docs folder under the application's base directory; when
        ' it's missing, the warning shows the full path.
        Dim guide As String = IO.Path.Combine(AppContext.BaseDirectory, "Docs", "UserGuide.html")
        If Not IO.File.Exists(guide) Then
            MessageBox.Show(Me, "The user guide was not found:" & Environment.NewLine & guide,
                            "User Guide", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Try
            ' On Windows, shell execute opens the file with its associated program, normally the
            ' default browser. Elsewhere the desktop's opener, xdg-open, hands it to the browser.
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then
                ' UseShellExecute is set on purpose, since Process.Start on .NET Core does not use
                ' the shell by default.
                Process.Start(New ProcessStartInfo(guide) With {.UseShellExecute = True})
            Else
                ' The path is quoted so a folder name with spaces stays one argument.
                Process.Start("xdg-open", $"""{guide}""")
            End If
        Catch ex As Exception
            ShowError("Could not open the user guide", ex)
        End Try
    End Sub

    Private Sub ShowAbout()
        ' Only Major.Minor.Build is shown; the revision number is left out.
        Dim v = GetType(MainForm).Assembly.GetName().Version
        Dim lf = Environment.NewLine
        MessageBox.Show(Me,
            $"Yaesu CAT Control{lf}Version {v.Major}.{v.Minor}.{v.Build}{lf}{lf}" &
            $"Menu backup / restore and control panel for the Yaesu FT-991 / FT-991A, FT-891, FTDX10 and FT-710.{lf}{lf}" &
            $"Settings are saved in:{lf}%AppData%\YaesuCatControl\settings.xml{lf}{lf}" &
            "Press F1 for the user guide.",
            "About Yaesu CAT Control", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

#End Region

End Class
End Namespace
