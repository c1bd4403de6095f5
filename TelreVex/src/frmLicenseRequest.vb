''' <summary>
''' Modal dialog that collects the name a license request is issued to. The constructor builds every
''' control in code after InitializeComponent and wires Enter to the create button and Esc to
''' cancel. The create button returns OK only when the name box holds non-blank text. Callers read
''' CustomerName, which is trimmed, after the dialog returns OK.
''' </summary>
Public Class frmLicenseRequest
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The text box is created once when the field is initialized and is shared by the Click
    ''' handler and the CustomerName property.
    ''' </summary>
    Private ReadOnly txtCustomerName As New TextBox()
    Private ReadOnly txtPaymentEmail As New TextBox()

    Public Sub New()
        InitializeComponent()

        Text = "TelreVex – License Request"
        ClientSize = New Size(460, 270)
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        BackColor = Color.White
        Font = New Font("Segoe UI", 9.0F)

        Dim lblTitle As New Label With {
            .Text = "Create License Request",
            .Location = New Point(20, 15),
            .Size = New Size(420, 32),
            .Font = New Font("Segoe UI", 14.0F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(39, 61, 86)
        }

        ' The price is formatted with the invariant culture, so it always shows a period
        ' separator: 16.99 becomes "16.99" under any regional setting.
        Dim LicensePrice As Decimal = 16.99D
        Dim lblLicense As New Label With {
            .Text = "Full License – $" & LicensePrice.ToString("0.00", Globalization.CultureInfo.InvariantCulture) & " (one-time payment / 1 PC)",
            .Location = New Point(20, 52),
            .Size = New Size(420, 30),
            .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(39, 61, 86),
            .TextAlign = ContentAlignment.MiddleLeft
        }

        Dim lblName As New Label With {
            .Text = "Licensed to",
            .Location = New Point(20, 100),
            .AutoSize = True
        }

        txtCustomerName.Location = New Point(20, 125)
        txtCustomerName.Size = New Size(420, 26)

        Dim lblHint As New Label With {
            .Text = "Creating a request is free and does not require payment.",
            .Location = New Point(20, 165),
            .Size = New Size(420, 35),
            .ForeColor = Color.DimGray
        }

        Dim btnOK As New Button()
        btnOK.Text = "Create Request"
        btnOK.Location = New Point(250, 205)
        btnOK.Size = New Size(190, 36)
        btnOK.BackColor = Color.FromArgb(39, 61, 86)
        btnOK.ForeColor = Color.White
        btnOK.FlatStyle = FlatStyle.Flat
        btnOK.FlatAppearance.BorderSize = 0

        Dim btnCancel As New Button()
        btnCancel.Text = "Cancel"
        btnCancel.Location = New Point(130, 205)
        btnCancel.Size = New Size(105, 36)
        ' The cancel button closes the modal dialog with Cancel through its DialogResult alone,
        ' with no handler needed.
        btnCancel.DialogResult = DialogResult.Cancel

        AddHandler btnOK.Click,
            Sub()
                ' A blank or whitespace-only name keeps the dialog open, shows a warning and puts
                ' the cursor back in the box.
                If String.IsNullOrWhiteSpace(txtCustomerName.Text) Then
                    MessageBox.Show(Me, "Please enter your name.", "License request",
                                    MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    txtCustomerName.Focus()
                    Return
                End If

                ' The result is set to OK before Close, so the caller sees OK only after
                ' validation passes.
                DialogResult = DialogResult.OK
                Close()
            End Sub

        ' The OK button has no DialogResult of its own, so pressing Enter runs the same validation
        ' and cannot close the dialog with an empty name.
        AcceptButton = btnOK
        CancelButton = btnCancel

        Controls.AddRange(New Control() {lblTitle, lblLicense, lblName, txtCustomerName, lblHint, btnOK, btnCancel})
    End Sub

    Public ReadOnly Property CustomerName As String
        Get
            ' Validation rejects whitespace-only input, so after OK this trimmed value is never
            ' empty.
            Return txtCustomerName.Text.Trim()
        End Get
    End Property
End Class
