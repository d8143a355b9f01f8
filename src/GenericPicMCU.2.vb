Public Enum RobotClickType
  MouseDown
  MouseUp
End Enum

Public Interface VirtualEnvironment
  Function GetColour(ByVal LocX As Single, ByVal LocY As Single, ByVal LocAngle As Single, ByVal UpDownAngle As Single) As System.Drawing.Color
End Interface

'/// <summary>
'/// Simulates a PIC whose data memory is banked through the BSR register and
'/// which has three indirect addressing (FSR) register sets.
'/// </summary>
Public Class PIC16MCU
  Inherits GenericPicMCU

  'Locations of the indirect addressing registers, one per FSR set
  Protected FSRLLoc(3) As Int32
  Protected FSRHLoc(3) As Int32
  Protected PLUSWLoc(3) As Int32
  Protected INDFLoc(3) As Int32
  Protected PREINCLoc(3) As Int32
  Protected POSTINCLoc(3) As Int32
  Protected POSTDECLoc(3) As Int32
  Protected BSRLoc, WREGLoc, TMR0LLoc, TMR0HLoc As Int32
  Protected TBLPTRLLoc, TBLPTRHLoc, TABLATLoc, PRODLLoc, PRODHLoc As Int32

  'Copies of W, STATUS and BSR for interrupts and fast calls and returns
  Protected WShadow, STATUSShadow, BSRShadow As Byte
  Protected Const MAX_STACK_LEVEL As Int32 = 31

  Public Sub New(ByVal ChipModel As String, Optional ByVal Info As ChipInfo = Nothing)
    MyBase.New(ChipModel, Info)
    ' Without chip info no SFR locations, handlers or pins are set up, and the object is left
    ' with only what the base constructor made.
    If Info Is Nothing Then Exit Sub

    ReDim Stack(MAX_STACK_LEVEL)  'PIC16s has 31 level deep stack

    'Get some special file register locations that are needed at runtime
    Call GetSFRLocations()

    'Find the port registers
    Call FindPortRegisters()

    ' Ports and pins are built before InitIOModules runs.
    Call InitIOModules()
  End Sub

  Private Sub GetSFRLocations()
    Dim i As Int32

    'Indirect registers
    For i = 0 To 2
      FSRLLoc(i) = Info.GetSFRLoc("FSR" & i.ToString() & "L")
      FSRHLoc(i) = Info.GetSFRLoc("FSR" & i.ToString() & "H")
      INDFLoc(i) = Info.GetSFRLoc("INDF" & i.ToString())
      PREINCLoc(i) = Info.GetSFRLoc("PREINC" & i.ToString())
      POSTINCLoc(i) = Info.GetSFRLoc("POSTINC" & i.ToString())
      POSTDECLoc(i) = Info.GetSFRLoc("POSTDEC" & i.ToString())
      PLUSWLoc(i) = Info.GetSFRLoc("PLUSW" & i.ToString())
    Next

    'BSR
    BSRLoc = Info.GetSFRLoc("BSR")

    'WREG
    WREGLoc = Info.GetSFRLoc("WREG")

    'Timer0 module:
    'Control register
    T0CONLoc = Info.GetSFRLoc("T0CON")
    T0CONT0CS = GetSFRBitLoc("T0CS", "T0CON", -1)
    T0CONPSA = GetSFRBitLoc("PSA", "T0CON", -1)
    T0CONPS0 = GetSFRBitLoc("PS0", "T0CON", -1)
    T0CONPS1 = GetSFRBitLoc("PS1", "T0CON", -1)
    T0CONPS2 = GetSFRBitLoc("PS2", "T0CON", -1)
    'TIMER0 register
    TMR0LLoc = Info.GetSFRLoc("TMR0L")
    TMR0HLoc = Info.GetSFRLoc("TMR0H")

    'Table Read/Write registers
    TBLPTRLLoc = Info.GetSFRLoc("TBLPTRL")
    TBLPTRHLoc = Info.GetSFRLoc("TBLPTRH")
    TABLATLoc = Info.GetSFRLoc("TABLAT")

    'Product registers
    PRODLLoc = Info.GetSFRLoc("PRODL")
    PRODHLoc = Info.GetSFRLoc("PRODH")
  End Sub

  Private Sub FindPortRegisters()
    'Look through the SFR list looking for registers whose name starts
    'with "TRIS" which are then partnered with the corresponding "PORT"
    'register. There are also two vars that are partnered up with each
    'other: TRISIO and GPIO.
    Dim SFR As SFRVar, OtherSFR As SFRVar, Direction As SFRVar, Port As SFRVar

    For Each SFR In Info.SFRVars
      If SFR.Name.StartsWith("TRIS") Then
        'Found an SFR that controls the IO direction of a port
        Direction = SFR
        Dim PortName As String
        If SFR.Name = "TRISIO" Then
          PortName = "GPIO"
        Else
          ' The letter after "TRIS" names the partner port, e.g. TRISB pairs with PORTB. TRISIO
          ' pairs with GPIO instead.
          PortName = "PORT" & SFR.Name.Substring(4, 1)
        End If
        Port = Nothing
        For Each OtherSFR In Info.SFRVars
          If OtherSFR.Name = PortName Then
            'Found a port register
            Port = OtherSFR
            Exit For
          End If
        Next
        SFR.IsPortDir = True
        SFR.OtherVar = Port
      ElseIf SFR.Name = "GPIO" Or SFR.Name.StartsWith("PORT") Then
        'Found an SFR using which IO can be controlled
        Port = SFR
        Dim DirName As String
        If SFR.Name = "GPIO" Then
          DirName = "TRISIO"
        Else
          ' The reverse of the TRIS lookup: PORTB pairs with TRISB, and GPIO pairs with TRISIO.
          DirName = "TRIS" & SFR.Name.Substring(4, 1)
        End If
        Direction = Nothing
        For Each OtherSFR In Info.SFRVars
          If OtherSFR.Name = DirName Then
            'Found the port direction register
            Direction = OtherSFR
            Exit For
          End If
        Next
        SFR.IsPort = True
        SFR.OtherVar = Direction
      End If
    Next

    'Get a list of the IO vars
    IOVars = New ArrayList
    For Each SFR In Info.SFRVars
      If SFR.IsPort Or SFR.IsPortDir Then IOVars.Add(SFR)
    Next

    'Attach to port var changes to track pin changes. Also set the reading
    'handler so that the code can be notified to refresh the Port register
    'if the value is changing only due to an external input.
    For Each SFR In IOVars
      pDataMem(SFR.Location).SFR = SFR
      ' Change handlers go on both port and TRIS registers, because a write to either alters the
      ' pin drive. The read handler goes only on ports, since only they report input levels.
      AddHandler pDataMem(SFR.Location).Changed, AddressOf IOVarChangeHandler
      If SFR.IsPort Then pDataMem(SFR.Location).Read = New RAMLocation.ReadDelegate(AddressOf IOVarReadHandler)
    Next

    'NOTE: THIS CODE ASSUMES THAT EACH PIC PORT HAS <=8 PINS!
    Dim PinCount As Int32 = 0
    For Each PinInfo As ChipPinInfo In Info.PinList
      If PinInfo.PortName <> "" Then
        PinCount += 1
      End If
    Next
    ' The pins are counted first so the array is sized exactly. If no pin has a port name,
    ' Pins(-1) gives an empty array.
    ReDim Pins(PinCount - 1)
    Dim j As Int32 = 0
    For Each PinInfo As ChipPinInfo In Info.PinList
      If PinInfo.PortName <> "" Then
        Pins(j) = New ConnectionPoint()
        ' Pin names take the form "PORTB.3": the port register name, a dot, then the bit number.
        Pins(j).Name = PinInfo.PortName & "." & PinInfo.PortBit.ToString()
        ' The handlers read ID back as ChipPinInfo to find each pin's port and bit.
        Pins(j).ID = PinInfo
        Pins(j).Owner = GenericPicMCU.PinOwners.GPIO
        j += 1
      End If
    Next
  End Sub

  '/// <summary>
  '/// Advances the modules that run on every instruction cycle (Timer0).
  '/// </summary>
  Protected Overrides Sub RunFastModules()
    Dim RAMSetting As Integer, TMR0Value As Integer

    'Get the T0CON register
    RAMSetting = pDataMem(T0CONLoc).RawValue

    'If TImer0 is to be incremented by instruction cycles
    If (RAMSetting And 2 ^ T0CONT0CS) = 0 Then
      'Add to the timer0 clock divider
      Timer0Input += 1

      'See if timer clock divider is at limit
      If Timer0Input >= Timer0PSValue Then
        'Increment the timer
        TMR0Value = pDataMem(TMR0HLoc).RawValue * 256 + pDataMem(TMR0LLoc).RawValue
        ' TMR0H:TMR0L is a single 16-bit count. Only the step from 65535 to 0 sets T0IF, so an
        ' overflow comes once every 65536 timer increments.
        If TMR0Value = 65535 Then
          pDataMem(TMR0HLoc).RawValue = 0
          pDataMem(TMR0LLoc).RawValue = 0
          'Set interrupt flag
          pDataMem(IntconLoc).RawValue = pDataMem(IntconLoc).RawValue Or 2 ^ IntconT0IF
          ' The interrupt is requested only when T0IE is set, and TriggerInterrupt still checks
          ' GIE. T0IF is set even when neither bit is set.
          If pDataMem(IntconLoc).RawValue And 2 ^ IntconT0IE Then
            TriggerInterrupt()
          End If
        Else
          TMR0Value += 1
          ' Both halves are written back masked to a byte, e.g. 0x01FF + 1 = 0x0200 gives TMR0H
          ' = 2 and TMR0L = 0.
          pDataMem(TMR0HLoc).RawValue = (TMR0Value \ 256) And 255
          pDataMem(TMR0LLoc).RawValue = TMR0Value And 255
        End If

        'reset divider
        Timer0Input = 0
      End If
    End If
  End Sub


