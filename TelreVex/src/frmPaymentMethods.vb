''' <summary>
''' Modal dialog that lists the ways to pay for the full license. The constructor builds the labels
''' and three buttons after InitializeComponent. Each of the two navy action buttons passes a URL to
''' Process.Start through LinkStartInfo: one a checkout web page, the other a mailto link with a
''' pre-filled subject. The Close button only closes the form. Apart from the navy color, the form
''' keeps no state, and it sets no dialog result.
''' </summary>
Public Class frmPaymentMethods
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The title-free price label and both action buttons share this navy color, which uses the
    ''' same RGB value as the primary buttons in the other license forms.
    ''' </summary>
    Private ReadOnly MenuNavy As Color = Color.FromArgb(39, 61, 86)

    Public Sub New()
        InitializeComponent()

        Text = "TelreVex – Payment Methods"
        ClientSize = New Size(500, 305)
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        BackColor = Color.White
        Font = New Font("Segoe UI", 9.0F)

        Dim lblTitle As New Label With {
            .Text = "Choose your payment method",
            .Location = New Point(20, 15),
            .Size = New Size(460, 30),
            .Font = New Font("Segoe UI", 13.0F, FontStyle.Bold)
        }

        ' No culture is passed here, so the price uses the current culture; for example, it shows
        ' as "16,99" where the decimal separator is a comma.
        Dim LicensePrice As Decimal = 16.99D
        Dim lblLicense As New Label With {
            .Text = "Full License – USD " & LicensePrice.ToString("0.00") & " (one-time payment / 1 PC)",
            .Location = New Point(20, 48),
            .Size = New Size(460, 32),
            .Font = New Font("Segoe UI", 11.0F, FontStyle.Bold),
            .ForeColor = MenuNavy,
            .TextAlign = ContentAlignment.MiddleCenter
        }

        Dim lblInstructions As New Label With {
            .Text = "Requirements for TelreVex V1.0:" & vbCrLf &
                    "MSFS 2020/2024 • GalbeRia737 • BeyondATC • GSX Pro • SimBrief",
            .Location = New Point(20, 82),
            .Size = New Size(460, 42),
            .Font = New Font("Segoe UI", 9.0F),
            .ForeColor = Color.DimGray,
            .TextAlign = ContentAlignment.MiddleCenter
        }

        Dim btnPayPal As New Button()
        btnPayPal.Text = "Pay Online – PayPal / Card / Apple Pay"
        btnPayPal.Location = New Point(20, 135)
        btnPayPal.Size = New Size(460, 36)

        Dim btnBank As New Button()
        btnBank.Text = "Bank Transfer – Request by Email"
        btnBank.Location = New Point(20, 185)
        btnBank.Size = New Size(460, 36)

        Dim btnClose As New Button()
        btnClose.Text = "Close"
        btnClose.Location = New Point(340, 250)
        btnClose.Size = New Size(140, 34)

        ' The loop gives both action buttons identical flat navy styling, while the Close button
        ' keeps the default look.
        For Each btn As Button In New Button() {btnPayPal, btnBank}
            btn.FlatStyle = FlatStyle.Flat
            btn.BackColor = MenuNavy
            btn.ForeColor = Color.White
            btn.FlatAppearance.BorderSize = 0
            btn.FlatAppearance.MouseOverBackColor = Color.FromArgb(53, 79, 108)
            btn.Cursor = Cursors.Hand
        Next

        AddHandler btnPayPal.Click,
            Sub()
                Const TelreVexCheckoutUrl As String =
                    "https://www.paypal.com/ncp/payment/YOUR_PAYMENT_LINK_ID"

                ' The link goes to the system's opener. A failure is shown in a message box
                ' instead of escaping the handler.
                Try
                    Process.Start(LinkStartInfo(TelreVexCheckoutUrl))
                Catch ex As Exception
                    MessageBox.Show(Me,
                        "The PayPal payment page could not be opened." & vbCrLf & vbCrLf &
                        ex.Message,
                        "TelreVex",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Error)
                End Try
            End Sub

        AddHandler btnBank.Click,
            Sub()
                Dim email = "orders@payments.example"
                ' The subject is percent-encoded so it is legal in the mailto query, so a space
                ' becomes %20, for example.
                Dim subject = Uri.EscapeDataString("TelreVex – Bank Transfer Request")
                ' The link is built as mailto:address?subject=encoded-subject, and the mail client
                ' opens with that subject filled in.
                Process.Start(LinkStartInfo("mailto:" & email & "?subject=" & subject))
            End Sub

        ' The handler only closes the form.
        AddHandler btnClose.Click, Sub() Close()

        Controls.AddRange(New Control() {lblTitle, lblLicense, lblInstructions, btnPayPal, btnBank, btnClose})
    End Sub
End Class
