' Restyles an existing connection form in place: it resizes the form, recolours the header panel,
' hides the original title label and adds four controls to the header: a logo picture, a
' custom-painted two-colour title, a subtitle label and a thin bottom border. The body controls
' are then set to fixed pixel positions inside a 420x455 client area. Layout on both the form and
' the header is suspended for the whole pass and resumed in the Finally block, even when a step
' throws. LoadLogo supplies the logo from an embedded resource, and each call to Apply adds a new
' set of header controls.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

Public NotInheritable Class TelreVexMapTheme
    ''' <summary>
    ''' The private constructor, together with NotInheritable, leaves the class as a holder of
    ''' shared members only.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Sub Apply(frm As frmMapConnection)
        ' The null check runs before any layout is suspended, so a null argument leaves nothing to
        ' resume.
        If frm Is Nothing Then Throw New ArgumentNullException(NameOf(frm))

        frm.SuspendLayout()
        frm.pnlHeader.SuspendLayout()

        Try
            frm.ClientSize = New Drawing.Size(420, 455)
            frm.BackColor = Color.White

            frm.pnlHeader.Height = 84
            frm.pnlHeader.BackColor = Color.FromArgb(22, 26, 33)

            frm.lblTitle.Visible = False

            ' The status label becomes the third header line at y 60; with height 19 it ends at
            ' 79, above the 2-pixel border at the bottom of the 84-pixel header (82 to 84).
            frm.lblStatus.Text = "Map Connection"
            frm.lblStatus.Location = New Point(86, 60)
            frm.lblStatus.Size = New Size(310, 19)
            frm.lblStatus.Font = New Font("Segoe UI", 9.0F)
            frm.lblStatus.ForeColor = Color.FromArgb(139, 211, 255)
            frm.lblStatus.BackColor = Color.Transparent

            Dim logoPictureBox As New PictureBox() With {
                .Name = "picTelreVexLogo",
                .Image = LoadLogo(),
                .SizeMode = PictureBoxSizeMode.Zoom,
                .Location = New Point(15, 14),
                .Size = New Size(56, 56),
                .BackColor = Color.Transparent
            }
            frm.pnlHeader.Controls.Add(logoPictureBox)
            ' BringToFront raises the logo to the top of the header's z-order, so it draws above
            ' any overlapping existing child.
            logoPictureBox.BringToFront()

            Dim logoTextLabel As New Label() With {
                .Name = "lblMapLogoText",
                .AutoSize = False,
                .Location = New Point(88, 9),
                .Size = New Size(310, 32),
                .BackColor = Color.Transparent
            }
            ' The label has no Text; it shows only what this handler paints. The handler draws the
            ' first word in white at x 0, measures that word's width, then draws the second word
            ' in blue starting at that width, so the two words join with no gap. The font is
            ' created and disposed on every paint.
            AddHandler logoTextLabel.Paint, Sub(sender, e)
                                                Using titleFont As New Font("Segoe UI", 15.0F, FontStyle.Bold)
                                                    e.Graphics.TextRenderingHint = TextRenderingHint.AntiAlias

                                                    Dim fsWidth As Single
                                                    Using fsBrush As New SolidBrush(Color.White)
                                                        e.Graphics.DrawString("FS", titleFont, fsBrush, 0.0F, 0.0F, StringFormat.GenericTypographic)
                                                    End Using

                                                    ' Drawing and measuring both use GenericTypographic,
                                                    ' which leaves out the default padding, so the
                                                    ' measured width matches where the drawn word
                                                    ' actually ends.
                                                    fsWidth = e.Graphics.MeasureString("FS", titleFont, PointF.Empty, StringFormat.GenericTypographic).Width

                                                    Using skyBridgeBrush As New SolidBrush(Color.FromArgb(77, 180, 255))
                                                        e.Graphics.DrawString("SKYBRIDGE", titleFont, skyBridgeBrush, fsWidth, 0.0F, StringFormat.GenericTypographic)
                                                    End Using
                                                End Using
                                            End Sub
            frm.pnlHeader.Controls.Add(logoTextLabel)

            Dim simulatorLabel As New Label() With {
                .Name = "lblMapSimulator",
                .AutoSize = False,
                .Location = New Point(86, 39),
                .Size = New Size(320, 19),
                .Font = New Font("Segoe UI", 9.0F),
                .ForeColor = Color.White,
                .BackColor = Color.Transparent,
                .Text = "EFB SYSTEM | MSFS 2020/2024"
            }
            frm.pnlHeader.Controls.Add(simulatorLabel)

            Dim headerBorder As New Panel() With {
                .Name = "pnlMapHeaderBorder",
                .BackColor = Color.FromArgb(44, 47, 54),
                .Dock = DockStyle.Bottom,
                .Height = 2
            }
            ' With Dock set to Bottom and a height of 2, the panel forms a 2-pixel line along the
            ' header's bottom edge.
            frm.pnlHeader.Controls.Add(headerBorder)
            headerBorder.BringToFront()

            frm.lblDescription.Location = New Point(15, 108)
            frm.lblDescription.Size = New Size(390, 30)
            frm.lblDescription.ForeColor = Color.FromArgb(77, 89, 106)
            frm.lblDescription.TextAlign = ContentAlignment.MiddleCenter

            ' The picture is centred horizontally: (420 - 170) / 2 = 125.
            frm.picQRCode.Location = New Point(125, 145)
            frm.picQRCode.Size = New Size(170, 170)

            frm.lblURL.Location = New Point(20, 325)
            frm.lblURL.Size = New Size(380, 34)
            frm.lblURL.BackColor = Color.FromArgb(241, 246, 252)
            frm.lblURL.ForeColor = Color.FromArgb(24, 40, 63)
            frm.lblURL.Font = New Font("Segoe UI", 10.0F, FontStyle.Bold)
            frm.lblURL.TextAlign = ContentAlignment.MiddleCenter

            ' The button widths plus gaps total 105 + 10 + 120 + 10 + 105 = 350. Starting at x 35,
            ' the row ends at 385, which leaves a 35-pixel margin on each side of the 420-pixel
            ' width.
            frm.cmdCopyURL.Location = New Point(35, 375)
            frm.cmdCopyURL.Size = New Size(105, 36)
            frm.cmdOpenBrowser.Location = New Point(150, 375)
            frm.cmdOpenBrowser.Size = New Size(120, 36)
            frm.cmdRefresh.Location = New Point(280, 375)
            frm.cmdRefresh.Size = New Size(105, 36)

            frm.lblConnectionStatus.Location = New Point(20, 420)
            frm.lblConnectionStatus.Size = New Size(380, 25)
            frm.lblConnectionStatus.TextAlign = ContentAlignment.MiddleCenter
            frm.lblConnectionStatus.ForeColor = Color.FromArgb(77, 89, 106)

            For Each btn As Button In {frm.cmdCopyURL, frm.cmdOpenBrowser, frm.cmdRefresh}
                btn.FlatStyle = FlatStyle.Flat
                btn.BackColor = Color.FromArgb(39, 61, 86)
                btn.ForeColor = Color.White
                btn.Font = New Font("Segoe UI", 9.0F)
                btn.FlatAppearance.BorderSize = 1
                btn.FlatAppearance.BorderColor = Color.FromArgb(55, 80, 108)
                btn.FlatAppearance.MouseOverBackColor = Color.FromArgb(53, 79, 108)
                btn.FlatAppearance.MouseDownBackColor = Color.FromArgb(24, 40, 63)
                btn.Cursor = Cursors.Hand
                ' Setting UseVisualStyleBackColor to False lets the flat BackColor above take
                ' effect.
                btn.UseVisualStyleBackColor = False
            Next

        Finally
            ' Layout resumes in reverse order of suspension. Passing True performs the pending
            ' layout immediately.
            frm.pnlHeader.ResumeLayout(True)
            frm.ResumeLayout(True)
        End Try
    End Sub

    ''' <summary>
    ''' Resource names carry a namespace prefix, so the match is on the file-name suffix, ignoring
    ''' case. The first match wins, and a missing resource throws.
    ''' </summary>
    Private Shared Function LoadLogo() As Image
        Dim assembly = GetType(TelreVexMapTheme).Assembly
        Dim resourceName = assembly.GetManifestResourceNames().
            FirstOrDefault(Function(name) name.EndsWith("TelreVexLogo.png", StringComparison.OrdinalIgnoreCase))

        If resourceName Is Nothing Then
            Throw New Exception("TelreVex logo resource not found.")
        End If

        Using stream = assembly.GetManifestResourceStream(resourceName)
            If stream Is Nothing Then
                Throw New Exception("TelreVex logo stream not found.")
            End If

            ' The image is copied into a new Bitmap because a GDI+ image loaded from a stream
            ' needs that stream to stay open. The copy stays valid after both Using blocks dispose
            ' the stream and the original image.
            Using originalImage = Drawing.Image.FromStream(stream)
                Return New Bitmap(originalImage)
            End Using
        End Using
    End Function
End Class