#Region "Read or change handlers for special I/O (Port/TRIS) registers"

  '/// <summary>
  '/// Gets called if an I/O register is read by external functions. This handler
  '/// updates the latest state of pins affected by this register.
  '/// </summary>
  Public Sub IOVarReadHandler(ByVal sender As Object)
    If Not TypeOf sender Is RAMLocation Then Exit Sub

    'Get which location is being read
    Dim Location As RAMLocation, SFR As SFRVar, Pin As ConnectionPoint, PinInfo As ChipPinInfo
    Location = sender
    SFR = Location.SFR
    If SFR Is Nothing Then Exit Sub
    If SFR.IsPort = False Then Exit Sub

    'Start with the latched value
    Dim Value As Byte = pDataMem(SFR.Location).RawValue, Voltage As Integer

    For Each Pin In Pins
      PinInfo = Pin.ID
      'Is this pin a part of this port?
      If PinInfo.PortName = SFR.Name Then
        ' Voltages of 4 and above read as 1, and 3 and below read as 0. A voltage that passes
        ' neither test keeps the latched bit.
        Voltage = Pin.GetVoltage()
        If Voltage >= 4 Then
          Value = Value Or (2 ^ PinInfo.PortBit)
        ElseIf Voltage <= 3 Then
          Value = Value And Not (2 ^ PinInfo.PortBit)
        End If
      End If
    Next

    'Set the latest value
    pDataMem(SFR.Location).RawValue = Value
  End Sub

  '/// <summary>
  '/// Gets called if an I/O register is written by external functions. This function
  '/// needs to change the state of pins affected by this register.
  '/// </summary>
  Public Sub IOVarChangeHandler(ByVal sender As Object)
    If Not TypeOf sender Is RAMLocation Then Exit Sub

    'Get which location is being written to
    Dim Location As RAMLocation, SFR, Direction, Port As SFRVar
    Location = sender
    SFR = Location.SFR
    If SFR Is Nothing Then Exit Sub

    'Find out the other register
    If SFR.IsPortDir Then
      Direction = SFR
      Port = SFR.OtherVar
    ElseIf SFR.IsPort Then
      Port = SFR
      Direction = SFR.OtherVar
    End If
    ' Either register of the pair can change the pin drive, so both are needed. A port or TRIS
    ' register without a partner leaves the pins alone.
    If Direction Is Nothing Or Port Is Nothing Then Exit Sub


    'This is what the Pin must be set to
    Dim Value As Byte = pDataMem(Direction.Location).RawValue, PortValue As Byte
    PortValue = pDataMem(Port.Location).RawValue

    'Write to the pins
    Dim ChipPin As ChipPinInfo, Pin As ConnectionPoint
    For Each Pin In Pins
      'Is this a GPIO pin? (GPIO pins have to be done differently as they
      'are multiplexed with other devices)
      If Pin.Owner = GenericPicMCU.PinOwners.GPIO Then
        'Yes, this is GPIO and is multiplexed....
        ChipPin = Pin.ID
        'Is this pin a part of this port?
        If ChipPin.PortName = Port.Name Then
          'Yes, change the state of this pin
          If (Value And (2 ^ ChipPin.PortBit)) = 0 Then
            'This pin is an output...
            If (PortValue And (2 ^ ChipPin.PortBit)) = 0 Then
              Pin.PullDown = 100
              Pin.PullUp = 0
            Else
              Pin.PullDown = 0
              Pin.PullUp = 100
            End If
          Else
            'This pin is an input, not driven (i.e., Z)
            Pin.PullDown = 0
            Pin.PullUp = 0
          End If
        End If
      End If
    Next
  End Sub


