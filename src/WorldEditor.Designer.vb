Partial Class WorldEditor

    Private worldPreview As System.Windows.Forms.PictureBox
    Private worldWidth As System.Windows.Forms.NumericUpDown
    Private label1 As System.Windows.Forms.Label
    Private sizeGroup As System.Windows.Forms.GroupBox
    Private buttonBrowse As System.Windows.Forms.Button
    Private worldHeight As System.Windows.Forms.NumericUpDown
    Private labelPreview As System.Windows.Forms.Label
    Private buttonOK As System.Windows.Forms.Button
    Private label2 As System.Windows.Forms.Label
    Private labelFile As System.Windows.Forms.Label
    Private buttonCancel As System.Windows.Forms.Button
    Private backGroup As System.Windows.Forms.GroupBox
    Private backgroundChooser As System.Windows.Forms.OpenFileDialog
    Private fileName As System.Windows.Forms.TextBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Me.fileName = New System.Windows.Forms.TextBox()
        Me.backgroundChooser = New System.Windows.Forms.OpenFileDialog()
        Me.backGroup = New System.Windows.Forms.GroupBox()
        Me.buttonCancel = New System.Windows.Forms.Button()
        Me.labelFile = New System.Windows.Forms.Label()
        Me.label2 = New System.Windows.Forms.Label()
        Me.buttonOK = New System.Windows.Forms.Button()
        Me.labelPreview = New System.Windows.Forms.Label()
        Me.worldHeight = New System.Windows.Forms.NumericUpDown()
        Me.buttonBrowse = New System.Windows.Forms.Button()
        Me.sizeGroup = New System.Windows.Forms.GroupBox()
        Me.label1 = New System.Windows.Forms.Label()
        Me.worldWidth = New System.Windows.Forms.NumericUpDown()
        Me.worldPreview = New System.Windows.Forms.PictureBox()
        Me.backGroup.SuspendLayout()
        CType(Me.worldHeight, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.sizeGroup.SuspendLayout()
        CType(Me.worldWidth, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'fileName
        '
        Me.fileName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fileName.Location = New System.Drawing.Point(8, 48)
        Me.fileName.Name = "fileName"
        Me.fileName.Size = New System.Drawing.Size(200, 21)
        Me.fileName.TabIndex = 5
        Me.fileName.Text = ""
        AddHandler Me.fileName.TextChanged, AddressOf Me.FileNameTextChanged
        '
        'backgroundChooser
        '
        Me.backgroundChooser.Filter = "Image files|*.bmp;*.wmf;*.ico;*.jpg;*.jpeg;*.gif;*.png|All files|*.*"
        Me.backgroundChooser.Title = "Open Background Picture"
        AddHandler Me.backgroundChooser.FileOk, AddressOf Me.BackgroundChooserFileOk
        '
        'backGroup
        '
        Me.backGroup.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.backGroup.Controls.Add(Me.worldPreview)
        Me.backGroup.Controls.Add(Me.labelPreview)
        Me.backGroup.Controls.Add(Me.buttonBrowse)
        Me.backGroup.Controls.Add(Me.fileName)
        Me.backGroup.Controls.Add(Me.labelFile)
        Me.backGroup.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.backGroup.Location = New System.Drawing.Point(128, 8)
        Me.backGroup.Name = "backGroup"
        Me.backGroup.Size = New System.Drawing.Size(296, 328)
        Me.backGroup.TabIndex = 1
        Me.backGroup.TabStop = False
        Me.backGroup.Text = "World Background"
        '
        'buttonCancel
        '
        Me.buttonCancel.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.buttonCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.buttonCancel.Location = New System.Drawing.Point(224, 344)
        Me.buttonCancel.Name = "buttonCancel"
        Me.buttonCancel.Size = New System.Drawing.Size(96, 24)
        Me.buttonCancel.TabIndex = 3
        Me.buttonCancel.Text = "Cancel"
        '
        'labelFile
        '
        Me.labelFile.Location = New System.Drawing.Point(8, 24)
        Me.labelFile.Name = "labelFile"
        Me.labelFile.Size = New System.Drawing.Size(40, 23)
        Me.labelFile.TabIndex = 4
        Me.labelFile.Text = "File:"
        Me.labelFile.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'label2
        '
        Me.label2.Location = New System.Drawing.Point(8, 80)
        Me.label2.Name = "label2"
        Me.label2.Size = New System.Drawing.Size(80, 23)
        Me.label2.TabIndex = 1
        Me.label2.Text = "Height (mm):"
        Me.label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'buttonOK
        '
        Me.buttonOK.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.buttonOK.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.buttonOK.Location = New System.Drawing.Point(112, 344)
        Me.buttonOK.Name = "buttonOK"
        Me.buttonOK.Size = New System.Drawing.Size(96, 24)
        Me.buttonOK.TabIndex = 2
        Me.buttonOK.Text = "OK"
        AddHandler Me.buttonOK.Click, AddressOf Me.ButtonOKClick
        '
        'labelPreview
        '
        Me.labelPreview.Location = New System.Drawing.Point(8, 80)
        Me.labelPreview.Name = "labelPreview"
        Me.labelPreview.Size = New System.Drawing.Size(64, 23)
        Me.labelPreview.TabIndex = 7
        Me.labelPreview.Text = "Preview:"
        Me.labelPreview.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'worldHeight
        '
        Me.worldHeight.Location = New System.Drawing.Point(16, 104)
        Me.worldHeight.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.worldHeight.Name = "worldHeight"
        Me.worldHeight.Size = New System.Drawing.Size(80, 21)
        Me.worldHeight.TabIndex = 3
        Me.worldHeight.Value = New Decimal(New Integer() {200, 0, 0, 0})
        '
        'buttonBrowse
        '
        Me.buttonBrowse.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.buttonBrowse.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.buttonBrowse.Location = New System.Drawing.Point(216, 49)
        Me.buttonBrowse.Name = "buttonBrowse"
        Me.buttonBrowse.Size = New System.Drawing.Size(72, 24)
        Me.buttonBrowse.TabIndex = 6
        Me.buttonBrowse.Text = "Browse ..."
        AddHandler Me.buttonBrowse.Click, AddressOf Me.ButtonBrowseClick
        '
        'sizeGroup
        '
        Me.sizeGroup.Controls.Add(Me.worldHeight)
        Me.sizeGroup.Controls.Add(Me.worldWidth)
        Me.sizeGroup.Controls.Add(Me.label2)
        Me.sizeGroup.Controls.Add(Me.label1)
        Me.sizeGroup.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.sizeGroup.Location = New System.Drawing.Point(8, 8)
        Me.sizeGroup.Name = "sizeGroup"
        Me.sizeGroup.Size = New System.Drawing.Size(112, 136)
        Me.sizeGroup.TabIndex = 0
        Me.sizeGroup.TabStop = False
        Me.sizeGroup.Text = "World Size"
        '
        'label1
        '
        Me.label1.Location = New System.Drawing.Point(8, 24)
        Me.label1.Name = "label1"
        Me.label1.Size = New System.Drawing.Size(80, 23)
        Me.label1.TabIndex = 0
        Me.label1.Text = "Width (mm):"
        Me.label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'worldWidth
        '
        Me.worldWidth.Location = New System.Drawing.Point(16, 48)
        Me.worldWidth.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.worldWidth.Name = "worldWidth"
        Me.worldWidth.Size = New System.Drawing.Size(80, 21)
        Me.worldWidth.TabIndex = 2
        Me.worldWidth.Value = New Decimal(New Integer() {300, 0, 0, 0})
        '
        'worldPreview
        '
        Me.worldPreview.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.worldPreview.BackColor = System.Drawing.Color.Black
        Me.worldPreview.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.worldPreview.Location = New System.Drawing.Point(8, 105)
        Me.worldPreview.Name = "worldPreview"
        Me.worldPreview.Size = New System.Drawing.Size(280, 215)
        Me.worldPreview.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.worldPreview.TabIndex = 8
        Me.worldPreview.TabStop = False
        '
        'WorldEditor
        '
        Me.AcceptButton = Me.buttonOK
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 14)
        Me.CancelButton = Me.buttonCancel
        Me.ClientSize = New System.Drawing.Size(432, 382)
        Me.Controls.Add(Me.buttonCancel)
        Me.Controls.Add(Me.buttonOK)
        Me.Controls.Add(Me.sizeGroup)
        Me.Controls.Add(Me.backGroup)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "WorldEditor"
        Me.ShowInTaskbar = False
        Me.Text = "World Editor"
        Me.backGroup.ResumeLayout(False)
        CType(Me.worldHeight, System.ComponentModel.ISupportInitialize).EndInit()
        Me.sizeGroup.ResumeLayout(False)
        CType(Me.worldWidth, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
