' Runs bulk read and write jobs between the menu grid and the radio. The button handlers choose
' and filter rows, then hand them to RunMenuJobAsync, which runs the per-row work on a worker
' thread and reports each result to ApplyResult through a Progress callback. Writes check rows
' with CanWrite and put CAT / serial port rows after all others. Before each write, the checkbox
' states are copied into _skipCommSettings and _verify, so the filter and the worker use those
' copies rather than the controls. Both the poll timer and Read Now go through PollOnceAsync.
Imports System.Threading
Imports YaesuCatControl.Radio

Namespace UI
    Partial Public Class MainForm
        Inherits Form

        ' ===================================================================
        '  Reading from the radio
        ' ===================================================================
        Private Async Sub btnReadAll_Click(sender As Object, e As EventArgs) Handles btnReadAll.Click
            If _currentDefinition Is Nothing OrElse _radio Is Nothing Then Return
            ' Confirmation is asked only when at least one row holds a value, so reading into an
            ' empty grid never prompts.
            If _allRows.Any(Function(r) r.HasValue) Then
                If Not ConfirmDiscard("Reading from the radio replaces the values shown. Continue?") Then Return
            End If

            ' Values and statuses are cleared first, so rows that fail or are skipped do not keep
            ' stale data. The file name is cleared because the shown values no longer come from a
            ' file.
            For Each r In _allRows
                r.Value = Nothing
                r.Status = ""
            Next
            _loadedFileName = ""

            ' Only Skip rows are excluded, so read-only rows are still read even though CanWrite
            ' never lets them be written.
            Dim candidates = _allRows.Where(Function(r) r.Definition.Access <> MenuAccess.Skip).ToList()
            Dim summary = Await RunMenuJobAsync("Reading menu", candidates, AddressOf ReadOneRow)
            UpdateSummary()
            ' The save offer appears only when the job ran to the end and read at least one item.
            ' With 0 succeeded, or after Abort, nothing is shown.
            If Not summary.Cancelled AndAlso Not summary.Aborted AndAlso summary.Succeeded > 0 Then
                Dim msg = $"Read {summary.Succeeded} menu item(s) from the {_currentDefinition.Model}."
                If summary.Failed > 0 Then
                    msg += $"{Environment.NewLine}{summary.Failed} item(s) could not be read (see Status column)."
                End If
                msg += Environment.NewLine & Environment.NewLine & "Save them to a file now?"
                If MessageBox.Show(Me, msg, "Read complete", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
                    SaveBackupInteractive()
                End If
            End If
        End Sub

        ' ===================================================================
        '  Writing to the radio
        ' ===================================================================
        Private Async Sub btnWriteAll_Click(sender As Object, e As EventArgs) Handles btnWriteAll.Click
            ' Every row is passed in; WriteRowsAsync removes the ones CanWrite rejects.
            Await WriteRowsAsync(_allRows, "Write ALL menu settings")
        End Sub

        Private Async Sub btnWriteSelected_Click(sender As Object, e As EventArgs) Handles btnWriteSelected.Click
            ' Selected rows are sorted by their position in _binding, so they are written in grid
            ' order whatever order the user selected them in.
            Dim candidates = gridMenu.SelectedRows.Cast(Of DataGridViewRow)() _
                                 .Select(Function(row) TryCast(row.DataBoundItem, MenuRow)) _
                                 .Where(Function(r) r IsNot Nothing) _
                                 .OrderBy(AddressOf DisplayIndexOf).ToList()
            If candidates.Count = 0 Then
                ' With no current cell, -1 is passed; a row is added only if RowAt returns one.
                Dim current = RowAt(If(gridMenu.CurrentCell Is Nothing, -1, gridMenu.CurrentCell.RowIndex))
                If current IsNot Nothing Then candidates.Add(current)
            End If
            If candidates.Count = 0 Then
                MessageBox.Show(Me, "Select one or more rows first.", "Write Selected", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            Await WriteRowsAsync(candidates, "Write selected menu settings")
        End Sub

        ''' <summary>
        ''' With confirm False and summaryOnlyOnFailure True, a caller gets a write with no
        ''' confirmation prompt that shows a message only when items fail.
        ''' </summary>
        Private Async Function WriteRowsAsync(candidates As IEnumerable(Of MenuRow), what As String,
                                              Optional confirm As Boolean = True,
                                              Optional summaryOnlyOnFailure As Boolean = False) As Task
            If _currentDefinition Is Nothing OrElse _radio Is Nothing Then Return
            ' Committing any cell still in edit mode makes sure the value being typed is part of
            ' the write.
            gridMenu.EndEdit()
            _skipCommSettings = chkSkipComm.Checked
            _verify = chkVerify.Checked

            ' Never write read-only or skipped items; "Don't write CAT settings" excludes the
            ' CAT / serial port rows so an existing radio<->PC serial link is left untouched.
            Dim toWrite = candidates.Where(AddressOf CanWrite).ToList()
            ' This is reached when every candidate was read-only, skipped, excluded CAT, or had no
            ' value.
            If toWrite.Count = 0 Then
                MessageBox.Show(Me, "There is nothing to write. Open a backup file or read the radio first." & Environment.NewLine &
                                "(Read-only items, and CAT settings when 'Don't write CAT settings' is ticked, are never written.)",
                                what, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' Order the CAT / serial port settings LAST, so everything else is written first.
            Dim commWriteCount = toWrite.Where(Function(r) r.Definition.IsCommSetting).Count()
            Dim warning = $"{toWrite.Count} menu item(s) will be written to the {_currentDefinition.Model}."
            If commWriteCount > 0 Then
                warning &= Environment.NewLine & Environment.NewLine &
                           $"{commWriteCount} CAT / serial port setting(s) are included and will be written LAST. " &
                           "If they change the CAT baud rate the connection will stop working; reconnect at the new rate."
            End If
            warning &= Environment.NewLine & Environment.NewLine & "Make sure the radio is not transmitting. Continue?"
            If confirm AndAlso MessageBox.Show(Me, warning, what, MessageBoxButtons.OKCancel, MessageBoxIcon.Warning) <> DialogResult.OK Then Return
            ' Ordinary rows get key 0 and comm rows key 1; OrderBy is stable, so [baud, mode,
            ' power] becomes [mode, power, baud] with grid order kept inside each group. Each row
            ' is written with its own current value and the copied verify flag.
            Dim summary = Await RunMenuJobAsync("Writing menu", toWrite.OrderBy(Function(r) If(r.Definition.IsCommSetting, 1, 0)).ToList(), Function(r) WriteOneRow(r, r.Value, _verify))
            If Not summary.Cancelled AndAlso Not summary.Aborted Then
                ' The result box shows unless the caller asked for failures only and none
                ' occurred.
                If Not summaryOnlyOnFailure OrElse summary.Failed <> 0 Then
                    Dim msg = $"Wrote {summary.Succeeded} item(s)."
                    If summary.Failed > 0 Then
                        msg &= $"{Environment.NewLine}{summary.Failed} item(s) failed - filter on 'MISMATCH' or 'Rejected' to see them."
                    End If
                    MessageBox.Show(Me, msg, what, MessageBoxButtons.OK, If(summary.Failed > 0, MessageBoxIcon.Warning, MessageBoxIcon.Information))
                End If
            End If
        End Function

        ''' <summary>
        ''' Set in WriteRowsAsync from the checkboxes; read by CanWrite and by the write lambda on
        ''' the worker thread.
        ''' </summary>
        Private _skipCommSettings As Boolean
        Private _verify As Boolean

        ''' <summary>Never read-only or skipped items, no CAT / serial port items while 'Don't
        ''' write CAT settings' is ticked, and only rows with a value.</summary>
        Private Function CanWrite(row As MenuRow) As Boolean
            ' Only ReadWrite passes, which rules out both read-only and Skip rows.
            If row.Definition.Access <> MenuAccess.ReadWrite Then Return False
            If _skipCommSettings AndAlso row.Definition.IsCommSetting Then Return False
            Return row.HasValue
        End Function

        ''' <summary>The row's position in the grid.</summary>
        Private Function DisplayIndexOf(row As MenuRow) As Integer
            Return _binding.IndexOf(row)
        End Function

        ' ===================================================================
        '  The background jobs (read all / write all / poll)
        ' ===================================================================
        ''' <summary>Run <paramref name="work"/> for every row in <paramref name="rows"/> on a
        ''' worker thread (cancellable through the Abort button), reporting per-row outcomes
        ''' back through <see cref="ApplyResult"/> and finishing with a summary + log entry.
        ''' Cancellation and errors stop the whole job.</summary>
        Private Async Function RunMenuJobAsync(title As String, rows As List(Of MenuRow),
                                               work As Func(Of MenuRow, RowResult)) As Task(Of JobSummary)
            Dim summary As New JobSummary()
            ' An empty list returns a zero summary without touching the busy state, progress bar
            ' or log.
            If rows.Count = 0 Then Return summary
            ' A new source is created for each job and disposed in Finally, so a token from an
            ' earlier job is never reused.
            _cts = New CancellationTokenSource()
            Dim token = _cts.Token
            SetBusy(True, $"{title}...")
            prgMain.Maximum = rows.Count
            prgMain.Value = 0
            Log($"{title}: {rows.Count} item(s)...")

            ' The Progress is built here on the UI thread, so ApplyResult runs on the UI thread
            ' while the loop runs on the worker.
            Dim progress As IProgress(Of RowResult) = New Progress(Of RowResult)(AddressOf ApplyResult)
            ' These counters are changed only by the worker loop and read after the Await, so they
            ' hold the partial counts when a job stops early.
            Dim ok = 0, fail = 0
            Try
                Await Task.Run(Sub()
                                   For Each row In rows
                                       token.ThrowIfCancellationRequested()
                                       Dim r = work(row)
                                       ' Index is 1-based: the first row reports 1 of Total.
                                       r.Index = ok + fail + 1
                                       r.Total = rows.Count
                                       progress.Report(r)
                                       If Not r.Failed Then ok += 1 Else fail += 1
                                       ' The second check stops the job right after the current
                                       ' row instead of starting the next one.
                                       token.ThrowIfCancellationRequested()
                                   Next
                               End Sub, token)
            Catch ex As OperationCanceledException
                summary.Cancelled = True
                Log($"{title} cancelled by user.")
            Catch ex As Exception
                ' Any other exception ends the whole job; rows after the failing one are not
                ' processed.
                summary.Aborted = True
                ShowError($"{title} stopped", ex)
            Finally
                ' Finally always clears the token and the busy state, even after cancellation or
                ' an error.
                _cts.Dispose()
                _cts = Nothing
                SetBusy(False, Nothing)
            End Try
            ' The counts cover only the rows processed before any stop, so a cancelled job still
            ' reports its partial results.
            summary.Succeeded = ok
            summary.Failed = fail
            Log($"{title} finished: {ok} OK, {fail} failed{If(summary.Cancelled, " (cancelled)", "")}.")
            lblStatus.Text = $"{title}: {ok} OK, {fail} failed"
            UpdateSummary()
            Return summary
        End Function

        ' ===================================================================
        '  Synchronisation (polling the radio)
        ' ===================================================================
        Private Async Sub tmrPoll_Tick(sender As Object, e As EventArgs) Handles tmrPoll.Tick
            ' The timer and the Read Now button share PollOnceAsync and differ only in the
            ' argument they pass.
            Await PollOnceAsync(False)
        End Sub

        Private Async Sub btnReadNow_Click(sender As Object, e As EventArgs) Handles btnReadNow.Click
            Await PollOnceAsync(True)
        End Sub

    End Class
End Namespace
