' Shows how to reach the app's map page from another device on the same network. It finds a LAN or
' Wi-Fi IPv4 address, builds an HTTP URL on a fixed port, and renders that URL as a QR code. The
' constructor and the Refresh button both run RefreshConnection, which stores the URL in one
' shared field. The copy and browser buttons read that field and do nothing while it is empty.
' Each new QR image replaces and disposes the previous one.
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports QRCoder
Imports System.Runtime.InteropServices
Imports System.IO

Public Class frmMapConnection

    Private Const WEB_PORT As Integer = 6060

    <DllImport("dwmapi.dll", SetLastError:=False, CallingConvention:=CallingConvention.StdCall)>
    Private Shared Function DwmSetWindowAttribute(hwnd As IntPtr, dwAttribute As Integer, ByRef pvAttribute As Integer, cbAttribute As Integer) As Integer
    End Function

    Private fstrMapURL As String = String.Empty

    Public Sub New()
        InitializeComponent()
        ShowIcon = True
        ' The icon is cloned so this form owns its own icon object instead of sharing the main
        ' form's.
        Icon = CType(My.Forms.frmMain.Icon.Clone(), Icon)
        TelreVexMapTheme.Apply(Me)
        ' Reading Handle creates the window handle if it does not exist yet, so the title bar
        ' attributes can be set before the form is first shown.
        ApplyDarkTitleBar()
        RefreshConnection()
    End Sub

    Private Sub ApplyDarkTitleBar()
        Try
            ' ToWin32 packs the color into the integer form the window attribute expects, and the
            ' size argument 4 is the byte size of that Integer.
            Dim lintDarkValue As Integer = ColorTranslator.ToWin32(Color.FromArgb(22, 26, 33))
            DwmSetWindowAttribute(Handle, 35, lintDarkValue, 4)
            Dim lintTextValue As Integer = ColorTranslator.ToWin32(Color.White)
            DwmSetWindowAttribute(Handle, 36, lintTextValue, 4)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first non-loopback IPv4 address of the first up Ethernet or Wi-Fi adapter that
    ''' has an IPv4 gateway, in the order the system lists adapters. Returns an empty string when no
    ''' adapter qualifies.
    ''' </summary>
    Private Function GetLocalIPv4() As String
        For Each lobjNic As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
            If lobjNic.OperationalStatus <> OperationalStatus.Up Then Continue For
            If lobjNic.NetworkInterfaceType <> NetworkInterfaceType.Ethernet AndAlso lobjNic.NetworkInterfaceType <> NetworkInterfaceType.Wireless80211 Then Continue For

            Dim lobjIpProps As IPInterfaceProperties = lobjNic.GetIPProperties()
            ' Requiring a gateway skips adapters that are up but not on a routed network.
            If lobjIpProps.GatewayAddresses.Any(Function(g) g.Address.AddressFamily = AddressFamily.InterNetwork) Then
                For Each lobjAddr As UnicastIPAddressInformation In lobjIpProps.UnicastAddresses
                    If lobjAddr.Address.AddressFamily = AddressFamily.InterNetwork AndAlso Not IPAddress.IsLoopback(lobjAddr.Address) Then
                        Return lobjAddr.Address.ToString()
                    End If
                Next
            End If
        Next

        Return String.Empty
    End Function

    Private Sub RefreshConnection()
        Try
            Dim lstrIP As String = GetLocalIPv4()

            ' An empty address clears the URL, which turns the copy and browser buttons into
            ' no-ops until a later refresh succeeds.
            If String.IsNullOrWhiteSpace(lstrIP) Then
                fstrMapURL = String.Empty
                lblURL.Text = "No network connection"
                lblConnectionStatus.Text = "No active LAN/WLAN IPv4 adapter with gateway."
                ReplaceQRCode(Nothing)
                Return
            End If

            fstrMapURL = $"http://{lstrIP}:{WEB_PORT}/"
            lblURL.Text = fstrMapURL
            lblConnectionStatus.Text = "Local Network - Port " & WEB_PORT
            GenerateQRCode()
        Catch ex As Exception
            fstrMapURL = String.Empty
            lblURL.Text = "Network detection failed"
            lblConnectionStatus.Text = ex.Message
            ReplaceQRCode(Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' The picture is swapped first and the old image is disposed afterwards, so the box never
    ''' shows a disposed image. Passing Nothing just clears it.
    ''' </summary>
    Private Sub ReplaceQRCode(lobjNewImage As Image)
        Dim lobjOldImage As Image = picQRCode.Image
        picQRCode.Image = lobjNewImage
        If lobjOldImage IsNot Nothing Then lobjOldImage.Dispose()
    End Sub

    Private Sub GenerateQRCode()
        Try
            Using lobjQR As New QRCodeGenerator()
                Using lobjQRData As QRCodeData = lobjQR.CreateQrCode(fstrMapURL,
                                                                     QRCodeGenerator.ECCLevel.Q)
                    Dim lobjQRCode As New PngByteQRCode(lobjQRData)
                    ' Draws 8 pixels per QR module, and True adds the quiet-zone border.
                    Dim lobjQRBytes As Byte() = lobjQRCode.GetGraphic(8, True)

                    Using lobjStream As New MemoryStream(lobjQRBytes)
                        Using lobjLoaded As Image = Image.FromStream(lobjStream)
                            ' Image.FromStream needs its stream to stay open for the image's
                            ' lifetime. A Bitmap copy is kept instead, so the stream and the
                            ' loaded image can both be disposed.
                            ReplaceQRCode(New Bitmap(lobjLoaded))
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ReplaceQRCode(Nothing)
            lblConnectionStatus.Text = "QR Code Error: " & ex.Message
        End Try
    End Sub

    Private Sub cmdRefresh_Click(sender As Object, e As EventArgs) Handles cmdRefresh.Click
        RefreshConnection()
    End Sub

    Private Sub cmdCopyURL_Click(sender As Object, e As EventArgs) Handles cmdCopyURL.Click
        If Not String.IsNullOrWhiteSpace(fstrMapURL) Then
            Try
                Clipboard.SetText(fstrMapURL)
                lblConnectionStatus.Text = "URL copied to clipboard."
            Catch ex As Exception
                MessageBox.Show(Me, ex.Message, "TelreVex", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End If
    End Sub

    Private Sub cmdOpenBrowser_Click(sender As Object, e As EventArgs) Handles cmdOpenBrowser.Click
        If Not String.IsNullOrWhiteSpace(fstrMapURL) Then
            Try
                ' explorer.exe hands the URL on to the system's default browser.
                Process.Start(New ProcessStartInfo("explorer.exe", fstrMapURL) With {.UseShellExecute = True})
            Catch ex As Exception
                MessageBox.Show(Me, ex.Message, "TelreVex", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub
End Class
