' Applies colour themes to Windows Forms windows by walking each form's control tree and setting
' colours, borders and draw modes per control type. Before every application, each control's
' original properties are recorded once in a shared snapshot dictionary and then put back, so
' switching themes, or passing Nothing to remove the theme, always starts from the designer's
' look. The palette in use is kept in a shared field that the owner-drawn tab and button painting
' read at paint time, so a theme change only needs a repaint. Button hover and press flags live in
' a second dictionary fed by mouse and key events. Entries in the snapshot dictionary, the
' button-state dictionary and the tab set are removed when their control is disposed.
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Namespace UI
Public NotInheritable Class Theme

    ''' <summary>
    ''' No palette from CreatePalettes has this name, so FindPalette returns Nothing for it, and
    ''' Apply treats Nothing as "restore the captured look and theme nothing".
    ''' </summary>
    Public Const WindowsDefaultName As String = "Windows Default"
    ''' <summary>
    ''' Name of the first palette that CreatePalettes adds.
    ''' </summary>
    Public Const DefaultThemeName As String = "Slate Gray"


    ''' <summary>
    ''' Built once when the type initialises; the list order is the order CreatePalettes adds them,
    ''' with the default palette first.
    ''' </summary>
    Private Shared _palettes As IReadOnlyList(Of ThemePalette) = CreatePalettes()

    Public Shared ReadOnly Property Palettes As IReadOnlyList(Of ThemePalette)
        Get
            Return _palettes
        End Get
    End Property

    ''' <summary>
    ''' Nothing until Apply runs, and again after Apply is called with Nothing; Readable,
    ''' StatusBack, DrawTab and PaintButton all treat Nothing as "no theme".
    ''' </summary>
    Private Shared _current As ThemePalette
    Public Shared ReadOnly Property Current As ThemePalette
        Get
            Return _current
        End Get
    End Property

    ''' <summary>
    ''' Matches names ordinally and ignores case, so "night (dark)" finds the dark palette. An
    ''' unknown or null name gives Nothing.
    ''' </summary>
    Public Shared Function FindPalette(name As String) As ThemePalette
        Return Palettes.FirstOrDefault(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Only shared members exist, so instances are blocked.
    ''' </summary>
    Private Sub New()
    End Sub

    Private Shared Function Rgb(r As Integer, g As Integer, b As Integer) As Color
        Return Color.FromArgb(r, g, b)
    End Function

    ''' <summary>
    ''' Every palette sets the same seventeen colours plus a name. Only the dark palette sets
    ''' IsDark, so the rest keep the Boolean default of False.
    ''' </summary>
    Private Shared Function CreatePalettes() As IReadOnlyList(Of ThemePalette)
        Dim list As New List(Of ThemePalette)()

        list.Add(New ThemePalette With {
                    .Name = DefaultThemeName,
                    .FormBack = Rgb(218, 220, 224),
                    .PanelBack = Rgb(234, 236, 239),
                    .InputBack = Rgb(250, 250, 251),
                    .GridAltBack = Rgb(241, 242, 244),
                    .GridLines = Rgb(208, 212, 218),
                    .HeaderBack = Rgb(88, 96, 110),
                    .HeaderText = Rgb(248, 248, 250),
                    .ButtonTop = Rgb(238, 240, 243),
                    .ButtonBottom = Rgb(190, 195, 203),
                    .ButtonBorder = Rgb(90, 97, 108),
                    .BevelLight = Rgb(255, 255, 255),
                    .BevelDark = Rgb(80, 86, 96),
                    .TextColor = Rgb(33, 37, 43),
                    .GroupText = Rgb(70, 78, 92),
                    .Selection = Rgb(190, 200, 214),
                    .LogBack = Rgb(246, 247, 248)
                })

        ' Setting IsDark here is what makes Readable and StatusBack blend colours instead of
        ' returning them unchanged.
        list.Add(New ThemePalette With {
                    .Name = "Night (Dark)",
                    .IsDark = True,
                    .FormBack = Rgb(40, 42, 48),
                    .PanelBack = Rgb(50, 53, 60),
                    .InputBack = Rgb(32, 34, 39),
                    .GridAltBack = Rgb(42, 45, 51),
                    .GridLines = Rgb(64, 68, 78),
                    .HeaderBack = Rgb(78, 84, 98),
                    .HeaderText = Rgb(235, 238, 244),
                    .ButtonTop = Rgb(88, 94, 108),
                    .ButtonBottom = Rgb(60, 65, 76),
                    .ButtonBorder = Rgb(22, 24, 28),
                    .BevelLight = Rgb(122, 130, 148),
                    .BevelDark = Rgb(20, 22, 26),
                    .TextColor = Rgb(222, 226, 234),
                    .GroupText = Rgb(170, 190, 220),
                    .Selection = Rgb(72, 98, 140),
                    .LogBack = Rgb(30, 32, 37)
                })

        list.Add(New ThemePalette With {
                    .Name = "Light Brown",
                    .FormBack = Rgb(236, 226, 208),
                    .PanelBack = Rgb(245, 238, 224),
                    .InputBack = Rgb(253, 250, 243),
                    .GridAltBack = Rgb(247, 241, 230),
                    .GridLines = Rgb(222, 205, 178),
                    .HeaderBack = Rgb(166, 124, 82),
                    .HeaderText = Rgb(255, 250, 240),
                    .ButtonTop = Rgb(240, 224, 196),
                    .ButtonBottom = Rgb(205, 176, 132),
                    .ButtonBorder = Rgb(139, 101, 64),
                    .BevelLight = Rgb(255, 250, 238),
                    .BevelDark = Rgb(120, 86, 52),
                    .TextColor = Rgb(62, 44, 28),
                    .GroupText = Rgb(110, 70, 35),
                    .Selection = Rgb(205, 170, 125),
                    .LogBack = Rgb(250, 246, 237)
                })

        list.Add(New ThemePalette With {
                    .Name = "Sage Green",
                    .FormBack = Rgb(220, 230, 214),
                    .PanelBack = Rgb(236, 242, 231),
                    .InputBack = Rgb(250, 252, 247),
                    .GridAltBack = Rgb(241, 246, 236),
                    .GridLines = Rgb(205, 220, 196),
                    .HeaderBack = Rgb(96, 128, 88),
                    .HeaderText = Rgb(248, 252, 245),
                    .ButtonTop = Rgb(232, 240, 225),
                    .ButtonBottom = Rgb(180, 202, 168),
                    .ButtonBorder = Rgb(82, 110, 74),
                    .BevelLight = Rgb(252, 255, 249),
                    .BevelDark = Rgb(70, 95, 62),
                    .TextColor = Rgb(34, 52, 30),
                    .GroupText = Rgb(60, 90, 52),
                    .Selection = Rgb(184, 210, 170),
                    .LogBack = Rgb(246, 250, 243)
                })

        list.Add(New ThemePalette With {
                    .Name = "Steel Blue",
                    .FormBack = Rgb(214, 224, 236),
                    .PanelBack = Rgb(232, 239, 247),
                    .InputBack = Rgb(250, 252, 255),
                    .GridAltBack = Rgb(238, 244, 251),
                    .GridLines = Rgb(200, 214, 232),
                    .HeaderBack = Rgb(70, 106, 150),
                    .HeaderText = Rgb(245, 249, 255),
                    .ButtonTop = Rgb(232, 240, 250),
                    .ButtonBottom = Rgb(176, 196, 222),
                    .ButtonBorder = Rgb(62, 92, 130),
                    .BevelLight = Rgb(255, 255, 255),
                    .BevelDark = Rgb(52, 78, 112),
                    .TextColor = Rgb(26, 38, 56),
                    .GroupText = Rgb(48, 78, 118),
                    .Selection = Rgb(170, 198, 230),
                    .LogBack = Rgb(245, 249, 253)
                })

        list.Add(New ThemePalette With {
                    .Name = "Rose Clay",
                    .FormBack = Rgb(238, 222, 214),
                    .PanelBack = Rgb(246, 236, 230),
                    .InputBack = Rgb(253, 249, 246),
                    .GridAltBack = Rgb(248, 240, 235),
                    .GridLines = Rgb(228, 208, 198),
                    .HeaderBack = Rgb(168, 96, 76),
                    .HeaderText = Rgb(255, 248, 244),
                    .ButtonTop = Rgb(246, 230, 221),
                    .ButtonBottom = Rgb(214, 170, 150),
                    .ButtonBorder = Rgb(140, 78, 60),
                    .BevelLight = Rgb(255, 250, 247),
                    .BevelDark = Rgb(122, 66, 50),
                    .TextColor = Rgb(64, 34, 26),
                    .GroupText = Rgb(128, 64, 48),
                    .Selection = Rgb(226, 184, 166),
                    .LogBack = Rgb(251, 246, 243)
                })

        Return list
    End Function

    ''' <summary>
    ''' Moves each channel linearly from a toward b: amount 0 gives a, 1 gives b. Alpha is dropped,
    ''' so the result is opaque. Example with amount 0.55, a.R = 40 and b.R = 255: 40 + 215 * 0.55 =
    ''' 158.25, which CInt rounds to 158. Amounts outside 0 to 1 can give channels outside 0–255,
    ''' and FromArgb throws on those.
    ''' </summary>
    Friend Shared Function Blend(a As Color, b As Color, amount As Double) As Color
        Dim lift = Function(x As Integer, y As Integer) CInt(x + (y - x) * amount)
        Return Color.FromArgb(lift(a.R, b.R), lift(a.G, b.G), lift(a.B, b.B))
    End Function

    ''' <summary>
    ''' Lifts a designer-chosen colour 55% toward white, but only under a dark palette. Example: red
    ''' (200, 0, 0) becomes (230, 140, 140), since 200 + 55 * 0.55 = 230.25 and 0 + 255 * 0.55 =
    ''' 140.25.
    ''' </summary>
    Public Shared Function Readable(c As Color) As Color
        If _current Is Nothing OrElse Not _current.IsDark Then Return c
        Return Blend(c, Color.White, 0.55)
    End Function

    ''' <summary>
    ''' Under a dark palette, the result lies 30% of the way from the palette's input background
    ''' toward the given light colour. Example with the Night InputBack (32, 34, 39) and (200, 255,
    ''' 200): 32 + 168 * 0.3 = 82.4, giving (82, 100, 87).
    ''' </summary>
    Public Shared Function StatusBack(lightColour As Color) As Color
        If _current Is Nothing OrElse Not _current.IsDark Then Return lightColour
        Return Blend(_current.InputBack, lightColour, 0.30)
    End Function

    ''' <summary>
    ''' Holds a control's pre-theme properties. Only the fields for that control's type are filled,
    ''' and the rest keep their defaults. The grid cell styles are clones because StyleGrid edits
    ''' the grid's live style objects in place.
    ''' </summary>
    Private NotInheritable Class Snapshot
        Public BackColor As Color
        Public ForeColor As Color
        Public FlatStyle As FlatStyle

        Public UseVisualStyleBackColor As Boolean

        Public TextBoxBorder As BorderStyle
        Public TabDrawMode As TabDrawMode
        Public TabSizeMode As TabSizeMode
        Public TabItemSize As Size


        Public GridBackground As Color
        Public GridLineColor As Color
        Public GridBorder As BorderStyle
        Public GridHeadersVisualStyles As Boolean
        Public GridColumnHeaderStyle As DataGridViewCellStyle
        Public GridRowHeaderStyle As DataGridViewCellStyle
        Public GridCellStyle As DataGridViewCellStyle
        Public GridAltStyle As DataGridViewCellStyle
        Public GridColumnHeadersBorder As DataGridViewHeaderBorderStyle
        Public GridRowHeadersBorder As DataGridViewHeaderBorderStyle

        Public StripRenderMode As ToolStripRenderMode
    End Class

    ''' <summary>
    ''' Capture, then restore, then style, in that order. Capture only adds controls not seen
    ''' before, so controls added since the last call get recorded before anything themed touches
    ''' them. Restore then returns every control to its designer state so the new palette never
    ''' layers on the old one.
    ''' </summary>
    Public Shared Sub Apply(form As Form, palette As ThemePalette)
        form.SuspendLayout()
        Try
            Call CaptureTree(form)
            Call RestoreTree(form)

            ' This has to be set before ApplyTree, because the Label case calls Readable, which
            ' reads _current. It also has to be set before the repaint, because the paint handlers
            ' read it.
            _current = palette
            If palette IsNot Nothing Then
                form.BackColor = palette.FormBack
                form.ForeColor = palette.TextColor
                For Each top As Control In form.Controls
                    ' The form itself gets its colours above; the tree walk starts at its
                    ' top-level children.
                    ApplyTree(top, palette)
                Next
            End If
        Finally
            form.ResumeLayout(True)
        End Try
        ' Repaints all children so owner-drawn tabs and buttons redraw with the new _current.
        form.Invalidate(True)
    End Sub

    ''' <summary>
    ''' Styles a parent before its children. A GroupBox sets its children's fore colour, and a
    ''' child's own case can then override it, for example a TextBox inside the group.
    ''' </summary>
    Private Shared Sub ApplyTree(c As Control, p As ThemePalette)
        ApplyToControl(c, p)
        For Each child As Control In c.Controls
            ApplyTree(child, p)
        Next
    End Sub

    ''' <summary>
    ''' True when the control has no snapshot or its original fore colour was ControlText. Such a
    ''' colour is taken as inherited rather than chosen in the designer. When this returns False, a
    ''' snapshot is certain to exist.
    ''' </summary>
    Private Shared Function WasAmbientFore(c As Object) As Boolean
        Dim snap As Snapshot = Nothing
        Return Not _snapshots.TryGetValue(c, snap) OrElse snap.ForeColor = SystemColors.ControlText
    End Function

    ''' <summary>
    ''' Maps the professional renderer's colour slots onto the palette. Gradient begin and end get
    ''' the same colour, so menus and drop-downs render as flat fills.
    ''' </summary>
    Private NotInheritable Class PaletteColorTable
        Inherits ProfessionalColorTable

        Private ReadOnly _p As ThemePalette

        Public Sub New(p As ThemePalette)
            _p = p
        End Sub

        Public Overrides ReadOnly Property MenuStripGradientBegin As Color
            Get
                Return _p.PanelBack
            End Get
        End Property
        Public Overrides ReadOnly Property MenuStripGradientEnd As Color
            Get
                Return _p.PanelBack
            End Get
        End Property
        Public Overrides ReadOnly Property ToolStripDropDownBackground As Color
            Get
                Return _p.PanelBack
            End Get
        End Property
        ''' <summary>
        ''' The image margin uses FormBack in all three stops, making it a flat band slightly darker
        ''' than the PanelBack drop-down in the light palettes.
        ''' </summary>
        Public Overrides ReadOnly Property ImageMarginGradientBegin As Color
            Get
                Return _p.FormBack
            End Get
        End Property
        Public Overrides ReadOnly Property ImageMarginGradientMiddle As Color
            Get
                Return _p.FormBack
            End Get
        End Property
        Public Overrides ReadOnly Property ImageMarginGradientEnd As Color
            Get
                Return _p.FormBack
            End Get
        End Property
        Public Overrides ReadOnly Property MenuBorder As Color
            Get
                Return _p.ButtonBorder
            End Get
        End Property
        Public Overrides ReadOnly Property MenuItemBorder As Color
            Get
                Return _p.ButtonBorder
            End Get
        End Property
        Public Overrides ReadOnly Property MenuItemSelected As Color
            Get
                Return _p.Selection
            End Get
        End Property
        Public Overrides ReadOnly Property MenuItemSelectedGradientBegin As Color
            Get
                Return _p.Selection
            End Get
        End Property
        Public Overrides ReadOnly Property MenuItemSelectedGradientEnd As Color
            Get
                Return _p.Selection
            End Get
        End Property
        ''' <summary>
        ''' Pressed menu items use ButtonBack at every stop, matching the unhovered tabs and grid
        ''' row headers.
        ''' </summary>
        Public Overrides ReadOnly Property MenuItemPressedGradientBegin As Color
            Get
                Return _p.ButtonBack
            End Get
        End Property
        Public Overrides ReadOnly Property MenuItemPressedGradientMiddle As Color
            Get
                Return _p.ButtonBack
            End Get
        End Property
        Public Overrides ReadOnly Property MenuItemPressedGradientEnd As Color
            Get
                Return _p.ButtonBack
            End Get
        End Property
        Public Overrides ReadOnly Property CheckBackground As Color
            Get
                Return _p.Selection
            End Get
        End Property
        Public Overrides ReadOnly Property CheckSelectedBackground As Color
            Get
                Return _p.ButtonBottom
            End Get
        End Property
        Public Overrides ReadOnly Property CheckPressedBackground As Color
            Get
                Return _p.ButtonBottom
            End Get
        End Property
        Public Overrides ReadOnly Property SeparatorDark As Color
            Get
                Return _p.ButtonBorder
            End Get
        End Property
        Public Overrides ReadOnly Property SeparatorLight As Color
            Get
                Return _p.PanelBack
            End Get
        End Property
        ''' <summary>
        ''' The status strip gets the same top-to-bottom gradient that PaintButton uses for buttons.
        ''' </summary>
        Public Overrides ReadOnly Property StatusStripGradientBegin As Color
            Get
                Return _p.ButtonTop
            End Get
        End Property
        Public Overrides ReadOnly Property StatusStripGradientEnd As Color
            Get
                Return _p.ButtonBottom
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Keyed by Object because it holds Controls, ToolStripItems and drop-downs, which share no
    ''' control base type.
    ''' </summary>
    Private Shared ReadOnly _snapshots As New Dictionary(Of Object, Snapshot)()

    ''' <summary>
    ''' A key being present means the button's paint and input handlers are already attached; the
    ''' value holds its current hover and press flags.
    ''' </summary>
    Private Shared ReadOnly _buttonStates As New Dictionary(Of Button, PressState)()
    ''' <summary>
    ''' Tab controls that already have DrawTab attached, so repeated Apply calls never attach it
    ''' twice.
    ''' </summary>
    Private Shared ReadOnly _hookedTabs As New HashSet(Of TabControl)()

    Private Shared Sub CaptureTree(c As Control)
        Capture(c)
        For Each child As Control In c.Controls
            CaptureTree(child)
        Next
    End Sub

    ''' <summary>
    ''' The first capture wins. Apply captures before it restores, so without this early return a
    ''' second Apply would record the previous theme's colours as the originals.
    ''' </summary>
    Private Shared Sub Capture(c As Control)
        If _snapshots.ContainsKey(c) Then Return
        Dim snap As New Snapshot With {.BackColor = c.BackColor, .ForeColor = c.ForeColor}
        ' Select Case True runs only the first case whose TypeOf test holds.
        Select Case True
            Case TypeOf c Is Button
                With DirectCast(c, Button)
                    snap.FlatStyle = .FlatStyle
                    snap.UseVisualStyleBackColor = .UseVisualStyleBackColor
                End With
            Case TypeOf c Is TabPage
                snap.UseVisualStyleBackColor = DirectCast(c, TabPage).UseVisualStyleBackColor
            Case TypeOf c Is TabControl
                With DirectCast(c, TabControl)
                    snap.TabDrawMode = .DrawMode
                    snap.TabSizeMode = .SizeMode
                    snap.TabItemSize = .ItemSize
                End With
            Case TypeOf c Is TextBox
                snap.TextBoxBorder = DirectCast(c, TextBox).BorderStyle
            Case TypeOf c Is ComboBox
                snap.FlatStyle = DirectCast(c, ComboBox).FlatStyle
            Case TypeOf c Is DataGridView
                With DirectCast(c, DataGridView)
                    snap.GridBackground = .BackgroundColor
                    snap.GridLineColor = .GridColor
                    snap.GridBorder = .BorderStyle
                    snap.GridHeadersVisualStyles = .EnableHeadersVisualStyles
                    ' Clones so the snapshot keeps its own style objects, which StyleGrid's
                    ' in-place edits cannot reach.
                    snap.GridColumnHeaderStyle = .ColumnHeadersDefaultCellStyle.Clone()
                    snap.GridRowHeaderStyle = .RowHeadersDefaultCellStyle.Clone()
                    snap.GridCellStyle = .DefaultCellStyle.Clone()
                    snap.GridAltStyle = .AlternatingRowsDefaultCellStyle.Clone()
                    snap.GridColumnHeadersBorder = .ColumnHeadersBorderStyle
                    snap.GridRowHeadersBorder = .RowHeadersBorderStyle
                End With
            ' ToolStrip items are not in Controls, so CaptureTree never reaches them; they are
            ' captured here instead.
            Case TypeOf c Is ToolStrip
                With DirectCast(c, ToolStrip)
                    snap.StripRenderMode = .RenderMode
                    CaptureItems(.Items)
                End With
        End Select
        _snapshots(c) = snap
        ' Dropping the entry on dispose keeps the dictionary from holding the controls of closed
        ' dialogs.
        AddHandler c.Disposed, Sub(s, e) _snapshots.Remove(c)
    End Sub

    ''' <summary>
    ''' Records each item, and each menu item's drop-down, as its own entry, then recurses into
    ''' submenus. The same first-capture rule applies here as in Capture.
    ''' </summary>
    Private Shared Sub CaptureItems(items As ToolStripItemCollection)
        For Each it As ToolStripItem In items
            If Not _snapshots.ContainsKey(it) Then _snapshots(it) =
                New Snapshot With {.BackColor = it.BackColor, .ForeColor = it.ForeColor}
            Dim mi As ToolStripMenuItem = TryCast(it, ToolStripMenuItem)
            If mi IsNot Nothing Then
                If Not _snapshots.ContainsKey(mi.DropDown) Then _snapshots(mi.DropDown) =
                    New Snapshot With {.BackColor = mi.DropDown.BackColor, .ForeColor = mi.DropDown.ForeColor}
                CaptureItems(mi.DropDownItems)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Restores a parent before its children. RestoreColours compares a child's reset colour with
    ''' its snapshot, and an inherited colour only matches once the parent is back to its original.
    ''' </summary>
    Private Shared Sub RestoreTree(c As Control)
        Restore(c)
        For Each child As Control In c.Controls
            RestoreTree(child)
        Next
    End Sub

    ''' <summary>
    ''' Resets first so a colour that was inherited goes back to inheriting. It is assigned
    ''' explicitly only when the reset value differs from the snapshot. Example: a label whose
    ''' ForeColor came from its panel resets to the panel's restored colour, which equals the
    ''' snapshot, so it is not pinned and keeps following its parent.
    ''' </summary>
    Private Shared Sub RestoreColours(c As Control, s As Snapshot)
        c.ResetBackColor()
        If c.BackColor <> s.BackColor Then c.BackColor = s.BackColor
        c.ResetForeColor()
        If c.ForeColor <> s.ForeColor Then c.ForeColor = s.ForeColor
    End Sub

    ''' <summary>
    ''' Controls without a snapshot are left as they are.
    ''' </summary>
    Private Shared Sub Restore(c As Control)
        Dim s As Snapshot = Nothing
        If Not _snapshots.TryGetValue(c, s) Then Return
        RestoreColours(c, s)
        Select Case True
            Case TypeOf c Is Button
                With DirectCast(c, Button)
                    .FlatStyle = s.FlatStyle
                    .UseVisualStyleBackColor = s.UseVisualStyleBackColor
                    ' Forces a repaint so the button's restored look replaces the gradient drawn
                    ' by PaintButton.
                    .Invalidate()
                End With
            Case TypeOf c Is TabPage
                DirectCast(c, TabPage).UseVisualStyleBackColor = s.UseVisualStyleBackColor
            Case TypeOf c Is TabControl
                With DirectCast(c, TabControl)
                    .DrawMode = s.TabDrawMode
                    .SizeMode = s.TabSizeMode
                    ' Mono reports an empty item size before the handle exists, and takes an empty
                    ' size as tabs of no height, so there the themed size is kept instead.
                    If Not s.TabItemSize.IsEmpty OrElse Environment.OSVersion.Platform = PlatformID.Win32NT Then
                        .ItemSize = s.TabItemSize
                    End If
                End With
            Case TypeOf c Is TextBox
                DirectCast(c, TextBox).BorderStyle = s.TextBoxBorder
            Case TypeOf c Is ComboBox
                DirectCast(c, ComboBox).FlatStyle = s.FlatStyle
            Case TypeOf c Is DataGridView
                With DirectCast(c, DataGridView)
                    .BackgroundColor = s.GridBackground
                    .GridColor = s.GridLineColor
                    .BorderStyle = s.GridBorder
                    .EnableHeadersVisualStyles = s.GridHeadersVisualStyles
                    ' Clones again so the grid gets a separate object from the snapshot. StyleGrid
                    ' will edit this one in place, and the snapshot's copy must stay untouched for
                    ' the next restore.
                    .ColumnHeadersDefaultCellStyle = s.GridColumnHeaderStyle.Clone()
                    .RowHeadersDefaultCellStyle = s.GridRowHeaderStyle.Clone()
                    .DefaultCellStyle = s.GridCellStyle.Clone()
                    .AlternatingRowsDefaultCellStyle = s.GridAltStyle.Clone()
                    .ColumnHeadersBorderStyle = s.GridColumnHeadersBorder
                    .RowHeadersBorderStyle = s.GridRowHeadersBorder
                End With
            Case TypeOf c Is ToolStrip
                With DirectCast(c, ToolStrip)
                    .RenderMode = s.StripRenderMode
                    RestoreItems(.Items)
                End With
        End Select
    End Sub

    ''' <summary>
    ''' Uses the same reset-then-compare rule as RestoreColours. For drop-downs, only the back
    ''' colour is restored.
    ''' </summary>
    Private Shared Sub RestoreItems(items As ToolStripItemCollection)
        For Each it As ToolStripItem In items
            Dim si As Snapshot = Nothing
            If _snapshots.TryGetValue(it, si) Then
                it.ResetBackColor()
                If it.BackColor <> si.BackColor Then it.BackColor = si.BackColor
                it.ResetForeColor()
                If it.ForeColor <> si.ForeColor Then it.ForeColor = si.ForeColor
            End If
            Dim mi As ToolStripMenuItem = TryCast(it, ToolStripMenuItem)
            If mi IsNot Nothing Then
                Dim sd As Snapshot = Nothing
                If _snapshots.TryGetValue(mi.DropDown, sd) Then
                    mi.DropDown.ResetBackColor()
                    If mi.DropDown.BackColor <> sd.BackColor Then mi.DropDown.BackColor = sd.BackColor
                End If
                RestoreItems(mi.DropDownItems)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The first matching case wins. TabPage and SplitterPanel derive from Panel, so they must come
    ''' before the Panel case or they would be made transparent. Controls of types not listed keep
    ''' their restored look.
    ''' </summary>
    Private Shared Sub ApplyToControl(c As Control, p As ThemePalette)
        Select Case True
            Case TypeOf c Is Button
                StyleButton(DirectCast(c, Button), p)
            Case TypeOf c Is TabControl
                StyleTabControl(DirectCast(c, TabControl))
            Case TypeOf c Is TabPage
                With DirectCast(c, TabPage)
                    .UseVisualStyleBackColor = False
                    .BackColor = p.PanelBack
                    .ForeColor = p.TextColor
                End With
            Case TypeOf c Is GroupBox
                c.BackColor = p.PanelBack
                c.ForeColor = p.GroupText
                ' Children of a group box would inherit its GroupText colour. Those without a
                ' designer-set colour get body text instead, so only the caption uses GroupText.
                For Each child As Control In c.Controls
                    If WasAmbientFore(child) Then child.ForeColor = p.TextColor
                Next
            Case TypeOf c Is DataGridView
                StyleGrid(DirectCast(c, DataGridView), p)
            Case TypeOf c Is TextBox
                With DirectCast(c, TextBox)
                    ' The control named txtLog gets the log background; every other TextBox gets
                    ' the input background.
                    .BackColor = If(c.Name = "txtLog", p.LogBack, p.InputBack)
                    .ForeColor = p.TextColor
                    .BorderStyle = BorderStyle.FixedSingle
                End With
            Case TypeOf c Is ComboBox
                With DirectCast(c, ComboBox)
                    .FlatStyle = FlatStyle.Flat
                    .BackColor = p.InputBack
                    .ForeColor = p.TextColor
                End With
            Case TypeOf c Is NumericUpDown
                c.BackColor = p.InputBack
                c.ForeColor = p.TextColor
            Case TypeOf c Is TrackBar
                c.BackColor = p.PanelBack
            ' Only these two ToolStrip types are restyled; other tool strips keep their restored
            ' look.
            Case TypeOf c Is MenuStrip OrElse TypeOf c Is StatusStrip
                StyleStrip(DirectCast(c, ToolStrip), p)
            Case TypeOf c Is SplitContainer
                ' The splitter gap shows the container's own background, so ButtonBorder draws a
                ' visible divider. The two panels get FormBack and cover the rest.
                c.BackColor = p.ButtonBorder
            Case TypeOf c Is SplitterPanel
                c.BackColor = p.FormBack

            Case TypeOf c Is CheckBox OrElse TypeOf c Is Panel
                c.BackColor = Color.Transparent
            Case TypeOf c Is Label
                ' Labels with a designer-set colour are lightened under a dark palette; labels
                ' with no set colour simply inherit. The indexer is safe because WasAmbientFore
                ' returned False.
                If Not WasAmbientFore(c) Then c.ForeColor = Readable(_snapshots(c).ForeColor)
        End Select
    End Sub

    ''' <summary>
    ''' Edits the grid's existing style objects in place rather than replacing them. This is why
    ''' Capture and Restore work with clones.
    ''' </summary>
    Private Shared Sub StyleGrid(g As DataGridView, p As ThemePalette)
        g.BackgroundColor = p.PanelBack
        g.GridColor = p.GridLines
        g.BorderStyle = BorderStyle.None
        ' Header colours set below only take effect when header visual styles are off.
        g.EnableHeadersVisualStyles = False

        g.ColumnHeadersDefaultCellStyle.BackColor = p.HeaderBack
        g.ColumnHeadersDefaultCellStyle.ForeColor = p.HeaderText
        g.ColumnHeadersDefaultCellStyle.SelectionBackColor = p.HeaderBack
        g.ColumnHeadersDefaultCellStyle.SelectionForeColor = p.HeaderText
        ' A new bold font is built from the grid's font on each Apply.
        g.ColumnHeadersDefaultCellStyle.Font = New Font(g.Font, FontStyle.Bold)
        g.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single

        g.RowHeadersDefaultCellStyle.BackColor = p.ButtonBack
        g.RowHeadersDefaultCellStyle.ForeColor = p.TextColor
        g.RowHeadersDefaultCellStyle.SelectionBackColor = p.Selection
        g.RowHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single

        g.DefaultCellStyle.BackColor = p.InputBack
        g.DefaultCellStyle.ForeColor = p.TextColor
        g.DefaultCellStyle.SelectionBackColor = p.Selection
        g.DefaultCellStyle.SelectionForeColor = p.TextColor
        g.AlternatingRowsDefaultCellStyle.BackColor = p.GridAltBack
    End Sub

    ''' <summary>
    ''' Puts in a renderer built from the palette, with square corners. On the next Apply, Restore
    ''' sets RenderMode back, which replaces this renderer.
    ''' </summary>
    Private Shared Sub StyleStrip(strip As ToolStrip, p As ThemePalette)
        strip.RenderMode = ToolStripRenderMode.ManagerRenderMode
        strip.Renderer = New ToolStripProfessionalRenderer(New PaletteColorTable(p)) With {
            .RoundedEdges = False
        }
        strip.BackColor = If(TypeOf strip Is StatusStrip, p.ButtonBack, p.PanelBack)
        strip.ForeColor = p.TextColor
        SetItemColours(strip.Items, p)
    End Sub

    ''' <summary>
    ''' Sets the text colour on every item at every depth, and gives each menu item's drop-down the
    ''' panel background.
    ''' </summary>
    Private Shared Sub SetItemColours(items As ToolStripItemCollection, p As ThemePalette)
        For Each it As ToolStripItem In items
            it.ForeColor = p.TextColor
            Dim mi As ToolStripMenuItem = TryCast(it, ToolStripMenuItem)
            If mi IsNot Nothing Then
                mi.DropDown.BackColor = p.PanelBack
                SetItemColours(mi.DropDownItems, p)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Owner-draws tabs at a fixed size scaled from 96 DPI. Example at 144 DPI: 170 * 144 / 96 =
    ''' 255 wide and 26 * 144 / 96 = 39 high. HashSet.Add returns False for a control already
    ''' hooked, so DrawTab is attached only once.
    ''' </summary>
    Private Shared Sub StyleTabControl(tabs As TabControl)
        tabs.DrawMode = TabDrawMode.OwnerDrawFixed
        tabs.SizeMode = TabSizeMode.Fixed
        tabs.ItemSize = New Size(CInt(170 * tabs.DeviceDpi / 96), CInt(26 * tabs.DeviceDpi / 96))
        If _hookedTabs.Add(tabs) Then
            AddHandler tabs.DrawItem, AddressOf DrawTab
            AddHandler tabs.Disposed, Sub(s, e) _hookedTabs.Remove(tabs)
        End If
    End Sub

    ''' <summary>
    ''' Reads the palette at draw time and draws nothing while no theme is set. The selected tab
    ''' uses the header colours and a bold font; the others use ButtonBack and body text.
    ''' </summary>
    Private Shared Sub DrawTab(sender As Object, e As DrawItemEventArgs)
        Dim p As ThemePalette = _current
        If p Is Nothing Then Return
        Dim tabs As TabControl = DirectCast(sender, TabControl)
        Dim selected As Boolean = (e.Index = tabs.SelectedIndex)
        Dim tabRect As Rectangle = tabs.GetTabRect(e.Index)
        Using fill As New SolidBrush(If(selected, p.HeaderBack, p.ButtonBack))
            e.Graphics.FillRectangle(fill, tabRect)
        End Using
        Using borderPen As New Pen(p.ButtonBorder)
            ' Width and height are reduced by one because DrawRectangle includes the far edge, and
            ' the full size would draw the border outside tabRect.
            e.Graphics.DrawRectangle(borderPen, tabRect.X, tabRect.Y, tabRect.Width - 1, tabRect.Height - 1)
        End Using
        Using f As New Font(tabs.Font, If(selected, FontStyle.Bold, FontStyle.Regular))
            TextRenderer.DrawText(e.Graphics, tabs.TabPages(e.Index).Text, f, tabRect,
                                  If(selected, p.HeaderText, p.TextColor),
                                  TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
        End Using
    End Sub

    ''' <summary>
    ''' Bit flags, so a button can be hot and pressed at once (value 3).
    ''' </summary>
    <Flags>
    Private Enum PressState As Integer
        None = 0
        Hot = 1
        Pressed = 2
    End Enum

    ''' <summary>
    ''' A button with no entry reads as None. It stores and invalidates only when the flags really
    ''' change. Example: Hot (1) plus Pressed gives 3, and MouseLeave clears both bits to give 0.
    ''' </summary>
    Private Shared Sub SetState(b As Button, flag As PressState, isOn As Boolean)
        Dim cur As PressState = PressState.None
        _buttonStates.TryGetValue(b, cur)
        Dim [next] As PressState = If(isOn, cur Or flag, cur And Not flag)
        If [next] <> cur Then
            _buttonStates(b) = [next]
            b.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Colours are set here, but PaintButton draws over the face. Handlers are attached only for a
    ''' button not yet in _buttonStates, and that entry is added before they are attached.
    ''' MouseLeave clears Pressed as well as Hot, so a button dragged off while held no longer draws
    ''' as pressed. Space key down and up drive Pressed the same way a left click does.
    ''' </summary>
    Private Shared Sub StyleButton(b As Button, p As ThemePalette)
        b.FlatStyle = FlatStyle.Standard
        b.UseVisualStyleBackColor = False
        b.BackColor = p.ButtonBack
        b.ForeColor = p.TextColor
        If Not _buttonStates.ContainsKey(b) Then
            _buttonStates(b) = PressState.None
            AddHandler b.Paint, AddressOf PaintButton
            AddHandler b.MouseEnter, Sub(s, e) SetState(b, PressState.Hot, True)
            AddHandler b.MouseLeave, Sub(s, e) SetState(b, PressState.Hot Or PressState.Pressed, False)
            AddHandler b.MouseDown, Sub(s, e)
                                        If e.Button = MouseButtons.Left Then SetState(b, PressState.Pressed, True)
                                    End Sub
            AddHandler b.MouseUp, Sub(s, e) SetState(b, PressState.Pressed, False)
            AddHandler b.KeyDown, Sub(s, e)
                                      If e.KeyCode = Keys.Space Then SetState(b, PressState.Pressed, True)
                                  End Sub
            AddHandler b.KeyUp, Sub(s, e) SetState(b, PressState.Pressed, False)
            AddHandler b.EnabledChanged, Sub(s, e) b.Invalidate()
            AddHandler b.Disposed, Sub(s, e) _buttonStates.Remove(b)
        End If
    End Sub

    ''' <summary>
    ''' Paints the whole client area over the default drawing. A disabled button ignores its hot and
    ''' pressed flags.
    ''' </summary>
    Private Shared Sub PaintButton(sender As Object, e As PaintEventArgs)
        Dim p As ThemePalette = _current
        If p Is Nothing Then Return
        Dim b As Button = DirectCast(sender, Button)
        Dim states As PressState = PressState.None
        _buttonStates.TryGetValue(b, states)
        Dim isPressed As Boolean = b.Enabled AndAlso (states And PressState.Pressed) = PressState.Pressed
        Dim isHot As Boolean = b.Enabled AndAlso (states And PressState.Hot) = PressState.Hot
        Dim g As Graphics = e.Graphics
        Dim r As Rectangle = b.ClientRectangle
        ' Skips drawing when the area is below 4 pixels in either direction, where the bevel lines
        ' at offsets 1 and size minus 3 would cross.
        If r.Width < 4 OrElse r.Height < 4 Then
            Return
        End If

        Dim topCol As Color = p.ButtonTop
        Dim bottomCol As Color = p.ButtonBottom
        ' Hover lightens the top more than the bottom. Example: Slate Gray ButtonTop (238, 240,
        ' 243) becomes (242, 244, 246).
        If isHot AndAlso Not isPressed Then
            topCol = Blend(topCol, Color.White, 0.25)
            bottomCol = Blend(bottomCol, Color.White, 0.15)
        End If
        ' Swapping the gradient when pressed makes the face look sunken; the bevel swap below does
        ' the same for the edges.
        If isPressed Then
            Dim swap As Color = topCol
            topCol = bottomCol
            bottomCol = swap
        End If
        ' Disabled colours move 60% toward FormBack so the button fades into the form.
        If Not b.Enabled Then
            topCol = Blend(topCol, p.FormBack, 0.6)
            bottomCol = Blend(bottomCol, p.FormBack, 0.6)
        End If
        Using grad As New LinearGradientBrush(r, topCol, bottomCol, LinearGradientMode.Vertical)
            g.FillRectangle(grad, r)
        End Using

        ' A disabled button's border fades only halfway, so its outline stays visible.
        Dim borderCol As Color = If(b.Enabled, p.ButtonBorder, Blend(p.ButtonBorder, p.FormBack, 0.5))
        Using bp As New Pen(borderCol)
            g.DrawRectangle(bp, 0, 0, r.Width - 1, r.Height - 1)
        End Using

        ' The light bevel runs along the top and left and the dark bevel along the bottom and
        ' right; pressing swaps them.
        Dim light As Color = If(isPressed, p.BevelDark, p.BevelLight)
        Dim dark As Color = If(isPressed, p.BevelLight, p.BevelDark)
        If Not b.Enabled Then
            light = Blend(light, p.FormBack, 0.6)
            dark = Blend(dark, p.FormBack, 0.6)
        End If
        Using lp As New Pen(light), dp As New Pen(dark)
            g.DrawLine(lp, 1, 1, r.Width - 3, 1)
            g.DrawLine(lp, 1, 1, 1, r.Height - 3)
            g.DrawLine(dp, 1, r.Height - 2, r.Width - 2, r.Height - 2)
            g.DrawLine(dp, r.Width - 2, 1, r.Width - 2, r.Height - 2)
        End Using

        Dim textRect As Rectangle = r
        ' Shifting the text one pixel down and right adds to the pressed effect.
        If isPressed Then textRect.Offset(1, 1)
        Dim textColour As Color = If(b.Enabled, p.TextColor, Blend(p.TextColor, p.FormBack, 0.55))
        TextRenderer.DrawText(g, b.Text, b.Font, textRect, textColour,
                              TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)

        ' The focus rectangle is inset 4 pixels so it sits inside the bevel lines.
        If b.Focused AndAlso b.Enabled Then
            ControlPaint.DrawFocusRectangle(g, Rectangle.Inflate(r, -4, -4), p.TextColor, topCol)
        End If
    End Sub
End Class
End Namespace
