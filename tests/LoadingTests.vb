''' <summary>
''' Loading robots, chips, programs and worlds, and the wiring and movement that they rest on.
''' </summary>
Public Class LoadingTests
    Private Function LoadTestRobot() As Robot
        ' A fresh Scenario for each call keeps one test's robot state out of the others.
        Return Robot.FromFile(New Scenario, "Data/test.robot")
    End Function

    <Fact>
    Public Sub RobotFileLoadsProcessorsPeripheralsAndWires()
        Dim TestRobot As Robot = LoadTestRobot()
        Assert.Equal(1, TestRobot.Processors.Count)
        Assert.Equal(4, TestRobot.Peripherals.Count)
        Dim Chip As GenericPicMCU = TestRobot.GetCPU("main")
        Assert.IsType(Of PIC14MCU)(Chip)
        ' Assert.Same on Attached shows that both pins sit on one Connection object, i.e. they are
        ' wired together.
        Assert.Same(Chip.Pin("PORTB.2").Attached, TestRobot.GetPeripheral("led").Pin("anode").Attached)
        Assert.Same(Chip.Pin("PORTB.1").Attached, TestRobot.GetPeripheral("drive").Pin("lf").Attached)
        ' The button's wire has a pull-up of its own, so the released button's pin reads high.
        Assert.Equal(5.0!, Chip.Pin("PORTB.0").GetVoltage())
        Assert.NotNull(TestRobot.TextureImage)
        ' Once the LED has drawn on it, a new texture still takes the old one's place.
        Assert.Equal(60, TestRobot.TextureImage.Width)
        TestRobot.Texture = "../Worlds/example.png"
        Assert.Equal(600, TestRobot.TextureImage.Width)
    End Sub

    <Fact>
    Public Sub ChipInfoAndMCUFactoryOnBothChipsAndAChipWithoutFile()
        ' ChipInfo lowercases the name before building the file path, so "18f4550" below finds its
        ' file as well as "16F877A" does.
        Dim Mid As New ChipInfo("16F877A")
        Assert.Equal(14, Mid.ChipFamily)
        Assert.Equal(&H94, Mid.GetSFRLoc("SSPSTAT"))
        Assert.Equal(2, Mid.GetSFRBit("R", "SSPSTAT").Bit)
        ' An empty register name matches any register. Naming PIE1 below gives Nothing because
        ' SSPIF belongs to PIR1.
        Assert.Equal("PIR1", Mid.GetSFRBit("SSPIF", "").Var)
        Assert.Equal(-1, Mid.GetSFRLoc("SSPCON1"))
        Assert.Null(Mid.GetSFRBit("SSPIF", "PIE1"))
        Assert.IsType(Of PIC14MCU)(MCUFactory.GetMCU("16F877A"))

        Dim High As New ChipInfo("18f4550")
        Assert.Equal(16, High.ChipFamily)
        Assert.Equal(8.0!, High.IntOscMHz)
        Assert.Equal(High.GetSFRBit("TMR0IF", "INTCON").Bit, High.GetSFRBit("T0IF", "INTCON").Bit)
        Dim SDA As ChipPinInfo = Nothing
        For Each Pin As ChipPinInfo In High.PinList
            ' The pin is found by its function list. Its "RB0" entry matches "R[A-Z]#", which
            ' gives PortName "PORTB" and PortBit 0.
            If Array.IndexOf(Pin.PinFunctions, "SDA") >= 0 Then SDA = Pin
        Next
        Assert.Equal("PORTB", SDA.PortName)
        Assert.Equal(0, SDA.PortBit)
        Assert.IsType(Of PIC16MCU)(MCUFactory.GetMCU("18F4550"))

        ' With no data file, ChipFamily keeps its default of 0 and the factory returns Nothing.
        Assert.Equal(0, New ChipInfo("16F999").ChipFamily)
        Assert.Null(MCUFactory.GetMCU("16F999"))
    End Sub

    <Fact>
    Public Sub IntelHexFileKeepsConfigurationBytesOffTheCode()
        Dim Hex As New IntelHexFile(DataFile("arith16.hex"))
        ' movlw 0x7F at address 0, and the configuration bytes at 0x300000
        Assert.Equal(&H7F, Hex.GetByte(0, -1))
        ' A PIC18 instruction word is stored low byte first, so movlw 0x7F (0x0E7F) puts 0x7F at
        ' byte 0 and 0x0E at byte 1.
        Assert.Equal(&HE, Hex.GetByte(1, -1))
        ' This byte sits beyond 16-bit addresses. It is reached through an extended linear address
        ' record of 0x0030, i.e. 0x0030 * 65536 = 0x300000.
        Assert.Equal(&H1F, Hex.GetByte(&H300002, -1))
        Assert.Equal(-1, Hex.GetByte(&H1000, -1))
    End Sub

    <Fact>
    Public Sub WorldFileLoads()
        Dim Loaded As World = World.FromFile("Data/test.world")
        Assert.Equal(800, Loaded.Width)
        Assert.Equal(600, Loaded.Height)
        ' Background is kept as written in the file and not resolved against the install folder.
        Assert.Equal("Worlds/example.png", Loaded.Background)
        Assert.True(Loaded.Finite)
    End Sub

    <Fact>
    Public Sub WireVoltageComesFromItsPulls()
        Dim Wire As New Connection
        Dim A As New ConnectionPoint, B As New ConnectionPoint
        Wire.AddPoint(A)
        Wire.AddPoint(B)
        ' With no pulls at all the wire sits at the midpoint, 2.5 V.
        Assert.Equal(2.5!, Wire.GetVoltage())
        Wire.PullUp = 10000
        Assert.Equal(5.0!, B.GetVoltage())
        A.PullDown = 10000
        ' An equal 10 k pull-up and pull-down divide the 5 V in half.
        Assert.Equal(2.5!, B.GetVoltage())
        B.PullUp = 10000
        ' The wire's 10 k and B's 10 k pull-ups in parallel give 10000 * 10000 / 20000 = 5000.
        Assert.Equal(5000, Wire.GetTotalPullUp(A))
        Assert.Equal(10000, B.GetAttachedPullUp())
    End Sub

    <Fact>
    Public Sub ButtonFollowsClicksOnIt()
        Dim TestRobot As Robot = LoadTestRobot()
        Dim Pin As ConnectionPoint = TestRobot.GetCPU("main").Pin("PORTB.0")
        TestRobot.Click(40, 60, RobotClickType.MouseDown)
        Assert.True(Pin.GetVoltage() < 1)
        TestRobot.Click(45, 60, RobotClickType.MouseUp)
        Assert.True(Pin.GetVoltage() < 1)
        TestRobot.Click(30, 65, RobotClickType.MouseUp)
        Assert.Equal(5.0!, Pin.GetVoltage())
    End Sub

    <Fact>
    Public Sub KeypadKeyJoinsRowToColumn()
        Dim TestRobot As Robot = LoadTestRobot()
        Dim Keypad As GenericPeripheral = TestRobot.GetPeripheral("keypad")
        TestRobot.Operate()
        Assert.True(Keypad.Pin("col1").GetVoltage() < 1)
        ' The second column's key in the first row leaves the first column alone.
        TestRobot.Click(30, 35, RobotClickType.MouseDown)
        TestRobot.Operate()
        Assert.True(Keypad.Pin("col1").GetVoltage() < 1)
        ' (10, 35) is the first column's key in the first row, so it joins that row to col1 and
        ' lifts it above 4 V.
        TestRobot.Click(10, 35, RobotClickType.MouseDown)
        TestRobot.Operate()
        Assert.True(Keypad.Pin("col1").GetVoltage() > 4)
        TestRobot.Click(10, 35, RobotClickType.MouseUp)
        TestRobot.Operate()
        Assert.True(Keypad.Pin("col1").GetVoltage() < 1)
    End Sub

    <Fact>
    Public Sub MoveStaysInAFiniteWorldAndWorldLocationTurnsWithTheRobot()
        Dim Owner As New Scenario
        Owner.World.Finite = True
        Dim Mover As New Robot(Owner)
        Mover.Width = 20
        Mover.Height = 20
        Mover.LocX = 100
        Mover.LocY = 100
        ' Angle 0 faces up, so moving 30 at angle 0 takes LocY from 100 to 70.
        Mover.Move(30, 0)
        Assert.Equal(70.0!, Mover.LocY, 3)
        ' Moving 500 at angle 90 heads toward larger X. A plain 100 + 500 would give 600, but the
        ' finite world holds the robot at 300, and Y stays 70.
        Mover.Move(500, 90)
        Assert.Equal(300.0!, Mover.LocX, 3)
        Assert.Equal(70.0!, Mover.LocY, 3)
        ' At heading 90 the offset of 10 lands at 300 + 10 = 310 with Y unchanged, and the angle 5
        ' adds to the heading: 90 + 5 = 95.
        Dim Place As Location = Mover.GetWorldLocation(10, 0, 5)
        Assert.Equal(310.0!, Place.LocX, 3)
        Assert.Equal(70.0!, Place.LocY, 3)
        Assert.Equal(95.0!, Place.LocAngle, 3)
    End Sub
End Class
