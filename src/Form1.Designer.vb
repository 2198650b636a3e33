Partial Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents rtbOCR As RichTextBox
    Friend WithEvents Panel5 As TableLayoutPanel
    Friend WithEvents cbVoices As ComboBox
    Friend WithEvents tbVolume As TrackBar
    Friend WithEvents tbSpeed As TrackBar
    Friend WithEvents lblCulture As Label
    Friend WithEvents lbWWW As Label
    Friend WithEvents lblVolume As Label
    Friend WithEvents lbSpeed As Label
    Friend WithEvents lbMode As Label
    Friend WithEvents pbPreview As PictureBox
    Friend WithEvents tbFontSize As TrackBar
    Friend WithEvents lbFontSize As Label
    Friend WithEvents rbCamera As RadioButton
    Friend WithEvents cbTranslate As CheckBox
    Friend WithEvents cbSatzzeichen As CheckBox
    Friend WithEvents rbScanner As RadioButton
    Friend WithEvents cbADF As CheckBox
    Friend WithEvents liboArchiv As ListBox
    Friend WithEvents lblPageFrom As Label
    Friend WithEvents lbFonts As ListBox
    Friend WithEvents btnTextImport As Button

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.TPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.TPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.Panel3 = New System.Windows.Forms.TableLayoutPanel()
        Me.cbADF = New System.Windows.Forms.CheckBox()
        Me.liboArchiv = New System.Windows.Forms.ListBox()
        Me.rbCamera = New System.Windows.Forms.RadioButton()
        Me.cbTranslate = New System.Windows.Forms.CheckBox()
        Me.lbFontSize = New System.Windows.Forms.Label()
        Me.lbFonts = New System.Windows.Forms.ListBox()
        Me.cbSatzzeichen = New System.Windows.Forms.CheckBox()
        Me.rbScanner = New System.Windows.Forms.RadioButton()
        Me.lbSpeed = New System.Windows.Forms.Label()
        Me.cbVoices = New System.Windows.Forms.ComboBox()
        Me.lblVolume = New System.Windows.Forms.Label()
        Me.tbVolume = New System.Windows.Forms.TrackBar()
        Me.tbSpeed = New System.Windows.Forms.TrackBar()
        Me.tbFontSize = New System.Windows.Forms.TrackBar()
        Me.pbPreview = New System.Windows.Forms.PictureBox()
        Me.rtbOCR = New System.Windows.Forms.RichTextBox()
        Me.Panel5 = New System.Windows.Forms.TableLayoutPanel()
        Me.lblCulture = New System.Windows.Forms.Label()
        Me.lbWWW = New System.Windows.Forms.Label()
        Me.lbMode = New System.Windows.Forms.Label()
        Me.lblPageFrom = New System.Windows.Forms.Label()
        Me.btnTextImport = New System.Windows.Forms.Button()
        Me.TPanel1.SuspendLayout()
        Me.TPanel2.SuspendLayout()
        Me.Panel3.SuspendLayout()
        CType(Me.tbVolume, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tbSpeed, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tbFontSize, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbPreview, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel5.SuspendLayout()
        Me.SuspendLayout()
        '
        'TPanel1
        '
        Me.TPanel1.ColumnCount = 1
        Me.TPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TPanel1.Controls.Add(Me.TPanel2, 0, 0)
        Me.TPanel1.Controls.Add(Me.Panel5, 0, 1)
        Me.TPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TPanel1.Name = "TPanel1"
        Me.TPanel1.RowCount = 2
        Me.TPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 96.51376!))
        Me.TPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 3.4862385!))
        Me.TPanel1.Size = New System.Drawing.Size(932, 545)
        Me.TPanel1.TabIndex = 0
        '
        'TPanel2
        '
        Me.TPanel2.ColumnCount = 2
        Me.TPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 168.0!))
        Me.TPanel2.Controls.Add(Me.Panel3, 1, 0)
        Me.TPanel2.Controls.Add(Me.rtbOCR, 0, 0)
        Me.TPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TPanel2.Location = New System.Drawing.Point(3, 3)
        Me.TPanel2.Name = "TPanel2"
        Me.TPanel2.RowCount = 1
        Me.TPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TPanel2.Size = New System.Drawing.Size(926, 520)
        Me.TPanel2.TabIndex = 0
        '
        'Panel3
        '
        Me.Panel3.ColumnCount = 1
        Me.Panel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.Panel3.Controls.Add(Me.cbADF, 0, 13)
        Me.Panel3.Controls.Add(Me.liboArchiv, 0, 14)
        Me.Panel3.Controls.Add(Me.rbCamera, 0, 9)
        Me.Panel3.Controls.Add(Me.cbTranslate, 0, 12)
        Me.Panel3.Controls.Add(Me.lbFontSize, 0, 7)
        Me.Panel3.Controls.Add(Me.lbFonts, 0, 15)
        Me.Panel3.Controls.Add(Me.cbSatzzeichen, 0, 11)
        Me.Panel3.Controls.Add(Me.rbScanner, 0, 10)
        Me.Panel3.Controls.Add(Me.lbSpeed, 0, 5)
        Me.Panel3.Controls.Add(Me.cbVoices, 0, 1)
        Me.Panel3.Controls.Add(Me.lblVolume, 0, 3)
        Me.Panel3.Controls.Add(Me.tbVolume, 0, 2)
        Me.Panel3.Controls.Add(Me.tbSpeed, 0, 4)
        Me.Panel3.Controls.Add(Me.tbFontSize, 0, 6)
        Me.Panel3.Controls.Add(Me.pbPreview, 0, 8)
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel3.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold)
        Me.Panel3.Location = New System.Drawing.Point(761, 3)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.RowCount = 16
        Me.Panel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 1.0!))
        Me.Panel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.Panel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
        Me.Panel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.Panel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.Panel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
        Me.Panel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
        Me.Panel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.Panel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 133.0!))
        Me.Panel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.Panel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.Panel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.Panel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.Panel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.Panel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 50.0!))
        Me.Panel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 50.0!))
        Me.Panel3.Size = New System.Drawing.Size(162, 514)
        Me.Panel3.TabIndex = 0
        '
        'cbADF
        '
        Me.cbADF.AutoSize = True
        Me.cbADF.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cbADF.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbADF.Font = New System.Drawing.Font("Segoe UI Symbol", 12.0!)
        Me.cbADF.ForeColor = System.Drawing.Color.White
        Me.cbADF.Location = New System.Drawing.Point(3, 407)
        Me.cbADF.Name = "cbADF"
        Me.cbADF.Size = New System.Drawing.Size(156, 19)
        Me.cbADF.TabIndex = 6
        Me.cbADF.Text = "ADF"
        Me.cbADF.UseVisualStyleBackColor = True
        '
        'liboArchiv
        '
        Me.liboArchiv.BackColor = System.Drawing.Color.Black
        Me.liboArchiv.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.liboArchiv.Dock = System.Windows.Forms.DockStyle.Fill
        Me.liboArchiv.FormattingEnabled = True
        Me.liboArchiv.ItemHeight = 20
        Me.liboArchiv.Location = New System.Drawing.Point(3, 432)
        Me.liboArchiv.Name = "liboArchiv"
        Me.liboArchiv.Size = New System.Drawing.Size(156, 44)
        Me.liboArchiv.TabIndex = 7
        '
        'rbCamera
        '
        Me.rbCamera.AutoSize = True
        Me.rbCamera.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rbCamera.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.rbCamera.Font = New System.Drawing.Font("Segoe UI Symbol", 12.0!)
        Me.rbCamera.ForeColor = System.Drawing.Color.White
        Me.rbCamera.Location = New System.Drawing.Point(3, 307)
        Me.rbCamera.Name = "rbCamera"
        Me.rbCamera.Size = New System.Drawing.Size(156, 19)
        Me.rbCamera.TabIndex = 1
        Me.rbCamera.TabStop = True
        Me.rbCamera.Text = "Camera"
        Me.rbCamera.UseVisualStyleBackColor = True
        '
        'cbTranslate
        '
        Me.cbTranslate.AutoSize = True
        Me.cbTranslate.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cbTranslate.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbTranslate.Font = New System.Drawing.Font("Segoe UI Symbol", 12.0!)
        Me.cbTranslate.ForeColor = System.Drawing.Color.White
        Me.cbTranslate.Location = New System.Drawing.Point(3, 382)
        Me.cbTranslate.Name = "cbTranslate"
        Me.cbTranslate.Size = New System.Drawing.Size(156, 19)
        Me.cbTranslate.TabIndex = 3
        Me.cbTranslate.Text = "Translate"
        Me.cbTranslate.UseVisualStyleBackColor = True
        '
        'lbFontSize
        '
        Me.lbFontSize.AutoSize = True
        Me.lbFontSize.Dock = System.Windows.Forms.DockStyle.Top
        Me.lbFontSize.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lbFontSize.Font = New System.Drawing.Font("Segoe UI Symbol", 12.0!)
        Me.lbFontSize.ForeColor = System.Drawing.Color.White
        Me.lbFontSize.Location = New System.Drawing.Point(3, 141)
        Me.lbFontSize.Name = "lbFontSize"
        Me.lbFontSize.Size = New System.Drawing.Size(156, 21)
        Me.lbFontSize.TabIndex = 6
        Me.lbFontSize.Text = "Schriftgröße"
        Me.lbFontSize.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lbFonts
        '
        Me.lbFonts.BackColor = System.Drawing.Color.Black
        Me.lbFonts.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lbFonts.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbFonts.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbFonts.ForeColor = System.Drawing.SystemColors.Window
        Me.lbFonts.FormattingEnabled = True
        Me.lbFonts.ItemHeight = 20
        Me.lbFonts.Location = New System.Drawing.Point(3, 482)
        Me.lbFonts.Name = "lbFonts"
        Me.lbFonts.Size = New System.Drawing.Size(156, 44)
        Me.lbFonts.TabIndex = 7
        '
        'cbSatzzeichen
        '
        Me.cbSatzzeichen.AutoSize = True
        Me.cbSatzzeichen.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cbSatzzeichen.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbSatzzeichen.Font = New System.Drawing.Font("Segoe UI Symbol", 12.0!)
        Me.cbSatzzeichen.ForeColor = System.Drawing.Color.White
        Me.cbSatzzeichen.Location = New System.Drawing.Point(3, 357)
        Me.cbSatzzeichen.Name = "cbSatzzeichen"
        Me.cbSatzzeichen.Size = New System.Drawing.Size(156, 19)
        Me.cbSatzzeichen.TabIndex = 5
        Me.cbSatzzeichen.Text = "Satzzeichen"
        Me.cbSatzzeichen.UseVisualStyleBackColor = True
        '
        'rbScanner
        '
        Me.rbScanner.AutoSize = True
        Me.rbScanner.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rbScanner.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.rbScanner.Font = New System.Drawing.Font("Segoe UI Symbol", 12.0!)
        Me.rbScanner.ForeColor = System.Drawing.Color.White
        Me.rbScanner.Location = New System.Drawing.Point(3, 332)
        Me.rbScanner.Name = "rbScanner"
        Me.rbScanner.Size = New System.Drawing.Size(156, 19)
        Me.rbScanner.TabIndex = 0
        Me.rbScanner.TabStop = True
        Me.rbScanner.Text = "Scanner"
        Me.rbScanner.UseVisualStyleBackColor = True
        '
        'lbSpeed
        '
        Me.lbSpeed.AutoSize = True
        Me.lbSpeed.Dock = System.Windows.Forms.DockStyle.Top
        Me.lbSpeed.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lbSpeed.Font = New System.Drawing.Font("Segoe UI Symbol", 12.0!)
        Me.lbSpeed.ForeColor = System.Drawing.Color.White
        Me.lbSpeed.Location = New System.Drawing.Point(3, 97)
        Me.lbSpeed.Name = "lbSpeed"
        Me.lbSpeed.Size = New System.Drawing.Size(156, 21)
        Me.lbSpeed.TabIndex = 4
        Me.lbSpeed.Text = "Geschwindigkeit"
        Me.lbSpeed.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'cbVoices
        '
        Me.cbVoices.BackColor = System.Drawing.Color.Black
        Me.cbVoices.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cbVoices.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbVoices.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbVoices.ForeColor = System.Drawing.SystemColors.Window
        Me.cbVoices.FormattingEnabled = True
        Me.cbVoices.Location = New System.Drawing.Point(3, 4)
        Me.cbVoices.Name = "cbVoices"
        Me.cbVoices.Size = New System.Drawing.Size(156, 25)
        Me.cbVoices.TabIndex = 1
        '
        'lblVolume
        '
        Me.lblVolume.AutoSize = True
        Me.lblVolume.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblVolume.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lblVolume.Font = New System.Drawing.Font("Segoe UI Symbol", 12.0!)
        Me.lblVolume.ForeColor = System.Drawing.Color.White
        Me.lblVolume.Location = New System.Drawing.Point(3, 53)
        Me.lblVolume.Name = "lblVolume"
        Me.lblVolume.Size = New System.Drawing.Size(156, 21)
        Me.lblVolume.TabIndex = 3
        Me.lblVolume.Text = "Lautstärke"
        Me.lblVolume.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'tbVolume
        '
        Me.tbVolume.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tbVolume.Location = New System.Drawing.Point(3, 34)
        Me.tbVolume.Name = "tbVolume"
        Me.tbVolume.Size = New System.Drawing.Size(156, 16)
        Me.tbVolume.TabIndex = 2
        '
        'tbSpeed
        '
        Me.tbSpeed.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tbSpeed.Location = New System.Drawing.Point(3, 80)
        Me.tbSpeed.Name = "tbSpeed"
        Me.tbSpeed.Size = New System.Drawing.Size(156, 14)
        Me.tbSpeed.TabIndex = 2
        '
        'tbFontSize
        '
        Me.tbFontSize.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tbFontSize.Location = New System.Drawing.Point(3, 122)
        Me.tbFontSize.Maximum = 120
        Me.tbFontSize.Minimum = 6
        Me.tbFontSize.Name = "tbFontSize"
        Me.tbFontSize.Size = New System.Drawing.Size(156, 16)
        Me.tbFontSize.TabIndex = 5
        Me.tbFontSize.Value = 6
        '
        'pbPreview
        '
        Me.pbPreview.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pbPreview.Location = New System.Drawing.Point(3, 174)
        Me.pbPreview.Name = "pbPreview"
        Me.pbPreview.Size = New System.Drawing.Size(156, 127)
        Me.pbPreview.TabIndex = 4
        Me.pbPreview.TabStop = False
        '
        'rtbOCR
        '
        Me.rtbOCR.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.rtbOCR.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rtbOCR.Location = New System.Drawing.Point(3, 3)
        Me.rtbOCR.Name = "rtbOCR"
        Me.rtbOCR.ReadOnly = True
        Me.rtbOCR.Size = New System.Drawing.Size(752, 514)
        Me.rtbOCR.TabIndex = 2
        Me.rtbOCR.Text = ""
        '
        'Panel5
        '
        Me.Panel5.ColumnCount = 10
        Me.Panel5.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.002813!))
        Me.Panel5.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.002813!))
        Me.Panel5.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.002813!))
        Me.Panel5.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.002813!))
        Me.Panel5.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 14.772089!))
        Me.Panel5.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.2054024!))
        Me.Panel5.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.002813!))
        Me.Panel5.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.002813!))
        Me.Panel5.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.002813!))
        Me.Panel5.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.002813!))
        Me.Panel5.Controls.Add(Me.lblCulture, 0, 0)
        Me.Panel5.Controls.Add(Me.lbWWW, 1, 0)
        Me.Panel5.Controls.Add(Me.lbMode, 2, 0)
        Me.Panel5.Controls.Add(Me.lblPageFrom, 3, 0)
        Me.Panel5.Controls.Add(Me.btnTextImport, 4, 0)
        Me.Panel5.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel5.Location = New System.Drawing.Point(3, 529)
        Me.Panel5.Name = "Panel5"
        Me.Panel5.RowCount = 1
        Me.Panel5.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.Panel5.Size = New System.Drawing.Size(926, 13)
        Me.Panel5.TabIndex = 1
        '
        'lblCulture
        '
        Me.lblCulture.AutoSize = True
        Me.lblCulture.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblCulture.Font = New System.Drawing.Font("Segoe UI Symbol", 12.0!)
        Me.lblCulture.ForeColor = System.Drawing.Color.White
        Me.lblCulture.Location = New System.Drawing.Point(3, 0)
        Me.lblCulture.Name = "lblCulture"
        Me.lblCulture.Size = New System.Drawing.Size(86, 20)
        Me.lblCulture.TabIndex = 0
        Me.lblCulture.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lbWWW
        '
        Me.lbWWW.AutoSize = True
        Me.lbWWW.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbWWW.Font = New System.Drawing.Font("Segoe UI Symbol", 9.0!)
        Me.lbWWW.ForeColor = System.Drawing.Color.White
        Me.lbWWW.Location = New System.Drawing.Point(95, 0)
        Me.lbWWW.Name = "lbWWW"
        Me.lbWWW.Size = New System.Drawing.Size(86, 20)
        Me.lbWWW.TabIndex = 1
        Me.lbWWW.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lbMode
        '
        Me.lbMode.AutoSize = True
        Me.lbMode.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbMode.Font = New System.Drawing.Font("Segoe UI Symbol", 9.0!)
        Me.lbMode.ForeColor = System.Drawing.Color.White
        Me.lbMode.Location = New System.Drawing.Point(187, 0)
        Me.lbMode.Name = "lbMode"
        Me.lbMode.Size = New System.Drawing.Size(86, 20)
        Me.lbMode.TabIndex = 5
        Me.lbMode.Text = "Label1"
        Me.lbMode.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblPageFrom
        '
        Me.lblPageFrom.AutoSize = True
        Me.lblPageFrom.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblPageFrom.ForeColor = System.Drawing.Color.White
        Me.lblPageFrom.Location = New System.Drawing.Point(279, 0)
        Me.lblPageFrom.Name = "lblPageFrom"
        Me.lblPageFrom.Size = New System.Drawing.Size(86, 20)
        Me.lblPageFrom.TabIndex = 6
        Me.lblPageFrom.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnTextImport
        '
        Me.btnTextImport.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnTextImport.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnTextImport.Font = New System.Drawing.Font("Segoe UI Symbol", 9.0!)
        Me.btnTextImport.ForeColor = System.Drawing.Color.White
        Me.btnTextImport.Location = New System.Drawing.Point(371, 0)
        Me.btnTextImport.Margin = New System.Windows.Forms.Padding(3, 0, 3, 0)
        Me.btnTextImport.Name = "btnTextImport"
        Me.btnTextImport.Size = New System.Drawing.Size(131, 20)
        Me.btnTextImport.TabIndex = 7
        Me.btnTextImport.Text = "Text importieren"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.ClientSize = New System.Drawing.Size(932, 545)
        Me.Controls.Add(Me.TPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Form1"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.TPanel1.ResumeLayout(False)
        Me.TPanel2.ResumeLayout(False)
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        CType(Me.tbVolume, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.tbSpeed, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.tbFontSize, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbPreview, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel5.ResumeLayout(False)
        Me.Panel5.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TPanel1 As TableLayoutPanel
    Friend WithEvents TPanel2 As TableLayoutPanel
    Friend WithEvents Panel3 As TableLayoutPanel
End Class
