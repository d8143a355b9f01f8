''' <summary>
''' A PIC16F877A running its programs: the instruction groups, Timer0 and its interrupt, a port
''' driving a wire and the SSP module as an I2C slave.
''' </summary>
Public Class MidRangeTests
    <Fact>
    Public Sub ArithmeticAndLogicSetTheirFlags()
        Dim Chip As GenericPicMCU = RunChip("16F877A", "arith14.hex", 200)
        Assert.Equal(New Integer() {0, 7, &HF0, 2, 2, 1, &HFF, &H2F, &HFF, 1, &H2F}, Regs(Chip, 11))
    End Sub

    <Fact>
    Public Sub RotatesGoThroughCarryAndSwapsTurnNibbles()
        Dim Chip As GenericPicMCU = RunChip("16F877A", "rotate14.hex", 100)
        Assert.Equal(New Integer() {5, &H80, &HC0, 1, &H5A}, Regs(Chip, 5))
    End Sub

    <Fact>
    Public Sub BitOperationsAndSkips()
        Dim Chip As GenericPicMCU = RunChip("16F877A", "bits14.hex", 100)
        Assert.Equal(New Integer() {1, 4, 0, 3, 0, 0}, Regs(Chip, 6))
    End Sub

    <Fact>
    Public Sub GotoCallAndRetlwFollowPclath()
        Dim Chip As GenericPicMCU = RunChip("16F877A", "paging14.hex", 100)
        Assert.Equal(&H55, Reg(Chip, &H20))
        Assert.Equal(&H33, Reg(Chip, &H21))
        Assert.Equal(&H77, Reg(Chip, &H22))
    End Sub

    <Fact>
    Public Sub BanksAndIndirectAddressing()
        Dim Chip As GenericPicMCU = RunChip("16F877A", "banks14.hex", 100)
        Assert.Equal(&H11, Reg(Chip, &HA0))
        Assert.Equal(&H22, Reg(Chip, &H120))
        Assert.Equal(&H55, Reg(Chip, &H121))
        Assert.Equal(&H33, Reg(Chip, &H1A0))
        Assert.Equal(&H11, Reg(Chip, &H20))
        Assert.Equal(&H44, Reg(Chip, &H21))
    End Sub

    <Fact>
    Public Sub Timer0OverflowInterruptsAndReturns()
        ' TMR0 starts at 0xF0 and counts every cycle: overflows come after about 16 cycles and then
        ' every 256, and each interrupt returns to the main loop with GIE set again.
        Dim Chip As GenericPicMCU = RunChip("16F877A", "timer14.hex", 1000)
        Assert.Equal(4, Reg(Chip, &H20))
        Assert.NotEqual(0, Reg(Chip, &H21))
        Assert.True(Chip.GetBit(&HB, 7))
    End Sub

    <Fact>
    Public Sub PortPinLightsTheLed()
        Dim TestRobot As Robot = Robot.FromFile(New Scenario, "Data/test.robot")
        Dim Led As GenericPeripheral = TestRobot.GetPeripheral("led")
        Assert.True(Led.Pin("anode").GetVoltage() < 4)
        TestRobot.Operate()
        Assert.True(Led.Pin("anode").GetVoltage() > 4)
        Assert.True(Led.RedrawNeeded)
    End Sub

    <Fact>
    Public Sub SspSlaveReceivesAddressAndData()
        Dim Chip As GenericPicMCU = RunChip("16F877A", "ssp14.hex", 50)
        Dim Master As New I2CMaster(Chip.Pin("PORTC.4"), Chip.Pin("PORTC.3"), Chip)
        ' Another device's address is left unanswered.
        Master.Start()
        Assert.False(Master.SendByte(&H40))
        Master.Stop()
        Master.Start()
        Assert.True(Master.SendByte(&H20))
        Assert.True(Master.SendByte(&H5C))
        Assert.Equal(&H20, Reg(Chip, &H20))
        Assert.Equal(&H5C, Reg(Chip, &H21))
        ' SSPIF was set for each byte, and the interrupt cleared it.
        Assert.False(Chip.GetBit(&HC, 3))
        ' A read gets all eight bits, and after its NACK the slave leaves SDA to the master.
        Master.Stop()
        Master.Start()
        Assert.True(Master.SendByte(&H21))
        Assert.Equal(&H5A, Master.ReadByte(False))
        Assert.False(Chip.GetBit(&HC, 3))
        Master.Stop()
        Assert.True(Chip.Pin("PORTC.4").GetVoltage() > 4)
    End Sub
End Class
