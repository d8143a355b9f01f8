''' <summary>
''' Base of every device that can be placed on a robot. LocX and LocY are the device's place on
''' the robot, in the robot's units.
''' </summary>
Public MustInherit Class GenericPeripheral
    Public ID As String
    Public Owner As Robot
    Public LocX As Single, LocY As Single

    Public MustOverride Sub ReadAttribute(ByVal NameIn As String, ByVal Value As String)
    Public MustOverride Sub Operate()
    Public MustOverride Sub Reset()
    Default Public MustOverride ReadOnly Property Pin(ByVal ID As String) As ConnectionPoint
    Public MustOverride ReadOnly Property RedrawNeeded() As Boolean
    Public MustOverride Sub Paint(ByVal g As Graphics, ByVal robotMMPerPixel As Single)

    ''' <summary>
    ''' Takes the attributes that every device has: name, x and y. Returns False for any other.
    ''' </summary>
    Protected Function ReadGenAttribute(ByVal NameIn As String, ByVal Value As String) As Boolean
        Select Case NameIn.Trim.ToLower
            Case "name"
                ' Robot.Load compares lowercased IDs.
                ID = Value.Trim.ToLower
            Case "x"
                LocX = CSng(Value)
            Case "y"
                LocY = CSng(Value)
            Case Else
                Return False
        End Select
        Return True
    End Function
End Class

''' <summary>
''' Makes the device named in a robot file's "[device = type]" heading.
''' </summary>
Public Class PeripheralFactory
    Public Shared Function GetPeripheral(ByVal Type As String, ByVal Owner As Robot) As GenericPeripheral
        Dim Peri As GenericPeripheral
        Select Case Type.Trim.ToLower
            Case "led"
                Peri = New LEDPeripheral
                Peri.Owner = Owner
            Case "button"
                Peri = New ButtonPeripheral(Owner)
            Case "drive"
                Peri = New DrivePeripheral(Owner)
            Case "keypad"
                Peri = New KeypadPeripheral(Owner)
            Case Else
                Return Nothing
        End Select
        Return Peri
    End Function
End Class
