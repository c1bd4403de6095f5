Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

Public Class frmProgress
    Private fbolAllowClose As Boolean = False
    Private fobjWork As Func(Of Task(Of Boolean))
    Private fbolGenerationSuccessful As Boolean = False

    ''' <summary>
    ''' Gibt zurück, ob die Generierung erfolgreich war
    ''' </summary>
    Public ReadOnly Property GenerationSuccessful As Boolean
        Get
            Return fbolGenerationSuccessful
        End Get
    End Property

    ''' <summary>
    ''' Setzt die auszuführende Arbeit
    ''' </summary>
    Public Sub SetWork(lobjWork As Func(Of Task(Of Boolean)))
        fobjWork = lobjWork
    End Sub

    ''' <summary>
    ''' Aktualisiert den Status und den Fortschritt
    ''' </summary>
    Public Sub UpdateStatus(lstrStatus As String, Optional lstrProgress As String = "")
        If InvokeRequired Then
            ' Invoke is synchronous, so the worker waits until the labels are updated.
            Invoke(Sub() UpdateStatus(lstrStatus, lstrProgress))
        Else
            lblStatus.Text = lstrStatus
            lblProgress.Text = lstrProgress
            Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Verhindert Alt+F4 oder Close während der Arbeit
    ''' </summary>
    Private Sub frmProgress_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Only user closes are blocked, so closes for other reasons still go through.
        If Not fbolAllowClose AndAlso e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Zeichnet den Titel mit losgelöstem "S" (keine Ligaturen)
    ''' </summary>
    Private Sub lblTitle_Paint(sender As Object, e As PaintEventArgs) Handles lblTitle.Paint
        Using lfntMain As New Font("Segoe UI", 15, FontStyle.Bold)
            e.Graphics.TextRenderingHint = TextRenderingHint.AntiAlias

            Dim lsngPartWidth As Single

            Using lbrsWhite As New SolidBrush(Color.White)
                e.Graphics.DrawString("FS", lfntMain, lbrsWhite, 0, 0, StringFormat.GenericTypographic)
            End Using
            ' Measure with the same typographic format as the drawing, so "SKYBRIDGE" starts right
            ' after "FS" with no padding gap.
            lsngPartWidth = e.Graphics.MeasureString("FS", lfntMain, PointF.Empty, StringFormat.GenericTypographic).Width

            Using lbrsBlue As New SolidBrush(Color.FromArgb(77, 180, 255))
                e.Graphics.DrawString("SKYBRIDGE", lfntMain, lbrsBlue, lsngPartWidth, 0, StringFormat.GenericTypographic)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Startet die Arbeit nach dem Öffnen des Formulars
    ''' </summary>
    Private Async Sub frmProgress_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        Try
            ' Kurze Verzögerung um UI zu rendern
            Await Task.Yield()

            ' Arbeit ausführen
            If fobjWork IsNot Nothing Then
                ' Without work, the result stays False.
                fbolGenerationSuccessful = Await fobjWork()
            End If
        Catch ex As Exception
            ' A throwing work item counts as failure. Catching it keeps the exception from leaving
            ' the Async Sub.
            fbolGenerationSuccessful = False
            WriteLog($"[CABIN GENERATION] {ex}")
        Finally
            ' Set before Close, because a Close call from code also arrives as UserClosing and
            ' would otherwise be cancelled.
            fbolAllowClose = True
            Close()
        End Try
    End Sub
End Class
