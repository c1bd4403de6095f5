Imports System.Diagnostics
Imports System.Reflection

''' <summary>
''' The licence dialog's jobs and the licence and trial rules they rest on, with the refusing hosts
''' stand-in: the dialogs run on the program's UI thread and the test answers each modal dialog
''' that the program opens.
''' </summary>
Public Class LicenseTests
    ''' <summary>
    ''' Reflection here needs private members of the program, of LicenseManager and of the
    ''' platform's dialog classes, whether instance or shared, so one set of flags covers all of
    ''' them.
    ''' </summary>
    Private Const Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static
    ''' <summary>
    ''' This is the key file that the program reads beside the test binaries. Each test that
    ''' overwrites it captures the old content first and gives it back through RestoreKey.
    ''' </summary>
    Private ReadOnly fstrKey As String = Path.Combine(AppContext.BaseDirectory, "license.key")

    <Fact>
    Public Sub ImportLicense_MadeUpKey_IsRefusedWithReasonAndPreviousKeyRestored()
        StartedMainForm()
        ' A unique temp name keeps repeated runs apart. The random signature from Envelope means
        ' validation has to refuse this key.
        Dim lstrMadeUp = Path.Combine(Path.GetTempPath(), "made-up-" & Guid.NewGuid().ToString("N") & ".key")
        File.WriteAllText(lstrMadeUp, Envelope(New With {.Product = "TelreVex", .Customer = "Made Up"}))
        ' Nothing here means there was no key before, and RestoreKey then deletes the file again
        ' instead of writing it.
        Dim lstrBefore = If(File.Exists(fstrKey), File.ReadAllText(fstrKey), Nothing)
        ' Known prior content lets the test prove that a failed import puts back exactly what was
        ' there.
        File.WriteAllText(fstrKey, "the licence that was there before")
        Dim lfrmLicense = ShownLicenseForm()
        Try
            ' All three labels are read in a single UI call. With the trial refused, the dialog
            ' must show the licence as required and expired, with the continue button disabled.
            Assert.Equal({"License required", "Expired", "False"}, OnUi(Function() Task.FromResult({lfrmLicense.lblStatus.Text, lfrmLicense.lblRemainingTime.Text, lfrmLicense.cmdContinueTrial.Enabled.ToString()})))
            ' Mono's file dialog opens in its last folder, else on the desktop, and opens no file while that folder is missing.
            Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory, Environment.SpecialFolderOption.DoNotVerify))
            ' This class's Click only posts the click, so the file dialog can run its own modal
            ' loop while this thread polls for it through OpenDialog.
            Click(lfrmLicense.cmdImportLicense)
            Dim lobjFileDialog = OpenDialog("DialogForm")
            Click(OnUi(Function()
                           ' The visible window reaches the FileDialog through its private owner
                           ' field. Filling that dialog's name box and pressing its open button
                           ' does what a user typing the path would do.
                           Dim lobjOwner = lobjFileDialog.GetType().GetField("owner", Hidden).GetValue(lobjFileDialog)
                           CType(GetType(FileDialog).GetField("fileNameComboBox", Hidden).GetValue(lobjOwner), ComboBox).Text = lstrMadeUp
                           Return Task.FromResult(CType(GetType(FileDialog).GetField("openSaveButton", Hidden).GetValue(lobjOwner), Button))
                       End Function))
            ' CloseMessageBox returns "caption: text", so the caption and the reason are both
            ' checked here.
            Assert.Equal("License import failed: The license is invalid or does not match this computer.", CloseMessageBox())
            Assert.Equal("the licence that was there before", File.ReadAllText(fstrKey))
            ' A backup copy exists while the import runs; the test allows up to 10 seconds for it
            ' to be removed after the refusal.
            Assert.True(WaitFor(Function() Not File.Exists(fstrKey & ".import-backup"), 10))
            Assert.False(lfrmLicense.LicenseActivated)
        Finally
            ' The form is disposed on its own UI thread before the key file is restored.
            OnUi(Sub() lfrmLicense.Dispose())
            RestoreKey(lstrBefore)
            File.Delete(lstrMadeUp)
        End Try
    End Sub

    <Fact>
    Public Sub CreateRequest_RefusesEmptyName_ThenWritesRequestShowsItAndTellsWhereToSend()
        ' The result is not needed; the call only ensures the program and its UI thread are
        ' running.
        StartedMainForm()
        Dim lstrRequest = Path.Combine(AppContext.BaseDirectory, "license_request.json")
        Dim lfrmLicense = ShownLicenseForm()
        Try
            ' The work must end with exactly one opener call, which shows the folder of the
            ' written request.
            Dim lstrOpened = HandedToOpener(1,
                Sub()
                    Click(lfrmLicense.cmdCreateRequest)
                    Dim lfrmRequest = OpenDialog("frmLicenseRequest")
                    Dim lcmdCreate = OnUi(Function() Task.FromResult(lfrmRequest.Controls.OfType(Of Button)().First(Function(x) x.Text = "Create Request")))
                    Click(lcmdCreate)
                    ' The first click has an empty name, so it must be refused before any file
                    ' exists, as the next line checks.
                    Assert.Equal("License request: Please enter your name.", CloseMessageBox())
                    Assert.False(File.Exists(lstrRequest))
                    ' The name is padded with spaces, and the CustomerName check below expects it
                    ' trimmed.
                    OnUi(Sub() lfrmRequest.Controls.OfType(Of TextBox)().First().Text = "  Ada Pilot ")
                    Click(lcmdCreate)
                    Dim lstrMessage = CloseMessageBox()
                    Assert.Contains("Please send the selected license_request.json file to:", lstrMessage)
                    Assert.Contains("requests@mail.example", lstrMessage)
                End Sub)
            Dim lobjRequest = Newtonsoft.Json.Linq.JObject.Parse(File.ReadAllText(lstrRequest))
            Assert.Equal("Ada Pilot", CStr(lobjRequest("CustomerName")))
            ' The request must carry the fingerprint of the machine that made it.
            Assert.Equal(TelreVex.HardwareFingerprint.GetHardwareID(), CStr(lobjRequest("HardwareID")))
            ' explorer.exe /select shows the file's folder.
            Assert.Equal(AppContext.BaseDirectory.TrimEnd("/"c), lstrOpened.Trim())
        Finally
            OnUi(Sub() lfrmLicense.Dispose())
            File.Delete(lstrRequest)
        End Try
    End Sub

    <Fact>
    Public Sub BuyLicense_OpensPaymentMethods_ButtonsHandLinksToOpener()
        StartedMainForm()
        Dim lfrmLicense = ShownLicenseForm()
        Try
            ' Two opener calls are expected because the payment buttons each hand over a link,
            ' while Close hands over none.
            Dim lstrOpened = HandedToOpener(2,
                Sub()
                    Click(lfrmLicense.cmdBuyLicense)
                    Dim lfrmPayment = OpenDialog("frmPaymentMethods")
                    ' Buttons are matched by the start of their caption and pressed in order.
                    ' Close comes last so the dialog is still open for the first two.
                    For Each lstrButton In {"Pay Online", "Bank Transfer", "Close"}
                        Click(OnUi(Function() Task.FromResult(lfrmPayment.Controls.OfType(Of Button)().First(Function(x) x.Text.StartsWith(lstrButton)))))
                    Next
                    Assert.True(WaitFor(Function() OnUi(Function() Task.FromResult(lfrmPayment.IsDisposed)), 10))
                End Sub)
            Assert.Contains("https://www.paypal.com/ncp/payment/YOUR_PAYMENT_LINK_ID", lstrOpened)
            Assert.Contains("mailto:orders@payments.example?subject=TelreVex%20%E2%80%93%20Bank%20Transfer%20Request", lstrOpened)
        Finally
            OnUi(Sub() lfrmLicense.Dispose())
        End Try
    End Sub

    ''' <summary>
    ''' The heartbeat's Application.Exit asks every open form to close, in order, and stops at the
    ''' first that refuses: a form of the test's own, put first, refuses and records the request, so
    ''' the shared program stays open.
    ''' </summary>
    <Fact>
    Public Sub TrialHeartbeat_RefusingServer_EndsProgram()
        Dim lfrmMain = StartedMainForm()
        ' This timer drives the trial heartbeat. The test shortens it to 10 ms to fire it at once,
        ' and the Finally block puts back 60000.
        Dim lobjTimer = CType(GetType(frmMain).GetField("_tmrTrial", Hidden).GetValue(lfrmMain), Timer)
        Dim lobjExpired = GetType(frmMain).GetField("fbolTrialExpired", Hidden)
        ' The closure writes this value; it stays Nothing until the test's form receives a close
        ' request.
        Dim lobjExitAsked As CloseReason? = Nothing
        Dim lfrmRefusing As Form = Nothing
        ' Application.OpenForms keeps its forms in a private ArrayList. Inserting into it at index
        ' 0 makes the test's form the first one that Application.Exit asks to close.
        Dim lobjForms = CType(GetType(Collections.ReadOnlyCollectionBase).GetProperty("InnerList", Hidden).GetValue(Application.OpenForms), Collections.ArrayList)
        Try
            ' Against the refusing host, starting a session fails. The heartbeat then finds no
            ' session running, as the log line checked below shows.
            Assert.StartsWith("TRIAL START FAILED", OnUi(Function() TrialManager.StartTrialSessionAsync()))
            OnUi(Sub()
                     lfrmRefusing = New Form()
                     AddHandler lfrmRefusing.FormClosing, Sub(s, e)
                                                              lobjExitAsked = e.CloseReason
                                                              ' Cancelling stops Application.Exit at this form, so
                                                              ' the main form is never asked to close.
                                                              e.Cancel = True
                                                          End Sub
                     lobjForms.Insert(0, lfrmRefusing)
                     lobjTimer.Interval = 10
                     lobjTimer.Start()
                 End Sub)
            ' The heartbeat shows this expiry box first; the exit request is only awaited after
            ' the box is closed.
            Assert.Equal($"TelreVex License: The TelreVex trial period has expired.{Environment.NewLine}{Environment.NewLine}Please activate TelreVex to continue.", CloseMessageBox())
            Assert.True(WaitFor(Function() lobjExitAsked.HasValue, 10))
            Assert.Equal(CloseReason.ApplicationExitCall, lobjExitAsked.Value)
            ' The heartbeat sets this expiry flag, and the Finally block clears it so later tests
            ' see an unexpired program.
            Assert.True(CBool(lobjExpired.GetValue(lfrmMain)))
            Assert.Contains("[TRIAL 120H] Heartbeat | Allowed=False | Remaining=00:00:00 | Message=Trial session is not running.", LogText())
            ' One UI call checks both that the heartbeat stopped its own timer and that the main
            ' form survived.
            Assert.False(OnUi(Function() Task.FromResult(lobjTimer.Enabled OrElse lfrmMain.IsDisposed)))
        Finally
            ' The test's form is removed from the open-forms list before it is disposed, so later
            ' enumerations no longer meet it.
            OnUi(Sub()
                     lobjTimer.Stop()
                     lobjTimer.Interval = 60000
                     lobjExpired.SetValue(lfrmMain, False)
                     lobjForms.Remove(lfrmRefusing)
                     lfrmRefusing?.Dispose()
                 End Sub)
        End Try
    End Sub

    <Fact>
    Public Sub RenewalReminder_ShowsOwnExpiry_RenewOpensProductPageAndSavesShownDate()
        Dim lfrmMain = StartedMainForm()
        ' This shared nullable field holds the subscription end. Setting it directly decides what
        ' the reminder reports.
        Dim lobjValidUntil = GetType(LicenseManager).GetField("_updateValidUntilUtc", Hidden)
        Dim lstrSettings = Path.Combine(WorkFolder, "appsettings.json")
        ' The reminder writes UpdateReminderLastShown to the settings file, so the file's text is
        ' kept to be written back.
        Dim lstrSettingsBefore = File.ReadAllText(lstrSettings)
        Try
            ' The time left is 2.5 days, yet the expected label says 3, so the reminder rounds the
            ' fraction up.
            lobjValidUntil.SetValue(Nothing, CType(DateTimeOffset.UtcNow.AddDays(2.5), DateTimeOffset?))
            Dim lstrOpened = HandedToOpener(1,
                Sub()
                    ' BeginInvoke posts the private reminder method to the form's message loop, so
                    ' its modal dialog doesn't keep OnUi from returning.
                    OnUi(Sub() lfrmMain.BeginInvoke(New Action(Sub() GetType(frmMain).GetMethod("ShowUpdateSubscriptionReminder", Hidden).Invoke(lfrmMain, Nothing))))
                    Dim lfrmReminder = CType(OpenDialog("frmUpdateReminder"), frmUpdateReminder)
                    Assert.Equal("Your update subscription expires in 3 days.", OnUi(Function() Task.FromResult(lfrmReminder.lblExpiry.Text)))
                    Click(lfrmReminder.btnRenew)
                End Sub)
            Assert.Equal("https://www.product-site.example/#download", lstrOpened.Trim())
            ' The saved date is today's local date in yyyy-MM-dd form.
            Assert.True(WaitFor(Function() SharedText(lstrSettings).Contains($"""UpdateReminderLastShown"": ""{Date.Today:yyyy-MM-dd}"""), 10))
        Finally
            lobjValidUntil.SetValue(Nothing, Nothing)
            File.WriteAllText(lstrSettings, lstrSettingsBefore)
            ' After the file is rewritten, reloading Config makes the in-memory settings match the
            ' restored file.
            OnUi(Sub() CType(frmMain.Config, Microsoft.Extensions.Configuration.IConfigurationRoot).Reload())
        End Try
    End Sub

    ''' <summary>
    ''' No public key ships, so every key file is refused: a missing file and an envelope of JSON
    ''' null at their own checks, a signature that doesn't verify, a foreign product and an expired
    ''' licence where the missing key stops the signature check.
    ''' </summary>
    <Fact>
    Public Sub ValidateLicense_RefusesMissingNullBadSignatureWrongProductAndExpired()
        Dim lstrBefore = If(File.Exists(fstrKey), File.ReadAllText(fstrKey), Nothing)
        Try
            ' A case whose value is Nothing deletes the key file instead of writing one.
            Dim lobjCases As New Dictionary(Of String, String) From {
                {"missing file", Nothing},
                {"null envelope", "null"},
                {"bad signature", Envelope(New With {.Product = "TelreVex", .Customer = "A", .LicenseId = "L1"})},
                {"wrong product", Envelope(New With {.Product = "OtherProduct", .Customer = "A", .LicenseId = "L1"})},
                {"expired", Envelope(New With {.Product = "TelreVex", .Customer = "A", .LicenseId = "L1", .ValidUntilUtc = DateTimeOffset.UtcNow.AddDays(-1)})}}
            For Each lobjCase In lobjCases
                If lobjCase.Value Is Nothing Then File.Delete(fstrKey) Else File.WriteAllText(fstrKey, lobjCase.Value)
                ' Seeding an earlier licensee before each case shows that a refusal clears
                ' LicensedTo rather than leaving the old name.
                GetType(LicenseManager).GetField("_licensedTo", Hidden).SetValue(Nothing, "earlier licensee")
                ' The case name is the failure message, so a failing assert says which case broke.
                Assert.False(LicenseManager.ValidateLicense(), lobjCase.Key)
                Assert.Equal("", LicenseManager.LicensedTo)
            Next
        Finally
            RestoreKey(lstrBefore)
        End Try
    End Sub

    ''' <summary>
    ''' A license.key envelope of the payload with a signature of random bytes.
    ''' </summary>
    Private Function Envelope(lobjPayload As Object) As String
        ' A VB array bound of 255 gives 256 bytes.
        Dim lbytSignature(255) As Byte
        ' The statement needs Call because it cannot begin with New. Random bytes mean the
        ' signature can never verify.
        Call New Random().NextBytes(lbytSignature)
        ' The envelope is JSON: the payload is serialized to JSON, encoded as UTF-8, then Base64,
        ' beside the Base64 signature.
        Return Newtonsoft.Json.JsonConvert.SerializeObject(New With {
            .PayloadBase64 = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(lobjPayload))),
            .SignatureBase64 = Convert.ToBase64String(lbytSignature)})
    End Function

    Private Sub RestoreKey(lstrBefore As String)
        If lstrBefore Is Nothing Then File.Delete(fstrKey) Else File.WriteAllText(fstrKey, lstrBefore)
    End Sub

    ''' <summary>
    ''' frmLicense as the gate shows it, with the trial answer of the refusing stand-in.
    ''' </summary>
    Private Function ShownLicenseForm() As frmLicense
        ' The lambda is async because the trial answer is awaited on the UI thread. Show is
        ' modeless, so the test carries on with the form open.
        Return OnUi(Async Function()
                        Dim lfrmLicense As New frmLicense() With {.TrialInfo = Await TrialManager.StartTrialAsync()}
                        lfrmLicense.Show()
                        Return lfrmLicense
                    End Function)
    End Function

    ''' <summary>
    ''' Clicks the button from the UI thread's message loop, so a modal dialog it opens doesn't
    ''' hold up the test.
    ''' </summary>
    Private Sub Click(lcmdButton As Button)
        ' BeginInvoke queues PerformClick, so OnUi returns before the click runs. Any modal dialog
        ' it opens then runs on the UI thread while the test keeps polling.
        OnUi(Sub() lcmdButton.BeginInvoke(New Action(AddressOf lcmdButton.PerformClick)))
    End Sub

    ''' <summary>
    ''' The open modal form whose type has the name, once it shows.
    ''' </summary>
    Private Function OpenDialog(lstrType As String) As Form
        Dim lfrmFound As Form = Nothing
        Assert.True(WaitFor(Function()
                                ' LastOrDefault takes the newest visible form with the type name.
                                ' Matching by name finds the platform's own dialog forms the same
                                ' way as the program's.
                                lfrmFound = OnUi(Function() Task.FromResult(Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(x) x.GetType().Name = lstrType AndAlso x.Visible)))
                                Return lfrmFound IsNot Nothing
                            End Function, 20), lstrType & " did not open.")
        Return lfrmFound
    End Function

    ''' <summary>
    ''' "caption: text" of the message box that opens, which is then closed.
    ''' </summary>
    Private Function CloseMessageBox() As String
        Dim lfrmBox = OpenDialog("MessageBoxForm")
        Return OnUi(Function()
                        ' The message text is read from the platform message box's private field
                        ' before the box is closed.
                        Dim lstrText = lfrmBox.Text & ": " & CStr(lfrmBox.GetType().GetField("msgbox_text", Hidden).GetValue(lfrmBox))
                        lfrmBox.Close()
                        Return Task.FromResult(lstrText)
                    End Function)
    End Function

    ''' <summary>
    ''' Runs the work with a recording xdg-open first on the PATH and returns what was handed to it
    ''' once it has been called the given number of times.
    ''' </summary>
    Private Function HandedToOpener(lintCalls As Integer, lsubWork As Action) As String
        Dim lstrDir = Path.Combine(Path.GetTempPath(), "opener-" & Guid.NewGuid().ToString("N"))
        Dim lstrLog = Path.Combine(lstrDir, "opened.log")
        Directory.CreateDirectory(lstrDir)
        ' The script appends all of its arguments as one line, so the number of lines in the log
        ' is the number of calls.
        File.WriteAllText(Path.Combine(lstrDir, "xdg-open"), $"#!/bin/sh{vbLf}echo ""$*"" >> ""{lstrLog}""{vbLf}")
        ' The test waits for chmod so the script is executable before any work can call it.
        Process.Start("chmod", $"+x ""{lstrDir}/xdg-open""").WaitForExit()
        Dim lstrPath = Environment.GetEnvironmentVariable("PATH")
        ' Putting the folder first on PATH makes this recording script win over any system
        ' xdg-open.
        Environment.SetEnvironmentVariable("PATH", lstrDir & Path.PathSeparator & lstrPath)
        Try
            lsubWork()
            ' The wait's result is ignored. If fewer calls arrive within 10 seconds, whatever was
            ' logged is returned and the caller's assertions decide.
            WaitFor(Function() File.Exists(lstrLog) AndAlso File.ReadAllLines(lstrLog).Length >= lintCalls, 10)
            ' When the opener was never called, the result is an empty string.
            Return If(File.Exists(lstrLog), File.ReadAllText(lstrLog), "")
        Finally
            ' PATH is restored and the folder deleted even when the work throws.
            Environment.SetEnvironmentVariable("PATH", lstrPath)
            Directory.Delete(lstrDir, True)
        End Try
    End Function
End Class
