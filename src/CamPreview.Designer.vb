<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CamPreview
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
        pbCameraPreview = New PictureBox()
        CType(pbCameraPreview, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' pbCameraPreview
        ' 
        pbCameraPreview.BackgroundImageLayout = ImageLayout.Zoom
        pbCameraPreview.Dock = DockStyle.Fill
        pbCameraPreview.Location = New Point(0, 0)
        pbCameraPreview.Name = "pbCameraPreview"
        pbCameraPreview.Size = New Size(1064, 1061)
        pbCameraPreview.TabIndex = 0
        pbCameraPreview.TabStop = False
        pbCameraPreview.Visible = False
        ' 
        ' CamPreview
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1064, 1061)
        Controls.Add(pbCameraPreview)
        FormBorderStyle = FormBorderStyle.FixedSingle
        Name = "CamPreview"
        Text = "Preview"
        CType(pbCameraPreview, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub

    Friend WithEvents pbCameraPreview As PictureBox
End Class
