''' <summary>
''' Simulates a two-sided drive. Each Operate call reads the four direction inputs and moves the
''' left and right wheel speeds toward MaxSpeed, -MaxSpeed or zero over the simulated time since the
''' previous call. It then moves the owning Robot by a distance and heading change derived from the
''' averaged speeds. The first Operate after construction or Reset only records the time, so motion
''' starts with the second call. Stats come from ReadAttribute, and the inputs are exposed through
''' Pin as lf, rf, lr and rr.
''' </summary>
Public Class DrivePeripheral
    Inherits GenericPeripheral

    Private BaseType As String

    'These are stats
    Private Accel, Decel As Single
    Private MaxSpeed As Single
    Private MaxAngleChange As Single
    Private LF, RF, LR, RR As ConnectionPoint 'Left Forward, Left Reverse,
    'Right Forward, Right Reverse, and the logic inputs go here

    Private LeftSpeed As Single
    Private RightSpeed As Single

    ''' <summary>
    ''' Zero means no time baseline yet, and Reset puts it back to zero.
    ''' </summary>
    Private LastTimeRun As Long = 0

    Public Overrides Sub ReadAttribute(ByVal NameIn As String, ByVal Value As String)
        If ReadGenAttribute(NameIn, Value) Then Exit Sub
        Select Case NameIn.Trim.ToLower
            Case "type"
                BaseType = Value
            Case "maxspeed"
                MaxSpeed = CSng(Value)
            Case "acceleration"
                Accel = CSng(Value)
            Case "deceleration"
                Decel = CSng(Value)
            Case "maxanglechange"
                MaxAngleChange = CSng(Value)
        End Select
    End Sub

    Public Overrides Sub Operate()
        If LastTimeRun = 0 Then
            LastTimeRun = MainForm.GetSimTime()
            Exit Sub
        End If
        ' Elapsed simulated time, with every rate below taken per 1000 of these units.
        Dim TimeDiff As Integer = CInt(MainForm.GetSimTime() - LastTimeRun)
        Dim LFVoltage As Integer = LF.GetVoltage()
        Dim RFVoltage As Integer = RF.GetVoltage()
        Dim LRVoltage As Integer = LR.GetVoltage()
        Dim RRVoltage As Integer = RR.GetVoltage()
        Dim OldLeft As Single = LeftSpeed
        Dim OldRight As Single = RightSpeed
        ' Acceleration fades as speed nears MaxSpeed in the driven direction: with Accel 100,
        ' MaxSpeed 200 and speed 100, it is 50 per 1000 time units forward. Reverse mirrors it.
        Dim LeftForwardAccel As Single = (1 - LeftSpeed / MaxSpeed) * Accel
        Dim RightForwardAccel As Single = (1 - RightSpeed / MaxSpeed) * Accel
        ' A side counts as driven only when exactly one of its two inputs is at 4 or more; both
        ' high or both low falls to the coasting branch.
        If LFVoltage >= 4 And LRVoltage < 4 Then 'Then and not else so one wheel can
            If LeftSpeed < MaxSpeed Then 'be fast go forward and one reverse
                LeftSpeed += LeftForwardAccel * (TimeDiff / 1000)
                If LeftSpeed > MaxSpeed Then LeftSpeed = MaxSpeed
            End If
        ElseIf LFVoltage < 4 And LRVoltage >= 4 Then
            If LeftSpeed > -MaxSpeed Then
                LeftSpeed -= (1 + LeftSpeed / MaxSpeed) * Accel * (TimeDiff / 1000)
                If LeftSpeed < -MaxSpeed Then LeftSpeed = -MaxSpeed
            End If
        Else
            If LeftSpeed > 0 Then
                ' Coasting lowers speed linearly without crossing zero: with Decel 50 and TimeDiff
                ' 500, a speed of 10 would drop by 25, so it is clamped to 0 instead of reaching
                ' -15.
                LeftSpeed -= Decel * (TimeDiff / 1000)
                If LeftSpeed < 0 Then LeftSpeed = 0
            ElseIf LeftSpeed < 0 Then
                LeftSpeed += Decel * (TimeDiff / 1000)
                If LeftSpeed > 0 Then LeftSpeed = 0
            End If
        End If
        If RFVoltage >= 4 And RRVoltage < 4 Then
            If RightSpeed < MaxSpeed Then
                RightSpeed += RightForwardAccel * (TimeDiff / 1000)
                If RightSpeed > MaxSpeed Then RightSpeed = MaxSpeed
            End If
        ElseIf RFVoltage < 4 And RRVoltage >= 4 Then
            If RightSpeed > -MaxSpeed Then
                RightSpeed -= (1 + RightSpeed / MaxSpeed) * Accel * (TimeDiff / 1000)
                If RightSpeed < -MaxSpeed Then RightSpeed = -MaxSpeed
            End If
        Else
            If RightSpeed > 0 Then
                RightSpeed -= Decel * (TimeDiff / 1000)
                If RightSpeed < 0 Then RightSpeed = 0
            ElseIf RightSpeed < 0 Then
                RightSpeed += Decel * (TimeDiff / 1000)
                If RightSpeed > 0 Then RightSpeed = 0
            End If
        End If
        ' Averaging the old and new speeds approximates the motion over a step in which the speed
        ' changed.
        Dim AvgLeft As Single = (LeftSpeed + OldLeft) / 2
        Dim AvgRight As Single = (RightSpeed + OldRight) / 2
        ' Turn in degrees grows with the speed difference and shrinks with Owner.Width, and it is
        ' positive when the left side is faster: AvgLeft 10, AvgRight 0, TimeDiff 10 and Width 100
        ' give 100 / 314.16 * 360, about 114.6.
        Dim angleChange As Single = CSng((AvgLeft - AvgRight) * TimeDiff / _
        (Math.PI * Owner.Width) * 360) '(wd) * pi rad/circle = dist/rad
        'rad/dist = 1/((wd) * pi) * speeddiff * time / 1000
        '= rad/sec = rad/mm
        'rad / mm = 360 deg/rad
        'so deg/sec = rad/dist * speeddiff * time / 1000
        Dim Dist As Single = ((AvgLeft + AvgRight) / 2) * TimeDiff
        ' A MaxAngleChange of 0, the constructor's default, leaves the turn unlimited. Otherwise
        ' the cap grows with wheel speed up to the full rate: with MaxSpeed 200, averages 50 and
        ' -50, MaxAngleChange 90 and TimeDiff 1000, Scale is 0.5 and the turn is held within ±45.
        If MaxAngleChange > 0 Then
            Dim Scale As Single = 1 / MaxSpeed * (Math.Abs(AvgLeft) + Math.Abs(AvgRight))
            If Scale > 1 Then Scale = 1
            Dim newChange As Single = MaxAngleChange * (TimeDiff / 1000) * Scale
            If angleChange > newChange Then
                angleChange = newChange
            ElseIf angleChange < -newChange Then
                angleChange = -newChange
            End If
        End If
        LastTimeRun = MainForm.GetSimTime()
        Owner.Move(Dist, angleChange)
    End Sub


    Public Overrides Sub Reset()
        LeftSpeed = 0
        RightSpeed = 0
        LastTimeRun = 0
    End Sub

    Default Public Overrides ReadOnly Property Pin(ByVal ID As String) As ConnectionPoint
        Get
            ' IDs are trimmed and compared case-insensitively, and an unknown ID returns Nothing.
            Select Case ID.Trim.ToLower
                Case "lf"
                    Return LF
                Case "rf"
                    Return RF
                Case "lr"
                    Return LR
                Case "rr"
                    Return RR
            End Select
        End Get
    End Property

    Public Overrides ReadOnly Property RedrawNeeded() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overloads Overrides Sub Paint(ByVal g As System.Drawing.Graphics, ByVal robotMMPerPixel As Single)
    End Sub

    Public Sub New(ByVal Owner As Robot)
        Me.Owner = Owner
        LF = New ConnectionPoint
        RF = New ConnectionPoint
        LR = New ConnectionPoint
        RR = New ConnectionPoint
        MaxAngleChange = 0
        ' Reset puts the speeds and LastTimeRun into their starting state.
        Reset()
    End Sub
End Class
