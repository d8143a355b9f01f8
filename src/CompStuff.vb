''' <summary>
''' Models an LED wired to a simulated pin network and draws it lit or dark. LEDPeripheral reads its
''' size, glow and colours from text attributes and paints by the voltage on its single pin. Each
''' ConnectionPoint carries its own pull-up and pull-down resistances and joins one shared
''' Connection. The Connection combines the resistances of all its points in parallel and applies a
''' divider against a 5 volt supply to get one voltage, which it caches until a pull value or its
''' membership changes. The remaining classes only hold field data for chip options, pins, memory
''' pages and special-function registers.
''' </summary>
Public Class LEDPeripheral
    Inherits GenericPeripheral


    Private Anode As New ConnectionPoint()

    ' Appearance properties
    Private ColourOff As Color
    Private ColourOn As Color
    Private LEDSize As Integer
    Private GlowSize As Integer
    Private GlowAlpha As Integer

    ' Paint Lib goodness
    Private mainBrushOff As Brush
    Private mainBrushOn As Brush
    Private glowBrush As Brush
    Private halfGlowBrush As Brush
    Private Enum Drawn
        Undrawn
        Light
        Dark
    End Enum
    ''' <summary>
    ''' Records what Paint last drew so RedrawNeeded can report a change; starting as Undrawn makes
    ''' the first check return True whether the pin is high or low.
    ''' </summary>
    Private LastDrawnState As Drawn = Drawn.Undrawn


    Overloads Overrides Sub ReadAttribute(ByVal NameIn As String, ByVal Value As String)
        ' The generic handler gets first refusal; only names it rejects reach the cases below.
        If ReadGenAttribute(NameIn, Value) Then Exit Sub ' Generic attribute handler got it

        ' Peripheral-specific attribute
        Dim name As String = NameIn.Trim().ToLower()
        Select Case name
            Case "size"
                LEDSize = CInt(Value)
            Case "glow"
                GlowSize = CInt(Value)
            Case "glowalpha"
                GlowAlpha = CInt(Value)
            Case "colouron"
                ' The value is split into three two-character pairs, taken in order as red, green
                ' and blue, each converted by Other2Dec with base 16, so "FF8000" gives the pairs
                ' "FF", "80" and "00"; a value shorter than six characters makes Substring throw.
                ColourOn = Color.FromArgb(Other2Dec(Value.Substring(0, 2), 16), _
                                          Other2Dec(Value.Substring(2, 2), 16), _
                                          Other2Dec(Value.Substring(4, 2), 16))
            Case "colouroff"
                ColourOff = Color.FromArgb(Other2Dec(Value.Substring(0, 2), 16), _
                                           Other2Dec(Value.Substring(2, 2), 16), _
                                           Other2Dec(Value.Substring(4, 2), 16))
        End Select
    End Sub

    Overloads Overrides Sub Operate()
        ' Nothing happens here
    End Sub

    Overloads Overrides Sub Reset()
        ' Nothing happens here
    End Sub

    ''' <summary>
    ''' Any ID returns the same Anode, so every pin name refers to the one pin.
    ''' </summary>
    Default Overloads Overrides ReadOnly Property Pin(ByVal ID As String) As ConnectionPoint
        Get
            Return Anode
        End Get
    End Property

    Public Overrides ReadOnly Property RedrawNeeded() As Boolean
        Get
            ' Only a voltage strictly above 4 counts as lit, so the result is True exactly when
            ' the state on screen no longer matches the pin.
            If Anode.GetVoltage > 4 Then
                Return (LastDrawnState <> Drawn.Light)
            Else
                Return (LastDrawnState <> Drawn.Dark)
            End If
        End Get
    End Property

    Overrides Sub Paint(ByVal g As Graphics, ByVal robotMMPerPixel As Single)
        ' Calculate screen coordinates for main LED & glow
        Dim CentreX As Integer = CInt(LocX / robotMMPerPixel)
        Dim CentreY As Integer = CInt(LocY / robotMMPerPixel)
        Dim LEDPixels As Integer = CInt(LEDSize / robotMMPerPixel)
        Dim GlowPixels As Integer = CInt(GlowSize / robotMMPerPixel)
        ' Sizes are in millimetres and are scaled to pixels, then each circle is centred on
        ' the location. For example, GlowSize 20 at 0.5 mm per pixel gives GlowPixels 40 and
        ' HalfGlowPixels 20, with the inner glow's corner 10 pixels up and left of centre.
        Dim HalfGlowPixels As Integer = CInt(GlowSize / 2 / robotMMPerPixel)
        Dim LEDLeft As Integer = CInt(CentreX - LEDPixels / 2)
        Dim LEDTop As Integer = CInt(CentreY - LEDPixels / 2)
        Dim GlowLeft As Integer = CInt(CentreX - GlowPixels / 2)
        Dim GlowTop As Integer = CInt(CentreY - GlowPixels / 2)
        Dim HalfGlowLeft As Integer = CInt(CentreX - GlowPixels / 4)
        Dim HalfGlowTop As Integer = CInt(CentreY - GlowPixels / 4)
        ' The brushes are Nothing until the first failed fill, and the catch is what creates them
        ' from the colours read so far; the state is not recorded on that pass, so RedrawNeeded
        ' stays True and the next Paint draws normally.
        Try
            ' Draw shapes using the paint library
            If Anode.GetVoltage > 4 Then
                ' The smaller, denser inner glow goes down first, then the wider half-alpha glow
                ' over it, then the solid LED on top.
                g.FillEllipse(halfGlowBrush, HalfGlowLeft, HalfGlowTop, HalfGlowPixels, HalfGlowPixels)
                g.FillEllipse(glowBrush, GlowLeft, GlowTop, GlowPixels, GlowPixels)
                g.FillEllipse(mainBrushOn, LEDLeft, LEDTop, LEDPixels, LEDPixels)
                LastDrawnState = Drawn.Light
            Else
                g.FillEllipse(mainBrushOff, LEDLeft, LEDTop, LEDPixels, LEDPixels)
                LastDrawnState = Drawn.Dark
            End If
        Catch
            mainBrushOn = New SolidBrush(ColourOn)
            mainBrushOff = New SolidBrush(ColourOff)
            ' The outer glow uses half the configured alpha, so GlowAlpha 200 gives 100 outside
            ' and 200 for the inner glow.
            glowBrush = New SolidBrush(Color.FromArgb(CInt(GlowAlpha / 2), ColourOn))
            halfGlowBrush = New SolidBrush(Color.FromArgb(GlowAlpha, ColourOn))
        End Try
    End Sub

