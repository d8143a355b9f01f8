''' <summary>
''' Models a push button whose single output ConnectionPoint switches between a pressed and a
''' released pair of pull-up and pull-down values. The constructor subscribes to the owning Robot's
''' Clicked event. A mouse-down within Diameter of the peripheral's location applies the pressed
''' pair, and a mouse-up there applies the released pair. Reset also applies the released pair, and
''' ReadAttribute fills both pairs.
''' </summary>
Public Class ButtonPeripheral
    Inherits GenericPeripheral

    Private Diameter As Single
    Private PullUpOn, PullDownOn As Single
    Private PullUpOff, PullDownOff As Single
    Private Output As New ConnectionPoint

    Public Sub New(ByVal Owner As Robot)
        Me.Owner = Owner
        AddHandler Owner.Clicked, AddressOf ClickHandler
    End Sub

    Public Overrides Sub ReadAttribute(ByVal NameIn As String, ByVal Value As String)
        If ReadGenAttribute(NameIn, Value) Then Exit Sub
        Select Case NameIn.Trim.ToLower
            Case "diameter"
                Diameter = CSng(Value)
            ' pullup and pulldown set the pressed and released value together, while the on/off
            ' variants set just one, so a later pullupon changes only the pressed value.
            Case "pullup"
                PullUpOn = CSng(Value)
                PullUpOff = CSng(Value)
            Case "pulldown"
                PullDownOn = CSng(Value)
                PullDownOff = CSng(Value)
            Case "pullupon"
                PullUpOn = CSng(Value)
            Case "pulldownon"
                PullDownOn = CSng(Value)
            Case "pullupoff"
                PullUpOff = CSng(Value)
            Case "pulldownoff"
                PullDownOff = CSng(Value)
        End Select
    End Sub

    Public Overrides Sub Operate()
    End Sub

    Public Overrides Sub Reset()
        Output.PullDown = PullDownOff
        Output.PullUp = PullUpOff
    End Sub

    Default Public Overrides ReadOnly Property Pin(ByVal ID As String) As ConnectionPoint
        Get
            ' Every pin ID maps to the one output, so any name wires to it.
            Return Output
        End Get
    End Property

    Public Overrides ReadOnly Property RedrawNeeded() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Sub Paint(ByVal g As System.Drawing.Graphics, ByVal robotMMPerPixel As Single)
    End Sub

    Private Sub ClickHandler(ByVal LocX As Single, ByVal LocY As Single, ByVal ClickType As RobotClickType)
        ' This is the straight-line distance from the click to the peripheral's LocX/LocY: with
        ' the peripheral at (10,10) and a click at (13,14) it is 5, which counts as a hit when
        ' Diameter is 5 or more.
        Dim Distance As Single = Math.Sqrt((Me.LocX - LocX) ^ 2 + (Me.LocY - LocY) ^ 2)
        If Distance <= Diameter Then
            If ClickType = RobotClickType.MouseDown Then
                ButtonPressed()
            ElseIf ClickType = RobotClickType.MouseUp Then
                ButtonReleased()
            End If
        End If
    End Sub

    Public Sub ButtonPressed()
        Output.PullDown = PullDownOn
        Output.PullUp = PullUpOn
    End Sub

    Public Sub ButtonReleased()
        Output.PullDown = PullDownOff
        Output.PullUp = PullUpOff
    End Sub

End Class
