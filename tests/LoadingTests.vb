Public Class LoadingTests
    <Fact>
    Public Sub ChipInfoReadsBothChipFiles()
        Dim Info As New ChipInfo("16F877A")
        Assert.Equal(14, Info.ChipFamily)
        Assert.Equal(&H94, Info.GetSFRLoc("SSPSTAT"))
    End Sub
End Class