End Class

' Pin connection points
Public Class ConnectionPoint
    Public Name As String
    Public ID As Object

    Private pPullUp As Integer
    Public Property PullUp() As Integer
        Get
            Return pPullUp
        End Get
        Set(ByVal Value As Integer)
            ' Only a real change clears the attached Connection's cached voltage; on an unattached
            ' point the value is just stored.
            If pPullUp <> Value Then
                pPullUp = Value
                If Not Me.Attached Is Nothing Then
                    Me.Attached.VoltageUnchanged = False
                End If
            End If
        End Set
    End Property

    Private pPullDown As Integer
    Public Property PullDown() As Integer
        Get
            Return pPullDown
        End Get
        Set(ByVal Value As Integer)
            If pPullDown <> Value Then
                pPullDown = Value
                If Not Me.Attached Is Nothing Then
                    Me.Attached.VoltageUnchanged = False
                End If
            End If
        End Set
    End Property

    Public Owner As Object
    Public Attached As Connection

    Public Function GetVoltage() As Single
        ' A point not yet added to a Connection reads 0 volts and reports no attached pull.
        If Attached Is Nothing Then Return 0
        Return Attached.GetVoltage
    End Function
    Public Function GetAttachedPullUp() As Single
        If Attached Is Nothing Then Return 0
        ' Passing Me leaves out this point's own resistance, giving what the rest of the net
        ' presents to it.
        Return Attached.GetTotalPullUp(Me)
    End Function
    Public Function GetAttachedPullDown() As Single
        If Attached Is Nothing Then Return 0
        Return Attached.GetTotalPullDown(Me)
    End Function
End Class

