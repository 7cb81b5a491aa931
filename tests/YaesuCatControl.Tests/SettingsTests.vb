Imports YaesuCatControl.Cat
Imports YaesuCatControl.UI

''' <summary>The settings file and the colour palettes.</summary>
Public Class SettingsTests

    ''' <summary>
    ''' Saves non-default serial, theme, logging and folder values plus a relabelled sixth preset,
    ''' reloads them from the file, and checks that each value and the count of six presets came
    ''' back unchanged.
    ''' </summary>
    <Fact>
    Public Sub AppSettings_RoundTripThroughTheFile()
        Dim settings As New AppSettings() With {.ThemeName = "Rose Clay", .LogTraffic = True, .LastFolder = "/tmp",
            .Serial = New SerialSettings() With {.PortName = "/dev/ttyUSB3", .BaudRate = 38400, .StopBits = IO.Ports.StopBits.One}}
        ' EnsurePresets brings the list to six entries, so index 5, the sixth button, exists
        ' before its label is set.
        settings.EnsurePresets()
        settings.Presets(5).Label = "Six"
        settings.Save()
        Dim loaded = AppSettings.Load()
        ' Joining the fields into one string lets a single assertion show every field that
        ' differs.
        Assert.Equal("/dev/ttyUSB3 38400 One Rose Clay True /tmp",
                     $"{loaded.Serial.PortName} {loaded.Serial.BaudRate} {loaded.Serial.StopBits} {loaded.ThemeName} {loaded.LogTraffic} {loaded.LastFolder}")
        Assert.Equal(6, loaded.Presets.Count)
        Assert.Equal("Six", loaded.Presets(5).Label)
    End Sub

    ''' <summary>
    ''' A truncated XML file must not make Load throw: it returns defaults of 1000 ms polling,
    ''' SkipCommSettings on and six presets.
    ''' </summary>
    <Fact>
    Public Sub AppSettings_FallBackToDefaultsForAMissingOrBrokenFile()
        Directory.CreateDirectory(Path.GetDirectoryName(AppSettings.FilePath))
        File.WriteAllText(AppSettings.FilePath, "<AppSettings><PollIntervalMs>x")
        Dim loaded = AppSettings.Load()
        Assert.Equal("1000 True 6", $"{loaded.PollIntervalMs} {loaded.SkipCommSettings} {loaded.Presets.Count}")
        ' With the broken file gone, Load covers the missing-file case and must still give the
        ' default theme.
        File.Delete(AppSettings.FilePath)
        Assert.Equal(Theme.DefaultThemeName, AppSettings.Load().ThemeName)
    End Sub

    <Fact>
    Public Sub EnsurePresets_GivesOneEntryPerButton()
        Dim settings As New AppSettings()
        ' Eight presets labelled 0 to 7 go in, and EnsurePresets keeps only the first six, in
        ' order, so the labels join to "012345".
        settings.Presets.AddRange(Enumerable.Range(0, 8).Select(Function(i) New PresetButton() With {.Label = i.ToString()}))
        settings.EnsurePresets()
        Assert.Equal("012345", String.Concat(settings.Presets.Select(Function(p) p.Label)))
        ' A Nothing list is replaced with a new list of six entries rather than failing.
        settings.Presets = Nothing
        settings.EnsurePresets()
        Assert.Equal(6, settings.Presets.Count)
    End Sub

    <Fact>
    Public Sub Theme_FindsPalettesIgnoringCaseAndLiftsColoursOnlyWhenDark()
        ' Lookup ignores case, and the Windows default name has no palette, so it gives Nothing.
        Assert.Equal("Steel Blue", Theme.FindPalette("steel BLUE").Name)
        Assert.Null(Theme.FindPalette(Theme.WindowsDefaultName))
        ' The form is created and themed on the UI thread.
        OnUiThread(Sub()
                       Using form As New Form()
                           Theme.Apply(form, Theme.FindPalette("Light Brown"))
                           ' Under a light palette Readable returns red as it is, while under the
                           ' dark one it lightens red to 255, 140, 140.
                           Assert.Equal(Color.Red, Theme.Readable(Color.Red))
                           Theme.Apply(form, Theme.FindPalette("Night (Dark)"))
                           Assert.Equal(Color.FromArgb(255, 140, 140), Theme.Readable(Color.Red))
                           ' Applying Nothing puts the form back on the system Control colour.
                           Theme.Apply(form, Nothing)
                           Assert.Equal(SystemColors.Control, form.BackColor)
                       End Using
                   End Sub)
    End Sub

End Class
