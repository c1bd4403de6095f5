''' <summary>
''' Visual theme inspired by Microsoft Flight Simulator: deep navigator blues,
''' sky-blue accents and soft neutral contrasts.
''' </summary>
Public NotInheritable Class MsfsTheme

    ''' <summary>
    ''' These are the private style variants used by StyleButton. The public Set*Button methods and
    ''' the tag lookup in StyleButtonFromTag both map onto them.
    ''' </summary>
    Private Enum ButtonKind
        Primary
        Secondary
        Danger
    End Enum

    ''' <summary>
    ''' Picks the text color in SetStatus. Neutral, and any value not listed there, falls through to
    ''' TextSecondary.
    ''' </summary>
    Public Enum StatusType
        Neutral
        Success
        Warning
        [Error]
    End Enum

    Public Const FontName As String = "Segoe UI"

    ' Main palette inspired by modern flight simulator UIs.
    Public Shared ReadOnly Background As Color = ColorTranslator.FromHtml("#0B111A")
    Public Shared ReadOnly Surface As Color = ColorTranslator.FromHtml("#111A26")
    Public Shared ReadOnly SurfaceRaised As Color = ColorTranslator.FromHtml("#172231")
    Public Shared ReadOnly SurfaceHover As Color = ColorTranslator.FromHtml("#1D2B3C")
    Public Shared ReadOnly Header As Color = ColorTranslator.FromHtml("#0D151F")
    Public Shared ReadOnly Footer As Color = ColorTranslator.FromHtml("#0D151F")
    Public Shared ReadOnly Border As Color = ColorTranslator.FromHtml("#314052")
    Public Shared ReadOnly BorderSoft As Color = ColorTranslator.FromHtml("#243243")

    ''' <summary>
    ''' Accent shades drive primary buttons, active navigation and section headings. Hover and
    ''' Pressed feed the FlatAppearance mouse colors.
    ''' </summary>
    Public Shared ReadOnly Accent As Color = ColorTranslator.FromHtml("#4DB4FF")
    Public Shared ReadOnly AccentHover As Color = ColorTranslator.FromHtml("#72C4FF")
    Public Shared ReadOnly AccentPressed As Color = ColorTranslator.FromHtml("#2C91D9")
    Public Shared ReadOnly AccentDark As Color = ColorTranslator.FromHtml("#153B57")

    Public Shared ReadOnly TextPrimary As Color = ColorTranslator.FromHtml("#F2F5F8")
    Public Shared ReadOnly TextSecondary As Color = ColorTranslator.FromHtml("#9CAABC")
    Public Shared ReadOnly TextDisabled As Color = ColorTranslator.FromHtml("#687789")

    ''' <summary>
    ''' Status colors. Error also drives danger buttons, with alpha-blended copies for their hover
    ''' and pressed states.
    ''' </summary>
    Public Shared ReadOnly Success As Color = ColorTranslator.FromHtml("#61D095")
    Public Shared ReadOnly Warning As Color = ColorTranslator.FromHtml("#FFCA5C")
    Public Shared ReadOnly [Error] As Color = ColorTranslator.FromHtml("#FF646B")

    ' In-code standard fonts useful if a control escapes designer inheritance.
    Public Shared ReadOnly FontNormal As New Font(FontName, 9.0!, FontStyle.Regular, GraphicsUnit.Point)
    Public Shared ReadOnly FontSmall As New Font(FontName, 8.25!, FontStyle.Regular, GraphicsUnit.Point)
    Public Shared ReadOnly FontButton As New Font(FontName, 9.0!, FontStyle.Bold, GraphicsUnit.Point)
    Public Shared ReadOnly FontSection As New Font(FontName, 9.5!, FontStyle.Bold, GraphicsUnit.Point)
    Public Shared ReadOnly FontTitle As New Font(FontName, 14.0!, FontStyle.Bold, GraphicsUnit.Point)

    ''' <summary>
    ''' The private constructor means the class cannot be created from outside; only its Shared
    ''' members are used.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Styles a whole control tree: the root first, then every descendant depth-first. A Nothing
    ''' root does nothing. The notheme tag is checked only for descendants, so tagging the root
    ''' itself does not stop it being styled.
    ''' </summary>
    Public Shared Sub Apply(root As Control)
        If root Is Nothing Then Return

        ' Layout is suspended for the whole pass so the many font and color changes don't trigger
        ' a relayout each. The Finally block resumes and performs layout even if a style call
        ' throws.
        root.SuspendLayout()
        Try
            ApplyControl(root)
            ApplyChildren(root)
        Finally
            root.ResumeLayout(True)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the nav tag so a later Apply recognises the button, then styles it flat with no border
    ''' and with hover and press colors. Assigning Tag replaces any tag already there. Apply calls
    ''' this with active left False, so after Apply a previously active button shows as inactive
    ''' until SetNavigationActive or ActivateNavigation runs again.
    ''' </summary>
    Public Shared Sub StyleNavigationButton(button As Button, Optional active As Boolean = False)
        If button Is Nothing Then Return

        button.Tag = "nav"
        button.FlatStyle = FlatStyle.Flat
        button.FlatAppearance.BorderSize = 0
        button.FlatAppearance.MouseOverBackColor = SurfaceHover
        button.FlatAppearance.MouseDownBackColor = AccentDark
        button.Font = FontButton
        button.TextAlign = ContentAlignment.MiddleCenter
        button.Cursor = Cursors.Hand
        button.UseVisualStyleBackColor = False
        SetNavigationActive(button, active)
    End Sub

    ''' <summary>
    ''' Only BackColor and ForeColor change, so this can be called repeatedly after
    ''' StyleNavigationButton to move the highlight.
    ''' </summary>
    Public Shared Sub SetNavigationActive(button As Button, active As Boolean)
        If button Is Nothing Then Return

        If active Then
            button.BackColor = AccentDark
            button.ForeColor = Accent
        Else
            button.BackColor = Surface
            button.ForeColor = TextSecondary
        End If
    End Sub

    ''' <summary>
    ''' Clears every listed button and then highlights activeButton. The order matters: activeButton
    ''' may be in the list and would otherwise be cleared. Nothing entries and a Nothing
    ''' activeButton are skipped.
    ''' </summary>
    Public Shared Sub ActivateNavigation(activeButton As Button, ParamArray allButtons() As Button)
        If allButtons IsNot Nothing Then
            For Each button In allButtons
                If button IsNot Nothing Then SetNavigationActive(button, False)
            Next
        End If

        SetNavigationActive(activeButton, True)
    End Sub

    ''' <summary>
    ''' The primary tag falls to the default branch in StyleButtonFromTag, so later Apply passes
    ''' reproduce this style. An untagged button also ends up Primary there.
    ''' </summary>
    Public Shared Sub SetPrimaryButton(button As Button)
        If button Is Nothing Then Return
        button.Tag = "primary"
        StyleButton(button, ButtonKind.Primary)
    End Sub

    ''' <summary>
    ''' The secondary tag makes Apply restyle this button the same way on later passes.
    ''' </summary>
    Public Shared Sub SetSecondaryButton(button As Button)
        If button Is Nothing Then Return
        button.Tag = "secondary"
        StyleButton(button, ButtonKind.Secondary)
    End Sub

    ''' <summary>
    ''' On Apply the danger tag wins over secondary when a Tag holds both tokens.
    ''' </summary>
    Public Shared Sub SetDangerButton(button As Button)
        If button Is Nothing Then Return
        button.Tag = "danger"
        StyleButton(button, ButtonKind.Danger)
    End Sub

    ''' <summary>
    ''' Tags the control as a card and raises its background. Apply keeps this color for a Panel
    ''' through StylePanel. A UserControl is reset to Background, and other unlisted types keep
    ''' whatever BackColor they have.
    ''' </summary>
    Public Shared Sub SetCard(panel As Control)
        If panel Is Nothing Then Return
        panel.Tag = "card"
        panel.BackColor = SurfaceRaised
        panel.ForeColor = TextPrimary
    End Sub

    ''' <summary>
    ''' The section tag lets StyleLabel reapply the same font and accent color on later Apply
    ''' passes.
    ''' </summary>
    Public Shared Sub SetSectionLabel(label As Label)
        If label Is Nothing Then Return
        label.Tag = "section"
        label.Font = FontSection
        label.ForeColor = Accent
        label.BackColor = Color.Transparent
    End Sub

    Public Shared Sub SetMutedLabel(label As Label)
        If label Is Nothing Then Return
        label.Tag = "muted"
        label.Font = FontNormal
        label.ForeColor = TextSecondary
        label.BackColor = Color.Transparent
    End Sub

    ''' <summary>
    ''' The status tag makes StyleLabel leave this label's font and color alone, so a later Apply
    ''' keeps the status color. Only its BackColor is set again, to transparent.
    ''' </summary>
    Public Shared Sub SetStatus(label As Label, text As String, status As StatusType)
        If label Is Nothing Then Return

        label.Tag = "status"
        label.Text = text
        label.BackColor = Color.Transparent
        label.Font = FontNormal

        Select Case status
            Case StatusType.Success
                label.ForeColor = Success
            Case StatusType.Warning
                label.ForeColor = Warning
            Case StatusType.Error
                label.ForeColor = [Error]
            Case Else
                label.ForeColor = TextSecondary
        End Select
    End Sub

    ''' <summary>
    ''' A child tagged notheme is skipped together with its whole subtree, because the recursion
    ''' into its children is bypassed as well.
    ''' </summary>
    Private Shared Sub ApplyChildren(parent As Control)
        For Each child As Control In parent.Controls
            If HasTag(child, "notheme") Then Continue For

            ApplyControl(child)

            If child.HasChildren Then
                ApplyChildren(child)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Picks one style method by the first matching type and returns, so the check order matters.
    ''' CheckedListBox derives from ListBox and must be tested before it. Panel subclasses such as
    ''' FlowLayoutPanel or TableLayoutPanel land in StylePanel.
    ''' </summary>
    Private Shared Sub ApplyControl(control As Control)
        If TypeOf control Is Form Then
            StyleForm(DirectCast(control, Form))
            Return
        End If

        If TypeOf control Is UserControl Then
            StyleUserControl(DirectCast(control, UserControl))
            Return
        End If

        If TypeOf control Is Button Then
            StyleButtonFromTag(DirectCast(control, Button))
            Return
        End If

        If TypeOf control Is Label Then
            StyleLabel(DirectCast(control, Label))
            Return
        End If

        If TypeOf control Is GroupBox Then
            StyleGroupBox(DirectCast(control, GroupBox))
            Return
        End If

        If TypeOf control Is Panel Then
            StylePanel(DirectCast(control, Panel))
            Return
        End If

        If TypeOf control Is TextBox Then
            StyleTextBox(DirectCast(control, TextBox))
            Return
        End If

        If TypeOf control Is RichTextBox Then
            StyleRichTextBox(DirectCast(control, RichTextBox))
            Return
        End If

        If TypeOf control Is ComboBox Then
            StyleComboBox(DirectCast(control, ComboBox))
            Return
        End If

        If TypeOf control Is CheckBox Then
            StyleCheckBox(DirectCast(control, CheckBox))
            Return
        End If

        If TypeOf control Is RadioButton Then
            StyleRadioButton(DirectCast(control, RadioButton))
            Return
        End If

        If TypeOf control Is CheckedListBox Then
            StyleCheckedListBox(DirectCast(control, CheckedListBox))
            Return
        End If

        If TypeOf control Is ListBox Then
            StyleListBox(DirectCast(control, ListBox))
            Return
        End If

        If TypeOf control Is NumericUpDown Then
            StyleNumericUpDown(DirectCast(control, NumericUpDown))
            Return
        End If

        If TypeOf control Is TrackBar Then
            StyleTrackBar(DirectCast(control, TrackBar))
            Return
        End If

        If TypeOf control Is MenuStrip Then
            StyleMenuStrip(DirectCast(control, MenuStrip))
            Return
        End If

        If TypeOf control Is StatusStrip Then
            StyleStatusStrip(DirectCast(control, StatusStrip))
            Return
        End If

        ' This is the fallback for any other control: only font and text color are set, and
        ' BackColor is left untouched.
        control.Font = FontNormal
        control.ForeColor = TextPrimary
    End Sub

    Private Shared Sub StyleForm(form As Form)
        form.BackColor = Background
        form.ForeColor = TextPrimary
        form.Font = FontNormal
    End Sub

    ''' <summary>
    ''' UserControls get the same base look as forms, whatever their tag.
    ''' </summary>
    Private Shared Sub StyleUserControl(control As UserControl)
        control.BackColor = Background
        control.ForeColor = TextPrimary
        control.Font = FontNormal
    End Sub

    ''' <summary>
    ''' Tag tokens are checked in a fixed priority: header, navigation, card, footer. For example, a
    ''' Tag of card;footer gives SurfaceRaised. An untagged panel takes the page Background.
    ''' </summary>
    Private Shared Sub StylePanel(panel As Panel)
        panel.Font = FontNormal
        panel.ForeColor = TextPrimary

        If HasTag(panel, "header") Then
            panel.BackColor = Header
        ElseIf HasTag(panel, "navigation") Then
            panel.BackColor = Surface
        ElseIf HasTag(panel, "card") Then
            panel.BackColor = SurfaceRaised
        ElseIf HasTag(panel, "footer") Then
            panel.BackColor = Footer
        Else
            panel.BackColor = Background
        End If
    End Sub

    ''' <summary>
    ''' Group boxes ignore tags. Their child controls are visited separately by the recursion and
    ''' get their own styles.
    ''' </summary>
    Private Shared Sub StyleGroupBox(groupBox As GroupBox)
        groupBox.Font = FontSection
        groupBox.ForeColor = Accent
        groupBox.BackColor = SurfaceRaised
    End Sub

    Private Shared Sub StyleLabel(label As Label)
        label.BackColor = Color.Transparent

        ' Status labels keep the color SetStatus gave them; only the transparent background set
        ' above applies.
        If HasTag(label, "status") Then Return

        If HasTag(label, "section") Then
            label.Font = FontSection
            label.ForeColor = Accent
        ElseIf HasTag(label, "muted") Then
            label.Font = FontNormal
            label.ForeColor = TextSecondary
        ElseIf HasTag(label, "title") Then
            label.Font = FontTitle
            label.ForeColor = TextPrimary
        Else
            label.Font = FontNormal
            label.ForeColor = TextPrimary
        End If
    End Sub

    ''' <summary>
    ''' Tag priority is nav, then danger, then secondary. Anything else, including primary or no tag
    ''' at all, becomes Primary.
    ''' </summary>
    Private Shared Sub StyleButtonFromTag(button As Button)
        If HasTag(button, "nav") Then
            StyleNavigationButton(button)
        ElseIf HasTag(button, "danger") Then
            StyleButton(button, ButtonKind.Danger)
        ElseIf HasTag(button, "secondary") Then
            StyleButton(button, ButtonKind.Secondary)
        Else
            StyleButton(button, ButtonKind.Primary)
        End If
    End Sub

    ''' <summary>
    ''' The shared flat settings are applied first, then the kind decides the colors.
    ''' </summary>
    Private Shared Sub StyleButton(button As Button, kind As ButtonKind)
        button.FlatStyle = FlatStyle.Flat
        button.FlatAppearance.BorderSize = 1
        button.Font = FontButton
        button.Cursor = Cursors.Hand
        button.UseVisualStyleBackColor = False

        Select Case kind
            Case ButtonKind.Primary
                button.BackColor = Accent
                button.ForeColor = Background
                button.FlatAppearance.BorderColor = Accent
                button.FlatAppearance.MouseOverBackColor = AccentHover
                button.FlatAppearance.MouseDownBackColor = AccentPressed

            Case ButtonKind.Secondary
                button.BackColor = SurfaceRaised
                button.ForeColor = TextPrimary
                button.FlatAppearance.BorderColor = Border
                button.FlatAppearance.MouseOverBackColor = SurfaceHover
                button.FlatAppearance.MouseDownBackColor = AccentDark

            Case ButtonKind.Danger
                button.BackColor = SurfaceRaised
                button.ForeColor = [Error]
                button.FlatAppearance.BorderColor = [Error]
                ' Hover and press are translucent copies of Error. Alpha 55 of 255 is about 22
                ' percent and 85 is about 33 percent, so pressing shows a stronger red tint.
                button.FlatAppearance.MouseOverBackColor = Color.FromArgb(55, [Error])
                button.FlatAppearance.MouseDownBackColor = Color.FromArgb(85, [Error])
        End Select
    End Sub

    Private Shared Sub StyleTextBox(textBox As TextBox)
        textBox.Font = FontNormal
        textBox.BackColor = SurfaceRaised
        textBox.ForeColor = TextPrimary
        textBox.BorderStyle = BorderStyle.FixedSingle
    End Sub

    Private Shared Sub StyleRichTextBox(textBox As RichTextBox)
        textBox.Font = FontNormal
        textBox.BackColor = SurfaceRaised
        textBox.ForeColor = TextPrimary
        textBox.BorderStyle = BorderStyle.FixedSingle
    End Sub

    Private Shared Sub StyleComboBox(comboBox As ComboBox)
        comboBox.Font = FontNormal
        comboBox.BackColor = SurfaceRaised
        comboBox.ForeColor = TextPrimary
        comboBox.FlatStyle = FlatStyle.Flat
    End Sub

    Private Shared Sub StyleCheckBox(checkBox As CheckBox)
        checkBox.Font = FontNormal
        checkBox.BackColor = Color.Transparent
        checkBox.ForeColor = TextPrimary
        checkBox.FlatStyle = FlatStyle.Flat
        checkBox.FlatAppearance.BorderColor = Border
        checkBox.FlatAppearance.CheckedBackColor = Accent
        checkBox.FlatAppearance.MouseOverBackColor = SurfaceHover
    End Sub

    Private Shared Sub StyleRadioButton(radioButton As RadioButton)
        radioButton.Font = FontNormal
        radioButton.BackColor = Color.Transparent
        radioButton.ForeColor = TextPrimary
        radioButton.FlatStyle = FlatStyle.Flat
    End Sub

    Private Shared Sub StyleListBox(listBox As ListBox)
        listBox.Font = FontNormal
        listBox.BackColor = SurfaceRaised
        listBox.ForeColor = TextPrimary
        listBox.BorderStyle = BorderStyle.FixedSingle
    End Sub

    Private Shared Sub StyleCheckedListBox(listBox As CheckedListBox)
        listBox.Font = FontNormal
        listBox.BackColor = SurfaceRaised
        listBox.ForeColor = TextPrimary
        listBox.BorderStyle = BorderStyle.FixedSingle
        ' Besides colors, this changes behaviour: a single click toggles an item's check state.
        listBox.CheckOnClick = True
    End Sub

    Private Shared Sub StyleNumericUpDown(numeric As NumericUpDown)
        numeric.Font = FontNormal
        numeric.BackColor = SurfaceRaised
        numeric.ForeColor = TextPrimary
        numeric.BorderStyle = BorderStyle.FixedSingle
    End Sub

    Private Shared Sub StyleTrackBar(trackBar As TrackBar)
        ' Track bars get the page Background rather than SurfaceRaised, matching untagged panels
        ' and forms.
        trackBar.BackColor = Background
        trackBar.ForeColor = Accent
    End Sub

    Private Shared Sub StyleMenuStrip(menu As MenuStrip)
        menu.BackColor = Header
        menu.ForeColor = TextPrimary
        menu.Font = FontNormal

        ' Only top-level items are recolored; the DropDownItems under them are not visited.
        For Each item As ToolStripItem In menu.Items
            item.ForeColor = TextPrimary
            item.BackColor = Header
        Next
    End Sub

    Private Shared Sub StyleStatusStrip(status As StatusStrip)
        status.BackColor = Footer
        status.ForeColor = TextSecondary
        status.Font = FontSmall

        ' Works the same way as the menu strip, with muted text colors and the smaller font on the
        ' strip.
        For Each item As ToolStripItem In status.Items
            item.ForeColor = TextSecondary
            item.BackColor = Footer
        Next
    End Sub

    ''' <summary>
    ''' This is the tag matching used throughout. The Tag's ToString is split on commas, semicolons
    ''' or pipes, and each token is trimmed and compared ignoring case. So a Tag of "Card | Footer"
    ''' matches both card and footer. Nothing, empty or whitespace-only tags never match.
    ''' </summary>
    Private Shared Function HasTag(control As Control, expected As String) As Boolean
        If control Is Nothing OrElse control.Tag Is Nothing Then Return False

        Dim raw As String = control.Tag.ToString().Trim()
        If raw.Length = 0 Then Return False

        Dim tokens As String() = raw.Split(","c, ";"c, "|"c)
        For Each token In tokens
            If String.Equals(token.Trim(), expected, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next

        Return False
    End Function

End Class
