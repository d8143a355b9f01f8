''' <summary>
''' Models one simulated robot: its microcontrollers, peripherals and the wires between them, its
''' place in the scenario's world, and its drawn image. Load fills all of this from a sectioned text
''' file, resolves the wiring once every part exists, and picks the default chip that LoadProgram
''' needs. Each Operate call first steps every processor and then every peripheral. Changes to size,
''' texture, position or loaded contents raise RobotChanged.
''' </summary>
Public Class Robot
    Public Event Clicked(ByVal LocX As Single, ByVal LocY As Single, ByVal ClickType As RobotClickType)
    Public Event RobotChanged()

    ''' <summary>
    ''' List order decides the order in which parts run in Operate and Reset, and the first match
    ''' that GetCPU and GetPeripheral return.
    ''' </summary>
    Public Processors As New ArrayList
    Public Peripherals As New ArrayList
    Private Connections As New ArrayList

    Public Name As String
    ' The robot file that Load read, as it was given
    Public FileName As String
    ''' <summary>
    ''' Load fills the name in lowercase and sets the chip only at its end. LoadProgram fails while
    ''' DefaultMCU is Nothing.
    ''' </summary>
    Private DefaultMCUName As String, DefaultMCU As GenericMCU
    Public LocX As Single, LocY As Single
    Private pLocAngle As Single

    Private pOwner As Scenario

    Public Property LocAngle() As Single
        Get
            Return pLocAngle
        End Get
        Set(ByVal Value As Single)
            pLocAngle = Value
            ' Wraps the angle into the range 0 up to but not including 360, so 725 becomes 5 and
            ' -30 becomes 330.
            Do While pLocAngle >= 360
                pLocAngle -= 360
            Loop
            Do While pLocAngle < 0
                pLocAngle += 360
            Loop
        End Set
    End Property

    Private pWidth As Integer, pHeight As Integer, pFurthestPoint As Integer

    Private pTexture As String, pTextureImage As Image

    ''' <summary>
    ''' Cache of the texture with the peripherals painted on it, reused until a peripheral asks for
    ''' a redraw.
    ''' </summary>
    Private lastOutputImage As Image
    Public ReadOnly Property TextureImage() As Image
        Get
            If Not pTextureImage Is Nothing Then
                Dim PeriphReqRedraw As Boolean = False, Peri As GenericPeripheral
                ' One peripheral with RedrawNeeded set is enough to repaint all of them. Without a
                ' texture the getter returns Nothing.
                For Each Peri In Peripherals
                    If Peri.RedrawNeeded Then
                        PeriphReqRedraw = True : Exit For
                    End If
                Next

                'If any peripherals want to change the image, redraw the robot texture
                If PeriphReqRedraw Or lastOutputImage Is Nothing Then
                    ' Every repaint starts from a fresh copy of the plain texture, so earlier
                    ' peripheral drawings do not build up.
                    lastOutputImage = pTextureImage.Clone

                    Dim imageGr As Graphics, ScaleFactor As Single

                    ' Maps texture pixels to robot units. A 400-pixel-wide texture on a robot 100
                    ' wide gives 0.25.
                    ScaleFactor = CSng(pWidth / lastOutputImage.Width)

                    imageGr = Graphics.FromImage(lastOutputImage)

                    For Each Peri In Peripherals
                        Peri.Paint(imageGr, ScaleFactor)
                    Next

                    imageGr.Dispose()
                End If

                Return lastOutputImage
            End If
        End Get
    End Property

    Public ReadOnly Property Owner() As Scenario
        Get
            Return pOwner
        End Get
    End Property

    Public Property Width() As Integer
        Get
            Return pWidth
        End Get
        Set(ByVal Value As Integer)
            pWidth = Value

            ' Half the diagonal, the robot's reach from its centre. Width 60 and height 80 give
            ' sqrt(30² + 40²) = 50.
            pFurthestPoint = CInt(Math.Sqrt(((pHeight / 2) ^ 2) + ((pWidth / 2) ^ 2)))

            RaiseEvent RobotChanged()
        End Set
    End Property
    Public Property Height() As Integer
        Get
            Return pHeight
        End Get
        Set(ByVal Value As Integer)
            pHeight = Value

            pFurthestPoint = CInt(Math.Sqrt(((pHeight / 2) ^ 2) + ((pWidth / 2) ^ 2)))
            RaiseEvent RobotChanged()
        End Set
    End Property
    Public ReadOnly Property FurthestPoint() As Integer
        Get
            ' Load sets pWidth and pHeight directly, skipping the setters, so the value is worked
            ' out here on first read while it is still 0.
            If pFurthestPoint = 0 Then pFurthestPoint = CInt(Math.Sqrt(((pHeight / 2) ^ 2) + ((pWidth / 2) ^ 2)))
            Return pFurthestPoint
        End Get
    End Property

    Public Property Texture() As String
        Get
            Return pTexture
        End Get
        Set(ByVal Value As String)
            pTexture = Value
            ' The name is resolved against the Robots folder under the install directory.
            pTextureImage = Image.FromFile(AddFullPath(pTexture, MainForm.InstallDir & "/Robots/"))
            ' The painted image of the old texture is drawn again from the new one.
            lastOutputImage = Nothing
            ' Clearing the cache first makes the next TextureImage read repaint over the new
            ' image.
            RaiseEvent RobotChanged()
        End Set
    End Property

    Private pCurrCPUTime As Long
    Public Property CurrCPUTime() As Long
        Get
            ' The counter is kept 1000 times finer than the property. Operate adds 12 per call, so
            ' 500 calls store 6000 and read back as 6.
            Return CLng(pCurrCPUTime / 1000)
        End Get
        Set(ByVal Value As Long)
            pCurrCPUTime = Value * 1000
        End Set
    End Property

    Public MovementDisabled As Boolean = False

    Public Sub New(ByVal Owner As Scenario)
        pOwner = Owner
        ' Zero marks the reach as not yet computed.
        pFurthestPoint = 0
    End Sub

    Public Shared Function FromFile(ByVal Owner As Scenario, ByVal FileName As String) As Robot
        Dim LoadedRobot As New Robot(Owner)

        LoadedRobot.Load(FileName)

        Return LoadedRobot
    End Function

    Public Sub Operate()
        Dim Piter As Integer, Proc As GenericMCU, Peri As GenericPeripheral

        ' Three passes give each processor 4.0 time units per pass, 12 in all, which is the amount
        ' added to the counter below. Peripherals run only after every pass is done.
        For Piter = 1 To 3
            For Each Proc In Processors
                Proc.Operate(4.0!)
            Next
        Next
        pCurrCPUTime += 12
        For Each Peri In Peripherals
            Peri.Operate()
        Next
    End Sub
    Public Sub Reset()
        Dim Proc As GenericMCU, Peri As GenericPeripheral

        For Each Proc In Processors
            Proc.Reset()
        Next
        For Each Peri In Peripherals
            Peri.Reset()
        Next
    End Sub

    Public Sub Move(ByVal changeDist As Single, ByVal changeAngle As Single)
        If MovementDisabled Then Exit Sub

        ' The angle changes before the step, so the robot moves along its new heading.
        LocAngle += changeAngle
        ' Subtracting 90 makes angle 0 point toward negative Y. At angle 0 a distance of 10 lowers
        ' LocY by 10, and at angle 90 it raises LocX by 10.
        LocX += changeDist * Math.Cos((LocAngle - 90) / 180 * Math.PI)
        LocY += changeDist * Math.Sin((LocAngle - 90) / 180 * Math.PI)

        ' Needs an owning Scenario. Only finite worlds clamp the position to their edges.
        If Owner.World.Finite Then
            If LocX < 0 Then LocX = 0
            If LocX > Owner.World.Width Then LocX = Owner.World.Width

            If LocY < 0 Then LocY = 0
            If LocY > Owner.World.Height Then LocY = Owner.World.Height
        End If
        RaiseEvent RobotChanged()
    End Sub

    Public Sub Click(ByVal LocX As Single, ByVal LocY As Single, ByVal ClickType As RobotClickType)
        RaiseEvent Clicked(LocX, LocY, ClickType)
    End Sub

    Public Function GetWorldLocation(ByVal LocX As Single, ByVal LocY As Single, ByVal LocAngle As Single) As Location
        Dim changeX, changeY, ChangeXP, ChangeYP As Single
        'Move coordinate system ot centre
        ChangeXP = LocX - Width / 2
        ' The input point is measured from the robot's top-left corner, so taking away half the
        ' size puts the origin at the robot's centre.
        ChangeYP = LocY - Height / 2

        'Rotate to angle
        changeX = Math.Cos((360 - pLocAngle) / 180 * Math.PI)
        ' Robot at (100,100), angle 90, size 20 by 20, point (20,10): the offset is (10,0), the
        ' cosine is 0 and the sine is -1, so the world point is (100,110).
        changeY = Math.Sin((360 - pLocAngle) / 180 * Math.PI)

        'Rotate around scenario
        LocX = ChangeXP * changeX + ChangeYP * changeY + Me.LocX
        LocY = -ChangeXP * changeY + ChangeYP * changeX + Me.LocY

        'Convert rotation
        LocAngle = LocAngle + pLocAngle
        ' The angles are added without wrapping, so the result can be 360 or more.
        Return New Location(LocX, LocY, LocAngle)
    End Function

    Public Function GetCPU(ByVal CPUID As String) As GenericMCU
        Dim Proc As GenericMCU

        For Each Proc In Processors
            ' Exact, case-sensitive match. Names from robot files are stored in lowercase.
            If Proc.ID = CPUID Then
                Return Proc
            End If
        Next

        Return Nothing
    End Function

    Public Function GetPeripheral(ByVal DeviceID As String) As GenericPeripheral
        Dim Peri As GenericPeripheral

        For Each Peri In Peripherals
            If Peri.ID = DeviceID Then
                Return Peri
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Works in two passes. The first parses the sections and creates parts and wires. The second
    ''' joins the wire endpoints, so a wire can name a part declared further down the file.
    ''' </summary>
    Public Sub Load(ByVal FileName As String)
        Me.FileName = FileName
        Dim objStreamReader As New IO.StreamReader(AddFullPath(FileName, MainForm.InstallDir))
        Dim line As String
        Dim LastHeading As String
        Dim Keyword, Value As String

        Dim ThisConnection As Connection
        Dim ThisPeripheral As GenericPeripheral
        Dim ThisPartType As String, ThisProcessor As GenericMCU

        Do While objStreamReader.Peek() <> -1
            'Read each line from the file
            line = objStreamReader.ReadLine().Replace(Convert.ToChar(9), " ").Trim()

            'Check if line is not blank, or comment. (Disregard blank & comment lines)
            If line.Length > 0 And Not line.StartsWith("'") Then
                'Line is not blank or comment... Check for heading/variable

                If line.StartsWith("[") And line.EndsWith("]") Then
                    ' The heading is lowercased, so the part type taken from it is lowercase too.
                    LastHeading = line.Substring(1, line.Length - 2).Trim.ToLower
                    'Line is heading
                    If LastHeading.StartsWith("mcu") Then
                        ' With no "=", IndexOf gives -1, and adding 1 starts the substring at 0,
                        ' so the whole heading becomes the type.
                        ThisPartType = LastHeading.Substring(LastHeading.IndexOf("=") + 1).Trim
                        'New mcu
                        ThisProcessor = MCUFactory.GetMCU(ThisPartType)

                        ' A failed part only warns. ThisProcessor stays Nothing, so the keys under
                        ' that heading are skipped.
                        If ThisProcessor Is Nothing Then
                            MessageBox.Show("Could not create a " & ThisPartType & " CPU", "Great Cow Simulator", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Else
                            Processors.Add(ThisProcessor)
                        End If
                    ElseIf LastHeading.StartsWith("device") Then
                        ThisPartType = LastHeading.Substring(LastHeading.IndexOf("=") + 1).Trim
                        'New device
                        ThisPeripheral = PeripheralFactory.GetPeripheral(ThisPartType, Me)

                        If ThisPeripheral Is Nothing Then
                            MessageBox.Show("Could not create a " & ThisPartType & " device", "Great Cow Simulator", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Else
                            Peripherals.Add(ThisPeripheral)
                        End If
                    ElseIf LastHeading = "wire" Then
                        'New connection
                        ThisConnection = New Connection
                        ' Every [wire] heading starts a separate connection.
                        Connections.Add(ThisConnection)
                    End If
                ElseIf line.IndexOf("=") <> -1 Then
                    'Line is variable assignment
                    Keyword = line.Substring(0, line.IndexOf("=")).Trim.ToLower
                    ' Only the first "=" splits the line, so the value may itself contain "=".
                    Value = line.Substring(line.IndexOf("=") + 1).Trim

                    'Select setting
                    If LastHeading = "robot" Then
                        'Robot settings
                        Select Case Keyword
                            Case "name"
                                Name = Value
                            Case "texture"
                                ' Only the path is stored here. The image is loaded once the whole
                                ' file has been read.
                                pTexture = AddFullPath(Value, MainForm.InstallDir & "/Robots/")
                            Case "width"
                                ' Setting the fields directly raises no RobotChanged for each key.
                                ' Load raises it once at its end.
                                pWidth = CInt(Value)
                            Case "height"
                                pHeight = CInt(Value)
                            Case "defaultmcu"
                                DefaultMCUName = Value.Trim.ToLower
                            Case Else
                                MessageBox.Show("Unrecognised item in robot file section " & LastHeading & ": " & Keyword)
                        End Select
                    ElseIf LastHeading.StartsWith("mcu") Then
                        'Chip settings
                        If Not ThisProcessor Is Nothing Then
                            Select Case Keyword
                                Case "name"
                                    ' Lowercasing keeps this name comparable with the lowercased
                                    ' wire endpoints and the defaultmcu name.
                                    ThisProcessor.ID = Value.ToLower
                                Case "program"
                                    ' The ProgramFile setter loads the program immediately.
                                    ThisProcessor.ProgramFile = AddFullPath(Value, MainForm.InstallDir & "/Robots/")
                                Case "programmable"
                                    ThisProcessor.IsProgrammable = PrefIsYes(Value)
                                Case Else
                                    MessageBox.Show("Unrecognised item in robot file section " & LastHeading & ": " & Keyword)
                            End Select
                        End If
                    ElseIf LastHeading = "wire" Then
                        'Connection settings
                        Select Case Keyword
                            ' Other keys under [wire] are ignored without a message.
                            Case "connect"
                                ' Endpoints are stored as raw text here and turned into pins in
                                ' the second pass.
                                ThisConnection.tempPoints.Add(Value.ToUpper)
                            Case "pullup"
                                ThisConnection.PullUp = CInt(Value)
                            Case "pulldown"
                                ThisConnection.PullDown = CInt(Value)
                        End Select
                    ElseIf LastHeading.StartsWith("device") Then
                        'Device settings
                        If Not ThisPeripheral Is Nothing Then
                            ' The peripheral reads its own settings, so any key it accepts is
                            ' valid here.
                            ThisPeripheral.ReadAttribute(Keyword, Value)
                        End If
                    End If
                End If
            End If
        Loop

        'Close StremReader object
        objStreamReader.Close()

        Dim currentConnection As Connection, tempPoint As String, ThisPoint As ConnectionPoint
        Dim ThisPointID, ThisPinName As String
        For Each currentConnection In Connections
            For Each tempPoint In currentConnection.tempPoints
                ThisPoint = Nothing
                ThisPointID = tempPoint.Trim.ToLower
                ThisPinName = ""
                ' The text splits at its first comma into part and pin. "U1,B0" becomes part "u1"
                ' and pin "b0". Without a comma the pin name is an empty string.
                If ThisPointID.IndexOf(",") <> -1 Then
                    ThisPinName = ThisPointID.Substring(ThisPointID.IndexOf(",") + 1).Trim
                    ThisPointID = ThisPointID.Substring(0, ThisPointID.IndexOf(",")).Trim
                End If
                ' Processors are searched before peripherals, so a peripheral with the same ID as
                ' a processor is never reached.
                For Each ThisProcessor In Processors
                    If ThisProcessor.ID = ThisPointID Then
                        ThisPoint = ThisProcessor.Pin(ThisPinName)
                        GoTo PartFound
                    End If
                Next
                For Each ThisPeripheral In Peripherals
                    If ThisPeripheral.ID = ThisPointID Then
                        ThisPoint = ThisPeripheral.Pin(ThisPinName)
                        GoTo PartFound
                    End If
                Next
PartFound:
                ' An unknown part or a Pin lookup that returns Nothing gives a warning. That
                ' endpoint is dropped and the wire keeps its other points.
                If Not ThisPoint Is Nothing Then
                    currentConnection.AddPoint(ThisPoint)
                Else
                    MessageBox.Show("Failed to attach connection point " & ThisPinName & " of " & ThisPointID, "Great Cow Simulator", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
            Next
        Next

        ' Cleared first so that reloading a file without a valid defaultmcu leaves no chip from an
        ' earlier load.
        DefaultMCU = Nothing

        ' A missing name, or one matching no processor ID, leaves DefaultMCU as Nothing.
        If Not DefaultMCUName = "" Then
            For Each ThisProcessor In Processors
                If ThisProcessor.ID = DefaultMCUName Then DefaultMCU = ThisProcessor : Exit For
            Next
        End If

        ' A robot file without a texture leaves the robot with no image.
        If Not pTexture Is Nothing Then pTextureImage = Image.FromFile(AddFullPath(pTexture, MainForm.InstallDir))
        ' Raised once, after the parts, wiring and image are all in place.
        RaiseEvent RobotChanged()
    End Sub

    Public Sub LoadProgram(ByVal ProgramFile As String)
        ' Only the default chip can be programmed, and Load must have found it first.
        If DefaultMCU Is Nothing Then
            MessageBox.Show("Unable to program robot. Please check the robot file!", "Great Cow Simulator", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Else
            DefaultMCU.LoadProgram(ProgramFile)
        End If
    End Sub

End Class