#End Region


  '/// <summary>
  '/// Runs the instruction at ProgramCounter (a byte address) and then the modules that run on
  '/// every instruction cycle, once a cycle. The second word of a two-word instruction starts
  '/// with 1111, so a skip over it lands on a word that runs as NOP.
  '/// </summary>
  Protected Overrides Sub Execute()
    'An interrupt that came while GIE was clear is taken once GIE is set
    If IntTriggered Then TriggerInterrupt()
    UpdateTimer0Prescaler()

    Dim Inst As Integer = 0, NextWord As Integer = 0
    If ProgramCounter \ 2 <= Info.ChipProgMem Then Inst = ProgMem(ProgramCounter \ 2)
    If ProgramCounter \ 2 < Info.ChipProgMem Then NextWord = ProgMem(ProgramCounter \ 2 + 1)
    Dim Loc As Integer = GetBankedLoc(Inst And 255, (Inst \ 256) And 1)
    Dim Literal As Integer = Inst And 255
    Dim BitMask As Integer = 2 ^ ((Inst \ 512) And 7)
    Dim Value, Result, Cycles, NextPC, Temp As Integer

    Dim Carry As Integer = -FastGetBit(StatusLoc, StatusC)
    ProgramCounter = (ProgramCounter + 2) And &H1FFFFF
    NextPC = ProgramCounter
    Cycles = 1

    Select Case Inst
      Case &H5 'PUSH
        Push(ProgramCounter)
      Case &H6 'POP
        Pop()
      Case &H7 'DAW
        Result = W
        If (W And 15) > 9 Or FastGetBit(StatusLoc, StatusDC) Then Result += 6
        If Result \ 16 > 9 Or Carry = 1 Then Result += &H60
        SetFlag(StatusC, Result > 255 Or Carry = 1)
        W = Result And 255
      Case &H8 To &HF 'TBLRD and TBLWT: *, *+, *- and +*
        Temp = pDataMem(TBLPTRHLoc).RawValue * 256 + pDataMem(TBLPTRLLoc).RawValue
        If (Inst And 3) = 3 Then Temp = (Temp + 1) And 65535
        If Inst < &HC Then
          pDataMem(TABLATLoc).RawValue = (ProgMem(Temp \ 2) \ (1 + 255 * (Temp And 1))) And 255
        ElseIf Temp And 1 Then
          ProgMem(Temp \ 2) = (ProgMem(Temp \ 2) And 255) + pDataMem(TABLATLoc).RawValue * 256
        Else
          ProgMem(Temp \ 2) = (ProgMem(Temp \ 2) And &HFF00) + pDataMem(TABLATLoc).RawValue
        End If
        If (Inst And 3) = 1 Then Temp = (Temp + 1) And 65535
        If (Inst And 3) = 2 Then Temp = (Temp + 65535) And 65535
        pDataMem(TBLPTRHLoc).RawValue = Temp \ 256
        pDataMem(TBLPTRLLoc).RawValue = Temp And 255
        Cycles = 2
      Case &H10, &H11, &H12, &H13 'RETFIE, RETURN
        ProgramCounter = Pop()
        If Inst < &H12 Then FastSetBit(IntconLoc, IntconGIE, True)
        If Inst And 1 Then
          'Fast: W, STATUS and BSR come back from their shadows
          W = WShadow
          pDataMem(StatusLoc).RawValue = STATUSShadow
          pDataMem(BSRLoc).RawValue = BSRShadow
        End If
        Cycles = 2
      Case &HFF 'RESET
        Reset()
      Case &H100 To &H10F 'MOVLB
        pDataMem(BSRLoc).RawValue = Inst And 15
      Case &H200 To &H3FF 'MULWF
        Temp = DataMem(Loc) * W
        pDataMem(PRODHLoc).RawValue = Temp \ 256
        pDataMem(PRODLLoc).RawValue = Temp And 255
      Case &H800 To &HFFF 'Literal operations
        Select Case Inst \ 256
          Case 8 'SUBLW
            W = Add(Literal, W Xor 255, 1)
          Case 9 'IORLW
            W = SetZN(W Or Literal)
          Case 10 'XORLW
            W = SetZN(W Xor Literal)
          Case 11 'ANDLW
            W = SetZN(W And Literal)
          Case 12 'RETLW
            W = Literal
            ProgramCounter = Pop()
          Case 13 'MULLW
            Temp = Literal * W
            pDataMem(PRODHLoc).RawValue = Temp \ 256
            pDataMem(PRODLLoc).RawValue = Temp And 255
          Case 14 'MOVLW
            W = Literal
          Case 15 'ADDLW
            W = Add(W, Literal, 0)
        End Select
      Case &H400 To &H7FF, &H1000 To &H5FFF
        'Byte-oriented file register operations, bit 9 picks the destination. With the
        'destination F, the read and the write go to one address and move the FSR once.
        If Inst And &H200 Then Loc = IndirectLoc(Loc)
        Value = DataMem(Loc)
        Select Case Inst \ 1024
          Case 1 'DECF
            Result = Add(Value, 255, 0)
          Case 4 'IORWF
            Result = SetZN(Value Or W)
          Case 5 'ANDWF
            Result = SetZN(Value And W)
          Case 6 'XORWF
            Result = SetZN(Value Xor W)
          Case 7 'COMF
            Result = SetZN(Value Xor 255)
          Case 8 'ADDWFC
            Result = Add(Value, W, Carry)
          Case 9 'ADDWF
            Result = Add(Value, W, 0)
          Case 10 'INCF
            Result = Add(Value, 1, 0)
          Case 11 'DECFSZ
            Result = (Value + 255) And 255
            If Result = 0 Then ProgramCounter += 2
          Case 12 'RRCF
            Result = Value \ 2 + Carry * 128
            SetFlag(StatusC, Value And 1)
            SetZN(Result)
          Case 13 'RLCF
            Result = (Value * 2 + Carry) And 255
            SetFlag(StatusC, Value > 127)
            SetZN(Result)
          Case 14 'SWAPF
            Result = Value \ 16 + (Value And 15) * 16
          Case 15 'INCFSZ
            Result = (Value + 1) And 255
            If Result = 0 Then ProgramCounter += 2
          Case 16 'RRNCF
            Result = SetZN(Value \ 2 + (Value And 1) * 128)
          Case 17 'RLNCF
            Result = SetZN((Value * 2 + Value \ 128) And 255)
          Case 18 'INFSNZ
            Result = (Value + 1) And 255
            If Result <> 0 Then ProgramCounter += 2
          Case 19 'DCFSNZ
            Result = (Value + 255) And 255
            If Result <> 0 Then ProgramCounter += 2
          Case 20 'MOVF
            Result = SetZN(Value)
          Case 21 'SUBFWB
            Result = Add(W, Value Xor 255, Carry)
          Case 22 'SUBWFB
            Result = Add(Value, W Xor 255, Carry)
          Case 23 'SUBWF
            Result = Add(Value, W Xor 255, 1)
        End Select
        Store(Loc, (Inst \ 512) And 1, Result)
      Case &H6000 To &H61FF 'CPFSLT
        If DataMem(Loc) < W Then ProgramCounter += 2
      Case &H6200 To &H63FF 'CPFSEQ
        If DataMem(Loc) = W Then ProgramCounter += 2
      Case &H6400 To &H65FF 'CPFSGT
        If DataMem(Loc) > W Then ProgramCounter += 2
      Case &H6600 To &H67FF 'TSTFSZ
        If DataMem(Loc) = 0 Then ProgramCounter += 2
      Case &H6800 To &H69FF 'SETF
        DataMem(Loc) = 255
      Case &H6A00 To &H6BFF 'CLRF
        DataMem(Loc) = 0
        SetFlag(StatusZ, True)
      Case &H6C00 To &H6DFF 'NEGF
        Loc = IndirectLoc(Loc)
        DataMem(Loc) = Add(0, DataMem(Loc) Xor 255, 1)
      Case &H6E00 To &H6FFF 'MOVWF
        DataMem(Loc) = W
      Case &H7000 To &H7FFF 'BTG
        Loc = IndirectLoc(Loc)
        DataMem(Loc) = DataMem(Loc) Xor BitMask
      Case &H8000 To &H8FFF 'BSF
        Loc = IndirectLoc(Loc)
        DataMem(Loc) = DataMem(Loc) Or BitMask
      Case &H9000 To &H9FFF 'BCF
        Loc = IndirectLoc(Loc)
        DataMem(Loc) = DataMem(Loc) And Not BitMask
      Case &HA000 To &HAFFF 'BTFSS
        If (DataMem(Loc) And BitMask) <> 0 Then ProgramCounter += 2
      Case &HB000 To &HBFFF 'BTFSC
        If (DataMem(Loc) And BitMask) = 0 Then ProgramCounter += 2
      Case &HC000 To &HCFFF 'MOVFF, the destination in the second word
        DataMem(NextWord And &HFFF) = DataMem(Inst And &HFFF)
        ProgramCounter += 2
      Case &HD000 To &HDFFF 'BRA, RCALL: 11-bit signed offset in words
        If Inst >= &HD800 Then Push(ProgramCounter)
        ProgramCounter += ((Inst And &H7FF) - (Inst And &H400) * 2) * 2
        Cycles = 2
      Case &HE000 To &HE7FF 'BZ, BNZ, BC, BNC, BOV, BNOV, BN, BNN
        Temp = Choose((Inst \ 512) + 1 - &H70, StatusZ, StatusC, StatusOV, StatusN)
        If FastGetBit(StatusLoc, Temp) Xor ((Inst And &H100) <> 0) Then
          ProgramCounter += (Literal - (Literal And 128) * 2) * 2
          Cycles = 2
        End If
      Case &HEC00 To &HEDFF, &HEF00 To &HEFFF 'CALL, GOTO: 20-bit word address over two words
        If Inst < &HEE00 Then
          Push(ProgramCounter + 2)
          If Inst And &H100 Then
            'Fast: W, STATUS and BSR go to their shadows
            WShadow = W
            STATUSShadow = pDataMem(StatusLoc).RawValue
            BSRShadow = pDataMem(BSRLoc).RawValue
          End If
        End If
        ProgramCounter = (Literal + (NextWord And &HFFF) * 256) * 2
        Cycles = 2
      Case &HEE00 To &HEE3F 'LFSR
        Temp = (Inst \ 16) And 3
        pDataMem(FSRHLoc(Temp)).RawValue = Inst And 15
        pDataMem(FSRLLoc(Temp)).RawValue = NextWord And 255
        ProgramCounter += 2
    End Select
    'NOP, SLEEP, CLRWDT and the second words of two-word instructions change nothing here

    'Skips that are taken, two-word instructions and writes to PCL take a second cycle
    If ProgramCounter <> NextPC And Cycles = 1 Then Cycles = 2
    RunCycles(Cycles)
  End Sub

  Friend Overrides Sub TriggerInterrupt()
    ' IntTriggered is cleared again only after the jump to the vector. If GIE is clear, the flag
    ' stays True after this call.
    IntTriggered = True

    'If global interrupts are disabled, do nothing
    If (pDataMem(IntconLoc).RawValue And (2 ^ IntconGIE)) = 0 Then Exit Sub

    'Disable global interrupts
    pDataMem(IntconLoc).RawValue = _
        pDataMem(IntconLoc).RawValue And Not (2 ^ IntconGIE)

    'Call the interrupt vector
    WShadow = W
    ' W, STATUS and BSR are copied to their shadows before the vector is taken, so the handler
    ' can change them freely.
    STATUSShadow = pDataMem(StatusLoc).RawValue
    BSRShadow = pDataMem(BSRLoc).RawValue
    Push(ProgramCounter)
    ' This chip family vectors interrupts to 0x8; the mid-range class vectors to 0x4.
    ProgramCounter = &H8

    IntTriggered = False
  End Sub

  '' <summary>
  '' This subroutine gets particular data memory locations. As this chip has
  '' instructions that can allow post/pre auto increment of FSRs
  '' etc., this also handles that situation.
  '' </summary>
  Default Public Overrides Property DataMem(ByVal Location As Integer) As Int32
    Get
      Dim i As Integer, FSRAddress As Integer, Addr As Integer

      'Check if the location is INDF<n>, PREINC<n>, POSTINC<n> or POSTDEC<n>
      For i = 0 To 2
        If Location = INDFLoc(i) Then
          ' The FSRnH:FSRnL pair forms a 16-bit address, e.g. FSR0H = 1 and FSR0L = 0x20 give
          ' 0x120. The read recurses through DataMem, so an FSR that points at another indirect
          ' or special register is resolved again.
          FSRAddress = pDataMem(FSRHLoc(i)).Value * 256 + pDataMem(FSRLLoc(i)).Value
          Return DataMem(FSRAddress)
        ElseIf Location = PREINCLoc(i) Then
          'PREINC - Increment and use address
          FSRAddress = pDataMem(FSRHLoc(i)).Value * 256 + pDataMem(FSRLLoc(i)).Value
          FSRAddress += 1
          If FSRAddress > 65535 Then FSRAddress = 0
          pDataMem(FSRHLoc(i)).Value = (FSRAddress \ 256)
          pDataMem(FSRLLoc(i)).Value = FSRAddress And 255
          ' PREINC stores the incremented FSR first and then reads through it. An FSR of 65535
          ' wraps to 0.
          Return DataMem(FSRAddress)
        ElseIf Location = POSTINCLoc(i) Then
          'POSTINC - Auto increment and use address
          'Note the bizarre concept of PIC being able to alter the
          'FSR register while executing an instruction that was
          'indexed by it!
          FSRAddress = pDataMem(FSRHLoc(i)).Value * 256 + pDataMem(FSRLLoc(i)).Value
          Addr = FSRAddress
          FSRAddress += 1
          If FSRAddress > 65535 Then FSRAddress = 0
          pDataMem(FSRHLoc(i)).Value = (FSRAddress \ 256)
          pDataMem(FSRLLoc(i)).Value = FSRAddress And 255
          ' POSTINC hands back the address the FSR held before the increment, while the FSR pair
          ' is already left one higher. For example, FSR0 = 0x0120 reads 0x0120 and leaves FSR0
          ' at 0x0121.
          Return DataMem(Addr)
        ElseIf Location = POSTDECLoc(i) Then
          'POSTDEC - Auto decrement use address
          FSRAddress = pDataMem(FSRHLoc(i)).Value * 256 + pDataMem(FSRLLoc(i)).Value
          Addr = FSRAddress
          FSRAddress -= 1
          If FSRAddress < 0 Then FSRAddress = 65535
          pDataMem(FSRHLoc(i)).Value = (FSRAddress \ 256)
          pDataMem(FSRLLoc(i)).Value = FSRAddress And 255
          ' POSTDEC works the same way downwards, and an FSR of 0 wraps round to 65535 rather
          ' than going negative.
          Return DataMem(Addr)
        ElseIf Location = PLUSWLoc(i) Then
          'PLUSW - FSR plus the signed W, the FSR left as it is
          FSRAddress = pDataMem(FSRHLoc(i)).Value * 256 + pDataMem(FSRLLoc(i)).Value
          Addr = (FSRAddress + W - (W And 128) * 2) And 65535
          Return DataMem(Addr)
        End If
      Next

      'Normal register access
      If Location = PCLLoc Then
        'PCL and PCLATH are filled in from the current program counter
        pDataMem(Location).RawValue = ProgramCounter And 255
        pDataMem(PCLATHLoc).RawValue = ProgramCounter \ 256
      ElseIf Location = WREGLoc Then
        'W looks like it appears to be quite special, so treat it
        'like a special register rather than an ordinary one
        pDataMem(Location).RawValue = W
      End If
      Return pDataMem(Location).Value
    End Get
    Set(ByVal Value As Int32)
      'Writes through INDF<n>, PREINC<n>, POSTINC<n>, POSTDEC<n> and PLUSW<n> go to the
      'location that FSR<n> gives, moving the FSR as a read does
      Dim Addr As Integer = IndirectLoc(Location)
      If Addr <> Location Then
        DataMem(Addr) = Value
        Exit Property
      End If

      If Location = PCLLoc Then
        'A write to PCL jumps, taking the upper byte from PCLATH
        ProgramCounter = pDataMem(PCLATHLoc).RawValue * 256 + (Value And 255)
      ElseIf Location = WREGLoc Then
        W = Value And 255
      End If
      pDataMem(Location).Value = Value And 255
    End Set
  End Property

  '/// <summary>
  '/// Gives the location that INDF<n>, PREINC<n>, POSTINC<n>, POSTDEC<n> or PLUSW<n> stands for,
  '/// moving the FSR once; any other location comes back as it is.
  '/// </summary>
  Private Function IndirectLoc(ByVal Location As Integer) As Integer
    Dim i As Integer, Addr As Integer
    For i = 0 To 2
      If Location = INDFLoc(i) Or Location = PREINCLoc(i) Or Location = POSTINCLoc(i) _
      Or Location = POSTDECLoc(i) Or Location = PLUSWLoc(i) Then
        Addr = pDataMem(FSRHLoc(i)).Value * 256 + pDataMem(FSRLLoc(i)).Value
        If Location = PREINCLoc(i) Then
          Addr = (Addr + 1) And 65535
          SetFSR(i, Addr)
        ElseIf Location = POSTINCLoc(i) Then
          SetFSR(i, Addr + 1)
        ElseIf Location = POSTDECLoc(i) Then
          SetFSR(i, Addr - 1)
        ElseIf Location = PLUSWLoc(i) Then
          Addr = (Addr + W - (W And 128) * 2) And 65535
        End If
        Return Addr
      End If
    Next
    Return Location
  End Function

  Private Sub SetFSR(ByVal FSR As Integer, ByVal Address As Integer)
    Address = Address And 65535
    pDataMem(FSRHLoc(FSR)).Value = Address \ 256
    pDataMem(FSRLLoc(FSR)).Value = Address And 255
  End Sub


  '/// <summary>
  '/// Gets the actual location in data memory, compensating for the BSR
  '/// </summary>
  '/// <param name="LocationIn">Location to translate</param>
  '/// <param name="Mode">Indicates the banking mode used to pick the location</param>
  '/// <returns>Translated location that will be accessed</returns>
  Private Function GetBankedLoc(ByVal LocationIn As Int32, ByVal Mode As Int32) As Integer
    'Mode = 0 : Accessing data in the access bank
    'Otherwise : Location is offset by the BSR
    If Mode = 0 Then
      ' In access-bank mode, offsets above 0x5F fall into the SFR page at 0xF00. For example,
      ' 0x60 becomes 0xF60, while 0x5F stays 0x5F.
      If LocationIn > &H5F Then
        Return LocationIn Or &HF00
      Else
        Return LocationIn
      End If
    Else
      ' In BSR mode the BSR selects the 256-byte bank, and the sum is masked with
      ' Info.MaxAddress. For example, BSR = 1 and 0x10 give 0x110.
      Return (pDataMem(BSRLoc).RawValue * 256 + LocationIn) And Info.MaxAddress
    End If
  End Function


  '/// <summary>
  '/// Pushes a value on to the stack.
  '/// </summary>
  '/// <param name="NewValue">The value to be pushed on to the stack</param>
  Protected Overrides Sub Push(ByVal NewValue As Integer)
    ' The stack depth limit here is MAX_STACK_LEVEL.
    Push(NewValue, MAX_STACK_LEVEL)
  End Sub
