''' <summary>
''' Simulates a matrix keypad whose keys join row and column connection points while they are
''' pressed by mouse clicks on the robot. Layout attributes (overall size, button size, row and
''' column counts) arrive through ReadAttribute, and ResizeKeypad rebuilds the pins, the key-state
''' grid indexed (column, row) and the button pitch from them. ClickHandler presses and releases
''' keys. Operate then gives each column the parallel combination of the pull-up and pull-down
''' resistances attached to the rows its pressed keys touch, and gives each row the same from its
''' columns. Pins are looked up by names such as row1, row2 and col1.
''' </summary>
Public Class KeypadPeripheral
    Inherits GenericPeripheral
    Private Width, Height As Single
    Private RowCount, ColumnCount As Integer
    Private ButtonWidth, ButtonHeight As Single
    Private SpaceWidth, SpaceHeight As Single
    Private RowPins(), ColumnPins() As ConnectionPoint
    Private KeyStates(,) As Boolean
    Public Sub New(ByVal Owner As Robot)
        MyBase.New()
        Me.Owner = Owner
        AddHandler Owner.Clicked, AddressOf ClickHandler
    End Sub

    Public Overrides Sub ReadAttribute(ByVal NameIn As String, ByVal Value As String)
        ' The base class handles generic attributes first.
        If ReadGenAttribute(NameIn, Value) Then Exit Sub

        Select Case NameIn.Trim.ToLower
            ' Width and Height are used only when ResizeKeypad runs, so they must be read before
            ' the last of the button sizes, rows and columns if the spacing is to use them.
            Case "width" : Width = CSng(Value)
            Case "height" : Height = CSng(Value)
            Case "buttonwidth" : ButtonWidth = CSng(Value)
                ResizeKeypad()
            Case "buttonheight" : ButtonHeight = CSng(Value)
                ResizeKeypad()
            Case "rows" : RowCount = CInt(Value)
                ResizeKeypad()
            Case "columns" : ColumnCount = CInt(Value)
                ResizeKeypad()
        End Select
    End Sub

    Public Sub ResizeKeypad()
        Dim i As Integer
        ' Nothing is built until both counts are positive, so the arrays stay unset while
        ' attributes are still arriving.
        If (RowCount <= 0) Or (ColumnCount <= 0) Then Exit Sub
        ' Each resize replaces every pin with a new ConnectionPoint that has no pull-up or
        ' pull-down of its own.
        ReDim RowPins(RowCount), ColumnPins(ColumnCount)
        For i = 0 To RowCount - 1
            RowPins(i) = New ConnectionPoint()
            With RowPins(i)
                .PullDown = 0
                .PullUp = 0
            End With
        Next
        For i = 0 To ColumnCount - 1
            ColumnPins(i) = New ConnectionPoint()
            With ColumnPins(i)
                .PullDown = 0
                .PullUp = 0
            End With
        Next
        ' The grid is indexed (column, row), as in Operate and ClickHandler.
        ReDim KeyStates(ColumnCount, RowCount)
        Reset()
        If ColumnCount < 2 Then
            SpaceWidth = ButtonWidth
        Else
            Dim TotalMMSpacing As Single = Width - ButtonWidth * ColumnCount
            ' SpaceWidth is the pitch from one button's left edge to the next, spreading the
            ' buttons across Width. With Width 50, ButtonWidth 10 and 4 columns, 10 is left for
            ' gaps, so the pitch is 10 + 10 / 3 (about 13.33) and the last button ends at 50.
            SpaceWidth = ButtonWidth + TotalMMSpacing / (ColumnCount - 1)
        End If
        If RowCount < 2 Then
            SpaceHeight = ButtonHeight
        Else
            Dim TotalMMSpacing As Single = Height - ButtonHeight * RowCount
            SpaceHeight = ButtonHeight + TotalMMSpacing / (RowCount - 1)
        End If
    End Sub

    Public Overrides Sub Operate()
        Dim i, j As Integer
        Dim TotalIUp, TotalIDown As Single
        Dim RP, RPD As Single
        ' First, go through each column
        For j = 0 To ColumnCount - 1
            TotalIUp = 0
            TotalIDown = 0
            ' Go through each row, querying the button for that relevant row/column.
            For i = 0 To RowCount - 1
                ' A pressed key at (column j, row i) connects that column to row i.
                If KeyStates(j, i) Then
                    ' Query what the pins attached to each row are giving
                    RP = RowPins(i).GetAttachedPullUp()
                    RPD = RowPins(i).GetAttachedPullDown()
                    ' Resistances combine in parallel: two pressed keys reaching 10 k pull-ups
                    ' give 1 / (1/10k + 1/10k) = 5 k on the column. A value of 0 means none and is
                    ' skipped.
                    If RP > 0 Then TotalIUp += (1 / RP)
                    If RPD > 0 Then TotalIDown += (1 / RPD)
                End If
            Next
            ' When no pressed key reaches a pull, the column gets 0, meaning none.
            If TotalIUp > 0 Then ColumnPins(j).PullUp = 1 / TotalIUp Else ColumnPins(j).PullUp = 0
            If TotalIDown > 0 Then ColumnPins(j).PullDown = 1 / TotalIDown Else ColumnPins(j).PullDown = 0
        Next
        ' And the same but in reverse.
        For j = 0 To RowCount - 1
            TotalIUp = 0
            TotalIDown = 0
            For i = 0 To ColumnCount - 1
                If KeyStates(i, j) Then
                    ' Query what the pins attached to each column are giving
                    RP = ColumnPins(i).GetAttachedPullUp()
                    RPD = ColumnPins(i).GetAttachedPullDown()
                    If RP > 0 Then TotalIUp += (1 / RP)
                    If RPD > 0 Then TotalIDown += (1 / RPD)
                End If
            Next
            If TotalIUp > 0 Then RowPins(j).PullUp = 1 / TotalIUp Else RowPins(j).PullUp = 0
            If TotalIDown > 0 Then RowPins(j).PullDown = 1 / TotalIDown Else RowPins(j).PullDown = 0
        Next

    End Sub

    Public Overrides Sub Reset()
        Dim i, j As Integer
        For i = 0 To ColumnCount - 1
            For j = 0 To RowCount - 1
                KeyStates(i, j) = False
            Next
        Next
    End Sub

    Default Public Overrides ReadOnly Property Pin(ByVal ID As String) As ConnectionPoint
        Get
            ' Return pins in both the row and column categories
            If ID.ToLower.StartsWith("row") Then
                ' The numbers after the three-letter prefix start at 1, so row1 gives RowPins(0),
                ' and a number outside 1 to RowCount gives Nothing.
                Dim Num As Integer = CDbl(ID.Substring(3)) - 1
                If Num >= 0 And Num < RowCount Then
                    Return RowPins(Num)
                Else
                    Return Nothing
                End If
            ElseIf ID.ToLower.StartsWith("col") Then
                ' Columns follow the same rule: col1 gives ColumnPins(0).
                Dim Num As Integer = CDbl(ID.Substring(3)) - 1
                If Num >= 0 And Num < ColumnCount Then
                    Return ColumnPins(Num)
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property RedrawNeeded() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Sub Paint(ByVal g As System.Drawing.Graphics, ByVal robotMMPerPixel As Single)

    End Sub
    Private Sub ClickHandler(ByVal LocX As Single, ByVal LocY As Single, ByVal ClickType As RobotClickType)
        ' Right now LocX and LocY are relative to the Robot position. However, the values
        ' needed are position relative to this Peripheral's center
        Dim ChX As Single = LocX - Me.LocX
        ' In the hit test below, offset 0 is the left and top edge of the first column and row.
        Dim ChY As Single = LocY - Me.LocY
        Dim i, j As Integer
        For i = 0 To ColumnCount - 1
            For j = 0 To RowCount - 1
                ' Button (i, j) spans i * SpaceWidth to i * SpaceWidth + ButtonWidth, so with
                ' pitch 13.33 and width 10, an offset of 15 hits column 1 and an offset of 11 hits
                ' no column.
                If ChX >= i * SpaceWidth And ChX <= i * SpaceWidth + ButtonWidth And _
                   ChY >= j * SpaceHeight And ChY <= j * SpaceHeight + ButtonHeight Then
                    ' LocX and LocY are within the range of this button, so check which index this button has and set
                    If ClickType = RobotClickType.MouseDown Then
                        KeyStates(i, j) = True
                    ElseIf ClickType = RobotClickType.MouseUp Then
                        ' A key is released only when the mouse-up falls inside it, and other
                        ' click types leave it unchanged.
                        KeyStates(i, j) = False
                    End If
                End If
            Next
        Next
    End Sub
End Class
