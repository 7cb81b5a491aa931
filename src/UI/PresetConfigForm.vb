Imports YaesuCatControl.Backup
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms

Namespace UI

    ''' <summary>
    ''' Dialog for assigning labels and menu-backup XML files to the preset
    ''' buttons.  Also used as the right-click "preset window" - the caller
    ''' passes the index of the preset that should receive focus.
    ''' </summary>
    Public Class PresetConfigForm
        Inherits Form

        Private ReadOnly _labels As New List(Of TextBox)
        Private ReadOnly _files As New List(Of TextBox)
        Private ReadOnly _radioLabels As New List(Of Label)
        Private ReadOnly _chkConfirm As New CheckBox
        Private ReadOnly _initialFolder As String
        Private ReadOnly _focusIndex As Integer

        ''' <summary>The configured presets once the dialog is accepted.</summary>
        Public ReadOnly Property Presets As New List(Of PresetButton)

        ''' <summary>True if writes must be confirmed via a dialog.</summary>
        Public ReadOnly Property ConfirmBeforeWrite As Boolean
            Get
                Return _chkConfirm.Checked
            End Get
        End Property

        ''' <summary>
        ''' Create the dialog.
        ''' </summary>
        ''' <param name="current">The presets currently on the form.</param>
        ''' <param name="askFirst">Current value of the confirm setting.</param>
        ''' <param name="initialFolder">Folder the file browser opens in.</param>
        ''' <param name="focusIndex">Preset to highlight (used by the
        ''' right-click convenience window); -1 focuses nothing in particular.</param>
        Public Sub New(current As IEnumerable(Of PresetButton),
                       askFirst As Boolean,
                       initialFolder As String,
                       Optional focusIndex As Integer = 0)

            _initialFolder = initialFolder
            _focusIndex = focusIndex

            Text = "Preset Buttons"
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            ShowInTaskbar = False
            StartPosition = FormStartPosition.CenterParent
            ' Automatic scaling is off, so the fixed widths below go through LogicalToDeviceUnits
            ' to follow the DPI.
            AutoScaleMode = AutoScaleMode.None
            AutoSize = True
            AutoSizeMode = AutoSizeMode.GrowAndShrink
            Padding = New Padding(10)

            ' One row is built per preset passed in, so the row count follows the caller's list
            ' rather than a fixed six.
            Dim cur = current.Select(Function(p) p.Clone).ToList

            ' -- table of presets --
            Dim tbl As New TableLayoutPanel With {
                .AutoSize = True,
                .AutoSizeMode = AutoSizeMode.GrowAndShrink,
                .ColumnCount = 6,
                .Dock = DockStyle.Top
            }
            ' There are six auto-sized columns: number, label, file, radio, Browse and Clear. Only
            ' the first four get headers.
            For i As Integer = 0 To tbl.ColumnCount - 1
                tbl.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
            Next
            tbl.Controls.Add(Header("#"), 0, 0)
            tbl.Controls.Add(Header("Button label"), 1, 0)
            tbl.Controls.Add(Header("Menu backup file (.xml)"), 2, 0)
            tbl.Controls.Add(Header("Radio"), 3, 0)

            ' For Each gives each pass its own i, which the row's handlers keep.
            For Each i In Enumerable.Range(0, cur.Count)
                Dim row = i + 1

                tbl.Controls.Add(New Label With {
                                 .Text = (i + 1).ToString,
                                 .AutoSize = True,
                                 .Anchor = AnchorStyles.Left,
                                 .Margin = New Padding(3, 8, 6, 3)},
                                 0, row)

                Dim lbl As New TextBox With {
                    .Text = cur(i).Label,
                    .Width = LogicalToDeviceUnits(170),
                    .MaxLength = 30,
                    .Anchor = AnchorStyles.Left
                }
                _labels.Add(lbl)
                tbl.Controls.Add(lbl, 1, row)

                Dim file As New TextBox With {
                    .Text = cur(i).FilePath,
                    .Width = LogicalToDeviceUnits(420),
                    .Anchor = AnchorStyles.Left
                }
                ' Leaving the file box refreshes the radio column, so a typed or pasted path is
                ' checked as well as a browsed one.
                AddHandler file.Leave,
                    Sub(s, e) UpdateRadioLabel(i)
                _files.Add(file)
                tbl.Controls.Add(file, 2, row)

                Dim radioLabel As New Label With {
                    .AutoSize = True,
                    .Anchor = AnchorStyles.Left,
                    .Margin = New Padding(6, 8, 6, 3),
                    .ForeColor = Color.DimGray
                }
                _radioLabels.Add(radioLabel)
                tbl.Controls.Add(radioLabel, 3, row)

                Dim btnBrowse As New Button With {.Text = "Browse...", .AutoSize = True}
                AddHandler btnBrowse.Click, Sub(s, e) BrowseFor(i)
                tbl.Controls.Add(btnBrowse, 4, row)

                Dim btnClear As New Button With {.Text = "Clear", .AutoSize = True}
                AddHandler btnClear.Click,
                    Sub(s, e)
                        _labels(i).Text = ""
                        _files(i).Text = ""
                        UpdateRadioLabel(i)
                    End Sub
                tbl.Controls.Add(btnClear, 5, row)
            Next

            _chkConfirm.Text = "Ask before a preset button writes to the radio"
            _chkConfirm.Checked = askFirst
            _chkConfirm.AutoSize = True
            _chkConfirm.Margin = New Padding(3, 12, 3, 3)

            Dim help As New Label With {
                .AutoSize = True,
                .ForeColor = Color.DimGray,
                .Margin = New Padding(3, 6, 3, 3),
                .Text = "Save a backup with 'Save File...' on the Menu Settings tab, " &
                        "then assign it here." & Environment.NewLine &
                        "Click a preset button (or press Ctrl+1 ... Ctrl+6) to write that " &
                        "file to the radio. Right-click a button to open this window."
            }

            Dim buttons As New FlowLayoutPanel With {
                .FlowDirection = FlowDirection.RightToLeft,
                .AutoSize = True,
                .AutoSizeMode = AutoSizeMode.GrowAndShrink,
                .Dock = DockStyle.Top,
                .Margin = New Padding(0, 10, 0, 0)
            }
            Dim btnOk As New Button With {
                .Text = "OK",
                .DialogResult = DialogResult.OK,
                .AutoSize = True,
                .MinimumSize = New Size(LogicalToDeviceUnits(90), 0)
            }
            Dim btnCancel As New Button With {
                .Text = "Cancel",
                .DialogResult = DialogResult.Cancel,
                .AutoSize = True,
                .MinimumSize = New Size(LogicalToDeviceUnits(90), 0)
            }
            ' This handler runs before the OK button's DialogResult closes the form. Cancel never
            ' fills Presets.
            AddHandler btnOk.Click, AddressOf OnOk
            AcceptButton = btnOk
            CancelButton = btnCancel
            ' The flow runs right to left, so Cancel is added first to sit at the right edge with
            ' OK to its left.
            buttons.Controls.Add(btnCancel)
            buttons.Controls.Add(btnOk)

            Dim body As New FlowLayoutPanel With {
                .FlowDirection = FlowDirection.TopDown,
                .WrapContents = False,
                .AutoSize = True,
                .AutoSizeMode = AutoSizeMode.GrowAndShrink,
                .Dock = DockStyle.Fill
            }
            body.Controls.Add(tbl)
            body.Controls.Add(_chkConfirm)
            body.Controls.Add(help)
            body.Controls.Add(buttons)
            Controls.Add(body)

            ' Keep the buttons right-aligned under the table however wide the
            ' table grows.
            AddHandler body.Layout,
                Sub(s, e) buttons.MinimumSize = New Size(tbl.Width, 0)

            ' This runs only after every row exists, because UpdateRadioLabel indexes _files and
            ' _radioLabels by row.
            For i As Integer = 0 To cur.Count - 1
                UpdateRadioLabel(i)
            Next
        End Sub

        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
            ' The theme is applied here, after the constructor has built every control, so it
            ' reaches all of them.
            Theme.Apply(Me, Theme.Current)
            ' Any index outside the rows, including -1, keeps the default focus instead of
            ' throwing.
            If _focusIndex >= 0 AndAlso _focusIndex < _labels.Count Then
                ' An empty file box gets focus, since choosing a file is the next step. Otherwise
                ' the label box is focused.
                ActiveControl =
                    If(String.IsNullOrEmpty(_files(_focusIndex).Text),
                       _files(_focusIndex),
                       _labels(_focusIndex))
            End If
        End Sub

        Private Shared Function Header(text As String) As Label
            Return New Label With {
                .Text = text,
                .AutoSize = True,
                .Font = New Font(SystemFonts.MessageBoxFont, FontStyle.Bold),
                .Margin = New Padding(3, 3, 6, 6)
            }
        End Function

        Private Sub BrowseFor(index As Integer)
            Dim folder As String = _initialFolder
            Dim existing = _files(index).Text.Trim
            If existing.Length > 0 Then
                Try
                    ' Path.GetDirectoryName throws ArgumentException on a path with invalid
                    ' characters; it is swallowed so the browser falls back to the initial folder
                    ' instead of failing.
                    Dim dir = Path.GetDirectoryName(existing)
                    If Not String.IsNullOrEmpty(dir) AndAlso Directory.Exists(dir) Then
                        folder = dir
                    End If
                Catch ex As ArgumentException

                End Try
            End If

            Using dlg As New OpenFileDialog
                dlg.Title = String.Format("Preset {0} - choose a menu backup file",
                                          index + 1)
                dlg.Filter = "Yaesu menu backup (*.xml)|*.xml|All files (*.*)|*.*"
                dlg.InitialDirectory = folder

                If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
                _files(index).Text = dlg.FileName
                ' A label the user already typed is never overwritten by the file name.
                If String.IsNullOrWhiteSpace(_labels(index).Text) Then
                    _labels(index).Text = Path.GetFileNameWithoutExtension(dlg.FileName)
                End If
                UpdateRadioLabel(index)
            End Using
        End Sub

        ''' <summary>Show which radio type the selected file's menu is for.</summary>
        Private Sub UpdateRadioLabel(index As Integer)
            Dim path = _files(index).Text.Trim
            Dim lbl = _radioLabels(index)

            ' A blank or whitespace-only path counts as unassigned.
            If path.Length = 0 Then
                lbl.Text = "(not set)"
                Return
            End If
            ' The file is checked first so a missing file reads differently from one that fails to
            ' parse.
            If Not File.Exists(path) Then
                lbl.Text = "File not found"
                Return
            End If
            ' Any load failure, whatever its type, is shown as not a menu backup rather than
            ' raised.
            Try
                Dim f = MenuBackupFile.Load(path)
                lbl.Text = String.Format("{0}  ({1} items)", f.Model, f.Items.Count)
            Catch ex As Exception
                lbl.Text = "Not a menu backup"
            End Try
        End Sub

        Private Sub OnOk(sender As Object, e As EventArgs)
            ' The list is rebuilt from scratch, so the caller only sees values taken at the moment
            ' OK was clicked.
            Presets.Clear()
            For i As Integer = 0 To _labels.Count - 1
                Dim file = _files(i).Text.Trim
                Dim lbl = _labels(i).Text.Trim
                ' A file without a label gets the file name without extension, so "C:\b\ft991.xml"
                ' becomes "ft991". A label with no file is kept as typed.
                If file.Length > 0 AndAlso lbl.Length = 0 Then
                    lbl = Path.GetFileNameWithoutExtension(file)
                End If
                ' Blank rows are still added, so Presets always has one entry per row and its
                ' indices match the preset numbers.
                Presets.Add(New PresetButton With {.Label = lbl, .FilePath = file})
            Next
        End Sub

    End Class

    ''' <summary>Colour palette describing a GUI theme.</summary>
    Public NotInheritable Class ThemePalette

        Public Property Name As String = ""

        Public Property IsDark As Boolean

        ''' <summary>The form and panel background.</summary>
        Public Property FormBack As Color

        ''' <summary>Background of secondary panels.</summary>
        Public Property PanelBack As Color

        ''' <summary>Background of input controls (text boxes, grid cells).</summary>
        Public Property InputBack As Color

        ''' <summary>Background of alternating rows</summary>
        Public Property GridAltBack As Color

        ''' <summary>Background of the button faces (an average of the Top/Bottom
        ''' colours).</summary>
        Public ReadOnly Property ButtonBack As Color
            Get
                ' This value has no setter of its own. Change ButtonTop or ButtonBottom to move
                ' it.
                Return Theme.Blend(ButtonTop, ButtonBottom, 0.5)
            End Get
        End Property

        ''' <summary>Color of gridline</summary>
        Public Property GridLines As Color

        ''' <summary>Background colour of the grid's column headers and the selected tab.</summary>
        Public Property HeaderBack As Color
        Public Property HeaderText As Color

        ''' <summary>Top half of a button face.</summary>
        Public Property ButtonTop As Color

        ''' <summary>Bottom half of a button face.</summary>
        Public Property ButtonBottom As Color

        ''' <summary>Button outline, normal control outline.</summary>
        Public Property ButtonBorder As Color

        ''' <summary>Highlight on the raised edge of the buttons.</summary>
        Public Property BevelLight As Color
        ''' <summary>Shadow on the lower edge of the buttons.</summary>
        Public Property BevelDark As Color

        ''' <summary>Body text colour </summary>
        Public Property TextColor As Color

        ''' <summary>The GroupBox label text.</summary>
        Public Property GroupText As Color

        ''' <summary>Background of a selected grid row or menu item.</summary>
        Public Property Selection As Color

        ''' <summary>Background of message log viewer.</summary>
        Public Property LogBack As Color

        Public Overrides Function ToString() As String
            ' The Name is returned so a list of palettes shows the theme name. It starts as an
            ' empty string rather than Nothing.
            Return Name
        End Function

    End Class

End Namespace
