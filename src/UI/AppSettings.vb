Imports System.IO
Imports System.Xml.Serialization
Imports YaesuCatControl.Cat

Namespace UI

    ''' <summary>One preset button: its caption and the menu backup file it writes.</summary>
    Public Class PresetButton

        Public Property Label As String = ""
        Public Property FilePath As String = ""

        ''' <summary>
        ''' A path of only whitespace counts as unassigned; the Label is not checked.
        ''' </summary>
        Public ReadOnly Property IsAssigned As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(FilePath)
            End Get
        End Property

        ''' <summary>
        ''' The copy is shallow, but both properties are strings, so changing one copy's properties
        ''' leaves the other unchanged.
        ''' </summary>
        Public Function Clone() As PresetButton
            Return DirectCast(MemberwiseClone(), PresetButton)
        End Function

    End Class

    ''' <summary>
    ''' The user's settings, kept in %AppData%\YaesuCatControl\settings.xml.
    ''' </summary>
    Public Class AppSettings

        ''' <summary>
        ''' EnsurePresets pads or trims Presets to this count, and the preset bar builds this many
        ''' buttons.
        ''' </summary>
        Public Const PresetCount As Integer = 6

        ''' <summary>
        ''' Load and Save share this roaming AppData path.
        ''' </summary>
        Public Shared ReadOnly Property FilePath As String =
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "YaesuCatControl", "settings.xml")

        Public Property Serial As New SerialSettings()
        Public Property ThemeName As String = Theme.DefaultThemeName
        Public Property SkipCommSettings As Boolean = True
        Public Property VerifyAfterWrite As Boolean = True
        Public Property LogTraffic As Boolean
        Public Property PollIntervalMs As Integer = 1000
        Public Property LastModel As String = ""
        Public Property LastFolder As String = ""
        Public Property Presets As New List(Of PresetButton)()
        Public Property ConfirmPresetWrite As Boolean = True

        ''' <summary>Gives the list one entry per preset button.</summary>
        Public Sub EnsurePresets()
            ' The setter allows Presets to become Nothing, so a new list replaces it before
            ' padding.
            If Presets Is Nothing Then Presets = New List(Of PresetButton)()
            ' Pads with empty presets and trims extras: 4 loaded entries become 6, and 8 lose the
            ' entries at indexes 6 and 7.
            Do While Presets.Count < PresetCount
                Presets.Add(New PresetButton())
            Loop
            If Presets.Count > PresetCount Then Presets.RemoveRange(PresetCount, Presets.Count - PresetCount)
        End Sub

        ''' <summary>Reads the settings file; a missing or unreadable file gives the defaults.</summary>
        Public Shared Function Load() As AppSettings
            Dim settings As AppSettings = Nothing
            Try
                If File.Exists(FilePath) Then
                    Using s = File.OpenRead(FilePath)
                        settings = DirectCast(New XmlSerializer(GetType(AppSettings)).Deserialize(s), AppSettings)
                    End Using
                End If
            Catch ex As Exception
                ' A corrupt or unreadable file is treated like a missing one and yields defaults
                ' without any message.
                settings = Nothing
            End Try
            If settings Is Nothing Then settings = New AppSettings()
            ' Guards against Serial being Nothing after deserialization, so callers can use it
            ' without a check.
            If settings.Serial Is Nothing Then settings.Serial = New SerialSettings()
            ' UpdatePresetButtons indexes Presets by button number, so exactly PresetCount entries
            ' must exist.
            settings.EnsurePresets()
            Return settings
        End Function

        Public Sub Save()
            ' CreateDirectory does nothing when the folder already exists.
            Directory.CreateDirectory(Path.GetDirectoryName(FilePath))
            ' File.Create truncates the old file, and unlike Load, any exception reaches the
            ' caller.
            Using s = File.Create(FilePath)
                Call New XmlSerializer(GetType(AppSettings)).Serialize(s, Me)
            End Using
        End Sub

    End Class

End Namespace