End Class


'/// <summary>
'/// Simulates a mid-range PIC whose data memory is banked through the
'/// RP0/RP1/IRP bits of the STATUS register.
'/// </summary>
Public Class PIC14MCU
  Inherits GenericPicMCU

  Protected StatusRP0, StatusRP1, StatusIRP As Int32
  Protected FSRLoc, INDFLoc, TMR0Loc As Int32

  Public Sub New(ByVal ChipModel As String, Optional ByVal Info As ChipInfo = Nothing)
    MyBase.New(ChipModel, Info)

    'Most 14-bit PICs have a 8 level deep stack
    If Info Is Nothing Then Exit Sub

    ReDim Stack(8)
    Call GetSFRLocations()
    Call FindPortRegisters()
    Call InitIOModules()
  End Sub

  '/// <summary>
  '/// Gets locations of some special SFRs needed at runtime.
  '/// </summary>
  Private Sub GetSFRLocations()
    'STATUS IRP, RP0, RP1
    StatusRP0 = GetSFRBitLoc("RP0", "STATUS", -1)
    StatusRP1 = GetSFRBitLoc("RP1", "STATUS", -1)
    'IRP needed as it shows upto which bank to go for INDF<n> instr.
    StatusIRP = GetSFRBitLoc("IRP", "STATUS", -1)
    'Indirect register(s)
    FSRLoc = Info.GetSFRLoc("FSR")
    INDFLoc = Info.GetSFRLoc("INDF")
    'Timer0 module:
    'Control register
    'Note the name used is for mid-range PICs in general (OPTION_REG),
    'though for 12-bit PICs, this register is actually called
    'OPTION
    T0CONLoc = Info.GetSFRLoc("OPTION_REG")
    T0CONT0CS = GetSFRBitLoc("T0CS", "OPTION_REG", -1)
    T0CONPSA = GetSFRBitLoc("PSA", "OPTION_REG", -1)
    T0CONPS0 = GetSFRBitLoc("PS0", "OPTION_REG", -1)
    T0CONPS1 = GetSFRBitLoc("PS1", "OPTION_REG", -1)
    T0CONPS2 = GetSFRBitLoc("PS2", "OPTION_REG", -1)
    'TIMER0 register
    TMR0Loc = Info.GetSFRLoc("TMR0")
  End Sub

  ''/// <summary>
  ''/// Pairs up the port and direction registers of this chip and creates
  ''/// its I/O pins.
  ''/// </summary>
  Private Sub FindPortRegisters()
    'Look through the SFR list looking for registers whose name starts
    'with "TRIS" which are then partnered with the corresponding "PORT"
    'register. There are also two vars that are partnered up with each
    'other: TRISIO and GPIO.
    Dim SFR As SFRVar, OtherSFR As SFRVar, Direction As SFRVar, Port As SFRVar

    For Each SFR In Info.SFRVars
      If SFR.Name.StartsWith("TRIS") Then
        'Found an SFR that controls the IO direction of a port
        Direction = SFR
        Dim PortName As String
        If SFR.Name = "TRISIO" Then
          PortName = "GPIO"
        Else
          PortName = "PORT" & SFR.Name.Substring(4, 1)
        End If
        Port = Nothing
        For Each OtherSFR In Info.SFRVars
          If OtherSFR.Name = PortName Then
            'Found a port register
            Port = OtherSFR
            Exit For
          End If
        Next
        SFR.IsPortDir = True
        SFR.OtherVar = Port
      ElseIf SFR.Name = "GPIO" Or SFR.Name.StartsWith("PORT") Then
        'Found an SFR using which IO can be controlled
        Port = SFR
        Dim DirName As String
        If SFR.Name = "GPIO" Then
          DirName = "TRISIO"
        Else
          DirName = "TRIS" & SFR.Name.Substring(4, 1)
        End If
        Direction = Nothing
        For Each OtherSFR In Info.SFRVars
          If OtherSFR.Name = DirName Then
            'Found the port direction register
            Direction = OtherSFR
            Exit For
          End If
        Next
        SFR.IsPort = True
        SFR.OtherVar = Direction
      End If
    Next

    'Get a list of the IO vars
    IOVars = New ArrayList
    For Each SFR In Info.SFRVars
      If SFR.IsPort Or SFR.IsPortDir Then IOVars.Add(SFR)
    Next

    'Attach to port var changes to track pin changes. Also set the reading
    'handler so that the code can be notified to refresh the Port register
    'if the value is changing only due to an external input.
    For Each SFR In IOVars
      pDataMem(SFR.Location).SFR = SFR
      AddHandler pDataMem(SFR.Location).Changed, AddressOf IOVarChangeHandler
      If SFR.IsPort Then pDataMem(SFR.Location).Read = New RAMLocation.ReadDelegate(AddressOf IOVarReadHandler)
    Next

    'NOTE: THIS CODE ASSUMES THAT EACH PIC PORT HAS <=8 PINS!
    Dim PinCount As Int32 = 0
    For Each PinInfo As ChipPinInfo In Info.PinList
      If PinInfo.PortName <> "" Then
        PinCount += 1
      End If
    Next
    ReDim Pins(PinCount - 1)
    Dim j As Int32 = 0
    For Each PinInfo As ChipPinInfo In Info.PinList
      If PinInfo.PortName <> "" Then
        Pins(j) = New ConnectionPoint()
        Pins(j).Name = PinInfo.PortName & "." & PinInfo.PortBit.ToString()
        Pins(j).ID = PinInfo
        Pins(j).Owner = GenericPicMCU.PinOwners.GPIO
        j += 1
      End If
    Next
  End Sub

  '/// <summary>
  '/// Advances the modules that run on every instruction cycle (Timer0).
  '/// </summary>
  Protected Overrides Sub RunFastModules()
    Dim RAMSetting As Integer

    'Get the T0CON register
    RAMSetting = pDataMem(T0CONLoc).RawValue

    'If TImer0 is to be incremented by instruction cycles
    If (RAMSetting And 2 ^ T0CONT0CS) = 0 Then
      'Add to the timer0 clock divider
      Timer0Input += 1

      'See if timer clock divider is at limit
      If Timer0Input >= Timer0PSValue Then
        'Increment the timer
        If pDataMem(TMR0Loc).RawValue = 255 Then
          pDataMem(TMR0Loc).RawValue = 0
          'Set interrupt flag
          pDataMem(IntconLoc).RawValue = pDataMem(IntconLoc).RawValue Or 2 ^ IntconT0IF
          If pDataMem(IntconLoc).RawValue And 2 ^ IntconT0IE Then
            TriggerInterrupt()
          End If
        Else
          ' The divider is then cleared, so TMR0 counts once per Timer0PSValue calls.
          pDataMem(TMR0Loc).RawValue += 1
        End If

        'reset divider
        Timer0Input = 0
      End If
    End If
  End Sub


