''' <summary>
''' Small helpers for the robot, world and scenario files.
''' </summary>
Public Module Utils
    ''' <summary>
    ''' A rooted path stays as it is. Any other path is taken as relative to Dir, which may end in
    ''' "/" or not.
    ''' </summary>
    Public Function AddFullPath(ByVal File As String, ByVal Dir As String) As String
        If IO.Path.IsPathRooted(File) Then Return File
        Return IO.Path.Combine(Dir, File)
    End Function

    ''' <summary>
    ''' Reads Text as a number in Base, e.g. "FF" in base 16 gives 255.
    ''' </summary>
    Public Function Other2Dec(ByVal Text As String, ByVal Base As Integer) As Integer
        Return Convert.ToInt32(Text.Trim, Base)
    End Function

    ''' <summary>
    ''' A yes/no setting: "yes", "y", "true" and "1" are yes, anything else is no.
    ''' </summary>
    Public Function PrefIsYes(ByVal Value As String) As Boolean
        Select Case Value.Trim.ToLower
            Case "yes", "y", "true", "1"
                Return True
        End Select
        Return False
    End Function
End Module
