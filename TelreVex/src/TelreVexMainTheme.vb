''' <summary>
''' Restyles a main form once: it grows the client area, inserts a dark header panel with a logo and
''' a two-colour painted heading, moves the menu strip below the header with a navy renderer, shifts
''' the tab control down and recolours the form and status strip. Apply and UpdateHeader both find
''' the header by its control name. That lets a repeated Apply return early and lets UpdateHeader
''' change the subtitle text later. NavyColorTable supplies the colours the menu renderer uses for
''' the strip and its dropdowns.
''' </summary>
Public NotInheritable Class TelreVexMainTheme

    Private Const headerIncrease As Integer = 20

    ''' <summary>
    ''' Navy colours pressed menu items and status text, MenuNavy the menu, dropdowns and image
    ''' margins, and Accent the subtitle text.
    ''' </summary>
    Private Shared ReadOnly Navy As Color = Color.FromArgb(24, 40, 63)
    Private Shared ReadOnly MenuNavy As Color = Color.FromArgb(39, 61, 86)
    Private Shared ReadOnly Accent As Color = Color.FromArgb(139, 211, 255)

    Private Sub New()
    End Sub

    Public Shared Sub Apply(mainForm As Form,
                            mainMenu As MenuStrip,
                            tabs As TabControl,
                            status As StatusStrip)

        ' The name check makes Apply run once: a second call returns before growing the form by
        ' another 80 pixels and adding a duplicate header.
        If mainForm.Controls.ContainsKey("pnlTelreVexHeader") Then Exit Sub

        ' Layout is suspended while the many size and position changes are made, and Finally
        ' resumes it even when LoadLogo throws.
        mainForm.SuspendLayout()

        Try
            ' Adds 80 pixels of height for the header band, so a 600-pixel client area becomes
            ' 680.
            mainForm.ClientSize = New Size(mainForm.ClientSize.Width,
                                           mainForm.ClientSize.Height + 80)

            Dim pnlHeader As New Panel() With {
                .Name = "pnlTelreVexHeader",
                .BackColor = Color.FromArgb(22, 26, 33),
                .Location = New Point(0, 0)
            }
            ' The width is read after the resize, and the left and right anchors keep the header
            ' stretched to the form when it resizes.
            pnlHeader.Size = New Size(mainForm.ClientSize.Width, 84)
            pnlHeader.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right

            Dim picLogo As New PictureBox() With {
                .Name = "picTelreVexLogo",
                .Image = LoadLogo(),
                .SizeMode = PictureBoxSizeMode.Zoom,
                .Location = New Point(15, 14),
                .Size = New Size(56, 56),
                .BackColor = Color.Transparent
            }

            Dim lblHeading As New Label() With {
                .Name = "lblTelreVexHeading",
                .AutoSize = False,
                .Location = New Point(88, 9),
                .Size = New Size(350, 32),
                .BackColor = Color.Transparent
            }

            ' The heading is painted rather than set as Text, so that two words can share one line
            ' in different colours.
            AddHandler lblHeading.Paint,
                Sub(sender, e)
                    Using fontHeading As New Font("Segoe UI", 15, FontStyle.Bold)
                        e.Graphics.TextRenderingHint =
                            System.Drawing.Text.TextRenderingHint.AntiAlias

                        Dim format = StringFormat.GenericTypographic

                        Dim fsWidth As Single
                        Using brush As New SolidBrush(Color.White)
                            e.Graphics.DrawString("FS", fontHeading, brush, 0, 0, format)
                        End Using

                        ' "FS" is measured with the same font and typographic format, and its
                        ' width becomes the x offset, so "SKYBRIDGE" starts right where "FS" ends
                        ' without the default padding gap.
                        fsWidth =
                            e.Graphics.MeasureString("FS", fontHeading, PointF.Empty, format).Width

                        Using brush As New SolidBrush(Color.FromArgb(77, 180, 255))
                            e.Graphics.DrawString("SKYBRIDGE", fontHeading, brush, fsWidth, 0, format)
                        End Using
                    End Using
                End Sub

            ' The width leaves 86 pixels on the left and 20 on the right, so an 800-pixel header
            ' gives a 694-pixel label.
            Dim lblSimulator As New Label() With {
                .Name = "lblTelreVexSimulator",
                .AutoSize = False,
                .Location = New Point(86, 39),
                .Size = New Size(pnlHeader.Width - 106, 19),
                .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
                .Font = New Font("Segoe UI", 9),
                .ForeColor = Color.White,
                .Text = "EFB SYSTEM | MSFS 2020/2024"
            }

            ' AutoEllipsis truncates long subtitle text that UpdateHeader may set later.
            Dim lblSubtitle As New Label() With {
                .Name = "lblTelreVexSubtitle",
                .AutoSize = False,
                .Location = New Point(86, 60),
                .Size = New Size(pnlHeader.Width - 106, 19),
                .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
                .Font = New Font("Segoe UI", 9),
                .ForeColor = Accent,
                .AutoEllipsis = True,
                .Text = "Trial Version"
            }

            ' Docked to the bottom, this forms a 2-pixel divider along the header's lower edge.
            Dim pnlAccent As New Panel() With {
                .BackColor = Color.FromArgb(44, 47, 54),
                .Dock = DockStyle.Bottom,
                .Height = 2
            }

            pnlHeader.Controls.Add(picLogo)
            pnlHeader.Controls.Add(lblHeading)
            pnlHeader.Controls.Add(lblSimulator)
            pnlHeader.Controls.Add(lblSubtitle)
            pnlHeader.Controls.Add(pnlAccent)

            mainForm.Controls.Add(pnlHeader)
            ' Moving the header to the front keeps existing top-edge controls from covering it.
            pnlHeader.BringToFront()

            ' Undocking lets the menu be placed at y = 84, directly under the 84-pixel header,
            ' instead of snapping to the top of the form.
            mainMenu.Dock = DockStyle.None
            mainMenu.AutoSize = False

            mainMenu.Location = New Point(0, 84)
            mainMenu.Size = New Size(mainForm.ClientSize.Width, 28)
            mainMenu.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            mainMenu.Padding = New Padding(10, 3, 0, 3)

            mainMenu.BackColor = MenuNavy
            mainMenu.ForeColor = Color.White
            mainMenu.RenderMode = ToolStripRenderMode.Professional
            ' The professional renderer draws with NavyColorTable, replacing the default light
            ' gradients.
            mainMenu.Renderer =
                New ToolStripProfessionalRenderer(New NavyColorTable())

            ' Each top-level item and, recursively, every dropdown level gets white text.
            For Each item As ToolStripItem In mainMenu.Items
                StyleMenuItem(item)
            Next

            ' The tab control moves down 82 pixels to clear the added header.
            tabs.Top += 82

            mainForm.BackColor = Color.FromArgb(245, 248, 252)
            status.BackColor = Color.FromArgb(235, 241, 247)
            status.ForeColor = Navy
        Finally
            mainForm.ResumeLayout(True)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the first manifest resource whose name ends in the logo file name, ignoring case, so
    ''' any namespace prefix matches; a missing resource throws and aborts Apply.
    ''' </summary>
    Private Shared Function LoadLogo() As Image
        Dim asm = GetType(TelreVexMainTheme).Assembly
        Dim res = asm.GetManifestResourceNames()
        Dim logoResource = res.FirstOrDefault(Function(n) n.EndsWith("TelreVexLogo.png", StringComparison.OrdinalIgnoreCase))
        If logoResource Is Nothing Then
            Throw New Exception("TelreVex logo resource not found.")
        End If

        Using s = asm.GetManifestResourceStream(logoResource)
            Using img = Image.FromStream(s)
                ' Copying into a new Bitmap detaches the image from the stream, which can then be
                ' disposed safely.
                Return New Bitmap(img)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Sets the subtitle text. It does nothing if Apply has not yet built the header or the
    ''' subtitle label is absent.
    ''' </summary>
    Public Shared Sub UpdateHeader(mainForm As Form,
                                   subtitleText As String)

        Dim header = mainForm.Controls("pnlTelreVexHeader")
        If header Is Nothing Then Exit Sub

        Dim lblSubtitle = header.Controls("lblTelreVexSubtitle")
        If lblSubtitle Is Nothing Then Exit Sub

        lblSubtitle.Text = subtitleText

    End Sub

    ''' <summary>
    ''' Non-menu items such as separators only get the white foreground, while menu items also
    ''' colour their dropdown and recurse into its children.
    ''' </summary>
    Private Shared Sub StyleMenuItem(item As ToolStripItem)
        item.ForeColor = Color.White

        Dim menu = TryCast(item, ToolStripMenuItem)
        If menu IsNot Nothing Then
            menu.DropDown.BackColor = MenuNavy
            For Each subItem As ToolStripItem In menu.DropDownItems
                StyleMenuItem(subItem)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Overrides renderer colours: equal gradient ends give a flat strip, hover uses one lighter
    ''' blue throughout, and pressed items use the darker Navy.
    ''' </summary>
    Private NotInheritable Class NavyColorTable
        Inherits ProfessionalColorTable

        Public Overrides ReadOnly Property MenuStripGradientBegin As Color
            Get
                Return MenuNavy
            End Get
        End Property

        Public Overrides ReadOnly Property MenuStripGradientEnd As Color
            Get
                Return MenuNavy
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemSelected As Color
            Get
                Return Color.FromArgb(63, 93, 124)
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemSelectedGradientBegin As Color
            Get
                Return Color.FromArgb(63, 93, 124)
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemSelectedGradientEnd As Color
            Get
                Return Color.FromArgb(63, 93, 124)
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemPressedGradientBegin As Color
            Get
                Return Navy
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemPressedGradientEnd As Color
            Get
                Return Navy
            End Get
        End Property

        Public Overrides ReadOnly Property ToolStripDropDownBackground As Color
            Get
                Return MenuNavy
            End Get
        End Property

        Public Overrides ReadOnly Property ImageMarginGradientBegin As Color
            Get
                Return MenuNavy
            End Get
        End Property

        Public Overrides ReadOnly Property ImageMarginGradientMiddle As Color
            Get
                Return MenuNavy
            End Get
        End Property

        Public Overrides ReadOnly Property ImageMarginGradientEnd As Color
            Get
                Return MenuNavy
            End Get
        End Property

        ''' <summary>
        ''' Dropdown and item borders share one muted blue so they stand out slightly from the
        ''' MenuNavy background.
        ''' </summary>
        Public Overrides ReadOnly Property MenuBorder As Color
            Get
                Return Color.FromArgb(90, 115, 140)
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemBorder As Color
            Get
                Return Color.FromArgb(90, 115, 140)
            End Get
        End Property

    End Class

End Class
