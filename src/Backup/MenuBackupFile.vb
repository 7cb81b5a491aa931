Imports System.Globalization
Imports System.IO

Namespace Backup

    ''' <summary>One menu value of a backup file.</summary>
    Public Class MenuBackupItem
        ''' <summary>
        ''' Load reads Number without a "" fallback, so an item whose Number attribute is missing
        ''' gets Nothing here instead of "".
        ''' </summary>
        Public Property Number As String = ""
        Public Property Group As String = ""
        Public Property Name As String = ""
        Public Property Value As String = ""
    End Class

    ''' <summary>
    ''' The XML menu backup: the radio's model and ID, when and by what it was saved, and the
    ''' menu values by number.
    ''' </summary>
    Public Class MenuBackupFile

        Public Property Model As String = ""
        Public Property RadioId As String = ""
        Public Property Created As DateTime
        Public Property CreatedBy As String = ""
        Public ReadOnly Property Items As New List(Of MenuBackupItem)()

        Public Sub Save(path As String)
            ' Created is written in the round-trip "o" format, which Load parses back with
            ' RoundtripKind so the DateTime's Kind is kept; every entry of Items becomes one Item
            ' element, in list order.
            Dim root As New XElement("MenuBackup",
                New XAttribute("Model", Model),
                New XAttribute("RadioId", RadioId),
                New XAttribute("Created", Created.ToString("o", CultureInfo.InvariantCulture)),
                New XAttribute("CreatedBy", CreatedBy),
                Items.Select(Function(i) New XElement("Item",
                    New XAttribute("Number", i.Number),
                    New XAttribute("Group", i.Group),
                    New XAttribute("Name", i.Name),
                    New XAttribute("Value", i.Value))))
            root.Save(path)
        End Sub

        Public Shared Function Load(path As String) As MenuBackupFile
            Dim root = XDocument.Load(path).Root
            ' Only the local name of the root is checked, so a root carrying any XML namespace is
            ' still accepted.
            If root Is Nothing OrElse root.Name.LocalName <> "MenuBackup" Then
                Throw New InvalidDataException($"{IO.Path.GetFileName(path)} is not a menu backup file.")
            End If
            ' Parsing a missing Created attribute throws, so a file without it fails here, before
            ' the Model check.
            Dim file As New MenuBackupFile() With {
                .Model = CStr(root.Attribute("Model")),
                .RadioId = If(CStr(root.Attribute("RadioId")), ""),
                .Created = DateTime.Parse(CStr(root.Attribute("Created")), CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind),
                .CreatedBy = If(CStr(root.Attribute("CreatedBy")), "")
            }
            ' A blank Model is rejected because LoadBackup picks the radio definition by this
            ' exact text.
            If String.IsNullOrWhiteSpace(file.Model) Then
                Throw New InvalidDataException($"{IO.Path.GetFileName(path)}: Model attribute is missing.")
            End If
            ' Only direct Item children are read, in file order, and duplicates are kept.
            For Each node In root.Elements("Item")
                file.Items.Add(New MenuBackupItem() With {
                    .Number = CStr(node.Attribute("Number")),
                    .Group = If(CStr(node.Attribute("Group")), ""),
                    .Name = If(CStr(node.Attribute("Name")), ""),
                    .Value = If(CStr(node.Attribute("Value")), "")
                })
            Next
            Return file
        End Function

    End Class

End Namespace
