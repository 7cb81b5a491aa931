Imports YaesuCatControl.Backup
Imports YaesuCatControl.Radio
Imports YaesuCatControl.UI

''' <summary>One test a job, through the main window as a user drives it, against the stand-in
''' radio.</summary>
Public Class JobTests

    ''' <summary>
    ''' Connects the way a user would: it picks the pty link's entry from the port list and clicks
    ''' Connect. Success needs both a "Connected" state and a first frequency reading.
    ''' </summary>
    Private Shared Function Connect(form As MainForm, link As RadioLink) As Boolean
        ' First throws when the link's port is missing from the list, so a port scan that missed
        ' the pty fails here instead of connecting elsewhere.
        form.cboPort.SelectedItem = form.cboPort.Items.OfType(Of Cat.PortInfo)().First(Function(p) p.PortName = link.PortName)
        form.btnConnect.PerformClick()
        ' WaitFor gives up after its default 15 seconds. "---.---.---" is the frequency label
        ' before any reading, so both the state text and a real VFO A value must appear.
        If WaitFor(Function() form.lblConnState.Text.StartsWith("Connected") AndAlso form.lblFreqA.Text <> "---.---.---") Then Return True
        ' On timeout this throws, with the state label and the whole log joined, instead of
        ' returning False. Callers' Assert.True therefore only ever sees True, and a failure
        ' carries the form's own account of it.
        Throw New Exception(form.lblConnState.Text & form.txtLog.Text)
    End Function

    ''' <summary>
    ''' Reads the form's private _allRows by reflection and returns that same list object. Setting
    ''' Value or Status on its rows changes what the form holds, which the write tests rely on.
    ''' </summary>
    Private Shared Function Rows(form As MainForm) As List(Of MenuRow)
        Return DirectCast(PrivateField(form, "_allRows"), List(Of MenuRow))
    End Function

    ''' <summary>
    ''' Numbers are compared as strings, so "001" and "1" differ. First throws when no row has the
    ''' number, for example while the list is still empty.
    ''' </summary>
    Private Shared Function Row(form As MainForm, number As String) As MenuRow
        Return Rows(form).First(Function(r) r.Number = number)
    End Function

    ''' <summary>
    ''' Polls the private _busy flag while pumping messages. It returns True once no transfer is
    ''' running, and False if the form is still busy after 15 seconds.
    ''' </summary>
    Private Shared Function Idle(form As MainForm) As Boolean
        Return WaitFor(Function() Not CBool(PrivateField(form, "_busy")))
    End Function

    Private Shared Sub SelectModel(form As MainForm, model As String)
        form.cboModel.SelectedItem = form.cboModel.Items.OfType(Of RadioDefinition)().First(Function(d) d.Model = model)
    End Sub

    ''' <summary>Starts the stand-in radio, opens the main window from the given settings and
    ''' connects it to the radio, then runs the test on the UI thread.</summary>
    Private Shared Sub WithConnectedForm(model As String, settings As AppSettings, test As Action(Of MainForm))
        ' The link is built before the UI-thread work and disposed after it, so socat and the
        ' FakeRadio process outlive the form, which is disposed inside. An exception in the test
        ' body reaches the caller through OnUiThread.
        Using link As New RadioLink(model)
            OnUiThread(Sub()
                           Using form = OpenMainForm(settings)
                               Assert.True(Connect(form, link))
                               test(form)
                           End Using
                       End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub Start_LoadsTheShippedDefinitionsAndListsThePorts()
        Using link As New RadioLink()
            OnUiThread(Sub()
                           Using form = OpenMainForm()
                               ' The model list must hold exactly these five names, in this order,
                               ' with no definition error logged, so a broken or extra definition
                               ' fails here.
                               Assert.Equal({"FT-710", "FT-891", "FT-991", "FT-991A", "FTDX10"},
                                            form.cboModel.Items.Cast(Of Object)().Select(Function(d) d.ToString()))
                               Assert.DoesNotContain("Definition error", form.txtLog.Text)
                               ' The link exists before the form opens, so its port must appear in
                               ' the scan made at start.
                               Assert.Contains(form.cboPort.Items.OfType(Of Cat.PortInfo)(), Function(p) p.PortName = link.PortName)
                           End Using
                       End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub RefreshPorts_ListsAPortAddedSinceStart()
        OnUiThread(Sub()
                       Using form = OpenMainForm()
                           ' This link is created after the form is shown, so its port can only
                           ' appear through the Refresh button's rescan.
                           Using link As New RadioLink()
                               form.btnRefreshPorts.PerformClick()
                               Assert.Contains(form.cboPort.Items.OfType(Of Cat.PortInfo)(), Function(p) p.PortName = link.PortName)
                           End Using
                       End Using
                   End Sub)
    End Sub

    <Fact>
    Public Sub ConnectAndDisconnect()
        WithConnectedForm("FT-991A", Nothing,
                          Sub(form)
                              Assert.Equal("Connected: FT-991A", form.lblConnState.Text)
                              ' The label groups the digits of the radio's FA answer: FA014074000;
                              ' (see the raw-command test) shows as 14.074.000.
                              Assert.Equal("14.074.000", form.lblFreqA.Text)
                              ' The same button toggles. The labels are checked straight after the
                              ' click with no wait, so disconnecting completes synchronously on
                              ' the UI thread.
                              form.btnConnect.PerformClick()
                              Assert.Equal("Disconnected", form.lblConnState.Text)
                              Assert.Equal("Connect", form.btnConnect.Text)
                          End Sub)
    End Sub

    <Fact>
    Public Sub DetectRadio_SelectsTheModelThatAnswers()
        Using link As New RadioLink("FT-891")
            OnUiThread(Sub()
                           ' The saved settings name FTDX10, so the form starts on that model,
                           ' while the radio process answers as an FT-891.
                           Using form = OpenMainForm(New AppSettings() With {.LastModel = "FTDX10"})
                               Assert.Equal("FTDX10", form.cboModel.Text)
                               Assert.True(Connect(form, link))
                               Assert.Equal("FT-891", form.cboModel.Text)
                               ' After a wrong model is picked by hand, Detect must land on FT-891
                               ' again and keep the connection label in step.
                               SelectModel(form, "FT-710")
                               form.btnDetect.PerformClick()
                               Assert.True(WaitFor(Function() form.cboModel.Text = "FT-891"))
                               Assert.Equal("Connected: FT-891", form.lblConnState.Text)
                           End Using
                       End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub ChooseModel_FillsGridModesAndPowerRange()
        OnUiThread(Sub()
                       Using form = OpenMainForm()
                           SelectModel(form, "FT-891")
                           ' The FT-891 grid shows 156 rows; the read test's progress counter runs
                           ' to 155.
                           Assert.Equal(156, form.gridMenu.Rows.Count)
                           Assert.Equal("DATA-USB", form.cboMode.Items.Cast(Of ModeDefinition)().First(Function(m) m.Code = "C").Name)
                           Assert.Equal(5D, form.nudPower.Minimum)
                           Assert.Equal(100, form.trkPower.Maximum)
                           Assert.Contains("FT-891", form.Text)
                       End Using
                   End Sub)
    End Sub

    <Fact>
    Public Sub Filter_ShowsOnlyMatchingRows()
        OnUiThread(Sub()
                       Using form = OpenMainForm()
                           SelectModel(form, "FT-991A")
                           form.tabMain.SelectedTab = form.tabMenu
                           ' The filter is typed while the current cell sits at row index 99 of
                           ' the unfiltered grid.
                           form.gridMenu.CurrentCell = form.gridMenu.Rows(99).Cells(0)
                           form.txtFilter.Text = "cat r"
                           Assert.Equal({"031", "033"}, form.gridMenu.Rows.Cast(Of DataGridViewRow)().Select(Function(r) DirectCast(r.DataBoundItem, MenuRow).Number))
                           ' Setting a Status directly shows that the filter also matches status
                           ' text, ignoring case: "mismatch" finds "MISMATCH - radio has 1".
                           Row(form, "005").Status = "MISMATCH - radio has 1"
                           form.txtFilter.Text = "mismatch"
                           Assert.Equal("005", DirectCast(form.gridMenu.Rows.Cast(Of DataGridViewRow)().Single().DataBoundItem, MenuRow).Number)
                           form.txtFilter.Text = ""
                           ' An empty filter brings back every FT-991A row, 153 of them.
                           Assert.Equal(153, form.gridMenu.Rows.Count)
                       End Using
                   End Sub)
    End Sub

    <Fact>
    Public Sub EditValue_RefusesSemicolonAndFlagsDigitCount()
        OnUiThread(Sub()
                       Using form = OpenMainForm()
                           SelectModel(form, "FT-991A")
                           form.tabMain.SelectedTab = form.tabMenu
                           ' Grid row 0 is menu 001, as the Value check below shows.
                           form.gridMenu.CurrentCell = form.gridMenu.Rows(0).Cells("colValue")
                           Assert.True(form.gridMenu.BeginEdit(True))
                           form.gridMenu.EditingControl.Text = "01;0"
                           ' A semicolon is refused: EndEdit returns False and the row's ErrorText
                           ' names ";", the character that closes the CAT commands seen in the
                           ' log.
                           Assert.False(form.gridMenu.EndEdit())
                           Assert.Contains(";", form.gridMenu.Rows(0).ErrorText)
                           ' A wrong digit count is accepted but flagged. "12" has two digits
                           ' where the manual gives four, so the value is stored and the status
                           ' carries the warning.
                           form.gridMenu.EditingControl.Text = "12"
                           Assert.True(form.gridMenu.EndEdit())
                           Assert.Equal("12", Row(form, "001").Value)
                           Assert.Equal("Edited - manual says 4 digit(s)", Row(form, "001").Status)
                       End Using
                   End Sub)
    End Sub

    <Fact>
    Public Sub ReadAll_FillsEveryReadableRow()
        WithConnectedForm("FT-891", Nothing,
                          Sub(form)
                              form.tabMain.SelectedTab = form.tabMenu
                              Dim captions As New List(Of String)()
                              Dim counts As New List(Of String)()
                              ' Records only status texts holding " / ", the "n / total" progress
                              ' shown during the read. The first and last entries then show where
                              ' the count starts and ends.
                              AddHandler form.lblStatus.TextChanged, Sub() If form.lblStatus.Text.Contains(" / ") Then counts.Add(form.lblStatus.Text)
                              ' The timer answers the single message box with No. Ending the Using
                              ' disposes the timer, so later boxes are left alone.
                              Using AnswerDialogs(captions, DialogResult.No)
                                  form.btnReadAll.PerformClick()
                                  Assert.True(WaitFor(Function() captions.Count = 1))
                              End Using
                              Assert.Equal("Read complete", captions(0))
                              Assert.StartsWith("1 / 155 ", counts.First())
                              Assert.StartsWith("155 / 155 ", counts.Last())
                              ' Every non-Skip row must read back as zeros, one per defined digit.
                              ' A 4-digit row, for example, gives "0000|Read".
                              Assert.All(Rows(form).Where(Function(r) r.Definition.Access <> MenuAccess.Skip),
                                         Sub(r) Assert.Equal(New String("0"c, r.Definition.Digits) & "|Read", r.Value & "|" & r.Status))
                              ' Row 1701 keeps Nothing after the read, so it was never read.
                              Assert.Null(Row(form, "1701").Value)
                          End Sub)
    End Sub

    <Fact>
    Public Sub WriteAll_WritesWritableRowsAndCatSettingsLast()
        WithConnectedForm("FT-891", Nothing,
                          Sub(form)
                              form.tabMain.SelectedTab = form.tabMenu
                              Row(form, "0506").Value = "2"
                              Row(form, "0101").Value = "0100"
                              Row(form, "1801").Value = "9999"
                              Row(form, "1701").Value = "1"
                              Dim captions As New List(Of String)()
                              ' Each Write All run brings up two message boxes, hence four OK
                              ' answers for the two runs.
                              Using AnswerDialogs(captions, DialogResult.OK, DialogResult.OK, DialogResult.OK, DialogResult.OK)
                                  form.btnWriteAll.PerformClick()
                                  Assert.True(WaitFor(Function() captions.Count = 2))
                                  ' The first run, with chkSkipComm as the form starts, writes and
                                  ' verifies 0101 but leaves 0506 without status. 0506 is written
                                  ' only after the box is cleared.
                                  Assert.Equal("Written + verified", Row(form, "0101").Status)
                                  Assert.Equal("", Row(form, "0506").Status)
                                  form.chkSkipComm.Checked = False
                                  ' Traffic logging is turned on only now, so the log holds the
                                  ' second run's commands alone.
                                  form.chkLogTraffic.Checked = True
                                  form.btnWriteAll.PerformClick()
                                  Assert.True(WaitFor(Function() captions.Count = 4))
                              End Using
                              Assert.Equal("Written + verified", Row(form, "0506").Status)
                              ' Rows 1801 and 1701 keep an empty status through both runs, so
                              ' neither is written.
                              Assert.Equal("", Row(form, "1801").Status & Row(form, "1701").Status)
                              ' Keeps only write commands. A read such as "TX  EX0101;" ends
                              ' exactly 11 characters after "TX  EX" begins, while a write carries
                              ' a value and runs longer, for example "TX  EX01010100;" at 15.
                              Dim writes = form.txtLog.Lines.Where(Function(l) l.Contains("TX  EX") AndAlso l.EndsWith(";") AndAlso l.Length > l.IndexOf("TX  EX") + 11).ToList()
                              ' Six characters from "EX" give the command and menu number. 0101
                              ' must come before 0506, so the 0506 setting is sent last.
                              Assert.Equal({"EX0101", "EX0506"}, writes.Select(Function(l) l.Substring(l.IndexOf("EX"), 6)))
                          End Sub)
    End Sub

    <Fact>
    Public Sub WriteSelected_WritesOnlyTheSelectedRowsAndFlagsMismatches()
        WithConnectedForm("FT-991A", Nothing,
                          Sub(form)
                              form.tabMain.SelectedTab = form.tabMenu
                              Row(form, "001").Value = "0200"
                              Row(form, "002").Value = "12"
                              Row(form, "003").Value = "0300"
                              form.gridMenu.ClearSelection()
                              form.gridMenu.Rows(1).Selected = True
                              ' Rows 001 to 003 all hold values, but only grid rows 0 and 1 are
                              ' selected, in reverse order.
                              form.gridMenu.Rows(0).Selected = True
                              Dim captions As New List(Of String)()
                              Using AnswerDialogs(captions, DialogResult.OK, DialogResult.OK)
                                  form.btnWriteSelected.PerformClick()
                                  Assert.True(WaitFor(Function() captions.Count = 2))
                              End Using
                              Assert.Equal("Written + verified", Row(form, "001").Status)
                              ' Row 002 is written as "12" but reads back as 0000, so verification
                              ' flags a mismatch instead of success.
                              Assert.Equal("MISMATCH - radio has 0000", Row(form, "002").Status)
                              ' Row 003 has a value but is not selected, so it gets no status.
                              Assert.Equal("", Row(form, "003").Status)
                          End Sub)
    End Sub

    <Fact>
    Public Sub SaveAndOpenFile_RoundTripAndSwitchModel()
        Dim path = IO.Path.GetTempFileName()
        Dim saved As New MenuBackupFile() With {.Model = "FT-891", .RadioId = "0650", .Created = New DateTime(2026, 1, 2, 3, 4, 5), .CreatedBy = "test"}
        saved.Items.Add(New MenuBackupItem() With {.Number = "0101", .Group = "AGC", .Name = "AGC FAST DELAY", .Value = "0200"})
        ' The file holds one menu the FT-891 knows and one number its definition lacks.
        saved.Items.Add(New MenuBackupItem() With {.Number = "9999", .Name = "GONE", .Value = "1"})
        saved.Save(path)
        Dim loaded = MenuBackupFile.Load(path)
        Assert.Equal(saved.Created, loaded.Created)
        Assert.Equal("0650 AGC AGC FAST DELAY 0200", $"{loaded.RadioId} {loaded.Items(0).Group} {loaded.Items(0).Name} {loaded.Items(0).Value}")
        OnUiThread(Sub()
                       Using form = OpenMainForm()
                           SelectModel(form, "FT-991A")
                           Dim captions As New List(Of String)()
                           Using AnswerDialogs(captions, DialogResult.Yes)
                               ' LoadBackup runs directly on the UI thread by reflection. Its
                               ' modal box runs its own message loop, in which the AnswerDialogs
                               ' timer ticks and answers Yes to "Open", switching the form to the
                               ' file's model.
                               CallPrivate(form, "LoadBackup", path)
                           End Using
                           Assert.Equal({"Open"}, captions)
                           Assert.Equal("FT-891", form.cboModel.Text)
                           Assert.Equal("0200|From file", Row(form, "0101").Value & "|" & Row(form, "0101").Status)
                           ' The unknown 9999 is reported in the log by number and name instead of
                           ' being loaded.
                           Assert.Contains("9999 GONE is not in the FT-891 definition", form.txtLog.Text)
                       End Using
                   End Sub)
    End Sub

    <Fact>
    Public Sub ReadNowAndPolling_ShowTheRadioState()
        WithConnectedForm("FT-991A", Nothing,
                          Sub(form)
                              ' Blanking the label first makes the wait see a value written by
                              ' this read, not one left over from connecting.
                              form.lblFreqB.Text = ""
                              form.btnReadNow.PerformClick()
                              Assert.True(WaitFor(Function() form.lblFreqB.Text = "7.074.000"))
                              Assert.Equal("14.074.000 LSB 100 W", $"{form.lblFreqA.Text} {form.lblMode.Text} {form.lblPower.Text}")
                              ' With polling at 200 ms, blanking VFO A again shows that the poll
                              ' timer alone refills it.
                              form.nudPollMs.Value = 200
                              form.chkPoll.Checked = True
                              form.lblFreqA.Text = ""
                              Assert.True(WaitFor(Function() form.lblFreqA.Text = "14.074.000"))
                          End Sub)
    End Sub

    <Fact>
    Public Sub SetVfoModeAndPower_ChangeWhatTheNextReadShows()
        WithConnectedForm("FT-991A", Nothing,
                          Sub(form)
                              ' "7.1" is taken as megahertz and shows as 7.100.000; "145500000"
                              ' has no point and is taken as hertz, showing as 145.500.000.
                              form.txtFreqA.Text = "7.1"
                              form.btnSetFreqA.PerformClick()
                              Assert.True(WaitFor(Function() form.lblFreqA.Text = "7.100.000"))
                              form.txtFreqB.Text = "145500000"
                              form.btnSetFreqB.PerformClick()
                              Assert.True(WaitFor(Function() form.lblFreqB.Text = "145.500.000"))
                              form.cboMode.SelectedItem = form.cboMode.Items.Cast(Of ModeDefinition)().First(Function(m) m.Name = "CW-U")
                              form.btnSetMode.PerformClick()
                              Assert.True(WaitFor(Function() form.lblMode.Text = "CW-U"))
                              form.nudPower.Value = 35
                              form.btnSetPower.PerformClick()
                              Assert.True(WaitFor(Function() form.lblPower.Text = "35 W"))
                          End Sub)
    End Sub

    <Fact>
    Public Sub RawCommand_WithAndWithoutReply()
        WithConnectedForm("FT-991A", Nothing,
                          Sub(form)
                              ' "FA" is sent without a closing ";" and is logged with the reply
                              ' FA014074000;.
                              form.txtRaw.Text = "FA"
                              form.btnSendRaw.PerformClick()
                              Assert.True(WaitFor(Function() form.txtLog.Text.Contains("FA  ->  FA014074000;")))
                              form.txtRaw.Text = "ZZ;"
                              form.btnSendRaw.PerformClick()
                              ' A "?;" answer is logged as rejected by the radio and does not
                              ' raise.
                              Assert.True(WaitFor(Function() form.txtLog.Text.Contains("ZZ;  ->  ?;  (rejected by radio)")))
                              ' With no reply expected the log only reports the send. The Read Now
                              ' that follows shows the command took effect, with VFO B at
                              ' 14.000.000.
                              form.chkExpectReply.Checked = False
                              form.txtRaw.Text = "FB014000000;"
                              form.btnSendRaw.PerformClick()
                              Assert.True(WaitFor(Function() form.txtLog.Text.Contains("Sent FB014000000;")))
                              form.btnReadNow.PerformClick()
                              Assert.True(WaitFor(Function() form.lblFreqB.Text = "14.000.000"))
                          End Sub)
    End Sub

    <Fact>
    Public Sub TrafficLog_ShowsCommandsAndAnswersOnlyWhenTicked()
        WithConnectedForm("FT-991A", Nothing,
                          Sub(form)
                              ' No TX lines appear before the box is ticked, even though
                              ' connecting already exchanged commands with the radio.
                              Assert.DoesNotContain("TX  ", form.txtLog.Text)
                              form.chkLogTraffic.Checked = True
                              form.btnReadNow.PerformClick()
                              Assert.True(WaitFor(Function() form.txtLog.Text.Contains("RX  PC100;")))
                              Assert.Contains("TX  FA;", form.txtLog.Text)
                              form.btnClearLog.PerformClick()
                              Assert.Equal("", form.txtLog.Text)
                          End Sub)
    End Sub

    <Fact>
    Public Sub PresetButtons_ConfigureAndWriteABackupToTheRadio()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "preset-ft991a.xml")
        Dim backup As New MenuBackupFile() With {.Model = "FT-991A", .Created = DateTime.Now}
        backup.Items.Add(New MenuBackupItem() With {.Number = "001", .Value = "0300"})
        backup.Save(path)
        OnUiThread(Sub()
                       Using dlg As New PresetConfigForm(Enumerable.Range(0, 6).Select(Function(i) New PresetButton()), True, "", 0)
                           dlg.Show()
                           ' AllControls lists controls depth first. The assertions bear out two
                           ' boxes per preset, label then file, so index 1 is preset 0's file, 2
                           ' is preset 1's label and 5 is preset 2's file.
                           Dim boxes = AllControls(dlg).OfType(Of TextBox)().ToList()
                           boxes(1).Text = path
                           boxes(2).Text = "Contest"
                           boxes(5).Text = path
                           AllControls(dlg).OfType(Of Button)().First(Function(b) b.Text = "OK").PerformClick()
                           ' Preset 0 got a file but no label, so it is labelled from the file
                           ' name without folder or extension. Preset 1 got a label only and
                           ' counts as unassigned.
                           Assert.Equal("preset-ft991a|Contest", dlg.Presets(0).Label & "|" & dlg.Presets(1).Label)
                           Assert.Equal(path, dlg.Presets(2).FilePath)
                           Assert.False(dlg.Presets(1).IsAssigned)
                       End Using
                   End Sub)
        ' With the confirmation turned off, the preset click writes without a message box.
        ' EnsurePresets is called before slot 0 is replaced.
        Dim settings As New AppSettings() With {.ConfirmPresetWrite = False}
        settings.EnsurePresets()
        settings.Presets(0) = New PresetButton() With {.Label = "Contest", .FilePath = path}
        WithConnectedForm("FT-991A", settings,
                          Sub(form)
                              Dim group = form.Controls.Find("grpPresets", True).Single()
                              ' Each of the six preset buttons must end inside the group's display
                              ' rectangle: its parent's left plus its own right edge must fall
                              ' between 0 and that rectangle's right.
                              Assert.All(Enumerable.Range(1, 6).Select(Function(i) form.Controls.Find($"btnPreset{i}", True).Single()),
                                         Sub(b) Assert.InRange(b.Parent.Left + b.Right, 0, group.DisplayRectangle.Right))
                              Dim button = DirectCast(form.Controls.Find("btnPreset1", True).Single(), Button)
                              Assert.Equal("Contest", button.Text)
                              button.PerformClick()
                              ' Any() is checked first because Row uses First, which would throw
                              ' inside the wait while the rows list is still empty.
                              Assert.True(WaitFor(Function() Rows(form).Any() AndAlso Row(form, "001").Status = "Written + verified"))
                              Assert.Equal("0300", Row(form, "001").Value)
                          End Sub)
    End Sub

    <Fact>
    Public Sub UserGuide_IsHandedToTheDesktopOpener()
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        Dim opened = IO.Path.Combine(folder, "opened")
        Directory.CreateDirectory(folder)
        ' The script named xdg-open writes its first argument and a newline into "opened". Putting
        ' its folder first on PATH makes the form's help call reach it.
        File.WriteAllText(IO.Path.Combine(folder, "xdg-open"), $"#!/bin/sh{vbLf}echo ""$1"" > ""{opened}""{vbLf}")
        Process.Start("chmod", "+x " & IO.Path.Combine(folder, "xdg-open")).WaitForExit()
        Dim searchPath = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", folder & ":" & searchPath)
        Try
            OnUiThread(Sub()
                           Using form = OpenMainForm()
                               Dim help = form.mnuMain.Items.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = "&Help")
                               Dim captions As New List(Of String)()
                               Using AnswerDialogs(captions)
                                   help.DropDownItems.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = "&User Guide").PerformClick()
                                   ' The wait ends only once the file ends with a newline, so a
                                   ' half-written file is never read. Captions of any boxes shown
                                   ' become the failure message.
                                   Assert.True(WaitFor(Function() File.Exists(opened) AndAlso File.ReadAllText(opened).EndsWith(vbLf), 5), String.Join(", ", captions))
                               End Using
                           End Using
                       End Sub)
        Finally
            ' Restored in Finally, so a failed test does not leave the folder on the search path
            ' for later tests.
            Environment.SetEnvironmentVariable("PATH", searchPath)
        End Try
        Dim guide = IO.Path.Combine(AppContext.BaseDirectory, "Docs", "UserGuide.html")
        ' The argument must be the full path of Docs/UserGuide.html under the test's base
        ' directory, and that file must exist.
        Assert.Equal(guide & vbLf, File.ReadAllText(opened))
        Assert.True(File.Exists(guide))
    End Sub

    <Fact>
    Public Sub CancelAndCloseDuringRead_StopTheTransfer()
        WithConnectedForm("FT-991A", Nothing,
                          Sub(form)
                              form.tabMain.SelectedTab = form.tabMenu
                              Dim captions As New List(Of String)()
                              Using AnswerDialogs(captions, DialogResult.OK, DialogResult.OK)
                                  form.btnReadAll.PerformClick()
                                  Assert.True(WaitFor(Function() Row(form, "005").Status = "Read"))
                                  form.btnCancel.PerformClick()
                                  Assert.True(Idle(form))
                                  Assert.Contains("Reading menu cancelled by user.", form.txtLog.Text)
                                  ' Row 150 is still empty, so the read stopped before reaching
                                  ' it, and a cancelled read raises no message box.
                                  Assert.Equal("", Row(form, "150").Status)
                                  Assert.Empty(captions)
                                  form.btnReadAll.PerformClick()
                                  Assert.True(WaitFor(Function() Row(form, "005").Status = "Read"))
                                  form.Close()
                                  ' Closing during the second read brings two message boxes, both
                                  ' answered OK, and the form stays open until the transfer has
                                  ' stopped.
                                  Assert.Equal({"Yaesu CAT Control", "Yaesu CAT Control"}, captions)
                                  Assert.False(form.IsDisposed)
                                  Assert.True(Idle(form))
                                  Assert.Equal("", Row(form, "150").Status)
                                  ' This second Close, with nothing running, disposes the form.
                                  form.Close()
                              End Using
                              Assert.True(form.IsDisposed)
                              ' OpenMainForm deleted the settings file at start, so its presence
                              ' shows that closing wrote it.
                              Assert.True(File.Exists(AppSettings.FilePath))
                          End Sub)
    End Sub

    <Fact>
    Public Sub PortVanishes_DisconnectsTheRadio()
        Using link As New RadioLink()
            OnUiThread(Sub()
                           Using form = OpenMainForm()
                               Assert.True(Connect(form, link))
                               ' Disposing the link ends socat, so the pty disappears while the
                               ' form still holds the connection. The Dispose at the end of the
                               ' Using then returns early because the process has exited.
                               link.Dispose()
                               ' A window message built from these fixed values goes straight to
                               ' the private WndProc. Within 5 seconds the form must report the
                               ' disconnection and name the missing port in the log.
                               CallPrivate(form, "WndProc", Message.Create(form.Handle, &H219, New IntPtr(&H8004), IntPtr.Zero))
                               Assert.True(WaitFor(Function() form.lblConnState.Text = "Radio disconnected (USB)", 5))
                               Assert.Contains("COM port(s) removed: " & link.PortName, form.txtLog.Text)
                           End Using
                       End Sub)
        End Using
    End Sub

    Private Shared Function AllControls(parent As Control) As IEnumerable(Of Control)
        ' Pre-order walk: each control is followed by all its descendants before its next sibling,
        ' and the parent itself is not included.
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    <Fact>
    Public Sub ColourTheme_RecoloursAndFallsBackToSlateGray()
        OnUiThread(Sub()
                       Using form = OpenMainForm(New AppSettings() With {.ThemeName = "No Such Theme"})
                           ' An unknown theme name falls back to Theme.DefaultThemeName.
                           Assert.Equal(Theme.DefaultThemeName, Theme.Current.Name)
                           Dim night = form.mnuTheme.DropDownItems.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = "Night (Dark)")
                           night.PerformClick()
                           Assert.Equal(Theme.FindPalette("Night (Dark)").FormBack, form.BackColor)
                           Assert.True(night.Checked)
                           form.mnuTheme.DropDownItems.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = "Windows Default").PerformClick()
                           ' "Windows Default" clears Theme.Current to Nothing and restores the
                           ' system control colour, while the tab headers must keep their height.
                           Assert.Null(Theme.Current)
                           Assert.Equal(SystemColors.Control, form.BackColor)
                           Assert.True(form.tabMain.GetTabRect(0).Height > 0, "The tabs lost their height.")
                       End Using
                   End Sub)
    End Sub

    <Fact>
    Public Sub Settings_SavedOnCloseAndReadBackAtStart()
        OnUiThread(Sub()
                       ' Not in a Using: Close disposes the shown form, and the settings are read
                       ' back only after that.
                       Dim form = OpenMainForm()
                       SelectModel(form, "FT-891")
                       form.chkVerify.Checked = False
                       form.nudPollMs.Value = 2500
                       form.mnuTheme.DropDownItems.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = "Sage Green").PerformClick()
                       form.Close()
                       Dim saved = AppSettings.Load()
                       Assert.Equal("FT-891 False 2500 Sage Green", $"{saved.LastModel} {saved.VerifyAfterWrite} {saved.PollIntervalMs} {saved.ThemeName}")
                       ' Created directly rather than through OpenMainForm, which would delete or
                       ' overwrite the settings file just written.
                       Using again As New MainForm()
                           again.Show()
                           Assert.Equal("FT-891", again.cboModel.Text)
                           Assert.False(again.chkVerify.Checked)
                           Assert.Equal(2500D, again.nudPollMs.Value)
                       End Using
                   End Sub)
    End Sub

End Class
