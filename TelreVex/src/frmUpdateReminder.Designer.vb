<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmUpdateReminder
    Inherits System.Windows.Forms.Form

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.lblSubtitle = New System.Windows.Forms.Label()
        Me.pnlLine = New System.Windows.Forms.Panel()
        Me.pnlCalendar = New System.Windows.Forms.Panel()
        Me.lblHeading = New System.Windows.Forms.Label()
        Me.lblExpiry = New System.Windows.Forms.Label()
        Me.lblDescription = New System.Windows.Forms.Label()
        Me.lblPermanent = New System.Windows.Forms.Label()
        Me.lblPrice = New System.Windows.Forms.Label()
        Me.lnkWebsite = New System.Windows.Forms.LinkLabel()
        Me.btnLater = New System.Windows.Forms.Button()
        Me.btnRenew = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Location = New System.Drawing.Point(18, 10)
        Me.lblTitle.Size = New System.Drawing.Size(424, 32)
        Me.lblTitle.AutoSize = False
        Me.lblTitle.BackColor = System.Drawing.Color.Transparent
        Me.lblTitle.Text = ""
        '
        'lblSubtitle
        '
        Me.lblSubtitle.Location = New System.Drawing.Point(14, 40)
        Me.lblSubtitle.Size = New System.Drawing.Size(420, 24)
        Me.lblSubtitle.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.lblSubtitle.ForeColor = System.Drawing.Color.FromArgb(CType(CType(190, Byte), Integer), CType(CType(200, Byte), Integer), CType(CType(212, Byte), Integer))
        Me.lblSubtitle.Text = "Update Subscription"
        '
        'pnlLine
        '
        Me.pnlLine.Name = "pnlLine"
        Me.pnlLine.Location = New System.Drawing.Point(0, 76)
        Me.pnlLine.Size = New System.Drawing.Size(460, 2)
        Me.pnlLine.BackColor = System.Drawing.Color.FromArgb(CType(CType(139, Byte), Integer), CType(CType(211, Byte), Integer), CType(CType(255, Byte), Integer))
        '
        'pnlCalendar
        '
        Me.pnlCalendar.Name = "pnlCalendar"
        Me.pnlCalendar.Location = New System.Drawing.Point(200, 86)
        Me.pnlCalendar.Size = New System.Drawing.Size(60, 60)
        Me.pnlCalendar.BackColor = System.Drawing.Color.FromArgb(CType(CType(32, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(51, Byte), Integer))
        '
        'lblHeading
        '
        Me.lblHeading.Name = "lblHeading"
        Me.lblHeading.Location = New System.Drawing.Point(10, 146)
        Me.lblHeading.Size = New System.Drawing.Size(440, 32)
        Me.lblHeading.Font = New System.Drawing.Font("Segoe UI", 14.0!, System.Drawing.FontStyle.Bold)
        Me.lblHeading.ForeColor = System.Drawing.Color.White
        Me.lblHeading.Text = "Update Subscription Reminder"
        Me.lblHeading.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblHeading.AutoSize = False
        Me.lblHeading.BackColor = System.Drawing.Color.Transparent
        '
        'lblExpiry
        '
        Me.lblExpiry.Name = "lblExpiry"
        Me.lblExpiry.Location = New System.Drawing.Point(10, 180)
        Me.lblExpiry.Size = New System.Drawing.Size(440, 34)
        Me.lblExpiry.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Bold)
        Me.lblExpiry.ForeColor = System.Drawing.Color.FromArgb(CType(CType(250, Byte), Integer), CType(CType(204, Byte), Integer), CType(CType(21, Byte), Integer))
        Me.lblExpiry.Text = "Your update subscription expires in 7 days."
        Me.lblExpiry.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblExpiry.AutoSize = False
        Me.lblExpiry.BackColor = System.Drawing.Color.Transparent
        '
        'lblDescription
        '
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Location = New System.Drawing.Point(20, 218)
        Me.lblDescription.Size = New System.Drawing.Size(420, 64)
        Me.lblDescription.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Regular)
        Me.lblDescription.ForeColor = System.Drawing.Color.FromArgb(CType(CType(190, Byte), Integer), CType(CType(200, Byte), Integer), CType(CType(212, Byte), Integer))
        Me.lblDescription.Text = "Renew your update subscription to continue receiving new features, improvements a" &
    "nd software updates."
        Me.lblDescription.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblDescription.AutoSize = False
        Me.lblDescription.BackColor = System.Drawing.Color.Transparent
        '
        'lblPermanent
        '
        Me.lblPermanent.Name = "lblPermanent"
        Me.lblPermanent.Location = New System.Drawing.Point(20, 284)
        Me.lblPermanent.Size = New System.Drawing.Size(420, 44)
        Me.lblPermanent.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Regular)
        Me.lblPermanent.ForeColor = System.Drawing.Color.White
        Me.lblPermanent.Text = "Your current version of TelreVex will remain fully functional."
        Me.lblPermanent.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblPermanent.AutoSize = False
        Me.lblPermanent.BackColor = System.Drawing.Color.Transparent
        '
        'lblPrice
        '
        Me.lblPrice.Name = "lblPrice"
        Me.lblPrice.Location = New System.Drawing.Point(10, 332)
        Me.lblPrice.Size = New System.Drawing.Size(440, 32)
        Me.lblPrice.Font = New System.Drawing.Font("Segoe UI", 14.0!, System.Drawing.FontStyle.Bold)
        Me.lblPrice.ForeColor = System.Drawing.Color.FromArgb(CType(CType(77, Byte), Integer), CType(CType(180, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.lblPrice.Text = "Annual renewal: $" & 9.99D.ToString("0.00", System.Globalization.CultureInfo.InvariantCulture)
        Me.lblPrice.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblPrice.AutoSize = False
        Me.lblPrice.BackColor = System.Drawing.Color.Transparent
        '
        'lnkWebsite
        '
        Me.lnkWebsite.Name = "lnkWebsite"
        Me.lnkWebsite.Location = New System.Drawing.Point(10, 366)
        Me.lnkWebsite.Size = New System.Drawing.Size(440, 26)
        Me.lnkWebsite.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Regular)
        Me.lnkWebsite.ForeColor = System.Drawing.Color.FromArgb(CType(CType(139, Byte), Integer), CType(CType(211, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.lnkWebsite.Text = "www.product-site.example"
        Me.lnkWebsite.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lnkWebsite.AutoSize = False
        Me.lnkWebsite.BackColor = System.Drawing.Color.Transparent
        Me.lnkWebsite.LinkColor = System.Drawing.Color.FromArgb(CType(CType(139, Byte), Integer), CType(CType(211, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.lnkWebsite.ActiveLinkColor = System.Drawing.Color.White
        Me.lnkWebsite.TabIndex = 0
        '
        'btnLater
        '
        Me.btnLater.Name = "btnLater"
        Me.btnLater.Location = New System.Drawing.Point(20, 402)
        Me.btnLater.Size = New System.Drawing.Size(200, 42)
        Me.btnLater.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Regular)
        Me.btnLater.ForeColor = System.Drawing.Color.White
        Me.btnLater.Text = "Later"
        Me.btnLater.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnLater.BackColor = System.Drawing.Color.FromArgb(CType(CType(57, Byte), Integer), CType(CType(69, Byte), Integer), CType(CType(83, Byte), Integer))
        Me.btnLater.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnLater.FlatAppearance.BorderSize = 0
        Me.btnLater.UseVisualStyleBackColor = False
        Me.btnLater.TabIndex = 1
        '
        'btnRenew
        '
        Me.btnRenew.Name = "btnRenew"
        Me.btnRenew.Location = New System.Drawing.Point(240, 402)
        Me.btnRenew.Size = New System.Drawing.Size(200, 42)
        Me.btnRenew.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Bold)
        Me.btnRenew.ForeColor = System.Drawing.Color.FromArgb(CType(CType(32, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(51, Byte), Integer))
        Me.btnRenew.Text = "Renew Now"
        Me.btnRenew.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnRenew.BackColor = System.Drawing.Color.FromArgb(CType(CType(77, Byte), Integer), CType(CType(180, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnRenew.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnRenew.FlatAppearance.BorderSize = 0
        Me.btnRenew.UseVisualStyleBackColor = False
        Me.btnRenew.TabIndex = 2
        '
        'frmUpdateReminder
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(32, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(51, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(460, 464)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.ShowInTaskbar = False
        Me.ControlBox = False
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.btnLater.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelButton = Me.btnLater
        Me.Name = "frmUpdateReminder"
        Me.Text = "TelreVex - Update Subscription"
        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(Me.lblSubtitle)
        Me.Controls.Add(Me.pnlLine)
        Me.Controls.Add(Me.pnlCalendar)
        Me.Controls.Add(Me.lblHeading)
        Me.Controls.Add(Me.lblExpiry)
        Me.Controls.Add(Me.lblDescription)
        Me.Controls.Add(Me.lblPermanent)
        Me.Controls.Add(Me.lblPrice)
        Me.Controls.Add(Me.lnkWebsite)
        Me.Controls.Add(Me.btnLater)
        Me.Controls.Add(Me.btnRenew)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents lblSubtitle As System.Windows.Forms.Label
    Friend WithEvents pnlLine As System.Windows.Forms.Panel
    Friend WithEvents pnlCalendar As System.Windows.Forms.Panel
    Friend WithEvents lblHeading As System.Windows.Forms.Label
    Friend WithEvents lblExpiry As System.Windows.Forms.Label
    Friend WithEvents lblDescription As System.Windows.Forms.Label
    Friend WithEvents lblPermanent As System.Windows.Forms.Label
    Friend WithEvents lblPrice As System.Windows.Forms.Label
    Friend WithEvents lnkWebsite As System.Windows.Forms.LinkLabel
    Friend WithEvents btnLater As System.Windows.Forms.Button
    Friend WithEvents btnRenew As System.Windows.Forms.Button
End Class
