''' <summary>
''' Loads a chip program from the test data and runs it through the chip's own Operate.
''' </summary>
Friend Module TestChips
    Friend Function DataFile(ByVal Name As String) As String
        Return IO.Path.Combine(MainForm.InstallDir, "Data", Name)
    End Function

    Friend Function RunChip(ByVal ChipName As String, ByVal HexName As String, ByVal Microseconds As Single) As GenericPicMCU
        Dim Chip As GenericPicMCU = MCUFactory.GetMCU(ChipName)
        Chip.LoadProgram(DataFile(HexName))
        Chip.Operate(Microseconds)
        Return Chip
    End Function

    Friend Function Reg(ByVal Chip As GenericPicMCU, ByVal Address As Integer) As Integer
        Return Chip.pDataMem(Address).RawValue
    End Function

    ''' <summary>
    ''' The registers from 0x20 on, where the test programs leave their results.
    ''' </summary>
    Friend Function Regs(ByVal Chip As GenericPicMCU, ByVal Count As Integer) As Integer()
        Return Enumerable.Range(&H20, Count).Select(Function(a) Reg(Chip, a)).ToArray()
    End Function
End Module

''' <summary>
''' An I2C master on two wires with pull-ups, polling the chip between each change of a line.
''' </summary>
Friend Class I2CMaster
    Private SDA As New ConnectionPoint, SCL As New ConnectionPoint
    Private Chip As GenericPicMCU

    Public Sub New(ByVal SDAPin As ConnectionPoint, ByVal SCLPin As ConnectionPoint, ByVal Chip As GenericPicMCU)
        Me.Chip = Chip
        For Each Pair As ConnectionPoint() In {New ConnectionPoint() {SDAPin, SDA}, New ConnectionPoint() {SCLPin, SCL}}
            Dim Wire As New Connection
            Wire.PullUp = 10000
            Wire.AddPoint(Pair(0))
            Wire.AddPoint(Pair(1))
        Next
        Chip.Operate(50)
    End Sub

    Private Sub SetLine(ByVal Line As ConnectionPoint, ByVal High As Boolean)
        Line.PullDown = If(High, 0, 100)
        Chip.Operate(50)
    End Sub

    Public Sub Start()
        SetLine(SDA, False)
        SetLine(SCL, False)
    End Sub

    Public Sub [Stop]()
        SetLine(SDA, False)
        SetLine(SCL, True)
        SetLine(SDA, True)
    End Sub

    ''' <summary>
    ''' Clocks out eight bits and a ninth clock, and says whether the slave pulled SDA low for it.
    ''' </summary>
    Public Function SendByte(ByVal Value As Integer) As Boolean
        Dim i As Integer
        For i = 7 To 0 Step -1
            SetLine(SDA, (Value >> i) And 1)
            SetLine(SCL, True)
            SetLine(SCL, False)
        Next
        SetLine(SDA, True)
        Dim Acknowledged As Boolean = SDA.GetVoltage() < 1
        SetLine(SCL, True)
        SetLine(SCL, False)
        Return Acknowledged
    End Function

    ''' <summary>
    ''' Clocks in eight bits from the slave, then acknowledges them or not on the ninth clock.
    ''' </summary>
    Public Function ReadByte(ByVal Acknowledge As Boolean) As Integer
        Dim i As Integer, Value As Integer = 0
        For i = 7 To 0 Step -1
            SetLine(SDA, True)
            SetLine(SCL, True)
            Value = Value * 2 + If(SDA.GetVoltage() > 4, 1, 0)
            SetLine(SCL, False)
        Next
        SetLine(SDA, Not Acknowledge)
        SetLine(SCL, True)
        SetLine(SCL, False)
        Return Value
    End Function
End Class