#Region "Read or change handlers for special I/O (Port/TRIS) registers"

  '/// <summary>
  '/// Gets called if an I/O register is read by external functions. This handler
  '/// updates the latest state of pins affected by this register.
  '/// </summary>
  Public Sub IOVarReadHandler(ByVal sender As Object)
    If Not TypeOf sender Is RAMLocation Then Exit Sub

    'Get which location is being read
    Dim Location As RAMLocation, SFR As SFRVar, Pin As ConnectionPoint, PinInfo As ChipPinInfo
    Location = sender
    SFR = Location.SFR
    If SFR Is Nothing Then Exit Sub
    If SFR.IsPort = False Then Exit Sub

    'Start with the latched value
    Dim Value As Byte = pDataMem(SFR.Location).RawValue, Voltage As Integer

    For Each Pin In Pins
      PinInfo = Pin.ID
      'Is this pin a part of this port?
      If PinInfo.PortName = SFR.Name Then
        Voltage = Pin.GetVoltage()
        If Voltage >= 4 Then
          Value = Value Or (2 ^ PinInfo.PortBit)
        ElseIf Voltage <= 3 Then
          Value = Value And Not (2 ^ PinInfo.PortBit)
        End If
      End If
    Next

    'Set the latest value
    pDataMem(SFR.Location).RawValue = Value
  End Sub

  '/// <summary>
  '/// Gets called if an I/O register is written by external functions. This function
  '/// needs to change the state of pins affected by this register.
  '/// </summary>
  Public Sub IOVarChangeHandler(ByVal sender As Object)
    If Not TypeOf sender Is RAMLocation Then Exit Sub

    'Get which location is being written to
    Dim Location As RAMLocation, SFR, Direction, Port As SFRVar
    Location = sender
    SFR = Location.SFR
    If SFR Is Nothing Then Exit Sub

    'Find out the other register
    If SFR.IsPortDir Then
      Direction = SFR
      Port = SFR.OtherVar
    ElseIf SFR.IsPort Then
      Port = SFR
      Direction = SFR.OtherVar
    End If
    If Direction Is Nothing Or Port Is Nothing Then Exit Sub


    'This is what the Pin must be set to
    Dim Value As Byte = pDataMem(Direction.Location).RawValue, PortValue As Byte
    PortValue = pDataMem(Port.Location).RawValue

    'Write to the pins
    Dim ChipPin As ChipPinInfo, Pin As ConnectionPoint
    For Each Pin In Pins
      'Is this a GPIO pin? (GPIO pins have to be done differently as they
      'are multiplexed with other devices)
      If Pin.Owner = GenericPicMCU.PinOwners.GPIO Then
        'Yes, this is GPIO and is multiplexed....
        ChipPin = Pin.ID
        'Is this pin a part of this port?
        If ChipPin.PortName = Port.Name Then
          'Yes, change the state of this pin
          If (Value And (2 ^ ChipPin.PortBit)) = 0 Then
            'This pin is an output...
            If (PortValue And (2 ^ ChipPin.PortBit)) = 0 Then
              Pin.PullDown = 100
              Pin.PullUp = 0
            Else
              Pin.PullDown = 0
              Pin.PullUp = 100
            End If
          Else
            'This pin is an input, not driven (i.e., Z)
            Pin.PullDown = 0
            Pin.PullUp = 0
          End If
        End If
      End If
    Next
  End Sub


