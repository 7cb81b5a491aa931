' Runs the radio control panel. Polling reads both VFOs, the mode and the power on a worker thread
' and writes them to the labels. The set-frequency, set-mode and set-power buttons each run one
' radio action off the UI thread and then poll once to refresh the display. Every radio access
' first returns quietly when no radio is attached or the CAT port is closed. A raw-command box
' sends typed text and logs the reply or the rejection.
Imports System.IO.Ports
Imports System.Management
Imports System.Threading.Tasks
Imports YaesuCatControl.Cat
Imports YaesuCatControl.Radio

Namespace UI
    Partial Public Class MainForm
        Inherits Form

        ''' <summary>
        ''' When showErrors is True, a failure is shown to the user and the power selector is
        ''' resynced. When it is False, a failure is logged and polling is switched off, and the
        ''' selector is set only by the first successful poll.
        ''' </summary>
        Private Async Function PollOnceAsync(ByVal showErrors As Boolean) As Task
            If _radio Is Nothing OrElse Not _cat.IsOpen Then
                Return
            End If

            ' This skips the poll while another operation is busy or an earlier poll has not
            ' finished, so reads never overlap on the port.
            If _busy OrElse _pollInFlight Then
                Return
            End If

            ' The flag is cleared in Finally, so a failed read does not block later polls.
            _pollInFlight = True
            ' Copying the field to a local keeps the worker on this instance even if _radio
            ' changes during the await.
            Dim radio As YaesuRadio = _radio
            Try
                Dim snapshot As PollSnapshot = Await Task.Run(Function() Poll(radio))
                lblFreqA.Text = YaesuRadio.FormatFrequency(snapshot.FreqA)
                lblFreqB.Text = YaesuRadio.FormatFrequency(snapshot.FreqB)
                ' If no definition is loaded or the code is unknown, the label falls back to the
                ' raw code.
                Dim mode As ModeDefinition = If(_currentDefinition IsNot Nothing, _currentDefinition.FindModeByCode(snapshot.ModeCode), Nothing)
                lblMode.Text = If(mode IsNot Nothing, mode.Name, "code " & snapshot.ModeCode)
                lblPower.Text = String.Format("{0} W", snapshot.Power)
                If showErrors OrElse Not _powerSliderInitialized Then
                    SetPowerSelector(snapshot.Power)
                    _powerSliderInitialized = True
                End If
            Catch ex As Exception
                If showErrors Then
                    ShowError("Read failed", ex)
                Else
                    Log("Polling stopped: " & ex.Message)
                    chkPoll.Checked = False
                End If
            Finally
                _pollInFlight = False
            End Try
        End Function

        ''' <summary>Reads VFO-A, VFO-B, the mode code and the power.</summary>
        Private Shared Function Poll(radio As YaesuRadio) As PollSnapshot
            ' This runs on a thread-pool thread, so it touches no controls. The first read that
            ' throws aborts the whole snapshot.
            Return New PollSnapshot() With {
                .FreqA = radio.GetFrequency(Vfo.A),
                .FreqB = radio.GetFrequency(Vfo.B),
                .ModeCode = radio.GetModeCode(),
                .Power = radio.GetPower()}
        End Function

        Private Async Sub btnSetFreqA_Click(sender As Object, e As EventArgs) Handles btnSetFreqA.Click
            Await SetFrequencyAsync(Vfo.A, txtFreqA.Text)
        End Sub

        Private Async Sub btnSetFreqB_Click(sender As Object, e As EventArgs) Handles btnSetFreqB.Click
            Await SetFrequencyAsync(Vfo.B, txtFreqB.Text)
        End Sub

        Private Async Function SetFrequencyAsync(ByVal which As Vfo, ByVal input As String) As Task
            Dim hz As Long
            ' On failure, hz is unused and nothing is sent to the radio.
            If Not YaesuRadio.TryParseFrequency(input, hz) Then
                MessageBox.Show(Me, "Enter the frequency in MHz (e.g. 14.074) or in Hz (e.g. 14074000).", "Frequency", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            Await RunControlAsync(
                Sub(rig) rig.SetFrequency(which, hz),
                String.Format("Set VFO-{0} to {1}", which, YaesuRadio.FormatFrequency(hz)))
            ' This poll runs even when the set failed, because RunControlAsync catches the error
            ' itself.
            Await PollOnceAsync(False)
        End Function

        Private Async Sub btnSetMode_Click(sender As Object, e As EventArgs) Handles btnSetMode.Click
            Dim selected As ModeDefinition = TryCast(cboMode.SelectedItem, ModeDefinition)
            If selected Is Nothing Then
                Return
            End If

            Await RunControlAsync(
                Sub(rig) rig.SetModeCode(selected.Code),
                String.Format("Set mode {0}", selected.Name))
            Await PollOnceAsync(False)
        End Sub

        Private Async Sub btnSetPower_Click(sender As Object, e As EventArgs) Handles btnSetPower.Click
            ' CInt rounds the decimal value to a whole number of watts.
            Dim watts As Integer = CInt(nudPower.Value)
            Await RunControlAsync(
                Sub(rig) rig.SetPower(watts),
                String.Format("Set power {0} W", watts))
            Await PollOnceAsync(False)
        End Sub

        ''' <summary>
        ''' Exceptions never escape this function, which keeps the Async Sub handlers that await it
        ''' from crashing. The description is logged only after the action succeeds.
        ''' </summary>
        Private Async Function RunControlAsync(ByVal action As Action(Of YaesuRadio), ByVal description As String) As Task
            If _radio Is Nothing OrElse Not _cat.IsOpen OrElse _busy Then
                Return
            End If

            Dim radio As YaesuRadio = _radio
            Try
                Await Task.Run(Sub() action(radio))
                Log(description)
            Catch ex As Exception
                ShowError(description & " failed", ex)
            End Try
        End Function

        Private Async Sub btnSendRaw_Click(sender As Object, e As EventArgs) Handles btnSendRaw.Click
            If _radio Is Nothing OrElse Not _cat.IsOpen OrElse _busy Then
                Return
            End If

            Dim command As String = txtRaw.Text.Trim()
            ' Text shorter than two characters after trimming is ignored.
            If command.Length < 2 Then
                Return
            End If

            Dim expectReply As Boolean = chkExpectReply.Checked
            Dim radio As YaesuRadio = _radio

            Try
                Dim reply As String = Await Task.Run(Function() radio.SendRaw(command, expectReply))
                Log(If(expectReply, $"{command}  ->  {reply};", $"Sent {command}"))
            Catch ex As CatRejectedException
                Log(String.Format("{0}  ->  ?;  (rejected by radio)", command))
            Catch ex As Exception
                Log(String.Format("{0}  ->  {1}", command, ex.Message))
            End Try
        End Sub

    End Class
End Namespace
