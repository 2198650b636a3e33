<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Register
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
            If disposing Then registerSynthesizer.Dispose()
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
        TableLayoutPanel1 = New TableLayoutPanel()
        tbLicCode = New TextBox()
        tbUnlockCode = New TextBox()
        TableLayoutPanel2 = New TableLayoutPanel()
        btnRegOK = New Button()
        btnRegDemo = New Button()
        TableLayoutPanel1.SuspendLayout()
        TableLayoutPanel2.SuspendLayout()
        SuspendLayout()
        ' 
        ' TableLayoutPanel1
        ' 
        TableLayoutPanel1.ColumnCount = 1
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        TableLayoutPanel1.Controls.Add(tbLicCode, 0, 0)
        TableLayoutPanel1.Controls.Add(tbUnlockCode, 0, 1)
        TableLayoutPanel1.Controls.Add(TableLayoutPanel2, 0, 2)
        TableLayoutPanel1.Dock = DockStyle.Fill
        TableLayoutPanel1.Location = New Point(0, 0)
        TableLayoutPanel1.Name = "TableLayoutPanel1"
        TableLayoutPanel1.RowCount = 3
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 33.3333321F))
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 33.3333321F))
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 33.3333321F))
        TableLayoutPanel1.Size = New Size(415, 165)
        TableLayoutPanel1.TabIndex = 0
        ' 
        ' tbLicCode
        ' 
        tbLicCode.Dock = DockStyle.Fill
        tbLicCode.Font = New Font("Segoe UI", 20.25F)
        tbLicCode.Location = New Point(3, 3)
        tbLicCode.Name = "tbLicCode"
        tbLicCode.Size = New Size(409, 43)
        tbLicCode.TabIndex = 0
        tbLicCode.TextAlign = HorizontalAlignment.Center
        ' 
        ' tbUnlockCode
        ' 
        tbUnlockCode.Dock = DockStyle.Fill
        tbUnlockCode.Font = New Font("Segoe UI", 20.25F)
        tbUnlockCode.Location = New Point(3, 58)
        tbUnlockCode.Name = "tbUnlockCode"
        tbUnlockCode.Size = New Size(409, 43)
        tbUnlockCode.TabIndex = 1
        tbUnlockCode.Text = "Freischaltcode"
        tbUnlockCode.TextAlign = HorizontalAlignment.Center
        ' 
        ' TableLayoutPanel2
        ' 
        TableLayoutPanel2.ColumnCount = 2
        TableLayoutPanel2.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50F))
        TableLayoutPanel2.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50F))
        TableLayoutPanel2.Controls.Add(btnRegOK, 0, 0)
        TableLayoutPanel2.Controls.Add(btnRegDemo, 1, 0)
        TableLayoutPanel2.Dock = DockStyle.Fill
        TableLayoutPanel2.Location = New Point(3, 113)
        TableLayoutPanel2.Name = "TableLayoutPanel2"
        TableLayoutPanel2.RowCount = 1
        TableLayoutPanel2.RowStyles.Add(New RowStyle(SizeType.Percent, 50F))
        TableLayoutPanel2.Size = New Size(409, 49)
        TableLayoutPanel2.TabIndex = 2
        ' 
        ' btnRegOK
        ' 
        btnRegOK.Dock = DockStyle.Fill
        btnRegOK.Font = New Font("Segoe UI", 20.25F)
        btnRegOK.ForeColor = Color.White
        btnRegOK.Location = New Point(3, 3)
        btnRegOK.Name = "btnRegOK"
        btnRegOK.Size = New Size(198, 43)
        btnRegOK.TabIndex = 0
        btnRegOK.Text = "OK"
        btnRegOK.UseVisualStyleBackColor = True
        ' 
        ' btnRegDemo
        ' 
        btnRegDemo.Dock = DockStyle.Fill
        btnRegDemo.Font = New Font("Segoe UI", 20.25F)
        btnRegDemo.ForeColor = Color.White
        btnRegDemo.Location = New Point(207, 3)
        btnRegDemo.Name = "btnRegDemo"
        btnRegDemo.Size = New Size(199, 43)
        btnRegDemo.TabIndex = 1
        btnRegDemo.Text = "DEMO"
        btnRegDemo.UseVisualStyleBackColor = True
        ' 
        ' Register
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = SystemColors.ActiveCaptionText
        BackgroundImageLayout = ImageLayout.Zoom
        ClientSize = New Size(415, 165)
        Controls.Add(TableLayoutPanel1)
        DoubleBuffered = True
        MaximizeBox = False
        MinimizeBox = False
        Name = "Register"
        Text = "Register"
        TableLayoutPanel1.ResumeLayout(False)
        TableLayoutPanel1.PerformLayout()
        TableLayoutPanel2.ResumeLayout(False)
        ResumeLayout(False)
    End Sub

    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents tbLicCode As TextBox
    Friend WithEvents tbUnlockCode As TextBox
    Friend WithEvents TableLayoutPanel2 As TableLayoutPanel
    Friend WithEvents btnRegOK As Button
    Friend WithEvents btnRegDemo As Button
End Class