' Specifies which pins are attached together
Public Class Connection
    ''' <summary>
    ''' AddPoint does not check for duplicates, so a point added twice is listed twice and its
    ''' resistance counts twice in parallel.
    ''' </summary>
    Private Points As New System.Collections.ArrayList()
    ''' <summary>
    ''' True while OldVoltage is current; cleared by the pull setters here and on attached points
    ''' and by AddPoint, and set by GetVoltage.
    ''' </summary>
    Public VoltageUnchanged As Boolean
    Private OldVoltage As Single
    Public tempPoints As New System.Collections.ArrayList()

    Private pPullDown As Integer = 0
    Public Property PullDown() As Integer
        Get
            Return pPullDown
        End Get
        Set(ByVal Value As Integer)
            ' Unlike the ConnectionPoint setters, this clears the cache even when the value is
            ' unchanged.
            pPullDown = Value
            VoltageUnchanged = False
        End Set
    End Property

    Private pPullUp As Integer = 0
    Public Property PullUp() As Integer
        Get
            Return pPullUp
        End Get
        Set(ByVal Value As Integer)
            pPullUp = Value
            VoltageUnchanged = False
        End Set
    End Property


    Public Sub AddPoint(ByVal newPoint As ConnectionPoint)
        If newPoint Is Nothing Then Return
        Me.Points.Add(newPoint)
        newPoint.Attached = Me
        VoltageUnchanged = False
    End Sub
    Function GetTotalPullUp(Optional ByVal IgnorePoint As ConnectionPoint = Nothing) As Integer
        ' Calculate pull up by connecting points in parallel:
        ' If points A,B,C are attached, then
        ' 1/total = 1/A + 1/B + 1/C

        Dim point As ConnectionPoint
        Dim total As Single = 0
        For Each point In Me.Points
            ' Compared by reference; with the default Nothing no point is skipped, since AddPoint
            ' never stores Nothing.
            If (point Is IgnorePoint) Then Continue For
            If (point.PullUp > 0) Then total += (1 / point.PullUp)
        Next
        If (Me.pPullUp > 0) Then total += (1 / Me.pPullUp)

        ' Pulls of 1000 and 1000 sum to 0.002, giving 500; with no positive pulls the total stays
        ' 0, meaning no pull at all, and CInt rounds the result to an integer.
        If (total > 0) Then total = 1 / total
        Return CInt(total)
    End Function
    Function GetTotalPullDown(Optional ByVal IgnorePoint As ConnectionPoint = Nothing) As Integer
        ' Calculate pull down by connecting points in parallel:
        ' If points A,B,C are attached, then
        ' 1/total = 1/A + 1/B + 1/C

        Dim point As ConnectionPoint
        Dim total As Single = 0
        For Each point In Me.Points
            If (point Is IgnorePoint) Then Continue For
            If (point.PullDown > 0) Then total += (1 / point.PullDown)
        Next
        If (Me.pPullDown > 0) Then total += (1 / Me.pPullDown)

        If (total > 0) Then total = 1 / total
        Return CInt(total)
    End Function
    Function GetVoltage() As Single
        ' Returns the cached value until some change clears the flag.
        If Me.VoltageUnchanged Then Return OldVoltage
        Dim point As ConnectionPoint
        Const VCC As Single = 5

        Dim swPullUp, swPullDown As Single

        swPullUp = 0
        swPullDown = 0
        For Each point In Me.Points
            If (point.PullUp > 0) Then swPullUp += (1 / point.PullUp)
            If (point.PullDown > 0) Then swPullDown += (1 / point.PullDown)
        Next

        If (Me.pPullUp > 0) Then swPullUp += (1 / Me.pPullUp)
        If (Me.pPullDown > 0) Then swPullDown += (1 / Me.pPullDown)

        ' A side with no pull counts as a near-maximum Single resistance, so the other side sets
        ' the voltage almost alone; with no pulls anywhere both sides are equal and the result is
        ' 2.5 volts, and their sum still fits in a Single.
        If (swPullUp = 0) Then
            swPullUp = 1.7014117E+38F
        Else
            swPullUp = 1 / swPullUp
        End If
        If (swPullDown = 0) Then
            swPullDown = 1.7014117E+38F
        Else
            swPullDown = 1 / swPullDown
        End If

        ' Voltage divider formula
        Me.OldVoltage = (swPullDown / (swPullUp + swPullDown)) * VCC

        ' Set only after OldVoltage is stored, so later calls reuse this result.
        Me.VoltageUnchanged = True

        Return Me.OldVoltage
    End Function


End Class

' Chip Config Options
Public Class ChipConfigOption
    Public Name As String
    Public Options() As String
End Class

' Chip Pin info
Public Class ChipPinInfo
    Public PinNo As Integer
    Public PinName As String
    Public PortName As String
    ''' <summary>
    ''' Starts at -1 rather than 0, so a pin whose bit was never set is not mistaken for bit 0.
    ''' </summary>
    Public PortBit As Integer = -1
    Public PinFunctions() As String
    Public Sub New(ByVal PinNo As Integer)
        Me.PinNo = PinNo
    End Sub
End Class

' Mem page info
Public Class MemPageInfo
    Public StartLoc, EndLoc As Integer
End Class

' SFRVar
Public Class SFRVar
    Public Name As String
    Public Location As Integer
    Public IsPort As Boolean
    Public IsPortDir As Boolean
    Public OtherVar As SFRVar ' Linked Port<->Portdir
    Public Sub New(ByVal Name As String, ByVal Location As Integer)
        Me.Name = Name
        Me.Location = Location
    End Sub
End Class

' SFRVarBit
Public Class SFRVarBit
    Public Name As String
    ''' <summary>
    ''' Holds the register's name as text, not a reference to an SFRVar.
    ''' </summary>
    Public Var As String
    Public Bit As Integer
    Public Sub New(ByVal Name As String, ByVal Var As String, ByVal Bit As Integer)
        Me.Name = Name
        Me.Var = Var
        Me.Bit = Bit
    End Sub

End Class
