Imports YaesuCatControl.Radio
Imports YaesuCatControl.UI

''' <summary>RadioDefinition.Load and LoadAll, and the grid row built on a menu item.</summary>
Public Class DefinitionTests

    ''' <summary>
    ''' Each call makes a new folder with a unique name and writes the texts as 0.xml, 1.xml and so
    ''' on, in argument order, so a test can point at a file by its index.
    ''' </summary>
    Private Shared Function Folder(ParamArray files() As String) As String
        Dim dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(dir)
        For i = 0 To files.Length - 1
            File.WriteAllText(Path.Combine(dir, $"{i}.xml"), files(i))
        Next
        Return dir
    End Function

    Private Shared Function LoadOne(xml As String) As RadioDefinition
        Return RadioDefinition.Load(Path.Combine(Folder(xml), "0.xml"))
    End Function

    <Fact>
    Public Sub Load_RefusesABadRootAMissingModelAndDuplicateNumbers()
        ' A root other than RadioDefinition is refused, and so is a Model made only of a space.
        Assert.Throws(Of InvalidDataException)(Sub() LoadOne("<Radio Model=""X"" />"))
        Assert.Throws(Of InvalidDataException)(Sub() LoadOne("<RadioDefinition Model="" "" />"))
        ' Two items both numbered "01" are refused, and the message names the duplicate number.
        Dim ex = Assert.Throws(Of InvalidDataException)(Sub() LoadOne(
            "<RadioDefinition Model=""X""><MenuItems><MenuItem Number=""01"" /><MenuItem Number=""01"" /></MenuItems></RadioDefinition>"))
        Assert.Contains("menu number 01", ex.Message)
    End Sub

    <Fact>
    Public Sub Load_KeepsDefaultsForMissingOrBadValues()
        ' MenuCommand defaults to EX. A FreqDigits of -1 gives 9, PowerMin 10 is kept, and
        ' PowerMax 8, which is below PowerMin, becomes 100.
        Dim d = LoadOne("<RadioDefinition Model=""X""><Control FreqDigits=""-1"" PowerMin=""10"" PowerMax=""8"" />" &
                        "<MenuItems><MenuItem Number=""01"" Access=""readonly"" Comm=""TRUE"" /><MenuItem Number=""02"" Access=""Never"" Digits=""x"" /></MenuItems></RadioDefinition>")
        Assert.Equal("EX 9 10 100", $"{d.MenuCommand} {d.FreqDigits} {d.PowerMin} {d.PowerMax}")
        ' Access and Comm are read without regard to case. An unknown Access such as "Never" falls
        ' back to ReadWrite, and a non-numeric Digits gives 0.
        Assert.Equal(MenuAccess.ReadOnly, d.FindItem("01").Access)
        Assert.True(d.FindItem("01").IsCommSetting)
        Assert.Equal(MenuAccess.ReadWrite, d.FindItem("02").Access)
        Assert.Equal(0, d.FindItem("02").Digits)
        ' Item numbers are matched as exact text, so "1" does not find "01".
        Assert.Null(d.FindItem("1"))
    End Sub

    <Fact>
    Public Sub LoadAll_CollectsBrokenFilesAndLoadsTheRest()
        Dim errors As New List(Of String)()
        ' The files load in file-name order, B from 0.xml then A from 2.xml, not sorted by model.
        ' The broken 1.xml adds one error that starts with its file name.
        Dim loaded = RadioDefinition.LoadAll(Folder("<RadioDefinition Model=""B"" />", "<broken", "<RadioDefinition Model=""A"" />"), errors)
        Assert.Equal({"B", "A"}, loaded.Select(Function(d) d.Model))
        Assert.StartsWith("1.xml: ", Assert.Single(errors))
        ' A missing folder appends a "not found" entry to the same list, so it lands at index 1.
        RadioDefinition.LoadAll("/no/such/folder", errors)
        Assert.Contains("not found", errors(1))
    End Sub

    <Fact>
    Public Sub ShippedDefinitions_HaveTheirModelsAndIds()
        Dim errors As New List(Of String)()
        ' Every shipped definition must load without errors. The joined list fixes both the models
        ' with their IDs and their order.
        Dim all = RadioDefinition.LoadAll(Path.Combine(AppContext.BaseDirectory, "RadioDefinitions"), errors)
        Assert.Empty(errors)
        Assert.Equal("FT-710 0800, FT-891 0650, FT-991 0570, FT-991A 0670, FTDX10 0761", String.Join(", ", all.Select(Function(d) $"{d.Model} {d.Id}")))
        ' Every shipped model needs a comm-setting item whose name contains both CAT and RATE.
        Assert.All(all, Sub(d) Assert.Contains(d.MenuItems, Function(m) m.IsCommSetting AndAlso m.Name.Contains("CAT") AndAlso m.Name.Contains("RATE")))
    End Sub

    Private Shared Function RowOf(access As MenuAccess, comm As Boolean, digits As Integer) As MenuRow
        Return New MenuRow(New MenuItemDefinition() With {.Number = "031", .Group = "GENERAL", .Name = "CAT RATE",
                           .Access = access, .IsCommSetting = comm, .Digits = digits, .Description = "0: 4800"})
    End Function

    <Fact>
    Public Sub MenuRow_TagsTheNameAndNotesTheDigits()
        ' Tags are appended to the name after two spaces. A read-only CAT item gets both tags, and
        ' Skip shows "[skipped]".
        Assert.Equal("CAT RATE  [read only]  [CAT]", RowOf(MenuAccess.ReadOnly, True, 1).Name)
        Assert.Equal("CAT RATE  [skipped]", RowOf(MenuAccess.Skip, False, 1).Name)
        ' The digit note uses the singular for 1, the plural for 3, and is left out when Digits is
        ' 0.
        Assert.Equal("0: 4800   (1 digit)", RowOf(MenuAccess.ReadWrite, False, 1).Description)
        Assert.Equal("0: 4800   (3 digits)", RowOf(MenuAccess.ReadWrite, False, 3).Description)
        Assert.Equal("0: 4800", RowOf(MenuAccess.ReadWrite, False, 0).Description)
    End Sub

    <Fact>
    Public Sub MenuRow_MatchesItsFieldsButNotTagsOrValue()
        Dim row = RowOf(MenuAccess.ReadOnly, True, 1)
        row.Value = "7"
        row.Status = "Rejected by radio"
        ' Matching is case-insensitive over number, group, name, description and status, and a
        ' blank search matches every row. The "[read only]" tag and the value "7" are not
        ' searched.
        Assert.True(row.Matches(" "))
        Assert.True(row.Matches("general"))
        Assert.True(row.Matches("4800"))
        Assert.True(row.Matches("rejected"))
        Assert.False(row.Matches("read only"))
        Assert.False(row.Matches("7"))
    End Sub

End Class
