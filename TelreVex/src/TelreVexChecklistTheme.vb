''' <summary>
''' Static helper that gives a dialog built in code, such as frmChecklistWavGenerator, the white
''' body and the dark 84 pixel header of the other TelreVex dialogs, titled with the form's text.
''' </summary>
Public NotInheritable Class TelreVexChecklistTheme
    Private Sub New()
    End Sub

    Public Shared Sub Apply(ByVal frm As Form)
        If frm Is Nothing Then Throw New ArgumentNullException(NameOf(frm))

        frm.BackColor = Color.White
        Dim pnlHeader As New Panel With {.Name = "pnlHeader", .Dock = DockStyle.Top, .Height = 84, .BackColor = Color.FromArgb(22, 26, 33)}
        pnlHeader.Controls.Add(New Label With {.Text = frm.Text, .ForeColor = Color.FromArgb(139, 211, 255), .Font = New Font("Segoe UI", 15.0F, FontStyle.Bold), .AutoSize = True, .Location = New Point(20, 28)})
        frm.Controls.Add(pnlHeader)
    End Sub
End Class
