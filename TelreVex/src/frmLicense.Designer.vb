<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLicense
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    Friend WithEvents lblTitle As Label
    Friend WithEvents lblStatus As Label
    Friend WithEvents lblRemainingTime As Label
    Friend WithEvents lblDescription As Label
    Friend WithEvents lblHardwareCaption As Label
    Friend WithEvents lblHardwareID As Label
    Friend WithEvents cmdImportLicense As Button
    Friend WithEvents cmdCreateRequest As Button
    Friend WithEvents cmdBuyLicense As Button
    Friend WithEvents cmdContinueTrial As Button
    Friend WithEvents pnlHeader As Panel
    Friend WithEvents pnlTrial As Panel
    Friend WithEvents lineSeparator As Panel

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    Private Sub InitializeComponent()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.lblRemainingTime = New System.Windows.Forms.Label()
        Me.lblDescription = New System.Windows.Forms.Label()
        Me.lblHardwareCaption = New System.Windows.Forms.Label()
        Me.lblHardwareID = New System.Windows.Forms.Label()
        Me.cmdImportLicense = New System.Windows.Forms.Button()
        Me.cmdCreateRequest = New System.Windows.Forms.Button()
        Me.cmdBuyLicense = New System.Windows.Forms.Button()
        Me.cmdContinueTrial = New System.Windows.Forms.Button()
        Me.pnlHeader = New System.Windows.Forms.Panel()
        Me.pnlTrial = New System.Windows.Forms.Panel()
        Me.lineSeparator = New System.Windows.Forms.Panel()
        Me.pnlHeader.SuspendLayout()
        Me.pnlTrial.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Font = New System.Drawing.Font("Segoe UI", 19.0!, System.Drawing.FontStyle.Bold)
        Me.lblTitle.ForeColor = System.Drawing.Color.White
        Me.lblTitle.Location = New System.Drawing.Point(25, 18)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(262, 36)
        Me.lblTitle.TabIndex = 0
        Me.lblTitle.Text = "TelreVex License"
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.lblStatus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(139, Byte), Integer), CType(CType(211, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.lblStatus.Location = New System.Drawing.Point(28, 67)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(82, 19)
        Me.lblStatus.TabIndex = 1
        Me.lblStatus.Text = "Trial Version"
        '
        'lblRemainingTime
        '
        Me.lblRemainingTime.Font = New System.Drawing.Font("Segoe UI", 31.0!, System.Drawing.FontStyle.Bold)
        Me.lblRemainingTime.ForeColor = System.Drawing.Color.FromArgb(CType(CType(24, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(63, Byte), Integer))
        Me.lblRemainingTime.Location = New System.Drawing.Point(10, 7)
        Me.lblRemainingTime.Name = "lblRemainingTime"
        Me.lblRemainingTime.Size = New System.Drawing.Size(480, 66)
        Me.lblRemainingTime.TabIndex = 0
        Me.lblRemainingTime.Text = "60:00"
        Me.lblRemainingTime.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblDescription
        '
        Me.lblDescription.Font = New System.Drawing.Font("Segoe UI", 9.5!)
        Me.lblDescription.ForeColor = System.Drawing.Color.FromArgb(CType(CType(77, Byte), Integer), CType(CType(89, Byte), Integer), CType(CType(106, Byte), Integer))
        Me.lblDescription.Location = New System.Drawing.Point(10, 78)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(480, 31)
        Me.lblDescription.TabIndex = 1
        Me.lblDescription.Text = "60 minutes of total trial time"
        Me.lblDescription.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblHardwareCaption
        '
        Me.lblHardwareCaption.AutoSize = True
        Me.lblHardwareCaption.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.lblHardwareCaption.Location = New System.Drawing.Point(25, 272)
        Me.lblHardwareCaption.Name = "lblHardwareCaption"
        Me.lblHardwareCaption.Size = New System.Drawing.Size(80, 15)
        Me.lblHardwareCaption.TabIndex = 2
        Me.lblHardwareCaption.Text = "Hardware-ID"
        '
        'lblHardwareID
        '
        Me.lblHardwareID.AutoEllipsis = True
        Me.lblHardwareID.BackColor = System.Drawing.Color.White
        Me.lblHardwareID.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblHardwareID.Font = New System.Drawing.Font("Consolas", 8.5!)
        Me.lblHardwareID.ForeColor = System.Drawing.Color.FromArgb(CType(CType(80, Byte), Integer), CType(CType(89, Byte), Integer), CType(CType(103, Byte), Integer))
        Me.lblHardwareID.Location = New System.Drawing.Point(25, 297)
        Me.lblHardwareID.Name = "lblHardwareID"
        Me.lblHardwareID.Padding = New System.Windows.Forms.Padding(7, 6, 7, 6)
        Me.lblHardwareID.Size = New System.Drawing.Size(500, 34)
        Me.lblHardwareID.TabIndex = 3
        Me.lblHardwareID.Text = "..."
        '
        'cmdImportLicense
        '
        Me.cmdImportLicense.Location = New System.Drawing.Point(25, 351)
        Me.cmdImportLicense.Name = "cmdImportLicense"
        Me.cmdImportLicense.Size = New System.Drawing.Size(242, 43)
        Me.cmdImportLicense.TabIndex = 4
        Me.cmdImportLicense.Text = "Import License"
        Me.cmdImportLicense.UseVisualStyleBackColor = True
        '
        'cmdCreateRequest
        '
        Me.cmdCreateRequest.Location = New System.Drawing.Point(283, 351)
        Me.cmdCreateRequest.Name = "cmdCreateRequest"
        Me.cmdCreateRequest.Size = New System.Drawing.Size(242, 43)
        Me.cmdCreateRequest.TabIndex = 5
        Me.cmdCreateRequest.Text = "Create License Request"
        Me.cmdCreateRequest.UseVisualStyleBackColor = True
        '
        'cmdBuyLicense
        '
        Me.cmdBuyLicense.BackColor = System.Drawing.Color.FromArgb(CType(CType(33, Byte), Integer), CType(CType(109, Byte), Integer), CType(CType(188, Byte), Integer))
        Me.cmdBuyLicense.FlatAppearance.BorderSize = 0
        Me.cmdBuyLicense.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdBuyLicense.ForeColor = System.Drawing.Color.White
        Me.cmdBuyLicense.Location = New System.Drawing.Point(25, 409)
        Me.cmdBuyLicense.Name = "cmdBuyLicense"
        Me.cmdBuyLicense.Size = New System.Drawing.Size(500, 43)
        Me.cmdBuyLicense.TabIndex = 6
        Me.cmdBuyLicense.Text = "Buy License"
        Me.cmdBuyLicense.UseVisualStyleBackColor = False
        '
        'cmdContinueTrial
        '
        Me.cmdContinueTrial.Location = New System.Drawing.Point(25, 487)
        Me.cmdContinueTrial.Name = "cmdContinueTrial"
        Me.cmdContinueTrial.Size = New System.Drawing.Size(500, 39)
        Me.cmdContinueTrial.TabIndex = 8
        Me.cmdContinueTrial.Text = "Continue Trial"
        Me.cmdContinueTrial.UseVisualStyleBackColor = True
        '
        'pnlHeader
        '
        Me.pnlHeader.BackColor = System.Drawing.Color.FromArgb(CType(CType(24, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(63, Byte), Integer))
        Me.pnlHeader.Controls.Add(Me.lblTitle)
        Me.pnlHeader.Controls.Add(Me.lblStatus)
        Me.pnlHeader.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlHeader.Location = New System.Drawing.Point(0, 0)
        Me.pnlHeader.Name = "pnlHeader"
        Me.pnlHeader.Size = New System.Drawing.Size(550, 105)
        Me.pnlHeader.TabIndex = 0
        '
        'pnlTrial
        '
        Me.pnlTrial.BackColor = System.Drawing.Color.FromArgb(CType(CType(241, Byte), Integer), CType(CType(246, Byte), Integer), CType(CType(252, Byte), Integer))
        Me.pnlTrial.Controls.Add(Me.lblRemainingTime)
        Me.pnlTrial.Controls.Add(Me.lblDescription)
        Me.pnlTrial.Location = New System.Drawing.Point(25, 126)
        Me.pnlTrial.Name = "pnlTrial"
        Me.pnlTrial.Size = New System.Drawing.Size(500, 125)
        Me.pnlTrial.TabIndex = 1
        '
        'lineSeparator
        '
        Me.lineSeparator.BackColor = System.Drawing.Color.FromArgb(CType(CType(223, Byte), Integer), CType(CType(229, Byte), Integer), CType(CType(237, Byte), Integer))
        Me.lineSeparator.Location = New System.Drawing.Point(25, 471)
        Me.lineSeparator.Name = "lineSeparator"
        Me.lineSeparator.Size = New System.Drawing.Size(500, 1)
        Me.lineSeparator.TabIndex = 7
        '
        'frmLicense
        '
        Me.AcceptButton = Me.cmdContinueTrial
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(550, 548)
        Me.Controls.Add(Me.pnlHeader)
        Me.Controls.Add(Me.pnlTrial)
        Me.Controls.Add(Me.lblHardwareCaption)
        Me.Controls.Add(Me.lblHardwareID)
        Me.Controls.Add(Me.cmdImportLicense)
        Me.Controls.Add(Me.cmdCreateRequest)
        Me.Controls.Add(Me.cmdBuyLicense)
        Me.Controls.Add(Me.lineSeparator)
        Me.Controls.Add(Me.cmdContinueTrial)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmLicense"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "TelreVex License"
        Me.pnlHeader.ResumeLayout(False)
        Me.pnlHeader.PerformLayout()
        Me.pnlTrial.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
