''' <summary>
''' A PIC18F4550 running its programs: the instruction groups, Timer0 and its interrupt, a port
''' driving a wire and the MSSP module as an I2C slave.
''' </summary>
Public Class EighteenTests
    <Fact>
    Public Sub ArithmeticSetsCarryDigitCarryZeroOverflowAndNegative()
        Dim Chip As GenericPicMCU = RunChip("18F4550", "arith16.hex", 100)
        Assert.Equal(New Integer() {&H1A, &H11, 7, 5 - 7 + 256, &H10, &HFF, &HFF, &H47, &HFF, 0, 2, &HC0}, Regs(Chip, 12))
    End Sub

    <Fact>
    Public Sub CompareAndSkipFamily()
        Dim Chip As GenericPicMCU = RunChip("18F4550", "skips16.hex", 100)
        Assert.Equal(&H7F, Reg(Chip, &H20))
        Assert.Equal(0, Reg(Chip, &H21))
        Assert.Equal(&H80, Reg(Chip, &H24))
    End Sub

    <Fact>
    Public Sub BranchesAndRcall()
        Dim Chip As GenericPicMCU = RunChip("18F4550", "branch16.hex", 100)
        Assert.Equal(New Integer() {&HF, 0, &H99}, Regs(Chip, 3))
    End Sub

    <Fact>
    Public Sub LfsrMovffAndTheIndirectRegisters()
        Dim Chip As GenericPicMCU = RunChip("18F4550", "fsr16.hex", 100)
        Assert.Equal(New Integer() {&H11, &H22, &H33}, {Reg(Chip, &H120), Reg(Chip, &H121), Reg(Chip, &H122)})
        Assert.Equal(New Integer() {&H11, &H22, &H33, &H22, 1}, Regs(Chip, 5))
        Assert.Equal(&H21, Reg(Chip, &HFE9))
        ' INCF through POSTINC1 and BSF through POSTDEC2 write back to the address they read and
        ' move the FSR once.
        Assert.Equal(New Integer() {&H56, &H66, 0, 1}, Enumerable.Range(&H105, 4).Select(Function(a) Reg(Chip, a)).ToArray())
        Assert.Equal(New Integer() {6, 7}, {Reg(Chip, &HFE1), Reg(Chip, &HFD9)})
    End Sub

    <Fact>
    Public Sub BsrSelectsTheBank()
        Dim Chip As GenericPicMCU = RunChip("18F4550", "bank16.hex", 100)
        Assert.Equal(&H5A, Reg(Chip, &H110))
        Assert.Equal(&HA5, Reg(Chip, &H210))
        Assert.Equal(&H3C, Reg(Chip, &H10))
    End Sub

    <Fact>
    Public Sub MultipliesIntoProd()
        Dim Chip As GenericPicMCU = RunChip("18F4550", "mul16.hex", 100)
        Assert.Equal(New Integer() {&HC8, &H75, &H30, 1, &HC2}, Regs(Chip, 5))
    End Sub

    <Fact>
    Public Sub TableReadsProgramMemory()
        Dim Chip As GenericPicMCU = RunChip("18F4550", "table16.hex", 100)
        Assert.Equal(New Integer() {&H12, &H34, &H78, &H78, &H56}, Regs(Chip, 5))
    End Sub

    <Fact>
    Public Sub FastCallAndReturnKeepWStatusAndBsr()
        Dim Chip As GenericPicMCU = RunChip("18F4550", "fast16.hex", 100)
        Assert.Equal(New Integer() {&H42, 3, 0}, Regs(Chip, 3))
    End Sub

    <Fact>
    Public Sub Timer0OverflowInterruptsAtVector8AndReturns()
        ' TMR0 starts at 0xFFF0 without prescaler: the first overflow comes after 16 cycles and
        ' the next after 65536, so 1000 cycles (500 microseconds) give one.
        Dim Chip As GenericPicMCU = RunChip("18F4550", "timer16.hex", 500)
        Assert.Equal(1, Reg(Chip, &H20))
        Assert.NotEqual(0, Reg(Chip, &H21))
        Assert.True(Chip.GetBit(&HFF2, 7))
    End Sub

    <Fact>
    Public Sub PortPinLightsTheLed()
        Dim TestRobot As Robot = Robot.FromFile(New Scenario, "Data/led16.robot")
        TestRobot.Operate()
        Assert.True(TestRobot.GetPeripheral("led").Pin("anode").GetVoltage() > 4)
    End Sub

    <Fact>
    Public Sub MsspSlaveReceivesAddressAndData()
        Dim Chip As GenericPicMCU = RunChip("18F4550", "ssp16.hex", 50)
        Dim Master As New I2CMaster(Chip.Pin("PORTB.0"), Chip.Pin("PORTB.1"), Chip)
        Master.Start()
        Assert.True(Master.SendByte(&H20))
        Assert.True(Master.SendByte(&HA7))
        Assert.Equal(New Integer() {&H20, &HA7}, Regs(Chip, 2))
    End Sub
End Class
