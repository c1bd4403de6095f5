' Restyles an existing license form in place. It resizes the form, recolors its header and trial
' panel, and moves its existing controls to fixed coordinates. It also adds four controls to the
' header: a logo picture, a custom-painted two-color title label, a subtitle label and a bottom
' border strip. Apply is the entry point, and it gets the logo from LoadLogo, which reads a PNG
' embedded in this assembly. Layout for the form and both panels is suspended for the whole pass
' and resumed in a Finally block, so an exception still leaves layout running.
Imports System.Drawing.Drawing2D
Imports System.Reflection

Public NotInheritable Class TelreVexLicenseTheme
    Private Sub New()
    End Sub

    Public Shared Sub Apply(ByVal frm As frmLicense)
        ' The null check runs before any layout is suspended, so a missing form throws with
        ' nothing left to resume.
        If frm Is Nothing Then Throw New ArgumentNullException(NameOf(frm))

        ' The outer form is suspended first and the panels after it, and the Finally block resumes
        ' them in reverse order, innermost first.
        frm.SuspendLayout()
        frm.pnlHeader.SuspendLayout()
        frm.pnlTrial.SuspendLayout()

        Try
            frm.ClientSize = New Size(500, 455)
            frm.BackColor = Color.White

            frm.pnlHeader.Height = 84
            frm.pnlHeader.BackColor = Color.FromArgb(22, 26, 33)

            frm.lblTitle.Font = New Font("Segoe UI", 15.0F, FontStyle.Bold)
            frm.lblStatus.ForeColor = Color.FromArgb(139, 211, 255)

            ' LoadLogo runs while the picture box is being built, so if it throws, no picture box
            ' is added and the Finally block still resumes layout.
            Dim logo As New PictureBox With {
                .Name = "picTelreVexLogo",
                .Image = LoadLogo(),
                .SizeMode = PictureBoxSizeMode.Zoom,
                .Location = New Point(15, 14),
                .Size = New Size(56, 56),
                .BackColor = Color.Transparent
            }
            frm.pnlHeader.Controls.Add(logo)
            ' BringToFront puts the logo at the top of the header's z-order, so no overlapping
            ' child covers it.
            logo.BringToFront()
            ' The original title label is hidden rather than removed, so it stays in the header's
            ' control collection.
            frm.lblTitle.Visible = False

            Dim logoText As New Label With {
                .Name = "lblLicenseLogoText",
                .AutoSize = False,
                .Location = New Point(88, 9),
                .Size = New Size(350, 32),
                .BackColor = Color.Transparent
            }
            ' The label has no Text and draws its own title. The first word is drawn in white at
            ' the origin, and its measured width becomes the x offset of the blue second word.
            ' Both the drawing and the measuring use GenericTypographic, so the measured width
            ' matches the drawn advance without default padding. For example, if the first word
            ' measures 28.5 px, the second word starts at x = 28.5. The font is created and
            ' disposed on every paint.
            AddHandler logoText.Paint,
                Sub(sender As Object, e As PaintEventArgs)
                    Using titleFont As New Font("Segoe UI", 15.0F, FontStyle.Bold)
                        e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias

                        Dim fsWidth As Single
                        Using whiteBrush As New SolidBrush(Color.White)
                            e.Graphics.DrawString("FS", titleFont, whiteBrush, 0.0F, 0.0F, StringFormat.GenericTypographic)
                        End Using

                        fsWidth = e.Graphics.MeasureString("FS", titleFont, PointF.Empty, StringFormat.GenericTypographic).Width

                        Using blueBrush As New SolidBrush(Color.FromArgb(77, 180, 255))
                            e.Graphics.DrawString("SKYBRIDGE", titleFont, blueBrush, fsWidth, 0.0F, StringFormat.GenericTypographic)
                        End Using
                    End Using
                End Sub
            ' AutoSize is off and the label has no text, so the fixed 350x32 size is the whole
            ' area the paint handler can draw in.
            frm.pnlHeader.Controls.Add(logoText)

            Dim simulatorLabel As New Label With {
                .Name = "lblLicenseSimulator",
                .AutoSize = False,
                .Location = New Point(86, 39),
                .Size = New Size(380, 18),
                .Font = New Font("Segoe UI", 9.0F),
                .ForeColor = Color.White,
                .Text = "EFB SYSTEM | MSFS 2020/2024"
            }
            frm.pnlHeader.Controls.Add(simulatorLabel)

            ' The status line sits just under the subtitle, which ends at y = 39 + 18 = 57, so the
            ' status line starts at 60.
            frm.lblStatus.Location = New Point(86, 60)
            frm.lblStatus.Size = New Size(380, 20)

            Dim headerBorder As New Panel With {
                .Name = "pnlLicenseHeaderBorder",
                .BackColor = Color.FromArgb(44, 47, 54),
                .Dock = DockStyle.Bottom,
                .Height = 2
            }
            ' Docking to the bottom keeps the 2 px strip on the header's lower edge, whatever the
            ' header's height (84 here).
            frm.pnlHeader.Controls.Add(headerBorder)

            ' The rows stack top to bottom with gaps: the trial panel spans 98–192, then hardware
            ' caption 207, ID 230–262, buttons 279–315 and 327–363, separator 378, and the
            ' continue button 394–430. All of it fits inside the client height of 455.
            frm.pnlTrial.Location = New Point(22, 98)
            frm.pnlTrial.Size = New Size(456, 94)
            frm.pnlTrial.BackColor = Color.FromArgb(241, 246, 252)

            frm.lblRemainingTime.Location = New Point(8, 3)
            frm.lblRemainingTime.Size = New Size(440, 56)
            frm.lblRemainingTime.Font = New Font("Segoe UI", 26.0F, FontStyle.Bold)

            frm.lblDescription.Location = New Point(8, 59)
            frm.lblDescription.Size = New Size(440, 25)

            frm.lblHardwareCaption.Location = New Point(22, 207)
            frm.lblHardwareID.Location = New Point(22, 230)
            frm.lblHardwareID.Size = New Size(456, 32)

            frm.cmdImportLicense.Location = New Point(22, 279)
            frm.cmdImportLicense.Size = New Size(220, 36)
            frm.cmdCreateRequest.Location = New Point(258, 279)
            frm.cmdCreateRequest.Size = New Size(220, 36)
            frm.cmdBuyLicense.Location = New Point(22, 327)
            frm.cmdBuyLicense.Size = New Size(456, 36)

            frm.lineSeparator.Location = New Point(22, 378)
            frm.lineSeparator.Size = New Size(456, 1)
            frm.cmdContinueTrial.Location = New Point(22, 394)
            frm.cmdContinueTrial.Size = New Size(456, 36)

            ' Only the buy button gets the flat navy style with hover and pressed colors, and the
            ' other buttons keep their existing look.
            Dim primaryButton As Button = frm.cmdBuyLicense
            primaryButton.FlatStyle = FlatStyle.Flat
            primaryButton.BackColor = Color.FromArgb(39, 61, 86)
            primaryButton.ForeColor = Color.White
            primaryButton.FlatAppearance.BorderSize = 1
            primaryButton.FlatAppearance.BorderColor = Color.FromArgb(55, 80, 108)
            primaryButton.FlatAppearance.MouseOverBackColor = Color.FromArgb(53, 79, 108)
            primaryButton.FlatAppearance.MouseDownBackColor = Color.FromArgb(24, 40, 63)
            primaryButton.Cursor = Cursors.Hand
        Finally
            ' Passing True applies the layout that is still pending from all the size and location
            ' changes above.
            frm.pnlTrial.ResumeLayout(True)
            frm.pnlHeader.ResumeLayout(True)
            frm.ResumeLayout(True)
        End Try
    End Sub

    ''' <summary>
    ''' Embedded resource names carry a namespace or folder prefix, so the lookup matches the first
    ''' name that ends with the file name, ignoring case, and throws when none matches.
    ''' </summary>
    Private Shared Function LoadLogo() As Image
        Dim assembly = GetType(TelreVexLicenseTheme).Assembly
        Dim resourceName = assembly.GetManifestResourceNames().
            FirstOrDefault(Function(n) n.EndsWith("TelreVexLogo.png", StringComparison.OrdinalIgnoreCase))

        If resourceName Is Nothing Then
            Throw New Exception("TelreVex logo resource not found.")
        End If

        Using stream = assembly.GetManifestResourceStream(resourceName)
            Using source = Image.FromStream(stream)
                ' Copying into a new Bitmap lets the stream and the decoded image be disposed
                ' here, because an Image from FromStream needs its stream to stay open for as long
                ' as the image is used.
                Return New Bitmap(source)
            End Using
        End Using
    End Function
End Class
