<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMapConnection
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If picQRCode IsNot Nothing Then
                Dim lobjImage As Image = picQRCode.Image
                picQRCode.Image = Nothing
                If lobjImage IsNot Nothing Then lobjImage.Dispose()
            End If
            If components IsNot Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents pnlHeader As System.Windows.Forms.Panel
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents lblDescription As System.Windows.Forms.Label
    Friend WithEvents picQRCode As System.Windows.Forms.PictureBox
    Friend WithEvents lblURL As System.Windows.Forms.Label
    Friend WithEvents cmdCopyURL As System.Windows.Forms.Button
    Friend WithEvents cmdOpenBrowser As System.Windows.Forms.Button
    Friend WithEvents cmdRefresh As System.Windows.Forms.Button
    Friend WithEvents lblConnectionStatus As System.Windows.Forms.Label

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        pnlHeader = New Panel()
        lblTitle = New Label()
        lblStatus = New Label()
        lblDescription = New Label()
        picQRCode = New PictureBox()
        lblURL = New Label()
        cmdCopyURL = New Button()
        cmdOpenBrowser = New Button()
        cmdRefresh = New Button()
        lblConnectionStatus = New Label()
        pnlHeader.SuspendLayout()
        CType(picQRCode, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' pnlHeader
        ' 
        pnlHeader.BackColor = Color.FromArgb(CByte(32), CByte(40), CByte(51))
        pnlHeader.Controls.Add(lblTitle)
        pnlHeader.Controls.Add(lblStatus)
        pnlHeader.Dock = DockStyle.Top
        pnlHeader.Height = 94
        ' 
        ' lblTitle
        ' 
        lblTitle.AutoSize = True
        lblTitle.ForeColor = Color.White
        lblTitle.Location = New Point(88, 9)
        lblTitle.Text = "TelreVex"
        ' 
        ' lblStatus
        ' 
        lblStatus.ForeColor = Color.FromArgb(CByte(139), CByte(211), CByte(255))
        lblStatus.Location = New Point(86, 68)
        lblStatus.Size = New Size(310, 20)
        lblStatus.Text = "Map Connection"
        ' 
        ' lblDescription
        ' 
        lblDescription.Location = New Point(15, 108)
        lblDescription.Size = New Size(390, 30)
        lblDescription.Text = "Scan the QR code to open TelreVex on your tablet."
        lblDescription.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' picQRCode
        ' 
        picQRCode.BackColor = Color.White
        picQRCode.Location = New Point(125, 145)
        picQRCode.Size = New Size(170, 170)
        picQRCode.SizeMode = PictureBoxSizeMode.Zoom
        ' 
        ' lblURL
        ' 
        lblURL.Location = New Point(20, 325)
        lblURL.Size = New Size(380, 34)
        lblURL.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' cmdCopyURL
        ' 
        cmdCopyURL.Location = New Point(35, 375)
        cmdCopyURL.Size = New Size(105, 36)
        cmdCopyURL.Text = "Copy URL"
        ' 
        ' cmdOpenBrowser
        ' 
        cmdOpenBrowser.Location = New Point(150, 375)
        cmdOpenBrowser.Size = New Size(120, 36)
        cmdOpenBrowser.Text = "Open Browser"
        ' 
        ' cmdRefresh
        ' 
        cmdRefresh.Location = New Point(280, 375)
        cmdRefresh.Size = New Size(105, 36)
        cmdRefresh.Text = "Refresh"
        ' 
        ' lblConnectionStatus
        ' 
        lblConnectionStatus.Location = New Point(20, 420)
        lblConnectionStatus.Size = New Size(380, 25)
        lblConnectionStatus.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' frmMapConnection
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.White
        ClientSize = New Size(420, 455)
        Controls.Add(pnlHeader)
        Controls.Add(lblDescription)
        Controls.Add(picQRCode)
        Controls.Add(lblURL)
        Controls.Add(cmdCopyURL)
        Controls.Add(cmdOpenBrowser)
        Controls.Add(cmdRefresh)
        Controls.Add(lblConnectionStatus)
        Font = New Font("Segoe UI", 9F)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Name = "frmMapConnection"
        StartPosition = FormStartPosition.CenterParent
        Text = "TelreVex Map Connection"
        pnlHeader.ResumeLayout(False)
        pnlHeader.PerformLayout()
        CType(picQRCode, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub
End Class
