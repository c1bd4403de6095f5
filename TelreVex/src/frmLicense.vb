Imports System.Runtime.InteropServices

Public Class frmLicense
    Private Const PAYPAL_URL As String = "https://www.paypal.com/..."

    Public Sub New()
        InitializeComponent()
        Me.ShowIcon = True
        ' Cloning the main form's icon gives this form its own Icon object, so disposing this form
        ' does not dispose the icon that the main form still uses.
        Me.Icon = CType(frmMain.Icon.Clone(), Icon)
        TelreVexLicenseTheme.Apply(Me)
        ApplyDarkTitleBar()
    End Sub

    ''' <summary>
    ''' Asks DWM to color the window caption to match the dark theme. Attribute 35 receives the
    ''' background color and attribute 36 the caption text color. Each call passes a 4-byte Integer
    ''' by reference. The return value is ignored, so the title bar simply stays default if the
    ''' system rejects these attributes.
    ''' </summary>
    Private Sub ApplyDarkTitleBar()
        ' ToWin32 packs the color as a Win32 COLORREF integer, which is the format the DWM call
        ' expects instead of a .NET ARGB value.
        Dim BackColor As Integer = ColorTranslator.ToWin32(Color.FromArgb(22, 26, 33))
        DwmSetWindowAttribute(Me.Handle, 35, BackColor, 4)
        Dim TextColor As Integer = ColorTranslator.ToWin32(Color.White)
        DwmSetWindowAttribute(Me.Handle, 36, TextColor, 4)
    End Sub

    <DllImport("dwmapi.dll")>
    Private Shared Function DwmSetWindowAttribute(hwnd As IntPtr, dwAttribute As Integer, ByRef pvAttribute As Integer, cbAttribute As Integer) As Integer
    End Function

    ''' <summary>
    ''' Set by the caller before the form loads. If it is left as Nothing, the form treats the trial
    ''' as not allowed.
    ''' </summary>
    Public Property TrialInfo As TrialResult
    ''' <summary>
    ''' Becomes True only after an import passes both local validation and the server status check,
    ''' so callers can tell activation apart from simply continuing the trial.
    ''' </summary>
    Public Property LicenseActivated As Boolean = False

    Private Sub frmLicense_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        lblHardwareID.Text = HardwareFingerprint.GetHardwareID()

        ' A missing TrialInfo counts as not allowed, which disables Continue Trial and shows the
        ' expired texts.
        Dim Allowed As Boolean = (TrialInfo IsNot Nothing AndAlso TrialInfo.Allowed)
        cmdContinueTrial.Enabled = Allowed

        If Allowed Then
            ' An allowed result that is not a trial means the time limit is off, so no countdown
            ' is shown.
            lblStatus.Text = If(TrialInfo.IsTrial, "Trial Version", "Development Mode")

            If TrialInfo.IsTrial Then
                Dim Remaining = TrialInfo.Remaining
                ' Whole days come from flooring TotalDays, and the rest comes from the TimeSpan
                ' components. For example, 2 days 3 h 4 min 5 s gives "2d 03:04:05".
                Dim TotalDays As Integer = CInt(Math.Floor(Remaining.TotalDays))
                lblRemainingTime.Text = $"{TotalDays}d " & $"{Remaining.Hours:00}:" & $"{Remaining.Minutes:00}:" & $"{Remaining.Seconds:00}"
                lblDescription.Text = "Remaining trial period"
            Else
                lblRemainingTime.Text = "--:--"
                lblDescription.Text = "Trial limit disabled"
            End If
        Else
            lblStatus.Text = "License required"
            lblRemainingTime.Text = "Expired"
            lblDescription.Text = "Your trial has expired. Please import a license."
        End If

        ' Buying stays possible in every trial state, including expired.
        cmdBuyLicense.Enabled = True
    End Sub


    ''' <summary>
    ''' Runs a chain of steps: it collects the customer name, writes the request file, shows that
    ''' file in Explorer, and then offers to draft an email. Any exception thrown before the mail
    ''' step, such as from request creation or Explorer, ends in the error box at the bottom.
    ''' </summary>
    Private Sub cmdCreateRequest_Click(sender As Object, e As EventArgs) Handles cmdCreateRequest.Click
        Try
            Using frm As New frmLicenseRequest()
                frm.StartPosition = FormStartPosition.CenterParent
                frm.TopMost = Me.TopMost

                ' If the name dialog is cancelled, nothing is written and no mail is offered.
                If frm.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

                Dim PathRequest As String = LicenseRequestManager.CreateRequest(frm.CustomerName)

                Dim Receiver As String = "requests@mail.example"
                ' Subject and body are percent-encoded so that spaces, line breaks and the
                ' customer name stay intact inside the mailto URI.
                Dim MailSubject As String = Uri.EscapeDataString("TelreVex License Request")

                Dim MailBody As String = Uri.EscapeDataString("Hello," & vbCrLf & vbCrLf & "I would like to request a TelreVex license." & vbCrLf & vbCrLf & "Licensed to: " & frm.CustomerName & vbCrLf & vbCrLf & "Please find my license_request.json attached." & vbCrLf & vbCrLf & "Best regards")

                ' Explorer mit markierter Datei öffnen
                Dim psi As New ProcessStartInfo("explorer.exe", $"/select,""{PathRequest}""") With {.UseShellExecute = True}
                ' "/select," opens the folder with the new request file highlighted, so the user
                ' can attach it by hand if no mail program works.
                Process.Start(psi)

                Dim message As String = "Your license request has been created." & vbCrLf & vbCrLf & "Please send the selected license_request.json file to:" & vbCrLf & vbCrLf & $"{Receiver}" & vbCrLf & vbCrLf & "If you do not use email on this PC, you can send the file using webmail or copy it to another computer."

                ' A mailto launch is only offered when a handler is registered. Otherwise the user
                ' just gets the manual instructions.
                If IsMailClientRegistered() Then
                    If MessageBox.Show(Me, message & vbCrLf & vbCrLf & "Would you like to open your email program?", "TelreVex – License Request", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
                        Try
                            ' With shell execute, the registered mail handler opens a draft. The
                            ' request file is not attached automatically, which is why the body
                            ' asks the user to attach it.
                            Dim mail As New ProcessStartInfo("mailto:" & Receiver & "?subject=" & MailSubject & "&body=" & MailBody) With {.UseShellExecute = True}
                            Process.Start(mail)
                        Catch
                            MessageBox.Show(Me, "No email program could be opened." & vbCrLf & vbCrLf & message, "TelreVex – License Request", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End Try
                    End If
                Else
                    MessageBox.Show(Me, "No default email program was detected." & vbCrLf & vbCrLf & message, "TelreVex – License Request", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "License request failed", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub cmdBuyLicense_Click(sender As Object, e As EventArgs) Handles cmdBuyLicense.Click
        Using frm As New frmPaymentMethods
            frm.StartPosition = FormStartPosition.CenterParent
            frm.TopMost = Me.TopMost
            frm.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Re-checks the trial state instead of relying only on the button being disabled. OK tells the
    ''' caller the app may start in trial mode.
    ''' </summary>
    Private Sub cmdContinueTrial_Click(sender As Object, e As EventArgs) Handles cmdContinueTrial.Click
        If TrialInfo IsNot Nothing AndAlso TrialInfo.Allowed Then
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Treats a mail client as present when the mailto open-command key exists and its default
    ''' value is not blank. Any registry error counts as not registered.
    ''' </summary>
    Private Function IsMailClientRegistered() As Boolean
        Try
            Using RegKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("mailto\shell\open\command")
                Return RegKey IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(CStr(RegKey.GetValue("")))
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Imports a key file into the application folder, then checks it locally and against the
    ''' server. Any failure rolls the install back to the previous license state. This is an Async
    ''' Sub event handler, so the await does not block the UI, and any exceptions are handled inside
    ''' the method.
    ''' </summary>
    Private Async Sub cmdImportLicense_Click(sender As Object, e As EventArgs) Handles cmdImportLicense.Click
        Using Dialog As New OpenFileDialog() With {.Title = "Import TelreVex License", .Filter = "License files (*.key)|*.key|All files (*.*)|*.*", .CheckFileExists = True}
            If Dialog.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

            ' The active license is always the file license.key next to the executable, which is
            ' where LicenseManager is expected to read it from.
            Dim LicenseTarget As String = System.IO.Path.Combine(AppContext.BaseDirectory, "license.key")
            Dim BackupFile As String = LicenseTarget & ".import-backup"
            Dim HasExistingLicense As Boolean = System.IO.File.Exists(LicenseTarget)
            Dim BackupCreated As Boolean = False
            Dim LicenseCopied As Boolean = False

            Try
                ' If the user picks the installed file itself, it is only re-validated in place.
                ' Nothing is copied or backed up, so a failure here leaves the file untouched.
                If System.IO.Path.GetFullPath(Dialog.FileName).Equals(System.IO.Path.GetFullPath(LicenseTarget), StringComparison.OrdinalIgnoreCase) Then
                    If Not LicenseManager.ValidateLicense() Then
                        Throw New IO.InvalidDataException("The existing license is invalid or does not match this computer.")
                    End If
                Else
                    If HasExistingLicense Then
                        ' Store the previous license temporarily so that failed imports don't corrupt the installation
                        IO.File.Copy(LicenseTarget, BackupFile, True)
                        BackupCreated = True
                    End If

                    ' This overwrites the active license before validation, because
                    ' ValidateLicense checks the file at the target location. The flag makes sure
                    ' the catch block undoes the copy.
                    IO.File.Copy(Dialog.FileName, LicenseTarget, True)
                    LicenseCopied = True

                    If Not LicenseManager.ValidateLicense() Then
                        Throw New IO.InvalidDataException("The license is invalid or does not match this computer.")
                    End If
                End If

                Dim Status As String = Await LicenseManager.CheckLicenseStatusAsync()
                ' "active" and "offline_grace" are accepted. Every other status, including unknown
                ' ones, throws, and that triggers the rollback below.
                Select Case Status
                    Case "active", "offline_grace"
                        ' OK
                    Case "blocked"
                        Throw New InvalidOperationException("This license has been blocked.")
                    Case "license_mismatch"
                        Throw New InvalidOperationException("The license ID does not match the server registration.")
                    Case "not_found", "inactive"
                        Throw New InvalidOperationException("This license is not registered on the license server.")
                    Case "offline_expired"
                        Throw New InvalidOperationException("Unable to verify the license online. Please connect to the internet and try again.")
                    Case Else
                        Throw New InvalidOperationException("License verification failed: " & Status)
                End Select

                Me.LicenseActivated = True
                MessageBox.Show(Me, "TelreVex has been activated successfully.", "License", MessageBoxButtons.OK, MessageBoxIcon.Information)

                Me.DialogResult = DialogResult.OK
                Me.Close()

            Catch ex As Exception

                Try
                    ' The rollback happens only if this import changed the file. It restores the
                    ' backup when there was a prior license, or removes the new file when there
                    ' was none, so an invalid key never remains installed.
                    If LicenseCopied Then
                        If BackupCreated Then
                            System.IO.File.Copy(BackupFile, LicenseTarget, True)
                        Else
                            System.IO.File.Delete(LicenseTarget)
                        End If
                    End If
                Catch restoreEx As Exception
                    MessageBox.Show(Me, "The previous license could not be restored: " & restoreEx.Message, "Restore error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try

                MessageBox.Show(Me, ex.Message, "License import failed", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Finally
                ' The backup is deleted whether the import succeeded or failed, because by this
                ' point it has either been restored or is no longer needed.
                If BackupCreated AndAlso System.IO.File.Exists(BackupFile) Then
                    Try
                        System.IO.File.Delete(BackupFile)
                    Catch
                        ' Temporary backup cleanup should never block the import flow
                    End Try
                End If
            End Try
        End Using
    End Sub

End Class
