' Shows the terms of use from a text file beside the program and, unless fbolViewOnly is set,
' keeps Accept disabled until the user has scrolled to the end. Load reads the file, puts the
' caret at the top and sets up the buttons for the mode. Key, mouse-up and mouse-wheel events on
' the text box call CheckTermsScrollPosition, which enables Accept once the end is visible. Accept
' returns OK and Exit returns Cancel; in view-only mode Accept only closes.
Imports System.IO

Public Class frmTerms
    ''' <summary>
    ''' Set once the end of the text has been seen and never reset, so Accept stays enabled from
    ''' then on.
    ''' </summary>
    Private fbolTermsReadToEnd As Boolean = False
#Region "   Properties  ------------------------------------------------------------------------------------------"
    ''' <summary>
    ''' Must be set before the form loads, because Load reads it to choose the button layout.
    ''' </summary>
    Public Property fbolViewOnly As Boolean = False
#End Region

#Region "   Form Load   ------------------------------------------------------------------------------------------"
    Private Sub frmTerms_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Dim TermsFile As String = Path.Combine(AppContext.BaseDirectory, "TelreVex-Terms.txt")
            If Not File.Exists(TermsFile) Then
                txtTerms.Text = "The TelreVex Terms of Use could not be found." & vbCrLf & vbCrLf &
                                    TermsFile
                cmdAccept.Enabled = False
                ' Skips the button setup below, so Accept stays disabled even in view-only mode.
                Exit Try
            End If

            txtTerms.Text = File.ReadAllText(TermsFile)
            ' Starting at the top means the reading check cannot pass before the user scrolls.
            txtTerms.SelectionStart = 0
            txtTerms.SelectionLength = 0
            txtTerms.ScrollToCaret()

            If fbolViewOnly Then
                cmdAccept.Text = "Close"
                cmdAccept.Enabled = True
                cmdExit.Visible = False
                lblAcceptInfo.Visible = False
            Else
                cmdAccept.Text = "Accept"
                cmdExit.Visible = True
                lblAcceptInfo.Visible = True
                ' Enabled later only by CheckTermsScrollPosition.
                cmdAccept.Enabled = False
            End If

        Catch ex As Exception
            txtTerms.Text = "The TelreVex Terms of Use could not be loaded." & vbCrLf & vbCrLf &
                                ex.Message
            cmdAccept.Enabled = False
        End Try
    End Sub
#End Region

#Region "   Events - Buttons ------------------------------------------------------------------------------------"
    Private Sub CheckTermsScrollPosition()
        If fbolViewOnly Then Return
        If fbolTermsReadToEnd Then Return
        If String.IsNullOrEmpty(txtTerms.Text) Then
            cmdAccept.Enabled = False
            Return
        End If

        ' Five pixels in from the bottom-right corner of the visible area, so the character found
        ' there is roughly the last one shown.
        Dim checkPoint As New Point(txtTerms.ClientSize.Width - 5,
                                    txtTerms.ClientSize.Height - 5)
        ' With 1000 characters the threshold is 998, so a visible index of 998 or 999 counts as
        ' read.
        If txtTerms.GetCharIndexFromPosition(checkPoint) >= txtTerms.TextLength - 2 Then
            fbolTermsReadToEnd = True
            cmdAccept.Enabled = True
        End If
    End Sub

    Private Sub cmdLicenses_Click(sender As Object, e As EventArgs) Handles cmdLicenses.Click
        Try
            Dim LicenseFolder As String = Path.Combine(AppContext.BaseDirectory, "Licenses")

            If Not Directory.Exists(LicenseFolder) Then
                MessageBox.Show(
                    "The license folder could not be found." & vbCrLf & vbCrLf & LicenseFolder,
                        "TelreVex", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            ' Shell execute lets the system open the folder in its file browser rather than run it
            ' as a program.
            Dim FolderInfo As New ProcessStartInfo With {
                .FileName = LicenseFolder,
                .UseShellExecute = True
            }

            Process.Start(FolderInfo)

        Catch ex As Exception
            MessageBox.Show(
                "The license folder could not be opened." & vbCrLf & vbCrLf & ex.Message,
                    "TelreVex", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub cmdAccept_Click(sender As Object, e As EventArgs) Handles cmdAccept.Click
        If fbolViewOnly Then
            Close()
            Return
        End If
        ' Callers using ShowDialog read this to know the terms were accepted.
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub cmdExit_Click(sender As Object, e As EventArgs) Handles cmdExit.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

#End Region

#Region "   Events - Terms of Use  ------------------------------------------------------------------------------"
    Private Sub txtTerms_MouseWheel(sender As Object, e As MouseEventArgs) Handles txtTerms.MouseWheel
        ' Deferred with BeginInvoke so the check runs after the wheel message has scrolled the
        ' text.
        BeginInvoke(Sub() CheckTermsScrollPosition())
    End Sub

    Private Sub txtTerms_KeyUp(sender As Object, e As KeyEventArgs) Handles txtTerms.KeyUp
        ' Covers keyboard scrolling such as Page Down, End or arrow keys.
        CheckTermsScrollPosition()
    End Sub

    Private Sub txtTerms_MouseUp(sender As Object, e As MouseEventArgs) Handles txtTerms.MouseUp
        CheckTermsScrollPosition()
    End Sub
#End Region

End Class
