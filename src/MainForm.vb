''' <summary>
''' The main window: shows the scenario's world and robots, runs the simulation and passes mouse
''' presses on to the robot under the pointer.
''' </summary>
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The folder that the program runs from, which holds the data folders.
    ''' </summary>
    Public Shared InstallDir As String = AppDomain.CurrentDomain.BaseDirectory

    ' The simulated time in microseconds. Each Robot.Operate is 12 of them.
    Private Shared SimTime As Long

    Private pScenario As Scenario
    Private WorldImage As Image
    Private LastClicked As Robot

    ''' <summary>
    ''' The simulated time in milliseconds.
    ''' </summary>
    Public Shared Function GetSimTime() As Long
        Return SimTime \ 1000
    End Function

    <STAThread()> Public Shared Sub Main(ByVal Args() As String)
        Application.EnableVisualStyles()
        Dim Form As New MainForm
        If Args.Length > 0 Then Form.CurrentScenario = Scenario.FromFile(Args(0))
        Application.Run(Form)
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        CurrentScenario = New Scenario
    End Sub

    Public Property CurrentScenario() As Scenario
        Get
            Return pScenario
        End Get
        Set(ByVal Value As Scenario)
            simTimer.Enabled = False
            If Not pScenario Is Nothing Then RemoveHandler pScenario.ScenarioChanged, AddressOf ScenarioChangedHandler
            pScenario = Value
            LastClicked = Nothing
            AddHandler pScenario.ScenarioChanged, AddressOf ScenarioChangedHandler
            For Each OneRobot As Robot In pScenario.Robots
                AddHandler OneRobot.RobotChanged, AddressOf RobotChangedHandler
            Next
            ScenarioChangedHandler()
        End Set
    End Property

    Private Sub ScenarioChangedHandler()
        ' The background is loaded again, since the world or its picture may have changed.
        WorldImage = Nothing
        Dim Background As String = pScenario.World.Background
        If Not Background Is Nothing Then Background = AddFullPath(Background, InstallDir)
        If Not Background Is Nothing AndAlso IO.File.Exists(Background) Then WorldImage = Image.FromFile(Background)
        worldView.Invalidate()
    End Sub

    Private Sub RobotChangedHandler()
        worldView.Invalidate()
    End Sub

    ''' <summary>
    ''' World units to pixels, so that the whole world fits the view.
    ''' </summary>
    Private Function ViewScale() As Single
        If pScenario.World.Width <= 0 Or pScenario.World.Height <= 0 Then Return 1
        Return Math.Min(worldView.ClientSize.Width / pScenario.World.Width, _
                        worldView.ClientSize.Height / pScenario.World.Height)
    End Function

    Private Sub WorldViewPaint(ByVal sender As Object, ByVal e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        Dim Scale As Single = ViewScale()
        g.ScaleTransform(Scale, Scale)
        If Not WorldImage Is Nothing Then
            g.DrawImage(WorldImage, 0, 0, pScenario.World.Width, pScenario.World.Height)
        End If
        ' Each robot is drawn centred on its place and turned to its heading.
        For Each OneRobot As Robot In pScenario.Robots
            If OneRobot.TextureImage Is Nothing Then Continue For
            Dim State As Drawing2D.GraphicsState = g.Save()
            g.TranslateTransform(OneRobot.LocX, OneRobot.LocY)
            g.RotateTransform(OneRobot.LocAngle)
            g.DrawImage(OneRobot.TextureImage, New RectangleF(-OneRobot.Width / 2, -OneRobot.Height / 2, OneRobot.Width, OneRobot.Height))
            g.Restore(State)
        Next
    End Sub

    Private Sub WorldViewResize(ByVal sender As Object, ByVal e As EventArgs)
        worldView.Invalidate()
    End Sub

    Private Sub WorldViewMouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        ClickRobot(e.X, e.Y, RobotClickType.MouseDown)
    End Sub

    Private Sub WorldViewMouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        ClickRobot(e.X, e.Y, RobotClickType.MouseUp)
    End Sub

    ''' <summary>
    ''' Turns a point of the view into the robot's own coordinates, from its top-left corner and
    ''' turned with it, and clicks the first robot that the point falls on.
    ''' </summary>
    Friend Sub ClickRobot(ByVal ViewX As Single, ByVal ViewY As Single, ByVal ClickType As RobotClickType)
        Dim DX, DY, RobotX, RobotY, Angle As Single
        Dim Scale As Single = ViewScale()
        For Each OneRobot As Robot In pScenario.Robots
            DX = ViewX / Scale - OneRobot.LocX
            DY = ViewY / Scale - OneRobot.LocY
            Angle = OneRobot.LocAngle / 180 * Math.PI
            RobotX = DX * Math.Cos(Angle) + DY * Math.Sin(Angle) + OneRobot.Width / 2
            RobotY = -DX * Math.Sin(Angle) + DY * Math.Cos(Angle) + OneRobot.Height / 2
            If RobotX >= 0 And RobotX <= OneRobot.Width And RobotY >= 0 And RobotY <= OneRobot.Height Then
                LastClicked = OneRobot
                OneRobot.Click(RobotX, RobotY, ClickType)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Advances every robot by the simulated time of one tick, 12 microseconds a step.
    ''' </summary>
    Private Sub SimTimerTick(ByVal sender As Object, ByVal e As EventArgs)
        Dim i As Integer
        For i = 1 To simTimer.Interval * 1000 \ 12
            For Each OneRobot As Robot In pScenario.Robots
                OneRobot.Operate()
            Next
            SimTime += 12
        Next
        worldView.Invalidate()
    End Sub

    Private Sub OpenScenarioClick(ByVal sender As Object, ByVal e As EventArgs)
        If scenarioChooser.ShowDialog(Me) = DialogResult.OK Then
            CurrentScenario = Scenario.FromFile(scenarioChooser.FileName)
        End If
    End Sub

    Private Sub SaveScenarioClick(ByVal sender As Object, ByVal e As EventArgs)
        If scenarioSaver.ShowDialog(Me) = DialogResult.OK Then pScenario.Save(scenarioSaver.FileName)
    End Sub

    Private Sub LoadProgramClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim Target As Robot = LastClicked
        If Target Is Nothing And pScenario.Robots.Count > 0 Then Target = pScenario.Robots(0)
        If Target Is Nothing Then Exit Sub
        If programChooser.ShowDialog(Me) = DialogResult.OK Then Target.LoadProgram(programChooser.FileName)
    End Sub

    Private Sub EditWorldClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim Editor As New WorldEditor
        Editor.World = pScenario.World
        Editor.ShowDialog(Me)
        If Editor.Accepted Then
            ' The editor has no setting for Finite, so the world keeps its own.
            Dim EditedWorld As World = Editor.World
            EditedWorld.Finite = pScenario.World.Finite
            pScenario.World = EditedWorld
        End If
    End Sub

    Private Sub ExitClick(ByVal sender As Object, ByVal e As EventArgs)
        Close()
    End Sub

    Private Sub RunClick(ByVal sender As Object, ByVal e As EventArgs)
        simTimer.Enabled = True
    End Sub

    Private Sub StopClick(ByVal sender As Object, ByVal e As EventArgs)
        simTimer.Enabled = False
    End Sub

    Private Sub ResetClick(ByVal sender As Object, ByVal e As EventArgs)
        For Each OneRobot As Robot In pScenario.Robots
            OneRobot.Reset()
        Next
        worldView.Invalidate()
    End Sub
End Class
