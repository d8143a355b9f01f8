''' <summary>
''' The main window with the example scenario, and saving a scenario.
''' </summary>
Public Class MainFormTests
    <Fact>
    Public Sub RunMovesTheExampleRobotWhileItsButtonIsHeld()
        Dim Form As New MainForm
        Form.CurrentScenario = Scenario.FromFile("Scenarios/example.scenario")
        Form.Show()
        Dim Example As Robot = Form.CurrentScenario.Robots(0)
        Dim Led As GenericPeripheral = Example.GetPeripheral("led")
        Dim StartY As Single = Example.LocY
        ' Beside it, a robot like it that drives in reverse from the start
        Dim Reverse As Robot = Robot.FromFile(Form.CurrentScenario, "Data/reverse.robot")
        Reverse.LocX = 100
        Reverse.LocY = StartY
        Form.CurrentScenario.Robots.Add(Reverse)

        ' The button is at (30, 60) on the robot, which stands upright with its centre at (300, 200).
        Dim Scale As Single = Math.Min(Form.worldView.ClientSize.Width / 600, Form.worldView.ClientSize.Height / 400)
        Form.ClickRobot(300 * Scale, 220 * Scale, RobotClickType.MouseDown)
        Form.runItem.PerformClick()
        Dim Watch As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        Do While Example.LocY > StartY - 5 And Watch.ElapsedMilliseconds < 20000
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        Loop
        Form.stopItem.PerformClick()
        Form.Close()

        ' Angle 0 faces up, so forward is toward smaller Y.
        Assert.True(Example.LocY <= StartY - 5)
        Assert.Equal(300.0!, Example.LocX, 3)
        Assert.True(Led.Pin("anode").GetVoltage() > 4)
        ' Reverse gathers speed as forward does, so both have come as far.
        Assert.InRange(Reverse.LocY - StartY, StartY - Example.LocY - 0.5!, StartY - Example.LocY + 0.5!)
    End Sub

    <Fact>
    Public Sub SaveThenLoadGivesBackTheWorldAndRobots()
        Dim Saved As Scenario = Scenario.FromFile("Scenarios/example.scenario")
        ' A world as the World Editor gives it
        Dim Edited As New World
        Edited.Width = 900
        Edited.Height = 700
        Edited.Background = "Worlds/example.png"
        Edited.Finite = True
        Saved.World = Edited
        Dim Moved As Robot = Saved.Robots(0)
        Moved.LocX = 123.5
        Moved.LocY = 45
        Moved.LocAngle = 270

        Dim FileName As String = IO.Path.Combine(IO.Path.GetTempPath(), "saved.scenario")
        Saved.Save(FileName)
        Dim Loaded As Scenario = Scenario.FromFile(FileName)
        Dim Changed As Boolean = False
        AddHandler Loaded.ScenarioChanged, Sub() Changed = True

        Assert.Equal(900, Loaded.World.Width)
        Assert.Equal(700, Loaded.World.Height)
        Assert.Equal("Worlds/example.png", Loaded.World.Background)
        Assert.True(Loaded.World.Finite)
        ' An edit of the loaded world reaches the scenario's listeners.
        Loaded.World.Finite = False
        Assert.True(Changed)
        Assert.Equal(1, Loaded.Robots.Count)
        Dim Back As Robot = Loaded.Robots(0)
        Assert.Equal("Robots/example.robot", Back.FileName)
        Assert.Equal(New Single() {123.5, 45, 270}, New Single() {Back.LocX, Back.LocY, Back.LocAngle})
    End Sub
End Class
