''' <summary>
''' The bytes of an Intel HEX file by byte address. Data, end-of-file and extended linear address
''' records are read; other record types are passed over.
''' </summary>
Public Class IntelHexFile
    Private Data As New Hashtable

    Public Sub New(ByVal FileName As String)
        Dim objStreamReader As New IO.StreamReader(FileName)
        Dim line As String, Count, Address, RecordType, UpperAddress, i As Integer

        Do While objStreamReader.Peek() <> -1
            line = objStreamReader.ReadLine().Trim()
            If line.StartsWith(":") And line.Length >= 11 Then
                Count = Other2Dec(line.Substring(1, 2), 16)
                Address = Other2Dec(line.Substring(3, 4), 16)
                RecordType = Other2Dec(line.Substring(7, 2), 16)
                Select Case RecordType
                    Case 0
                        For i = 0 To Count - 1
                            Data(UpperAddress + Address + i) = CByte(Other2Dec(line.Substring(9 + i * 2, 2), 16))
                        Next
                    Case 1
                        Exit Do
                    Case 4
                        ' Extended linear address: the upper 16 bits of the addresses that follow.
                        UpperAddress = Other2Dec(line.Substring(9, 4), 16) * 65536
                End Select
            End If
        Loop
        objStreamReader.Close()
    End Sub

    ''' <summary>
    ''' The byte the file holds at Address, or Default where it holds none.
    ''' </summary>
    Public Function GetByte(ByVal Address As Integer, ByVal DefaultValue As Integer) As Integer
        If Data.ContainsKey(Address) Then Return Data(Address)
        Return DefaultValue
    End Function
End Class
