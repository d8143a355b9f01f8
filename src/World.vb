''' <summary>
''' The ground that robots drive on: its size, its background picture and whether robots are kept
''' inside it. Any change raises WorldChanged.
''' </summary>
Public Class World
    ''' <summary>
    ''' Every setter raises WorldChanged, even when the new value equals the old one. FromFile sets
    ''' the backing fields directly, so loading a world raises nothing.
    ''' </summary>
    Public Event WorldChanged()

    ''' <summary>
    ''' These are in world units. MainForm.ViewScale divides the view's client size by them and
    ''' falls back to a scale of 1 when either is zero or less.
    ''' </summary>
    Private pWidth As Integer, pHeight As Integer
    Private pBackground As String = ""
    Private pFinite As Boolean

    Public Property Width() As Integer
        Get
            Return pWidth
        End Get
        Set(ByVal Value As Integer)
            pWidth = Value
            RaiseEvent WorldChanged()
        End Set
    End Property

    Public Property Height() As Integer
        Get
            Return pHeight
        End Get
        Set(ByVal Value As Integer)
            pHeight = Value
            RaiseEvent WorldChanged()
        End Set
    End Property

    ''' <summary>
    ''' The background image file, resolved under MainForm.InstallDir when it is not rooted.
    ''' </summary>
    Public Property Background() As String
        Get
            Return pBackground
        End Get
        Set(ByVal Value As String)
            pBackground = Value
            RaiseEvent WorldChanged()
        End Set
    End Property

    Public Property Finite() As Boolean
        Get
            Return pFinite
        End Get
        Set(ByVal Value As Boolean)
            pFinite = Value
            RaiseEvent WorldChanged()
        End Set
    End Property

    ''' <summary>
    ''' Reads a "[world]" section with width, height, background and finite.
    ''' </summary>
    Public Shared Function FromFile(ByVal FileName As String) As World
        Dim LoadedWorld As New World
        ' A relative name is read from under the install folder, so "Data/test.world" works
        ' wherever the process was started.
        Dim objStreamReader As New IO.StreamReader(AddFullPath(FileName, MainForm.InstallDir))
        Dim line, LastHeading, Keyword, Value As String

        Do While objStreamReader.Peek() <> -1
            ' Tabs become spaces before trimming, so indented headings, keys and "'" comment lines
            ' are still recognised.
            line = objStreamReader.ReadLine().Replace(Convert.ToChar(9), " ").Trim()
            If line.Length > 0 And Not line.StartsWith("'") Then
                If line.StartsWith("[") And line.EndsWith("]") Then
                    LastHeading = line.Substring(1, line.Length - 2).Trim.ToLower
                ElseIf line.IndexOf("=") <> -1 And LastHeading = "world" Then
                    ' Only the keyword is lowercased. The value keeps its case, so a background
                    ' path comes back exactly as written.
                    Keyword = line.Substring(0, line.IndexOf("=")).Trim.ToLower
                    Value = line.Substring(line.IndexOf("=") + 1).Trim
                    Select Case Keyword
                        Case "width"
                            LoadedWorld.pWidth = CInt(Value)
                        Case "height"
                            LoadedWorld.pHeight = CInt(Value)
                        Case "background"
                            LoadedWorld.pBackground = Value
                        Case "finite"
                            ' Only the words PrefIsYes accepts turn Finite on; "no" or any unknown
                            ' word gives False.
                            LoadedWorld.pFinite = PrefIsYes(Value)
                    End Select
                End If
            End If
        Loop
        objStreamReader.Close()

        Return LoadedWorld
    End Function

    ''' <summary>
    ''' Writes the four keys FromFile reads, so a saved world loads back the same. Unlike FromFile,
    ''' FileName is used as given, and Background is written unresolved.
    ''' </summary>
    Public Sub Save(ByVal FileName As String)
        Dim objStreamWriter As New IO.StreamWriter(FileName)
        objStreamWriter.WriteLine("[world]")
        objStreamWriter.WriteLine("width = " & pWidth)
        objStreamWriter.WriteLine("height = " & pHeight)
        objStreamWriter.WriteLine("background = " & pBackground)
        objStreamWriter.WriteLine("finite = " & IIf(pFinite, "yes", "no"))
        objStreamWriter.Close()
    End Sub
End Class

''' <summary>
''' A place and heading in the world.
''' </summary>
Public Class Location
    ''' <summary>
    ''' LocAngle is in degrees. MainForm passes it to RotateTransform and converts it with /180*PI
    ''' when hit-testing clicks.
    ''' </summary>
    Public LocX As Single, LocY As Single, LocAngle As Single

    Public Sub New(ByVal LocX As Single, ByVal LocY As Single, ByVal LocAngle As Single)
        Me.LocX = LocX
        Me.LocY = LocY
        Me.LocAngle = LocAngle
    End Sub
End Class
