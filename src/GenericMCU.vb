''' <summary>
''' Turns a chip name into a simulated microcontroller, and defines the memory cell and abstract
''' base that all chip models share. MCUFactory reads the chip's family through ChipInfo and picks
''' the matching subclass. A RAMLocation lets chip code read through an optional Read hook and
''' reports value changes through its Changed event. GenericMCU starts program loading whenever
''' ProgramFile is set.
''' </summary>
Public Class MCUFactory
    Public Shared Function GetMCU(ByVal ChipName As String) As GenericMCU
        Dim RobotChip As New ChipInfo(ChipName)

        ' Families other than 14 and 16 give Nothing, and Robot.Load reports that as a warning.
        If RobotChip.ChipFamily = 14 Then
            Return New PIC14MCU(ChipName, RobotChip)
        ElseIf RobotChip.ChipFamily = 16 Then
            Return New PIC16MCU(ChipName, RobotChip)
        Else
            Return Nothing
        End If
    End Function
End Class

Public Class RAMLocation
    Public Event Changed(ByVal sender As Object)
    Private pValue As Byte

    Public SFR As SFRVar

    Public Property RawValue() As Byte
        'Returns value without triggering ReadDelegate
        Get
            Return pValue
        End Get
        Set(ByVal Value As Byte)
            pValue = Value
        End Set
    End Property

    Public Property Value() As Byte
        Get
            ' The hook runs before pValue is returned, so it can refresh the stored byte first,
            ' for example through RawValue, without raising Changed.
            If Not Read Is Nothing Then Read(Me)
            Return pValue
        End Get
        Set(ByVal Value As Byte)
            ' Writing the byte that is already stored raises no Changed event.
            If Value <> pValue Then
                pValue = Value
                RaiseEvent Changed(Me)
            End If
        End Set
    End Property

    Public Delegate Sub ReadDelegate(ByVal sender As Object)
    Public Read As ReadDelegate
End Class

Public MustInherit Class GenericMCU
    Public ID As String, IsProgrammable As Boolean

    Private pProgramFile As String
    Public Property ProgramFile() As String
        Get
            Return pProgramFile
        End Get
        Set(ByVal Value As String)
            pProgramFile = Value
            ' Assigning the property loads the program at once through the subclass's LoadProgram.
            LoadProgram(pProgramFile)
        End Set
    End Property

    Public MustOverride Sub LoadProgram(ByVal ProgramName As String)

    Default Public MustOverride ReadOnly Property Pin(ByVal ID As String) As ConnectionPoint
    Public MustOverride ReadOnly Property CPUTime() As Single
    Public MustOverride Sub ResetCPUTime()
    Public MustOverride Sub Operate(ByVal OpTime As Single)
    Public MustOverride Sub Reset()
End Class
