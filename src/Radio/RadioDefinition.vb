' Reads radio descriptions from XML into plain objects: a RadioDefinition holding control limits,
' a list of ModeDefinition and a list of MenuItemDefinition. LoadAll scans a folder in file-name
' order and calls Load once per file, turning each failure into a message so the remaining files
' still load. Load reads the root attributes, then the optional Control, Modes and MenuItems
' sections, falling back to defaults for absent or unparsable values. It rejects a file with no
' Model or with a repeated menu number. FindItem and FindModeByCode then look up entries in a
' loaded definition.
Imports System.IO
Imports System.Xml.Linq

Namespace Radio

    ''' <summary>Describes one item of the radio's menu.</summary>
    Public Class MenuItemDefinition

        ''' <summary>Menu number as it goes on the wire, e.g. "030".</summary>
        Public Property Number As String = ""

        ''' <summary>Group name, used as list heading.</summary>
        Public Property Group As String = ""

        ''' <summary>Short name.</summary>
        Public Property Name As String = ""

        ''' <summary>Number of digits of the value.</summary>
        Public Property Digits As Integer

        ''' <summary>
        ''' Load sets this from the Access attribute, matched case-insensitively, and keeps
        ''' ReadWrite when the attribute is absent or does not parse as a MenuAccess.
        ''' </summary>
        Public Property Access As MenuAccess = MenuAccess.ReadWrite

        ''' <summary>True when the item contains communication parameters.</summary>
        Public Property IsCommSetting As Boolean

        ''' <summary>Help text of the item.</summary>
        Public Property Description As String = ""

    End Class

    ''' <summary>A mode offered by the radio.</summary>
    Public Class ModeDefinition

        ''' <summary>Code on the wire, e.g. "C-U" or "RTTY-R".</summary>
        Public Property Code As String = ""

        Public Property Name As String = ""

        ''' <summary>
        ''' Anything that formats a mode as text shows its Name, not the wire Code.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Name
        End Function

    End Class

    ''' <summary>
    ''' A complete radio definition, loaded from an XML file. The model name
    ''' comes from the file's Model attribute.
    ''' </summary>
    Public Class RadioDefinition

        Public Property Model As String = ""

        Public Property Id As String = ""

        ''' <summary>Command used to access the menu (EX).</summary>
        Public Property MenuCommand As String = "EX"

        ''' <summary>
        ''' Load replaces this only with a positive integer; a zero, negative or unparsable
        ''' FreqDigits keeps 9.
        ''' </summary>
        Public Property FreqDigits As Integer = 9

        ''' <summary>
        ''' Load takes PowerMin only if positive, and PowerMax only if it is not below the PowerMin
        ''' already in effect, e.g. PowerMin="10" PowerMax="5" leaves PowerMax at 100.
        ''' </summary>
        Public Property PowerMin As Integer = 5
        Public Property PowerMax As Integer = 100

        Public Property Modes As New List(Of ModeDefinition)()

        Public Property MenuItems As New List(Of MenuItemDefinition)()

        ''' <summary>The file from which the definition comes.</summary>
        Public Property SourceFile As String = ""

        Public Overrides Function ToString() As String
            Return Model
        End Function

        ''' <summary>
        ''' Uses a plain string match, so "30" does not find "030"; returns Nothing when no item
        ''' matches, and Load guarantees at most one match.
        ''' </summary>
        Public Function FindItem(number As String) As MenuItemDefinition
            Return MenuItems.FirstOrDefault(Function(m) m.Number = number)
        End Function

        ''' <summary>
        ''' Case-insensitive, so "c-u" finds "C-U"; duplicate codes are not rejected, so the first
        ''' listed wins.
        ''' </summary>
        Public Function FindModeByCode(code As String) As ModeDefinition
            Return Modes.FirstOrDefault(Function(m) String.Equals(m.Code, code, StringComparison.OrdinalIgnoreCase))
        End Function

        ' ---------------------------------------------------------------------
        '  Loading
        ' ---------------------------------------------------------------------

        ''' <summary>Loads a single definition file.</summary>
        Public Shared Function Load(filePath As String) As RadioDefinition
            ' Whitespace in element values is preserved here, which is why Description is trimmed
            ' below.
            Dim root = XDocument.Load(filePath, LoadOptions.PreserveWhitespace).Root
            ' Only the local name is checked, so a root in any XML namespace is accepted.
            If root Is Nothing OrElse root.Name.LocalName <> "RadioDefinition" Then
                Throw New InvalidDataException($"{Path.GetFileName(filePath)} is not a RadioDefinition file.")
            End If

            ' Absent Model or Id attributes become empty strings; Model is validated only after
            ' all sections are read.
            Dim radio As New RadioDefinition() With {
                .Model = Attr(root, "Model"),
                .Id = Attr(root, "Id"),
                .MenuCommand = Attr(root, "MenuCommand", "EX"),
                .SourceFile = filePath
            }

            Dim control = root.Element("Control")
            If control IsNot Nothing Then
                Dim v As Integer
                ' A failed TryParse leaves v at 0, which each guard rejects, so the default stays.
                If Integer.TryParse(Attr(control, "FreqDigits"), v) AndAlso v > 0 Then radio.FreqDigits = v
                If Integer.TryParse(Attr(control, "PowerMin"), v) AndAlso v > 0 Then radio.PowerMin = v
                If Integer.TryParse(Attr(control, "PowerMax"), v) AndAlso v >= radio.PowerMin Then radio.PowerMax = v
            End If

            Dim modesNode = root.Element("Modes")
            If modesNode IsNot Nothing Then
                For Each node In modesNode.Elements("Mode")
                    radio.Modes.Add(New ModeDefinition() With {
                        .Code = Attr(node, "Code"),
                        .Name = Attr(node, "Name")
                    })
                Next
            End If

            Dim menuNode = root.Element("MenuItems")
            If menuNode IsNot Nothing Then
                For Each node In menuNode.Elements("MenuItem")
                    Dim access As MenuAccess
                    ' The second argument makes the match case-insensitive, e.g. "readonly"
                    ' matches a ReadOnly member.
                    If Not [Enum].TryParse(Attr(node, "Access", "ReadWrite"), True, access) Then
                        access = MenuAccess.ReadWrite
                    End If
                    Dim digits As Integer
                    ' The result is ignored because a failed parse leaves digits at 0, the same as
                    ' the default.
                    Integer.TryParse(Attr(node, "Digits", "0"), digits)
                    Dim description = node.Element("Description")
                    ' Comm counts only when it equals "true" in any letter case; any other value
                    ' gives False.
                    radio.MenuItems.Add(New MenuItemDefinition() With {
                        .Number = Attr(node, "Number"),
                        .Group = Attr(node, "Group"),
                        .Name = Attr(node, "Name"),
                        .Digits = digits,
                        .Access = access,
                        .IsCommSetting = String.Equals(Attr(node, "Comm", "false"), "true", StringComparison.OrdinalIgnoreCase),
                        .Description = If(description Is Nothing, "", description.Value.Trim())
                    })
                Next
            End If

            If String.IsNullOrWhiteSpace(radio.Model) Then
                Throw New InvalidDataException($"{Path.GetFileName(filePath)}: Model attribute is missing.")
            End If

            ' A missing Number reads as "", so two items without a Number also count as
            ' duplicates; only the first repeated number is reported.
            Dim duplicate = radio.MenuItems.GroupBy(Function(m) m.Number).FirstOrDefault(Function(g) g.Count() > 1)
            If duplicate IsNot Nothing Then
                Throw New InvalidDataException($"{Path.GetFileName(filePath)}: menu number {duplicate.Key} is listed more than once.")
            End If

            Return radio
        End Function

        ''' <summary>Loads all definition files in a folder. Broken files go into
        ''' errors, while the others are loaded nevertheless.</summary>
        Public Shared Function LoadAll(folder As String, errors As List(Of String)) As List(Of RadioDefinition)
            Dim result As New List(Of RadioDefinition)()
            ' A missing folder is reported through errors instead of an exception; when errors is
            ' Nothing the message is dropped and an empty list returned.
            If Not Directory.Exists(folder) Then
                errors?.Add($"Radio definition folder not found: {folder}")
                Return result
            End If
            ' Only .xml files directly in the folder are read, ordered by path without regard to
            ' case, so the result order is stable.
            For Each file In Directory.GetFiles(folder, "*.xml").OrderBy(Function(f) f, StringComparer.OrdinalIgnoreCase)
                ' Any exception from Load, XML parse errors included, becomes "file: message" and
                ' the loop moves on.
                Try
                    result.Add(Load(file))
                Catch ex As Exception
                    errors?.Add($"{Path.GetFileName(file)}: {ex.Message}")
                End Try
            Next
            Return result
        End Function

        ''' <summary>
        ''' The default applies only to an absent attribute; a present but empty one returns "",
        ''' e.g. MenuCommand="" gives "" rather than "EX".
        ''' </summary>
        Private Shared Function Attr(e As XElement, name As String, Optional defaultValue As String = "") As String
            Dim a = e.Attribute(name)
            Return If(a Is Nothing, defaultValue, a.Value)
        End Function

    End Class

End Namespace
