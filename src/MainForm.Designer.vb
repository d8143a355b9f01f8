Partial Class MainForm

    Friend mainMenu As System.Windows.Forms.MenuStrip
    Friend fileMenu As System.Windows.Forms.ToolStripMenuItem
    Friend openScenarioItem As System.Windows.Forms.ToolStripMenuItem
    Friend saveScenarioItem As System.Windows.Forms.ToolStripMenuItem
    Friend loadProgramItem As System.Windows.Forms.ToolStripMenuItem
    Friend editWorldItem As System.Windows.Forms.ToolStripMenuItem
    Friend exitItem As System.Windows.Forms.ToolStripMenuItem
    Friend simulationMenu As System.Windows.Forms.ToolStripMenuItem
    Friend runItem As System.Windows.Forms.ToolStripMenuItem
    Friend stopItem As System.Windows.Forms.ToolStripMenuItem
    Friend resetItem As System.Windows.Forms.ToolStripMenuItem
    Friend worldView As System.Windows.Forms.PictureBox
    Friend simTimer As System.Windows.Forms.Timer
    Friend scenarioChooser As System.Windows.Forms.OpenFileDialog
    Friend scenarioSaver As System.Windows.Forms.SaveFileDialog
    Friend programChooser As System.Windows.Forms.OpenFileDialog

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Me.mainMenu = New System.Windows.Forms.MenuStrip()
        Me.fileMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.openScenarioItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.saveScenarioItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.loadProgramItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editWorldItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.exitItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.simulationMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.runItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.stopItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.resetItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.worldView = New System.Windows.Forms.PictureBox()
        Me.simTimer = New System.Windows.Forms.Timer()
        Me.scenarioChooser = New System.Windows.Forms.OpenFileDialog()
        Me.scenarioSaver = New System.Windows.Forms.SaveFileDialog()
        Me.programChooser = New System.Windows.Forms.OpenFileDialog()
        Me.mainMenu.SuspendLayout()
        CType(Me.worldView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'mainMenu
        '
        Me.mainMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.fileMenu, Me.simulationMenu})
        Me.mainMenu.Name = "mainMenu"
        '
        'fileMenu
        '
        Me.fileMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.openScenarioItem, Me.saveScenarioItem, Me.loadProgramItem, Me.editWorldItem, Me.exitItem})
        Me.fileMenu.Text = "&File"
        Me.openScenarioItem.Text = "&Open Scenario..."
        AddHandler Me.openScenarioItem.Click, AddressOf Me.OpenScenarioClick
        Me.saveScenarioItem.Text = "&Save Scenario..."
        AddHandler Me.saveScenarioItem.Click, AddressOf Me.SaveScenarioClick
        Me.loadProgramItem.Text = "&Load Program..."
        AddHandler Me.loadProgramItem.Click, AddressOf Me.LoadProgramClick
        Me.editWorldItem.Text = "Edit &World..."
        AddHandler Me.editWorldItem.Click, AddressOf Me.EditWorldClick
        Me.exitItem.Text = "E&xit"
        AddHandler Me.exitItem.Click, AddressOf Me.ExitClick
        '
        'simulationMenu
        '
        Me.simulationMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.runItem, Me.stopItem, Me.resetItem})
        Me.simulationMenu.Text = "&Simulation"
        Me.runItem.Text = "&Run"
        AddHandler Me.runItem.Click, AddressOf Me.RunClick
        Me.stopItem.Text = "S&top"
        AddHandler Me.stopItem.Click, AddressOf Me.StopClick
        Me.resetItem.Text = "R&eset"
        AddHandler Me.resetItem.Click, AddressOf Me.ResetClick
        '
        'worldView
        '
        Me.worldView.BackColor = System.Drawing.Color.Black
        Me.worldView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.worldView.Name = "worldView"
        Me.worldView.TabStop = False
        AddHandler Me.worldView.Paint, AddressOf Me.WorldViewPaint
        AddHandler Me.worldView.MouseDown, AddressOf Me.WorldViewMouseDown
        AddHandler Me.worldView.MouseUp, AddressOf Me.WorldViewMouseUp
        AddHandler Me.worldView.Resize, AddressOf Me.WorldViewResize
        '
        'simTimer
        '
        Me.simTimer.Interval = 20
        AddHandler Me.simTimer.Tick, AddressOf Me.SimTimerTick
        '
        'scenarioChooser, scenarioSaver, programChooser
        '
        Me.scenarioChooser.Filter = "Scenario files|*.scenario|All files|*.*"
        Me.scenarioChooser.Title = "Open Scenario"
        Me.scenarioSaver.Filter = "Scenario files|*.scenario|All files|*.*"
        Me.scenarioSaver.Title = "Save Scenario"
        Me.programChooser.Filter = "Intel HEX files|*.hex|All files|*.*"
        Me.programChooser.Title = "Load Program"
        '
        'MainForm
        '
        Me.ClientSize = New System.Drawing.Size(640, 480)
        Me.Controls.Add(Me.worldView)
        Me.Controls.Add(Me.mainMenu)
        Me.MainMenuStrip = Me.mainMenu
        Me.Name = "MainForm"
        Me.Text = "Robot Simulator"
        Me.mainMenu.ResumeLayout(False)
        Me.mainMenu.PerformLayout()
        CType(Me.worldView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
