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
End Module
