''' <summary>
''' About dialog of the Help menu: program name, version and copyright from My.Application.Info.
''' </summary>
Public Class frmAbout
    Inherits Form

    Public Sub New()
        Text = "About TelreVex"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(360, 170)
        BackColor = Color.White
        ' Labels and the button added below without their own Font take this 9 pt Segoe UI from
        ' the form; only the product name overrides it.
        Font = New Font("Segoe UI", 9.0F)

        Dim lblProductName As New Label With {.Name = "lblProductName", .Text = My.Application.Info.ProductName, .Font = New Font("Segoe UI", 15.0F, FontStyle.Bold), .AutoSize = True, .Location = New Point(20, 20)}
        Dim lblVersion As New Label With {.Name = "lblVersion", .Text = "Version " & My.Application.Info.Version.ToString(), .AutoSize = True, .Location = New Point(22, 62)}
        Dim lblCopyright As New Label With {.Name = "lblCopyright", .Text = My.Application.Info.Copyright, .AutoSize = True, .Location = New Point(22, 86)}
        ' With DialogResult set, clicking OK closes a modal showing and returns OK; AcceptButton
        ' below makes Enter do the same.
        Dim cmdOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(265, 125)}
        Controls.AddRange(New Control() {lblProductName, lblVersion, lblCopyright, cmdOK})
        AcceptButton = cmdOK
    End Sub
End Class
