''' <summary>
''' Holds the world and the robots placed in it. World changes are passed on as ScenarioChanged, so
''' listeners need only watch the scenario.
''' </summary>
Public Class Scenario
    Public Event ScenarioChanged()

    Public Robots As New ArrayList

    Private pWorld As World
    Public Property World() As World
        Get
            Return pWorld
        End Get
        Set(ByVal Value As World)
            ' Detach from the old world first, or its WorldChanged would still raise
            ' ScenarioChanged after it is replaced.
            If Not pWorld Is Nothing Then RemoveHandler pWorld.WorldChanged, AddressOf WorldChangedHandler

            pWorld = Value
            ' Assigning Nothing gives a fresh World, so World is never Nothing after a set.
            If pWorld Is Nothing Then pWorld = New World

            RaiseEvent ScenarioChanged()

            AddHandler pWorld.WorldChanged, AddressOf WorldChangedHandler
        End Set
    End Property

    Private Sub WorldChangedHandler()
        'Passes on WorldChanged event of World as ScenarioChanged
        RaiseEvent ScenarioChanged()
    End Sub

    Public Sub NotifyChange()
        RaiseEvent ScenarioChanged()
    End Sub

    Public Environment As VirtualEnvironment

    Public Sub New()
        'Set default new world
        World = New World
        World.Width = 300 : World.Height = 200
    End Sub

    ''' <summary>
    ''' Creates a scenario with the default world and then reads the file over it.
    ''' </summary>
    Public Shared Function FromFile(ByVal FileName As String) As Scenario
        Dim LoadedScenario As New Scenario

        LoadedScenario.Load(FileName)

        Return LoadedScenario
    End Function

    ''' <summary>
    ''' Reads an INI-style file. "[scenario]" takes "world". Each "[robot]" takes "robot", "x", "y"
    ''' and "angle". Keys are case-insensitive and unknown keys are ignored.
    ''' </summary>
    Public Sub Load(ByVal FileName As String)
        Dim objStreamReader As New IO.StreamReader(AddFullPath(FileName, MainForm.InstallDir))
        Dim line As String
        Dim LastHeading As String
        Dim Keyword, Value As String
        Dim ThisRobot As Robot

        Do While objStreamReader.Peek() <> -1
            'Read each line from the file
            line = objStreamReader.ReadLine().Replace(Convert.ToChar(9), " ").Trim()
            'Check if line is not blank, or comment. (Disregard blank & comment lines)
            If line.Length > 0 And Not line.StartsWith("'") Then
                'Line is not blank or comment... Check for heading/variable

                If line.StartsWith("[") And line.EndsWith("]") Then
                    ' Headings are trimmed and lowercased, so "[ Robot ]" matches "robot".
                    LastHeading = line.Substring(1, line.Length - 2).Trim.ToLower
                    'Line is heading
                    If LastHeading = "robot" Then
                        'New robot
                        ThisRobot = New Robot(Me)
                        ' Every "[robot]" heading starts a new robot. Later robot keys apply to
                        ' the most recent one.
                        Robots.Add(ThisRobot)
                    End If
                ElseIf line.IndexOf("=") <> -1 Then
                    'Line is variable assignment
                    Keyword = line.Substring(0, line.IndexOf("=")).Trim.ToLower
                    ' The value is everything after the first "=", keeping its case. "a=b=c" gives
                    ' "b=c".
                    Value = line.Substring(line.IndexOf("=") + 1).Trim

                    'Select setting
                    If LastHeading = "scenario" Then
                        'Scenario settings
                        Select Case Keyword
                            Case "world"
                                ' Through the property, so the loaded world's changes raise
                                ' ScenarioChanged.
                                World = World.FromFile(Value)
                        End Select
                    ElseIf LastHeading = "robot" Then
                        'Robot settings
                        Select Case Keyword
                            Case "robot"
                                'Load robot from file
                                ThisRobot.Load(Value)
                            Case "x"
                                ThisRobot.LocX = Value
                            Case "y"
                                ThisRobot.LocY = Value
                            Case "angle"
                                ' The LocAngle setter brings the angle into 0 to below 360.
                                ThisRobot.LocAngle = Value
                        End Select
                    End If
                End If
            End If
        Loop

        'Close StremReader object
        objStreamReader.Close()

        RaiseEvent ScenarioChanged()
    End Sub

    ''' <summary>
    ''' Writes a file that Load reads back. The world goes into a world file of the same name
    ''' beside it, so that a world changed in the World Editor is kept too.
    ''' </summary>
    Public Sub Save(ByVal FileName As String)
        Dim WorldFile As String = IO.Path.ChangeExtension(IO.Path.GetFullPath(FileName), ".world")
        pWorld.Save(WorldFile)

        Dim objStreamWriter As New IO.StreamWriter(FileName)
        objStreamWriter.WriteLine("[scenario]")
        objStreamWriter.WriteLine("world = " & WorldFile)
        For Each ThisRobot As Robot In Robots
            objStreamWriter.WriteLine()
            objStreamWriter.WriteLine("[robot]")
            objStreamWriter.WriteLine("robot = " & ThisRobot.FileName)
            objStreamWriter.WriteLine("x = " & ThisRobot.LocX)
            objStreamWriter.WriteLine("y = " & ThisRobot.LocY)
            objStreamWriter.WriteLine("angle = " & ThisRobot.LocAngle)
        Next
        objStreamWriter.Close()
    End Sub
End Class