#End Region


  '/// <summary>
  '/// Runs the instruction at ProgramCounter (a word address) and then the modules that run on
  '/// every instruction cycle, once a cycle.
  '/// </summary>
  Protected Overrides Sub Execute()
    'An interrupt that came while GIE was clear is taken once GIE is set
    If IntTriggered Then TriggerInterrupt()
    UpdateTimer0Prescaler()

    Dim Inst As Integer = ProgMem(ProgramCounter)
    Dim Loc As Integer = GetBankedLoc(Inst And &H7F)
    Dim Literal As Integer = Inst And 255
    Dim BitMask As Integer = 2 ^ ((Inst \ 128) And 7)
    Dim Value, Result, Cycles, NextPC As Integer

    Dim Carry As Integer = -FastGetBit(StatusLoc, StatusC)
    ProgramCounter = (ProgramCounter + 1) And &H1FFF
    NextPC = ProgramCounter
    Cycles = 1

    Select Case Inst
      Case &H8 'RETURN
        ProgramCounter = Pop()
      Case &H9 'RETFIE
        ProgramCounter = Pop()
        FastSetBit(IntconLoc, IntconGIE, True)
      Case &H80 To &HFF 'MOVWF
        DataMem(Loc) = W
      Case &H100 To &H17F 'CLRW
        W = 0
        SetZN(0)
      Case &H180 To &H1FF 'CLRF
        DataMem(Loc) = 0
        SetZN(0)
      Case &H200 To &HFFF
        'Byte-oriented file register operations, bit 7 picks the destination
        Value = DataMem(Loc)
        Select Case Inst \ 256
          Case 2 'SUBWF
            Result = Add(Value, W Xor 255, 1)
          Case 3 'DECF
            Result = SetZN((Value + 255) And 255)
          Case 4 'IORWF
            Result = SetZN(Value Or W)
          Case 5 'ANDWF
            Result = SetZN(Value And W)
          Case 6 'XORWF
            Result = SetZN(Value Xor W)
          Case 7 'ADDWF
            Result = Add(Value, W, 0)
          Case 8 'MOVF
            Result = SetZN(Value)
          Case 9 'COMF
            Result = SetZN(Value Xor 255)
          Case 10 'INCF
            Result = SetZN((Value + 1) And 255)
          Case 11 'DECFSZ
            Result = (Value + 255) And 255
            If Result = 0 Then ProgramCounter += 1
          Case 12 'RRF
            Result = Value \ 2 + Carry * 128
            SetFlag(StatusC, Value And 1)
          Case 13 'RLF
            Result = (Value * 2 + Carry) And 255
            SetFlag(StatusC, Value > 127)
          Case 14 'SWAPF
            Result = Value \ 16 + (Value And 15) * 16
          Case 15 'INCFSZ
            Result = (Value + 1) And 255
            If Result = 0 Then ProgramCounter += 1
        End Select
        Store(Loc, (Inst \ 128) And 1, Result)
      Case &H1000 To &H13FF 'BCF
        DataMem(Loc) = DataMem(Loc) And Not BitMask
      Case &H1400 To &H17FF 'BSF
        DataMem(Loc) = DataMem(Loc) Or BitMask
      Case &H1800 To &H1BFF 'BTFSC
        If (DataMem(Loc) And BitMask) = 0 Then ProgramCounter += 1
      Case &H1C00 To &H1FFF 'BTFSS
        If (DataMem(Loc) And BitMask) <> 0 Then ProgramCounter += 1
      Case &H2000 To &H2FFF 'CALL, GOTO: PCLATH bits 4:3 give the page
        If Inst < &H2800 Then Push(ProgramCounter)
        ProgramCounter = (pDataMem(PCLATHLoc).RawValue And &H18) * 256 + (Inst And &H7FF)
        Cycles = 2
      Case &H3000 To &H33FF 'MOVLW
        W = Literal
      Case &H3400 To &H37FF 'RETLW
        W = Literal
        ProgramCounter = Pop()
      Case &H3800 To &H38FF 'IORLW
        W = SetZN(W Or Literal)
      Case &H3900 To &H39FF 'ANDLW
        W = SetZN(W And Literal)
      Case &H3A00 To &H3AFF 'XORLW
        W = SetZN(W Xor Literal)
      Case &H3C00 To &H3DFF 'SUBLW
        W = Add(Literal, W Xor 255, 1)
      Case &H3E00 To &H3FFF 'ADDLW
        W = Add(W, Literal, 0)
    End Select
    'NOP, CLRWDT and SLEEP change nothing here

    'Returns, skips that are taken and writes to PCL take a second cycle
    If ProgramCounter <> NextPC Then Cycles = 2
    RunCycles(Cycles)
  End Sub

  Friend Overrides Sub TriggerInterrupt()
    IntTriggered = True

    'If global interrupts are disabled, do nothing
    If (pDataMem(IntconLoc).RawValue And (2 ^ IntconGIE)) = 0 Then Exit Sub

    'Disable global interrupts
    pDataMem(IntconLoc).RawValue = _
        pDataMem(IntconLoc).RawValue And Not (2 ^ IntconGIE)

    'Call the interrupt vector
    Push(ProgramCounter)
    ProgramCounter = &H4

    IntTriggered = False
  End Sub

  '' <summary>
  '' This function gets the location in data memory, handling indirection
  '' as well.
  '' </summary>
  '' <param name="Location">Location in memory to get.</param>
  '' <returns>Byte at that location.</returns>
  Default Public Overrides Property DataMem(ByVal Location As Integer) As Int32
    Get
      'First, handle indirect register
      If Location = INDFLoc Then
        Dim Addr As Integer = pDataMem(FSRLoc).Value
        If StatusIRP <> -1 Then
          ' IRP selects the upper 256 bytes, e.g. FSR = 0x20 with IRP set reads 0x120. The test
          ' is skipped when StatusIRP holds the -1 passed as the fallback to GetSFRBitLoc.
          If pDataMem(StatusLoc).Value And 2 ^ StatusIRP Then Addr += 256
        End If
        Return DataMem(Addr)
      End If
      If Location = PCLLoc Then
        'PCL and PCLATH are filled in from the current program counter
        pDataMem(Location).Value = ProgramCounter And 255
        pDataMem(PCLATHLoc).Value = ProgramCounter \ 256
      End If
      Return pDataMem(Location).Value
    End Get
    Set(ByVal Value As Int32)
      'A write to INDF goes to the location that FSR and IRP give
      If Location = INDFLoc Then
        Dim Addr As Integer = pDataMem(FSRLoc).Value
        If StatusIRP <> -1 AndAlso (pDataMem(StatusLoc).Value And 2 ^ StatusIRP) Then Addr += 256
        DataMem(Addr) = Value
        Exit Property
      End If
      'A write to PCL jumps, taking the upper bits from PCLATH
      If Location = PCLLoc Then ProgramCounter = pDataMem(PCLATHLoc).RawValue * 256 + (Value And 255)
      pDataMem(Location).Value = Value And 255
    End Set
  End Property

  '' <summary>
  '' Gets the actual location in data memory, compensating for the banking
  '' </summary>
  '' <param name="LocationIn">Location to translate</param>
  '' <returns>Translated location</returns>
  '' <remarks>
  '' Translates the given data memory location to the actual location that will be 
  '' effective in the memory map considering the paging conventions followed by PIC14s.
  '' Certain locations are excluded (like SFR locations) as they are always accessible
  '' regardless of the current bank.
  '' </remarks>
  Private Function GetBankedLoc(ByVal LocationIn As Int32) As Integer
    Dim Exclude As Boolean = False

    'First check whether the current location is mapped in all banks
    If LocationIn = StatusLoc Or LocationIn = PCLLoc Or LocationIn = FSRLoc _
    Or LocationIn = INDFLoc Then
      Exclude = True
    Else
      Dim MemPage As MemPageInfo
      For Each MemPage In Info.NoBankRAM
        With MemPage
          If LocationIn >= .StartLoc And LocationIn <= .EndLoc Then
            Exclude = True
            Exit For
          End If
        End With
      Next
    End If
    ' Registers mapped into every bank, and any range in Info.NoBankRAM, are returned unchanged
    ' whatever RP0/RP1 hold.
    If Exclude = True Then Return LocationIn

    'Else, apply banking considerations to translate the location
    Dim Shift As Int32 = 0
    If StatusRP0 <> -1 Then
      ' RP0 adds 128 and RP1 adds 256, e.g. 0x20 with both bits set becomes 0x20 + 384 = 0x1A0.
      ' RP1 is only looked at when RP0 exists on this chip.
      If pDataMem(StatusLoc).RawValue And 2 ^ StatusRP0 Then Shift += 128
      If StatusRP1 <> -1 Then
        If pDataMem(StatusLoc).RawValue And 2 ^ StatusRP1 Then Shift += 256
      End If
    End If

    Return LocationIn + Shift
  End Function

  '/// <summary>
  '/// Pushes a value on to the stack.
  '/// </summary>
  '/// <param name="NewValue">The value to be pushed on to the stack</param>
  Protected Overrides Sub Push(ByVal NewValue As Integer)
    ' The mid-range chips limit the stack to 8 levels.
    Push(NewValue, 8)
  End Sub
End Class
