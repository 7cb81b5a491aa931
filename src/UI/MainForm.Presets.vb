' Runs a preset button: it checks that the preset is assigned, that its backup file exists, that a
' radio is connected over CAT and that the file's model matches the selected radio. It then loads
' the file into the grid and writes the rows to the radio. Each failed check ends with a message
' or opens the preset configuration, so nothing is written unless every check passes. The grid
' must be filled from the backup before WriteRowsAsync runs, because the write is handed _allRows
' and not the backup itself.
Imports System.IO
Imports YaesuCatControl.Backup
Imports YaesuCatControl.Cat
Imports YaesuCatControl.Radio
Namespace UI
Partial Public Class MainForm
    Inherits Form

    ' ---------------------------------------------------------------------
    '  Presets
    ' ---------------------------------------------------------------------
    Private Async Function RunPresetAsync(index As Integer) As Task
        ' The click is ignored while _busy is set, so a preset never starts on top of another
        ' operation.
        If _busy Then Return

        Dim preset As PresetButton = _settings.Presets(index)
        ' An unassigned button acts as a shortcut to its configuration instead of writing
        ' anything.
        If preset.IsAssigned = False Then
            ShowPresetConfig(index)
            Return
        End If

        ' A missing file only offers reassignment; answering No leaves the preset unchanged and
        ' writes nothing.
        If File.Exists(preset.FilePath) = False Then
            If MessageBox.Show(Me,
                               $"The file for preset '{preset.Label}' was not found:{Environment.NewLine}{preset.FilePath}{Environment.NewLine}{Environment.NewLine}Assign a different file?",
                               "Preset", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
                ShowPresetConfig(index)
            End If
            Return
        End If

        ' Both a selected radio and an open CAT port are required before the file is even read.
        If _radio Is Nothing OrElse _cat.IsOpen = False Then
            MessageBox.Show(Me, "Connect to the radio first.", $"Preset '{preset.Label}'",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim backup As MenuBackupFile
        Try
            ' Any exception from loading, whatever its type, is shown and ends the preset.
            backup = MenuBackupFile.Load(preset.FilePath)
        Catch ex As Exception
            ShowError($"Preset '{preset.Label}' - could not read the file", ex)
            Return
        End Try

        Dim definition As RadioDefinition =
            _definitions.FirstOrDefault(Function(d) String.Equals(d.Model, backup.Model, StringComparison.OrdinalIgnoreCase))
        ' The model lookup ignores case, but the match must be the very same object as
        ' _currentDefinition. A backup from another model is rejected, and so is one whose model
        ' has no definition at all. With no radio selected, the message shows an empty model.
        If definition Is Nothing OrElse definition IsNot _currentDefinition Then
            MessageBox.Show(Me,
                            $"Preset '{preset.Label}' was saved from an {backup.Model}, but the selected radio is {_currentDefinition?.Model}." & Environment.NewLine & Environment.NewLine &
                            "Nothing was written.",
                            $"Preset '{preset.Label}'", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' The confirmation is skipped entirely when ConfirmPresetWrite is off, and any answer but
        ' OK cancels.
        If _settings.ConfirmPresetWrite Then
            Dim question As String = $"Write preset '{preset.Label}' to the {definition.Model}?" & Environment.NewLine & Environment.NewLine &
                                     $"File: {preset.FilePath}" & Environment.NewLine &
                                     $"{backup.Items.Count} menu items, saved {backup.Created:g}." & Environment.NewLine & Environment.NewLine &
                                     "The values shown in the grid will be replaced. Make sure the radio is not transmitting."
            If MessageBox.Show(Me, question, $"Preset '{preset.Label}'", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) <> DialogResult.OK Then
                Return
            End If
        End If

        ' Filling the grid first means the rows written below carry the backup's values.
        FillGridFromBackup(definition, backup, preset.FilePath)
        Log($"Preset '{preset.Label}': writing {preset.FilePath}")
        Await WriteRowsAsync(_allRows, $"Preset '{preset.Label}'", False, True)
    End Function

End Class
End Namespace
