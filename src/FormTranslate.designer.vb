<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormTranslate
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
        Me.webTranslate = New Microsoft.Web.WebView2.WinForms.WebView2()
        CType(Me.webTranslate, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'webTranslate
        '
        Me.webTranslate.AllowExternalDrop = True
        Me.webTranslate.CreationProperties = Nothing
        Me.webTranslate.DefaultBackgroundColor = System.Drawing.Color.White
        Me.webTranslate.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webTranslate.Location = New System.Drawing.Point(0, 0)
        Me.webTranslate.Name = "webTranslate"
        Me.webTranslate.Size = New System.Drawing.Size(800, 450)
        Me.webTranslate.TabIndex = 0
        Me.webTranslate.ZoomFactor = 1R
        '
        'FormTranslate
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.webTranslate)
        Me.Name = "FormTranslate"
        Me.Text = "FormTranslate"
        CType(Me.webTranslate, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents webTranslate As Microsoft.Web.WebView2.WinForms.WebView2
End Class
