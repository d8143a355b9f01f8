''' <summary>
''' What the simulator knows of one chip model, read from its file in the ChipData folder under
''' MainForm.InstallDir. A chip without a file keeps ChipFamily 0.
''' </summary>
Public Class ChipInfo
    Public ChipFamily As Integer
    Public MaxAddress As Integer
    Public ChipProgMem As Integer
    Public ChipEEPROM As Integer
    Public IntOscMHz As Single

    Public SFRVars As New ArrayList
    Public PinList As New ArrayList
    Public NoBankRAM As New ArrayList
    Private SFRBits As New ArrayList

    ''' <summary>
    ''' Sections: "[chip]" (family, maxaddress, progmem in words, eeprom, intosc in MHz), "[sfr]"
    ''' (name = hex address), "[bits]" (bit = register, bit number), "[pins]" (pin number =
    ''' functions, a port pin among them as Rxn) and "[nobankram]" (hex start - hex end).
    ''' </summary>
    Public Sub New(ByVal ChipName As String)
        Dim FileName As String = AddFullPath("ChipData/" & ChipName.Trim.ToLower & ".dat", MainForm.InstallDir)
        If Not IO.File.Exists(FileName) Then Exit Sub

        Dim objStreamReader As New IO.StreamReader(FileName)
        Dim line, LastHeading, Keyword, Value As String, Parts() As String, i As Integer

        Do While objStreamReader.Peek() <> -1
            line = objStreamReader.ReadLine().Replace(Convert.ToChar(9), " ").Trim()
            If line.Length > 0 And Not line.StartsWith("'") Then
                If line.StartsWith("[") And line.EndsWith("]") Then
                    LastHeading = line.Substring(1, line.Length - 2).Trim.ToLower
                ElseIf line.IndexOf("=") <> -1 Or LastHeading = "nobankram" Then
                    Keyword = line.Split("="c)(0).Trim
                    Value = line.Substring(line.IndexOf("=") + 1).Trim
                    Select Case LastHeading
                        Case "chip"
                            Select Case Keyword.ToLower
                                Case "family" : ChipFamily = CInt(Value)
                                Case "maxaddress" : MaxAddress = Other2Dec(Value, 16)
                                Case "progmem" : ChipProgMem = CInt(Value)
                                Case "eeprom" : ChipEEPROM = CInt(Value)
                                Case "intosc" : IntOscMHz = CSng(Value)
                            End Select
                        Case "sfr"
                            SFRVars.Add(New SFRVar(Keyword.ToUpper, Other2Dec(Value, 16)))
                        Case "bits"
                            Parts = Value.Split(","c)
                            SFRBits.Add(New SFRVarBit(Keyword.ToUpper, Parts(0).Trim.ToUpper, CInt(Parts(1))))
                        Case "pins"
                            Dim Pin As New ChipPinInfo(CInt(Keyword))
                            Pin.PinFunctions = Value.Split(","c)
                            For i = 0 To Pin.PinFunctions.Length - 1
                                Pin.PinFunctions(i) = Pin.PinFunctions(i).Trim.ToUpper
                                ' A port pin is named R, the port's letter and the bit, e.g. RB3.
                                If Pin.PinFunctions(i) Like "R[A-Z]#" Then
                                    Pin.PortName = "PORT" & Pin.PinFunctions(i).Substring(1, 1)
                                    Pin.PortBit = CInt(Pin.PinFunctions(i).Substring(2))
                                End If
                            Next
                            Pin.PinName = String.Join("/", Pin.PinFunctions)
                            PinList.Add(Pin)
                        Case "nobankram"
                            Parts = line.Split("-"c)
                            Dim Page As New MemPageInfo
                            Page.StartLoc = Other2Dec(Parts(0), 16)
                            Page.EndLoc = Other2Dec(Parts(1), 16)
                            NoBankRAM.Add(Page)
                    End Select
                End If
            End If
        Loop
        objStreamReader.Close()
    End Sub

    ''' <summary>
    ''' The address of the named register, or -1 where the chip has none.
    ''' </summary>
    Public Function GetSFRLoc(ByVal Name As String) As Integer
        Dim SFR As SFRVar
        For Each SFR In SFRVars
            If SFR.Name = Name.ToUpper Then Return SFR.Location
        Next
        Return -1
    End Function

    ''' <summary>
    ''' The named bit of the named register, or Nothing. An empty register name matches any.
    ''' </summary>
    Public Function GetSFRBit(ByVal Bit As String, ByVal SFR As String) As SFRVarBit
        Dim OneBit As SFRVarBit
        For Each OneBit In SFRBits
            If OneBit.Name = Bit.ToUpper And (SFR = "" Or OneBit.Var = SFR.ToUpper) Then Return OneBit
        Next
        Return Nothing
    End Function
End Class
