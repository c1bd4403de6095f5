<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmTerms
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.cmdAccept = New System.Windows.Forms.Button()
        Me.cmdExit = New System.Windows.Forms.Button()
        Me.cmdLicenses = New System.Windows.Forms.Button()
        Me.lblInfo = New System.Windows.Forms.Label()
        Me.lblAcceptInfo = New System.Windows.Forms.Label()
        Me.txtTerms = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'cmdAccept
        '
        Me.cmdAccept.Enabled = False
        Me.cmdAccept.Location = New System.Drawing.Point(647, 541)
        Me.cmdAccept.Name = "cmdAccept"
        Me.cmdAccept.Size = New System.Drawing.Size(85, 28)
        Me.cmdAccept.TabIndex = 0
        Me.cmdAccept.Text = "Accept"
        Me.cmdAccept.UseVisualStyleBackColor = True
        '
        'cmdExit
        '
        Me.cmdExit.Location = New System.Drawing.Point(556, 541)
        Me.cmdExit.Name = "cmdExit"
        Me.cmdExit.Size = New System.Drawing.Size(85, 28)
        Me.cmdExit.TabIndex = 5
        Me.cmdExit.Text = "Exit"
        Me.cmdExit.UseVisualStyleBackColor = True
        '
        'cmdLicenses
        '
        Me.cmdLicenses.Location = New System.Drawing.Point(12, 541)
        Me.cmdLicenses.Name = "cmdLicenses"
        Me.cmdLicenses.Size = New System.Drawing.Size(91, 28)
        Me.cmdLicenses.TabIndex = 4
        Me.cmdLicenses.Text = "View Licenses"
        Me.cmdLicenses.UseVisualStyleBackColor = True
        '
        'lblInfo
        '
        Me.lblInfo.AutoSize = True
        Me.lblInfo.Location = New System.Drawing.Point(12, 21)
        Me.lblInfo.Name = "lblInfo"
        Me.lblInfo.Size = New System.Drawing.Size(393, 15)
        Me.lblInfo.TabIndex = 1
        Me.lblInfo.Text = "Please review the TelreVex Terms of Use and third-party license terms."
        '
        'lblAcceptInfo
        '
        Me.lblAcceptInfo.AutoSize = True
        Me.lblAcceptInfo.Location = New System.Drawing.Point(12, 495)
        Me.lblAcceptInfo.Name = "lblAcceptInfo"
        Me.lblAcceptInfo.Size = New System.Drawing.Size(350, 30)
        Me.lblAcceptInfo.TabIndex = 3
        Me.lblAcceptInfo.Text = "By selecting ""Accept"", you agree to the TelreVex Terms of Use" & Global.Microsoft.VisualBasic.ChrW(10) & "and the appl" &
    "icable third-party license terms."
        '
        'txtTerms
        '
        Me.txtTerms.Location = New System.Drawing.Point(12, 55)
        Me.txtTerms.Multiline = True
        Me.txtTerms.Name = "txtTerms"
        Me.txtTerms.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtTerms.Size = New System.Drawing.Size(720, 425)
        Me.txtTerms.TabIndex = 2
        '
        'frmTerms
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(744, 581)
        Me.Controls.Add(Me.txtTerms)
        Me.Controls.Add(Me.lblAcceptInfo)
        Me.Controls.Add(Me.lblInfo)
        Me.Controls.Add(Me.cmdLicenses)
        Me.Controls.Add(Me.cmdExit)
        Me.Controls.Add(Me.cmdAccept)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmTerms"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "TelreVex - Terms of Use"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents cmdAccept As Button
    Friend WithEvents cmdExit As Button
    Friend WithEvents cmdLicenses As Button
    Friend WithEvents lblInfo As Label
    Friend WithEvents lblAcceptInfo As Label
    Friend WithEvents txtTerms As TextBox
End Class
