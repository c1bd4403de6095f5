' Shows an update-subscription reminder dialog whose text and artwork are built in code. On load,
' the expiry label is filled from LicenseManager.UpdateValidUntilUtc, which gives one of three
' messages. The title label and calendar panel draw themselves in their Paint handlers. The renew
' button and the website link both go through OpenRenewalWebsite, but only the button closes the
' dialog, and only when the browser launch succeeds.
Imports System.Drawing.Drawing2D

Public Class frmUpdateReminder

    Private Const RenewalUrl As String = "https://www.product-site.example/#download"

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub frmUpdateReminder_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim updateValidUntil = LicenseManager.UpdateValidUntilUtc
        ' An empty value is handled first, because the code below reads .Value.
        If Not updateValidUntil.HasValue Then
            lblExpiry.Text = "Update subscription status unavailable."
            Return
        End If

        ' An expiry exactly equal to the current time already counts as expired.
        If updateValidUntil.Value <= DateTimeOffset.UtcNow Then
            lblExpiry.Text = "Your update subscription has expired."
            Return
        End If

        ' Ceiling rounds a part day up, so 1.2 days left shows "2 days" and 0.3 days shows "1
        ' day." in the singular.
        Dim remainingDays = Math.Ceiling((updateValidUntil.Value - DateTimeOffset.UtcNow).TotalDays)
        lblExpiry.Text = $"Your update subscription expires in {CInt(remainingDays)}{If(CInt(remainingDays) = 1, " day.", " days.")}"
    End Sub

    Private Sub lblTitle_Paint(sender As Object, e As PaintEventArgs) Handles lblTitle.Paint
        Using titleFont = New Font("Segoe UI", 15, FontStyle.Bold)
            e.Graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias

            Dim fsWidth As Single
            Using fsBrush = New SolidBrush(Color.White)
                e.Graphics.DrawString("FS", titleFont, fsBrush, 0, 0, StringFormat.GenericTypographic)
            End Using

            ' The width of the first part becomes the x offset of the second part. Using
            ' GenericTypographic for both drawing and measuring keeps the two parts flush, with no
            ' padding gap between them.
            fsWidth = e.Graphics.MeasureString("FS", titleFont, PointF.Empty, StringFormat.GenericTypographic).Width
            Using skybridgeBrush = New SolidBrush(Color.FromArgb(77, 180, 255))
                e.Graphics.DrawString("SKYBRIDGE", titleFont, skybridgeBrush, fsWidth, 0, StringFormat.GenericTypographic)
            End Using
        End Using
    End Sub

    Private Sub pnlCalendar_Paint(sender As Object, e As PaintEventArgs) Handles pnlCalendar.Paint
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        ' Drawing coordinates below use a 60×60 grid that is stretched to the panel, so on a
        ' 120-pixel-wide panel every x value is doubled.
        e.Graphics.ScaleTransform(pnlCalendar.ClientSize.Width / 60.0F, pnlCalendar.ClientSize.Height / 60.0F)

        Using accentPen = New Pen(Color.FromArgb(250, 204, 21), 2.8F)
            Using backgroundBrush = New SolidBrush(pnlCalendar.BackColor)
                accentPen.StartCap = LineCap.Round
                accentPen.EndCap = LineCap.Round
                e.Graphics.DrawRectangle(accentPen, 7, 10, 40, 39)
                e.Graphics.DrawLine(accentPen, 7, 22, 47, 22)
                e.Graphics.DrawLine(accentPen, 17, 5, 17, 15)
                e.Graphics.DrawLine(accentPen, 37, 5, 37, 15)

                ' The disc is filled with the panel's own colour so the clock face hides the
                ' calendar lines beneath it. It must be drawn after the calendar.
                e.Graphics.FillEllipse(backgroundBrush, 29, 29, 26, 26)
                e.Graphics.DrawEllipse(accentPen, 29, 29, 26, 26)
                ' These two strokes are clock hands drawn from the centre point (42,42).
                e.Graphics.DrawLine(accentPen, 42, 35, 42, 42)
                e.Graphics.DrawLine(accentPen, 42, 42, 48, 45)
            End Using
        End Using
    End Sub

    Private Function OpenRenewalWebsite() As Boolean
        Try
            ' The method returns True only if starting the process does not throw. On failure, the
            ' message box shows the address so the user can open it by hand.
            Process.Start(LinkStartInfo(RenewalUrl))
            Return True
        Catch ex As Exception
            MessageBox.Show(Me,
                            "Unable to open the renewal website." & vbCrLf & RenewalUrl,
                            "TelreVex",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning)
            Return False
        End Try
    End Function

    Private Sub btnRenew_Click(sender As Object, e As EventArgs) Handles btnRenew.Click
        If OpenRenewalWebsite() Then
            ' Setting OK before closing tells the caller that the renewal page was opened.
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub lnkWebsite_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkWebsite.LinkClicked
        OpenRenewalWebsite()
    End Sub
End Class
