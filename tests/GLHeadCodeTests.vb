Imports Xunit

Public Class GLHeadCodeTests
    Inherits ScreenTest

    <Fact>
    Public Sub InitPageShowsTheTree()
        Dim arrRtn() As String = CallScreen("OM_GLHeadCode", "FnInitPage", Req("GLHeadCode"))
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("Cash in Hand", Pick(arrRtn(1), "//TBLCONTROL/GLHeadDet_TreeData"))
    End Sub
End Class
