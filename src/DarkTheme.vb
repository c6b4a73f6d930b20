Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

''' <summary>
''' Dark-mode styling for the forms of the project. Attach the "Dark mode" menu item to the
''' main form once with <see cref="Initialize"/>; other forms call <see cref="Apply"/>.
''' </summary>
Module DarkTheme
    ''' <summary>
    ''' Set by the first Initialize call that finds a File menu. While it is set, no further item is
    ''' added.
    ''' </summary>
    Private DarkModeMenuItem As ToolStripMenuItem  ' Switches This application to/from dark mode

    ''' <summary>
    ''' Dark palette. Light mode uses SystemColors instead, so only these values shape the dark
    ''' look.
    ''' </summary>
    Private ReadOnly DarkWindow As Color = Color.FromArgb(32, 32, 32)
    Private ReadOnly DarkSurface As Color = Color.FromArgb(45, 45, 48)
    Private ReadOnly DarkInput As Color = Color.FromArgb(55, 55, 58)
    Private ReadOnly DarkBorder As Color = Color.FromArgb(82, 82, 86)
    Private ReadOnly DarkSelection As Color = Color.FromArgb(68, 68, 72)
    Private ReadOnly DarkText As Color = Color.FromArgb(235, 235, 235)

    ''' <summary>
    ''' Forms already styled in the current theme; ApplicationIdle skips them.
    ''' </summary>
    Private ReadOnly StyledForms As New HashSet(Of Form)
    ''' <summary>
    ''' Buttons that already carry the BackColorChanged handler, so the handler is attached at most
    ''' once per button.
    ''' </summary>
    Private ReadOnly StyledButtons As New HashSet(Of Button)
    ''' <summary>The unmodified form background images, keyed by control object.</summary>
    Private ReadOnly OriginalBackgroundImages As New Dictionary(Of Control, Image)
    ''' <summary>The dark-theme background image created from the original image.</summary>
    Private ReadOnly DarkBackgroundImages As New Dictionary(Of Control, Image)

    ''' <summary>
    ''' Only the first Initialize call reads the preference and attaches the Idle handler, so
    ''' repeated calls add no duplicate handler.
    ''' </summary>
    Private Initialized As Boolean

    Friend Property IsDarkMode As Boolean

    ''' <summary>
    ''' Adds the "Dark mode" toggle to the main form's File menu (if it has one) and applies
    ''' the current theme to all open forms.
    ''' </summary>
    Friend Sub Initialize(mainForm As Form)

        If Not Initialized Then

            IsDarkMode = LoadPreference()

            ' Styles forms opened later, such as dialogs, without each of them calling Apply.
            AddHandler Application.Idle, AddressOf ApplicationIdle

            Initialized = True

        End If

        AddDarkModeFileMenuItem(mainForm)
        ' Runs on every call, so Initialize also restyles forms that are already open.
        ApplyToOpenForms()

    End Sub
    ''' <summary>
    ''' Applies the current theme to the Form and its controls.
    ''' </summary>
    Friend Sub Apply(form As Form)

        ' Null or disposed forms are skipped without error.
        If form Is Nothing OrElse form.IsDisposed Then

            Exit Sub

        End If

        StyleControl(form)
        ' Recorded after styling, so the Idle handler does not style the form a second time.
        StyledForms.Add(form)
        ' Passing True repaints the child controls as well as the form.
        form.Invalidate(True)

    End Sub

    ''' <summary>
    ''' Adds the toggle to the main form's File menu, ahead of the Exit item and its separator
    ''' if there is one, otherwise at the end.
    ''' </summary>
    ''' <remarks>
    ''' Without a MainMenuStrip or a File menu no item is added.
    ''' </remarks>
    Private Sub AddDarkModeFileMenuItem(mainForm As Form)

        Dim FileMenu As ToolStripMenuItem

        ' A set DarkModeMenuItem also stops a second toggle from being added when Initialize runs
        ' again.
        If Not DarkModeMenuItem Is Nothing OrElse mainForm.MainMenuStrip Is Nothing Then

            Exit Sub

        End If

        ' Items are looked up by Name, so the menu must be named "FileMenuItem" and its exit item
        ' "ExitToolStripMenuItem".
        FileMenu = TryCast(mainForm.MainMenuStrip.Items("FileMenuItem"), ToolStripMenuItem)

        If FileMenu Is Nothing Then

            Exit Sub

        End If

        DarkModeMenuItem = New ToolStripMenuItem With {.Name = "DarkModeMenuItem"}
        ' The caption names the mode that a click switches to, not the current one.
        UpdateDarkModeCaption()
        AddHandler DarkModeMenuItem.Click, AddressOf DarkModeChanged

        'Insert before the Exit item and its separator
        Dim InsertIndex As Integer = FileMenu.DropDownItems.Count
        Dim ExitItem As ToolStripItem = FileMenu.DropDownItems("ExitToolStripMenuItem")

        If Not ExitItem Is Nothing Then

            InsertIndex = FileMenu.DropDownItems.IndexOf(ExitItem)

            ' Example: [Open, separator, Exit] gives Exit index 2, the separator at 1 and
            ' insertion at 1, so the result is [Open, Dark mode, separator, Exit].
            If InsertIndex > 0 AndAlso TypeOf FileMenu.DropDownItems(InsertIndex - 1) Is ToolStripSeparator Then
                InsertIndex = InsertIndex - 1
            End If

        End If

        FileMenu.DropDownItems.Insert(InsertIndex, DarkModeMenuItem)

    End Sub

    ''' <summary>
    ''' Toggles dark mode, saves the choice and restyles all open forms.
    ''' </summary>
    Private Sub DarkModeChanged(sender As Object, e As EventArgs)

        IsDarkMode = Not IsDarkMode
        UpdateDarkModeCaption()
        ' A failed save is swallowed, so the toggle still works for this session.
        SavePreference(IsDarkMode)

        ' Forms are re-added as they are restyled, and clearing the set also drops forms that have
        ' closed.
        StyledForms.Clear()
        ApplyToOpenForms()

    End Sub

    Private Sub UpdateDarkModeCaption()

        If DarkModeMenuItem Is Nothing Then
            Exit Sub
        End If

        DarkModeMenuItem.Text = If(IsDarkMode, "&Light mode", "&Dark mode")

    End Sub

    ''' <summary>When the application is idle, open forms that are not yet styled are styled.</summary>
    Private Sub ApplicationIdle(sender As Object, e As EventArgs)

        ' Runs on every idle pass; once all forms are styled, this costs only one set lookup per
        ' open form.
        For Each f As Form In Application.OpenForms

            If Not StyledForms.Contains(f) Then Apply(f)

        Next

    End Sub

    ''' <summary>Applies the theme to the open Forms.</summary>
    Private Sub ApplyToOpenForms()

        For Each form As Form In Application.OpenForms
            Apply(form)
        Next

    End Sub

    ''' <summary>Applies colours to the Form and its controls.</summary>
    Private Sub StyleControl(control As Control)

        StyleBackgroundImage(control)

        ' In light mode each branch resets to a SystemColors value, so switching back replaces any
        ' colour set in the designer.
        If TypeOf control Is Form Then

            control.BackColor = If(IsDarkMode, DarkWindow, SystemColors.Control)
            control.ForeColor = If(IsDarkMode, DarkText, SystemColors.ControlText)

        ElseIf TypeOf control Is TextBoxBase Then

            control.BackColor = If(IsDarkMode, DarkInput, SystemColors.Window)
            control.ForeColor = If(IsDarkMode, DarkText, SystemColors.WindowText)

        ElseIf TypeOf control Is ComboBox OrElse TypeOf control Is ListBox Then

            control.BackColor = If(IsDarkMode, DarkInput, SystemColors.Window)
            control.ForeColor = If(IsDarkMode, DarkText, SystemColors.WindowText)

        ElseIf TypeOf control Is Button Then

            StyleButton(DirectCast(control, Button))

        ElseIf TypeOf control Is LinkLabel Then

            With DirectCast(control, LinkLabel)

                .BackColor = If(IsDarkMode, DarkSurface, SystemColors.Control)
                .ForeColor = If(IsDarkMode, DarkText, SystemColors.ControlText)
                .LinkColor = If(IsDarkMode,
                                 Color.FromArgb(100, 180, 255),
                                 Color.Blue)
                .VisitedLinkColor = If(IsDarkMode,
                                        Color.FromArgb(190, 140, 255),
                                        Color.Purple)

            End With

        ElseIf TypeOf control Is ToolStrip Then

            ' ToolStrip items are not child controls, so the loop below does not reach them and
            ' StyleToolStrip walks them instead.
            StyleToolStrip(DirectCast(control, ToolStrip))

        Else

            control.BackColor = If(IsDarkMode, DarkSurface, SystemColors.Control)
            control.ForeColor = If(IsDarkMode, DarkText, SystemColors.ControlText)

        End If

        For Each child As Control In control.Controls

            StyleControl(child)

        Next

    End Sub

    ''' <summary>
    ''' Makes the control's background image follow the theme: the original image in light
    ''' mode, and a dark variant derived from it (created once and kept) in dark mode.
    ''' </summary>
    Private Sub StyleBackgroundImage(control As Control)

        ' Once an original is recorded it wins: an image assigned to the control later is replaced
        ' on the next restyle.
        If control.BackgroundImage Is Nothing AndAlso
            Not OriginalBackgroundImages.ContainsKey(control) Then
            Exit Sub
        End If

        If Not OriginalBackgroundImages.ContainsKey(control) Then
            OriginalBackgroundImages.Add(control, control.BackgroundImage)
        End If

        If Not IsDarkMode Then
            control.BackgroundImage = OriginalBackgroundImages(control)
            Exit Sub
        End If

        If Not DarkBackgroundImages.ContainsKey(control) Then
            ' Built only on the first switch to dark for this control, then reused.
            DarkBackgroundImages.Add(control, CreateDarkImage(OriginalBackgroundImages(control)))
        End If

        control.BackgroundImage = DarkBackgroundImages(control)

    End Sub

    ''' <summary>
    ''' Creates the dark variant of an image: each pixel's grayscale brightness is inverted
    ''' into the range from <see cref="DarkWindow"/> (white input) to <see cref="DarkText"/>
    ''' (black input), keeping the pixel's alpha.
    ''' </summary>
    Private Function CreateDarkImage(source As Image) As Image

        Dim ColorSource, DarkImage As Bitmap

        DarkImage = New Bitmap(source.Width, source.Height, PixelFormat.Format32bppArgb)

        ' Copies into a Bitmap so GetPixel works whatever the Image subtype. This copy is disposed
        ' below, and the source is left as it is.
        ColorSource = New Bitmap(source)

        For y As Integer = 0 To ColorSource.Height - 1

            For x As Integer = 0 To ColorSource.Width - 1

                Dim PixelColor = ColorSource.GetPixel(x, y)

                'Grayscale, based on sRGB relative luminance weights 
                Dim g = CInt(0.2126 * PixelColor.R + 0.7152 * PixelColor.G + 0.0722 * PixelColor.B)

                'Dark pixels (low g) become DarkText and light pixels (high g) become DarkWindow
                Dim v As Integer = DarkWindow.R + CInt((255 - g) / 255.0 * (DarkText.R - DarkWindow.R))

                ' Worked example: white (g = 255) gives v = 32, black (g = 0) gives 32 + 203 =
                ' 235, and mid-gray g = 128 gives 32 + CInt(127 / 255 * 203) = 32 + 101 = 133.
                ' Only the R channel of DarkWindow and DarkText is used, so both must stay gray (R
                ' = G = B).
                DarkImage.SetPixel(x, y, Color.FromArgb(PixelColor.A, v, v, v))

            Next

        Next

        ColorSource.Dispose()

        Return DarkImage

    End Function

    ''' <summary>
    ''' Buttons use a flat style when dark: the classic button look with 3D borders does not
    ''' work with a dark surface. A yellow button keeps its yellow colour.
    ''' </summary>
    Private Sub StyleButton(button As Button)

        ' Read before the theme colours overwrite BackColor; otherwise a yellow button could not
        ' be recognised and would lose its colour.
        Dim IsYellow As Boolean = (button.BackColor.ToArgb() = Color.Yellow.ToArgb())

        ' HashSet.Add returns False for a known button, so no handler is attached twice.
        If StyledButtons.Add(button) Then
            AddHandler button.BackColorChanged, AddressOf ButtonBackColorChanged
        End If

        If IsDarkMode Then

            button.UseVisualStyleBackColor = False
            button.FlatStyle = FlatStyle.Flat
            button.FlatAppearance.BorderColor = DarkBorder
            button.BackColor = DarkSurface
            button.ForeColor = DarkText

        Else

            button.FlatStyle = FlatStyle.Standard
            button.BackColor = SystemColors.Control
            button.UseVisualStyleBackColor = True
            button.ForeColor = SystemColors.ControlText

        End If

        ' Restoring yellow raises BackColorChanged, and its handler then sets black text.
        If IsYellow Then
            button.BackColor = Color.Yellow
        End If

    End Sub

    ''' <summary>
    ''' Keeps readable text on coloured buttons set after the form was initialised.
    ''' </summary>
    Private Sub ButtonBackColorChanged(sender As Object, e As EventArgs)

        Dim button = DirectCast(sender, Button)

        ' Yellow gets black text in both themes; any other colour gets the theme's text colour.
        If button.BackColor.ToArgb() = Color.Yellow.ToArgb() Then
            button.ForeColor = Color.Black
        Else
            button.ForeColor = If(IsDarkMode, DarkText, SystemColors.ControlText)
        End If

    End Sub

    ''' <summary>
    ''' ToolStrips are drawn with the dark colour table in dark mode and with the system
    ''' renderer in light mode; their items, including drop-down items, follow.
    ''' </summary>
    Private Sub StyleToolStrip(strip As ToolStrip)

        strip.BackColor = If(IsDarkMode, DarkSurface, SystemColors.Control)
        strip.ForeColor = If(IsDarkMode, DarkText, SystemColors.ControlText)
        strip.Renderer = If(IsDarkMode,
                            New ToolStripProfessionalRenderer(New DarkColorTable()),
                            New ToolStripSystemRenderer())

        For Each item As ToolStripItem In strip.Items
            StyleToolStripItem(item)
        Next

    End Sub

    Private Sub StyleToolStripItem(item As ToolStripItem)

        Dim ComboBoxItem = TryCast(item, ToolStripComboBox)
        Dim DropDownItem = TryCast(item, ToolStripMenuItem)

        item.BackColor = If(IsDarkMode, DarkSurface, SystemColors.Control)
        item.ForeColor = If(IsDarkMode, DarkText, SystemColors.ControlText)

        If Not ComboBoxItem Is Nothing Then

            ComboBoxItem.ComboBox.BackColor = If(IsDarkMode, DarkInput, SystemColors.Window)
            ComboBoxItem.ComboBox.ForeColor = If(IsDarkMode, DarkText, SystemColors.WindowText)

        End If

        If Not DropDownItem Is Nothing Then

            ' A drop-down is its own strip with its own renderer, so it needs the same colours and
            ' renderer as its owner.
            DropDownItem.DropDown.BackColor = If(IsDarkMode, DarkSurface, SystemColors.Control)
            DropDownItem.DropDown.ForeColor = If(IsDarkMode, DarkText, SystemColors.ControlText)
            DropDownItem.DropDown.Renderer = If(IsDarkMode,
                                                New ToolStripProfessionalRenderer(New DarkColorTable()),
                                                New ToolStripSystemRenderer())

            ' Recurses into submenus at any depth.
            For Each child As ToolStripItem In DropDownItem.DropDownItems
                StyleToolStripItem(child)
            Next

        End If

    End Sub

    ''' <summary>Reads the stored preference from the user's application data registry key.</summary>
    Private Function LoadPreference() As Boolean

        Try
            ' UserAppDataRegistry is a per-user key named from company, product and version, so a
            ' new version starts without the stored choice.
            Using root = Application.UserAppDataRegistry
                ' A missing value reads as 0 (light mode), and any non-zero number means dark. A
                ' value that cannot be converted throws and also gives light mode.
                Return Convert.ToInt32(root.GetValue("DarkMode", 0)) <> 0
            End Using
        Catch
            Return False
        End Try

    End Function

    ''' <summary>Stores the preference in the user's application data registry key.</summary>
    Private Sub SavePreference(enabled As Boolean)

        Try
            Using root = Application.UserAppDataRegistry
                ' Stored as a DWORD of 1 or 0, which matches what LoadPreference reads.
                root.SetValue("DarkMode", If(enabled, 1, 0), RegistryValueKind.DWord)
            End Using
        Catch
            ' Acceptable loss: The user's preference is not persisted.
        End Try

    End Sub

    ''' <summary>Maps the standard menu and status strip colours to dark tones.</summary>
    Private Class DarkColorTable
        Inherits ProfessionalColorTable

        Public Overrides ReadOnly Property ToolStripDropDownBackground As Color
            Get
                Return DarkSurface
            End Get
        End Property

        Public Overrides ReadOnly Property ImageMarginGradientBegin As Color
            Get
                Return DarkSurface
            End Get
        End Property

        Public Overrides ReadOnly Property ImageMarginGradientMiddle As Color
            Get
                Return DarkSurface
            End Get
        End Property

        Public Overrides ReadOnly Property ImageMarginGradientEnd As Color
            Get
                Return DarkSurface
            End Get
        End Property

        Public Overrides ReadOnly Property MenuBorder As Color
            Get
                Return DarkBorder
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemBorder As Color
            Get
                Return DarkBorder
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemSelected As Color
            Get
                Return DarkSelection
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemSelectedGradientBegin As Color
            Get
                Return DarkSelection
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemSelectedGradientEnd As Color
            Get
                Return DarkSelection
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemPressedGradientBegin As Color
            Get
                Return DarkSelection
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemPressedGradientEnd As Color
            Get
                Return DarkSelection
            End Get
        End Property

        Public Overrides ReadOnly Property MenuStripGradientBegin As Color
            Get
                Return DarkSurface
            End Get
        End Property

        Public Overrides ReadOnly Property MenuStripGradientEnd As Color
            Get
                Return DarkSurface
            End Get
        End Property

        Public Overrides ReadOnly Property StatusStripGradientBegin As Color
            Get
                Return DarkSurface
            End Get
        End Property

        Public Overrides ReadOnly Property StatusStripGradientEnd As Color
            Get
                Return DarkSurface
            End Get
        End Property

        Public Overrides ReadOnly Property SeparatorDark As Color
            Get
                Return DarkBorder
            End Get
        End Property

        Public Overrides ReadOnly Property SeparatorLight As Color
            Get
                Return DarkSurface
            End Get
        End Property

    End Class

End Module
