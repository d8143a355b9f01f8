''' <summary>
''' Holds the shared state of a simulated PIC microcontroller (data memory as RAMLocation objects,
''' program and EEPROM arrays, W, program counter and stack) and the instruction helpers that
''' derived chip classes call from their Execute. Operate turns a span of time into a budget of
''' instruction cycles, runs the SSP module once, then calls Execute until instCount reaches that
''' budget, so each Execute must advance instCount through RunCycles. SFR addresses and bit numbers
''' are looked up by name in ChipInfo at construction, and a bit the chip lacks is kept as -1, which
''' SetFlag skips. LoadProgram fills program memory from an Intel HEX file and then resets the core.
''' </summary>
Public MustInherit Class GenericPicMCU
    Inherits GenericMCU
    ''' <summary>
    ''' These are the values of an instruction's destination bit: Store sends a result to W for 0
    ''' and to the file register for any other value.
    ''' </summary>
    Protected Const USE_W As Integer = 0
    Protected Const USE_F As Integer = 1
    Public Enum PinOwners
        GPIO
        SSP
    End Enum
    Friend pDataMem() As RAMLocation
    Protected ProgMem() As Integer
    Protected EEPROMMem() As Byte
    Protected ProgramCounter As Integer = 0
    ''' <summary>
    ''' Push fills the stack from index 1 after Reset, because StackLevel starts at 0 and is raised
    ''' before each store.
    ''' </summary>
    Protected Stack() As Integer
    Protected StackLevel As Integer
    Protected W As Byte
    Protected StatusLoc As Integer
    ''' <summary>
    ''' These are bit numbers within STATUS, each -1 when ChipInfo has no such bit and GetSFRBitLoc
    ''' was given no default.
    ''' </summary>
    Protected StatusZ As Integer
    Protected StatusC As Integer
    Protected StatusDC As Integer
    Protected StatusOV As Integer
    Protected StatusN As Integer

    Protected PCLLoc As Integer
    Protected PCLATHLoc As Integer

    Protected IntconLoc As Integer
    Protected IntconGIE As Integer
    Protected IntconT0IF As Integer
    Protected IntconT0IE As Integer

    Protected T0CONLoc As Integer
    Protected T0CONT0CS As Integer
    Protected T0CONPSA As Integer
    Protected T0CONPS0 As Integer
    Protected T0CONPS1 As Integer
    Protected T0CONPS2 As Integer

    Friend ChipHasSSP As Boolean

    Protected SSP As SSPModule
    Protected Timer0Input As Integer = 0
    ''' <summary>
    ''' UpdateTimer0Prescaler sets this to 1 or to a power of two from 2 to 256.
    ''' </summary>
    Protected Timer0PSValue As Integer
    Protected IntTriggered As Boolean = False
    Protected IOVars As System.Collections.ArrayList
    Friend Pins() As ConnectionPoint
    Friend Info As ChipInfo
    ''' <summary>
    ''' RunCycles adds to this count, Operate and ResetCPUTime clear it, and CPUTime multiplies it
    ''' by instCycleTime.
    ''' </summary>
    Protected instCount As Integer
    Protected instCycleTime As Single = 1

    ''' <summary>
    ''' The name match ignores case. When no pin matches, Nothing is returned.
    ''' </summary>
    Default Public Overrides ReadOnly Property Pin(ByVal ID As String) As ConnectionPoint
        Get
            Dim oneP As ConnectionPoint
            For Each oneP In Pins
                If oneP.Name.ToLower = ID.ToLower Then Return oneP
            Next
            Return Nothing
        End Get
    End Property


    Protected MustOverride Sub Execute()
    Friend MustOverride Sub TriggerInterrupt()
    Public MustOverride Property DataMem(ByVal Location As Integer) As Integer
    Protected MustOverride Sub Push(ByVal NewValue As Integer)
    Protected MustOverride Sub RunFastModules()

    Public Sub New(ByVal ChipModel As String, Optional ByVal Info As ChipInfo = Nothing)
        MyBase.New()
        ' When no ChipInfo is passed, one is built from the model name.
        If Info Is Nothing Then Info = New ChipInfo(ChipModel)
        Me.Info = Info
        If Info Is Nothing Then
            MessageBox.Show("Chip information for " & ChipModel & " could not " & _
                            "be found", "Great Cow Simulator", MessageBoxButtons.OK, _
                            MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
        Else
            ' Initialise the datamem long enough to hold
            ' every possible byte
            ReDim pDataMem(Info.MaxAddress)
            ReDim ProgMem(Info.ChipProgMem)
            ReDim EEPROMMem(Info.ChipEEPROM)

            ' An instruction cycle takes four oscillator clocks, so the value is 1 at 4 MHz and
            ' 0.5 at 8 MHz; with no internal oscillator rate it stays 1.
            If Info.IntOscMHz <> 0 Then instCycleTime = 4 / Info.IntOscMHz
            Dim i As Integer
            ' Every address gets its own RAMLocation, so FastSetBit, FastGetBit and the SSP
            ' handlers can use RawValue at any address up to MaxAddress.
            For i = 0 To Info.MaxAddress
                pDataMem(i) = New RAMLocation
            Next
            ' This must run after Info is set, since every lookup goes through it.
            GetSFRLocations()
        End If
    End Sub

    Private Sub GetSFRLocations()
        StatusLoc = Info.GetSFRLoc("STATUS")
        ' Z, C and DC fall back to bits 2, 0 and 1 when ChipInfo doesn't list them, while OV, N,
        ' GIE, T0IF and T0IE fall back to -1.
        StatusZ = GetSFRBitLoc("Z", "STATUS", 2)
        StatusC = GetSFRBitLoc("C", "STATUS", 0)
        StatusDC = GetSFRBitLoc("DC", "STATUS", 1)
        StatusOV = GetSFRBitLoc("OV", "STATUS")
        StatusN = GetSFRBitLoc("N", "STATUS")
        IntconLoc = Info.GetSFRLoc("INTCON")
        IntconGIE = GetSFRBitLoc("GIE", "INTCON")
        IntconT0IF = GetSFRBitLoc("T0IF", "INTCON")
        IntconT0IE = GetSFRBitLoc("T0IE", "INTCON")
        PCLLoc = Info.GetSFRLoc("PCL")
        PCLATHLoc = Info.GetSFRLoc("PCLATH")
    End Sub

    Protected Sub InitIOModules()
        ' Initialise the SSP module
        SSP = New SSPModule(Me)
    End Sub

    Friend Function GetSFRBitLoc(ByRef BitName As String, ByRef SFRName As String, Optional ByVal DefBit As Integer = -1) As Integer

        Dim vb As SFRVarBit = Info.GetSFRBit(BitName, SFRName)
        If vb Is Nothing Then
            ' DefBit is -1 unless given, which marks a missing bit for callers such as SetFlag.
            Return DefBit
        Else
            Return vb.Bit
        End If

    End Function

    ' Loads the program into memory
    Public Overrides Sub LoadProgram(ByVal ProgramName As String)
        Dim IHF As New IntelHexFile(ProgramName)
        Dim i As Integer
        ' Get the program memory
        For i = 0 To Info.ChipProgMem
            ' Each program word is built from two little-endian bytes of the HEX file: byte 2i is
            ' the low byte and byte 2i+1 the high byte, so bytes &H8C and &H01 give the word
            ' &H018C.
            ProgMem(i) = IHF.GetByte(i * 2 + 1, &H3F) * 256 + IHF.GetByte(i * 2, &HFF)
        Next
        ' After every load, execution starts from address 0 with an empty stack.
        Reset()
    End Sub

    Public Overrides ReadOnly Property CPUTime() As Single
        Get
            ' Operate clears the count, so this covers only the span of the current Operate call.
            Return instCount * instCycleTime
        End Get
    End Property

    Public Overrides Sub ResetCPUTime()
        instCount = 0
    End Sub

    Public Overrides Sub Operate(ByVal OpTime As Single)
        ' The SSP module runs once per call, before any instruction, not once per cycle.
        RunSlowModules()
        ' For example, OpTime 10 with instCycleTime 0.5 gives 20 cycles; the loop checks only
        ' before each Execute, so a two-cycle instruction started at 19 ends at 21.
        Dim InstToRun As Integer = CInt(OpTime / instCycleTime)
        ResetCPUTime()
        Do While instCount < InstToRun
            Execute()
        Loop
    End Sub

    Public Overrides Sub Reset()
        ProgramCounter = 0
        StackLevel = 0
        ' SSP exists only after InitIOModules has run.
        If Not SSP Is Nothing Then SSP.Reset()
    End Sub

    ''' <summary>
    ''' Counts an instruction's cycles, running the modules that run on every cycle once a cycle.
    ''' </summary>
    Protected Sub RunCycles(ByVal Cycles As Integer)
        ' A Cycles value of zero or less counts nothing.
        Do While Cycles > 0
            instCount += 1
            RunFastModules()
            Cycles -= 1
        Loop
    End Sub

    Protected Sub RunSlowModules()
        ' The SSPModule constructor sets ChipHasSSP, so this runs only on chips with an SSPCON or
        ' SSPCON1 register.
        If ChipHasSSP And Not (SSP Is Nothing) Then SSP.Operate()
    End Sub

    Friend Sub FastSetBit(ByVal VarLoc As Integer, ByVal BitNo As Integer, ByVal BitState As Boolean)
        If BitState Then
            ' This writes RawValue directly and skips the DataMem property; 2 ^ BitNo is the mask,
            ' so bit 3 gives 8.
            pDataMem(VarLoc).RawValue = pDataMem(VarLoc).RawValue Or 2 ^ BitNo
        Else
            pDataMem(VarLoc).RawValue = pDataMem(VarLoc).RawValue And (Not 2 ^ BitNo)
        End If
    End Sub

    Friend Function GetBit(ByVal VarLoc As Integer, ByVal BitNo As Integer) As Boolean
        ' Unlike FastGetBit, this reads through the overridden DataMem property.
        Return Not ((DataMem(VarLoc) And 2 ^ BitNo) = 0)
    End Function

    Friend Function FastGetBit(ByVal VarLoc As Integer, ByVal BitNo As Integer) As Boolean
        Return Not ((pDataMem(VarLoc).RawValue And 2 ^ BitNo) = 0)
    End Function

    Protected Sub Push(ByVal NewValue As Integer, ByVal MaxStackLevel As Integer)
        ' While there is room, the value goes one slot higher. Once StackLevel reaches
        ' MaxStackLevel - 1, entries 1 onward shift down one place, index 0 is dropped and the new
        ' value takes the top slot; with MaxStackLevel 8, values are kept in indices 1 to 7.
        If StackLevel < MaxStackLevel - 1 Then
            StackLevel += 1
            Stack(StackLevel) = NewValue
        Else
            Dim i As Integer
            For i = 1 To MaxStackLevel - 1
                Stack(i - 1) = Stack(i)
            Next
            Stack(StackLevel) = NewValue
        End If
    End Sub

    ''' <summary>
    ''' Sets or clears a STATUS bit. A bit that the chip doesn't have (-1) is left alone.
    ''' </summary>
    Protected Sub SetFlag(ByVal BitNo As Integer, ByVal BitState As Boolean)
        If BitNo <> -1 Then FastSetBit(StatusLoc, BitNo, BitState)
    End Sub

    ''' <summary>
    ''' Sets Z, and N where the chip has it, from an 8-bit result, and returns the result.
    ''' </summary>
    Protected Function SetZN(ByVal Result As Integer) As Integer
        SetFlag(StatusZ, Result = 0)
        ' A result above 127 has bit 7 set, so &H80 sets N.
        SetFlag(StatusN, Result > 127)
        Return Result
    End Function

    ''' <summary>
    ''' Adds two bytes and a carry, setting C, DC, Z, OV and N. A subtraction A - B is
    ''' Add(A, B Xor 255, 1), which leaves C set when there is no borrow.
    ''' </summary>
    Protected Function Add(ByVal A As Integer, ByVal B As Integer, ByVal CarryIn As Integer) As Integer
        ' For example, Add(&H0F, &H01, 0) gives &H10 with DC set and C and Z clear. Add(5, 3 Xor
        ' 255, 1) is 5 + 252 + 1 = 258, which sets C (no borrow) and returns 2.
        Dim Result As Integer = A + B + CarryIn
        SetFlag(StatusC, Result > 255)
        SetFlag(StatusDC, (A And 15) + (B And 15) + CarryIn > 15)
        ' OV is set when bit 7 of the result differs from bit 7 of both operands, as in &H70 +
        ' &H10 = &H80.
        SetFlag(StatusOV, ((A Xor Result) And (B Xor Result) And 128) <> 0)
        Return SetZN(Result And 255)
    End Function

    ''' <summary>
    ''' Puts a result where the destination bit of the instruction says: W or the file register.
    ''' </summary>
    Protected Sub Store(ByVal Location As Integer, ByVal Destination As Integer, ByVal Value As Integer)
        If Destination = USE_W Then
            W = Value And 255
        Else
            ' Writes to file registers go through DataMem, so the derived chip's handling of that
            ' address applies.
            DataMem(Location) = Value And 255
        End If
    End Sub

    ''' <summary>
    ''' Timer0's prescaler from its control register: 1 with PSA set, else 2 ^ (PS2:PS0 + 1).
    ''' </summary>
    Protected Sub UpdateTimer0Prescaler()
        If FastGetBit(T0CONLoc, T0CONPSA) Then
            Timer0PSValue = 1
        Else
            ' FastGetBit returns a Boolean, which converts to -1 when True, so subtracting each
            ' term adds its weight: PS2:PS0 = 011 gives 2 ^ (1 + 1 + 2) = 16, and 000 gives 2.
            Timer0PSValue = 2 ^ (1 - FastGetBit(T0CONLoc, T0CONPS0) - 2 * FastGetBit(T0CONLoc, T0CONPS1) - 4 * FastGetBit(T0CONLoc, T0CONPS2))
        End If
    End Sub

    Protected Function Pop() As Integer
        ' Popping an empty stack returns 0.
        If StackLevel < 0 Then Return 0
        Dim PoppedValue As Integer = Stack(StackLevel)
        ' The slot is cleared as the value leaves it.
        Stack(StackLevel) = 0
        StackLevel -= 1
        Return PoppedValue
    End Function


End Class
