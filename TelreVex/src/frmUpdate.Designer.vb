<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUpdate
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmUpdate))
        WebBrowser_Update = New WebBrowser()
        SuspendLayout()
        ' 
        ' WebBrowser_Update
        ' 
        WebBrowser_Update.Dock = DockStyle.Fill
        WebBrowser_Update.Location = New Point(0, 0)
        WebBrowser_Update.MinimumSize = New Size(20, 20)
        WebBrowser_Update.Name = "WebBrowser_Update"
        WebBrowser_Update.Size = New Size(1134, 561)
        WebBrowser_Update.TabIndex = 0
        ' 
        ' frmUpdate
        ' 
        AutoScaleDimensions = New SizeF(7F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1134, 561)
        Controls.Add(WebBrowser_Update)
        Font = New Font("Verdana", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        KeyPreview = True
        Margin = New Padding(4, 3, 4, 3)
        MaximizeBox = False
        MinimizeBox = False
        Name = "frmUpdate"
        Text = "Program Updates"
        ResumeLayout(False)
    End Sub

    Friend WithEvents WebBrowser_Update As WebBrowser
End Class
