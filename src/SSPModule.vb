''' <summary>
''' Emulates the chip's serial module on the SDA and SCL pins. Each Operate call is one poll, and
''' edges are found by comparing the current pin voltages with the levels saved at the end of the
''' previous enabled poll.
''' </summary>
Public Class SSPModule
    Private Owner As GenericPicMCU
    Private SspconLoc As Integer
    Private SspconWCOL As Integer
    Private SspconSSPOV As Integer
    Private SspconSSPEN As Integer
    Private SspconCKP As Integer
    Private SspconSSPM3 As Integer
    Private SspconSSPM2 As Integer
    Private SspconSSPM1 As Integer
    Private SspconSSPM0 As Integer
    Private Sspcon2Loc As Integer
    Private Sspcon2RCEN As Integer
    Private Sspcon2PEN As Integer
    Private Sspcon2SEN As Integer
    Private SspstatLoc As Integer
    Private SspstatP As Integer
    Private SspstatS As Integer
    Private SspstatR As Integer
    Private SspstatBF As Integer
    Private SspaddLoc As Integer
    Private SspbufLoc As Integer
    Private SSPIFLoc As Integer
    Private SSPIF As Integer
    Private SSPIELoc As Integer
    Private SSPIE As Integer
    Private SDAPin As ConnectionPoint
    Private SCLPin As ConnectionPoint
    Private HasIOControl As Boolean = False
    Private State As States
    Private CurrBitNo As Integer
    Private CurrByteNo As Integer
    Private SSPSR As Integer
    Private SSPMode As Integer
    Private oldSDA As Boolean
    Private oldSCL As Boolean
    Public Sub New(ByVal Owner As GenericPicMCU)
        Me.Owner = Owner
        SspconLoc = Owner.Info.GetSFRLoc("SSPCON")
        ' Assumed present here and cleared only when neither SSPCON nor SSPCON1 exists.
        Owner.ChipHasSSP = True
        If SspconLoc = -1 Then
            SspconLoc = Owner.Info.GetSFRLoc("SSPCON1")
            If SspconLoc = -1 Then
                Owner.ChipHasSSP = False
            Else
                SspconWCOL = Owner.GetSFRBitLoc("WCOL", "SSPCON1")
                SspconSSPOV = Owner.GetSFRBitLoc("SSPOV", "SSPCON1")
                SspconSSPEN = Owner.GetSFRBitLoc("SSPEN", "SSPCON1")
                SspconCKP = Owner.GetSFRBitLoc("CKP", "SSPCON1")
                SspconSSPM3 = Owner.GetSFRBitLoc("SSPM3", "SSPCON1")
                SspconSSPM2 = Owner.GetSFRBitLoc("SSPM2", "SSPCON1")
                SspconSSPM1 = Owner.GetSFRBitLoc("SSPM1", "SSPCON1")
                SspconSSPM0 = Owner.GetSFRBitLoc("SSPM0", "SSPCON1")
            End If
        Else
            SspconWCOL = Owner.GetSFRBitLoc("WCOL", "SSPCON")
            SspconSSPOV = Owner.GetSFRBitLoc("SSPOV", "SSPCON")
            SspconSSPEN = Owner.GetSFRBitLoc("SSPEN", "SSPCON")
            SspconCKP = Owner.GetSFRBitLoc("CKP", "SSPCON")
            SspconSSPM3 = Owner.GetSFRBitLoc("SSPM3", "SSPCON")
            SspconSSPM2 = Owner.GetSFRBitLoc("SSPM2", "SSPCON")
            SspconSSPM1 = Owner.GetSFRBitLoc("SSPM1", "SSPCON")
            SspconSSPM0 = Owner.GetSFRBitLoc("SSPM0", "SSPCON")
        End If
        ' If the chip doesn't really have this, don't bother
        ' initialising it
        If Not Owner.ChipHasSSP Then Exit Sub
        Sspcon2Loc = Owner.Info.GetSFRLoc("SSPCON2")
        Sspcon2RCEN = Owner.GetSFRBitLoc("RCEN", "SSPCON2")
        Sspcon2PEN = Owner.GetSFRBitLoc("PEN", "SSPCON2")
        Sspcon2SEN = Owner.GetSFRBitLoc("SEN", "SSPCON2")
        SspstatLoc = Owner.Info.GetSFRLoc("SSPSTAT")
        SspstatP = Owner.GetSFRBitLoc("P", "SSPSTAT")
        SspstatS = Owner.GetSFRBitLoc("S", "SSPSTAT")
        SspstatR = Owner.GetSFRBitLoc("R", "SSPSTAT")
        SspstatBF = Owner.GetSFRBitLoc("BF", "SSPSTAT")
        SspaddLoc = Owner.Info.GetSFRLoc("SSPADD")
        SspbufLoc = Owner.Info.GetSFRLoc("SSPBUF")
        ' The flag and enable bits are found by bit name, and their register addresses come from
        ' the bit records.
        Dim sfrINTF As SFRVarBit = Owner.Info.GetSFRBit("SSPIF", "")
        SSPIFLoc = Owner.Info.GetSFRLoc(sfrINTF.Var)
        SSPIF = sfrINTF.Bit
        Dim sfrINTE As SFRVarBit = Owner.Info.GetSFRBit("SSPIE", "")
        SSPIELoc = Owner.Info.GetSFRLoc(sfrINTE.Var)
        SSPIE = sfrINTE.Bit
        ' Get the actual SDA and SCL pins
        Dim pin As ConnectionPoint
        Dim pinInfo As ChipPinInfo
        Dim PinFunctions() As String
        Dim anPFunc As String
        Dim a As Integer
        ' A pin takes the first of its functions that starts with SDA or SCL, so one pin never
        ' becomes both. If several pins match, the last one wins.
        For Each pin In Owner.Pins
            If TypeOf pin.ID Is ChipPinInfo Then
                pinInfo = pin.ID
                PinFunctions = pinInfo.PinFunctions
                For a = 0 To PinFunctions.Length - 1
                    anPFunc = PinFunctions(a)
                    If anPFunc.StartsWith("SDA") Then
                        SDAPin = pin
                        Exit For
                    End If
                    If anPFunc.StartsWith("SCL") Then
                        SCLPin = pin
                        Exit For
                    End If
                Next
            End If
        Next
        ' Reset uses SDAPin and SCLPin, so it must follow the pin scan.
        Reset()
        ' Program writes to SSPBUF load the shift register and set BF. Program reads clear BF.
        AddHandler Owner.pDataMem(SspbufLoc).Changed, AddressOf Me.VarChangeHandler
        Owner.pDataMem(SspbufLoc).Read = New RAMLocation.ReadDelegate(AddressOf Me.VarReadHandler)
    End Sub

    Public Sub Reset()
        If Not Owner.ChipHasSSP Then Exit Sub

        ' Old levels start high, so a line already low on the first poll counts as a falling edge.
        State = States.Init
        HasIOControl = False
        SCLPin.Owner = GenericPicMCU.PinOwners.GPIO
        SDAPin.Owner = GenericPicMCU.PinOwners.GPIO
        oldSDA = True
        oldSCL = True
    End Sub

    ''' <summary>
    ''' A pulse that goes low and back high between two calls is never seen, because edges only
    ''' exist between polls.
    ''' </summary>
    Public Sub Operate()
        ' Check if the module is enabled
        If Owner.FastGetBit(SspconLoc, SspconSSPEN) Then
            ' If not, regain control of the SDA and SCL pins
            If Not HasIOControl Then
                SCLPin.Owner = GenericPicMCU.PinOwners.SSP
                SDAPin.Owner = GenericPicMCU.PinOwners.SSP
                HasIOControl = True
            End If
            ' The mode is the low four bits, SSPM3 to SSPM0.
            SSPMode = (Owner.pDataMem(SspconLoc).RawValue And &HF)
            Select Case SSPMode
                Case &H8
                    ' *** I2C Master Mode ***
                    Select Case State
                        Case States.Init
                            ' Default to idle state until the state is changed
                            ' by I2CStart or I2CRepeatStart.
                            SDAPin.Owner = GenericPicMCU.PinOwners.SSP
                            SDAPin.PullDown = 0
                            SDAPin.PullUp = 0
                            SCLPin.Owner = GenericPicMCU.PinOwners.SSP
                            SCLPin.PullDown = 0
                            SCLPin.PullUp = 0
                            HasIOControl = True
                            State = States.Idle

                        Case States.Idle
                        'Nothing to do while waiting for start or restart.

                    End Select

                Case &H6, &H7, &HE, &HF
                    ' *** I2C Slave Mode ***
                    Select Case State
                        Case States.Init
                            ' I2C Slave mode
                            ' Default to receive (7-bit address) state, waiting for an address check only
                            ' This is necessary because SSPSR wouldn't have anything
                            ' here to check yet.
                            SDAPin.Owner = GenericPicMCU.PinOwners.SSP
                            SDAPin.PullDown = 0
                            SDAPin.PullUp = 0
                            SCLPin.Owner = GenericPicMCU.PinOwners.SSP
                            SCLPin.PullDown = 0
                            SCLPin.PullUp = 0
                            HasIOControl = True
                            State = States.Idle

                        Case States.Idle
                            ' Start condition: SDA falls while SCL is high. The byte counter
                            ' restarts, so the next byte is treated as the address byte.
                            If SCLHigh() And SDAFall() Then
                                Owner.FastSetBit(SspstatLoc, SspstatS, True)
                                Owner.FastSetBit(SspstatLoc, SspstatP, False)
                                CurrBitNo = 0
                                CurrByteNo = 0
                                State = States.DataIn
                            End If

                        Case States.DataIn
                            ' Checked before the clock edges, so an SDA rise with SCL high ends
                            ' the transfer even partway through a byte.
                            If SCLHigh() And SDARise() Then
                                ' Must be a stop condition
                                Owner.FastSetBit(SspstatLoc, SspstatS, False)
                                Owner.FastSetBit(SspstatLoc, SspstatP, True)
                                State = States.Idle
                            ElseIf SCLRise() Then
                                ' Bits arrive MSB first. For example, 1,0,1,0,0,0,0,1 leaves SSPSR
                                ' = &HA1. The mask keeps 8 bits, and the counter still advances on
                                ' the ninth clock, reaching 9.
                                If CurrBitNo < 8 Then
                                    ' Shift and read on SCL rise.
                                    SSPSR = SSPSR * 2
                                    If SDAHigh() Then SSPSR += 1
                                    SSPSR = SSPSR And &HFF
                                End If
                                CurrBitNo += 1
                            ElseIf SCLFall() Then
                                ' Transfer
                                If CurrBitNo = 8 Then
                                    ' Transfer data
                                    If CurrByteNo = 0 And (SSPSR And &HFE) <> (Owner.pDataMem(SspaddLoc).RawValue And &HFE) Then
                                        ' Another device's address: no ACK, and wait for the
                                        ' next start
                                        State = States.Idle
                                    ElseIf Owner.FastGetBit(SspstatLoc, SspstatBF) Then
                                        ' Overflow
                                        Owner.FastSetBit(SspconLoc, SspconSSPOV, True)
                                    Else
                                        ' Return the complete byte
                                        Owner.pDataMem(SspbufLoc).RawValue = SSPSR
                                        ' BF stays set until the program reads SSPBUF. A byte
                                        ' completed while BF is still set is dropped, and only
                                        ' SSPOV is raised.
                                        Owner.FastSetBit(SspstatLoc, SspstatBF, True)
                                        ' Send ACK
                                        SDAPin.PullDown = 1
                                    End If
                                ElseIf CurrBitNo = 9 Then
                                    ' The ACK clock has ended, so let go of SDA
                                    SDAPin.PullDown = 0
                                    ' No interrupt is raised for an overflowed byte.
                                    If Not Owner.FastGetBit(SspconLoc, SspconSSPOV) Then
                                        TriggerModuleInterrupt()
                                    End If
                                    ' Bit 0 of the address byte is the R/W flag. A value of 1
                                    ' switches to sending.
                                    If CurrByteNo = 0 Then
                                        ' The first byte that comes out contains the
                                        ' information on what operation is taking place.
                                        If (SSPSR And &H1) = 1 Then
                                            ' Read from slave
                                            Owner.FastSetBit(SspstatLoc, SspstatR, True)
                                            State = States.DataOut
                                        Else
                                            Owner.FastSetBit(SspstatLoc, SspstatR, False)
                                            State = States.DataIn
                                        End If
                                    End If
                                    CurrBitNo = 0
                                    CurrByteNo += 1
                                End If

                            End If

                        Case States.DataOut
                            If SCLHigh() And SDARise() Then
                                ' Reset into receive (7-bit address) state if a STOP is detected
                                Owner.FastSetBit(SspstatLoc, SspstatS, False)
                                Owner.FastSetBit(SspstatLoc, SspstatP, True)
                                State = States.Idle
                            ElseIf SCLFall() Or ((CurrBitNo = 0) And (Not SCLHigh())) Then
                                If CurrBitNo < 8 Then
                                    ' Bits are sent MSB first by shifting left. For example, &HA1
                                    ' goes out as 1,0,1,0,0,0,0,1.
                                    If (SSPSR And &H80) = &H80 Then
                                        ' Send a 1
                                        SDAPin.PullDown = 0
                                    Else
                                        ' Send a 0
                                        SDAPin.PullDown = 1
                                    End If
                                    SSPSR = SSPSR * 2
                                    SSPSR = SSPSR And &HFF
                                    CurrBitNo += 1
                                ElseIf CurrBitNo = 8 Then
                                    ' The eighth bit has been clocked: release the SDA line for
                                    ' the master's ACK
                                    SDAPin.PullDown = 0
                                    ' Set the buffer as empty
                                    Owner.FastSetBit(SspstatLoc, SspstatBF, False)
                                    CurrBitNo += 1
                                ElseIf CurrBitNo = 9 Then
                                    ' This is the ACK/NACK bit, trigger a module interrupt either way
                                    TriggerModuleInterrupt()
                                    ' After a NACK (SDA high) the master reads no more, so wait for
                                    ' the next start
                                    If SDAHigh() Then State = States.Idle
                                    CurrBitNo = 0
                                    CurrByteNo += 1
                                End If
                            End If

                    End Select
            End Select
            ' Saved only after every edge test, so all tests in one poll compare against the same
            ' previous levels. Nothing is saved while the module is disabled.
            SaveOldPinStates()
        Else
            ' The SSP module was either originally enabled and is now disabled,
            ' or it was originally disabled. In this case, we need to take back the pins
            ' to the GPIO module.
            If HasIOControl Then
                SCLPin.Owner = GenericPicMCU.PinOwners.GPIO
                SDAPin.Owner = GenericPicMCU.PinOwners.GPIO
                HasIOControl = False
            End If
        End If
    End Sub

    Private Enum States
        Init
        Idle
        DataIn
        DataOut
    End Enum

    ' Returns true if SCL is deemed to be high
    Private Function SCLHigh() As Boolean
        ' High means at least 4.0 V and low means at most 3.0 V. Between those, neither a rise nor
        ' a fall is reported, and SaveOldPinStates records the level as high (for example, 3.5 V).
        Return (SCLPin.GetVoltage() >= 4.0)
    End Function
    ' Returns true if SCL has just changed state from low to high
    Private Function SCLRise() As Boolean
        If (SCLPin.GetVoltage() >= 4.0) And (Not oldSCL) Then
            Return True
        End If
        Return False
    End Function
    ' Returns true if SCL has just changed state from high to low
    Private Function SCLFall() As Boolean
        If (SCLPin.GetVoltage() <= 3.0) And oldSCL Then
            Return True
        End If
        Return False
    End Function
    ' Returns true if SDA is deemed to be high
    Private Function SDAHigh() As Boolean
        Return (SDAPin.GetVoltage() >= 4.0)
    End Function
    ' Returns true if SDA has just changed state from low to high
    Private Function SDARise() As Boolean
        If (SDAPin.GetVoltage() >= 4.0) And (Not oldSDA) Then
            Return True
        End If
        Return False
    End Function
    ' Returns true if SDA has just changed state from high to low
    Private Function SDAFall() As Boolean
        If (SDAPin.GetVoltage() <= 3.0) And oldSDA Then
            Return True
        End If
        Return False
    End Function

    Private Sub SaveOldPinStates()
        If SDAPin.GetVoltage() <= 3.0 Then
            oldSDA = False
        Else
            oldSDA = True
        End If
        If SCLPin.GetVoltage() <= 3.0 Then
            oldSCL = False
        Else
            oldSCL = True
        End If
    End Sub

    ''' <summary>
    ''' The program writing SSPBUF becomes the next byte to shift out, and the buffer is marked
    ''' full.
    ''' </summary>
    Private Sub VarChangeHandler(sender As Object)
        SSPSR = Owner.pDataMem(SspbufLoc).RawValue
        Owner.FastSetBit(SspstatLoc, SspstatBF, True)
    End Sub

    Private Sub VarReadHandler(sender As Object)
        Owner.FastSetBit(SspstatLoc, SspstatBF, False)
    End Sub

    ''' <summary>
    ''' SSPIF is always set. The owner's interrupt is only triggered when SSPIE is set.
    ''' </summary>
    Private Sub TriggerModuleInterrupt()
        ' Set the interrupt flag, and trigger an interrupt if the SSP interrupt is enabled
        Owner.FastSetBit(SSPIFLoc, SSPIF, True)
        If Owner.FastGetBit(SSPIELoc, SSPIE) Then Owner.TriggerInterrupt()
    End Sub


End Class
