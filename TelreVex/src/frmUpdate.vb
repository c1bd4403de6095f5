' Shows a local HTML page of program updates in a browser control, warning when the file is
' missing and logging any other load error. The wait cursor is reset in Finally whatever happens.
' Closing the form clears and saves the InfoUpdate setting.
Imports System.IO

Public Class frmUpdate

#Region "   Form Load   -----------------------------------------------------------------------------------------"
    Private Sub frmUpdate_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Cursor = Cursors.WaitCursor

            Dim HtmlFile As String = Path.Combine(My.Application.Info.DirectoryPath, "TelreVex.html")

            If File.Exists(HtmlFile) Then
                WebBrowser_Update.Navigate(New Uri(HtmlFile))
            Else
                MessageBox.Show(Me, "The program updates file could not be found.",
                                    "TelreVex - Program Updates", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            ' Runs whether or not the page was found.
            CenterToParent()

        Catch ex As Exception
            WriteLog("[UPDATES] Error: " & ex.Message)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub
#End Region

    Private Sub frmUpdate_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Cleared on every close, even when the page failed to load.
        My.Settings.InfoUpdate = False
        My.Settings.Save()
    End Sub

End Class
