
''' <summary>
''' Drives the GL head master screen, OM_GLHeadCode, through Run, which builds the sample request
''' with an operation tag and a user and lets extra field pairs override it. A head created or
''' modified on GLHEAD is written unapproved, or as a queued copy, and is listed in TTUnAuth until a
''' different user approves it with tag A; approval by the same user is refused. On GLHEADA the
''' change is written and approved by Auto at once. Drafts, rejection, deletion, key checks and the
''' tree of approved heads are exercised through the same helper.
''' </summary>
Public Class GLHeadCodeTests
    Inherits ScreenTest

    ' The sample request (new head 4200 under 4000) with its tag, user and other fields set.
    Private Shared Function Run(ByVal strEntry As String, ByVal strTag As String, ByVal strUser As String, ByVal ParamArray arrPairs() As String) As String()
        ' Later pairs replace the sample's fields, so a GLHeadId pair such as 1110 points a call
        ' at that head instead of the new 4200.
        Return CallScreen("OM_GLHeadCode", strEntry, Again(Req("GLHeadCode", "evOprtnTag", strTag, "evUsrId", strUser), arrPairs))
    End Function

    Private Shared Function Approve(ByVal strHead As String) As String
        ' Reads the head's Approve flag, which is N while the head is queued and Y once it is
        ' approved.
        Return Sql("SELECT Approve FROM FAS_tGLHead WHERE GLHeadId = @p0", strHead)
    End Function

    <Fact>
    Public Sub InitPageShowsTheApprovedHeadsAndNewFetchTheTree()
        Dim arrRtn() As String = Run("FnInitPage", "N", "MAKER1")
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("<HeadName>Cash in Hand</HeadName>", Pick(arrRtn(1), "//TBLCONTROL/GLHeadDet_TreeData"))
        ' A head confirmed by the maker stays out of the init tree until another user approves it.
        ' Its name holds & and <, which must survive the XML in both directions.
        Run("FnSetToDB", "NC", "MAKER1", "HeadName", "R&D <Lab>")
        Assert.DoesNotContain("<GLHeadId>4200</GLHeadId>", Pick(Run("FnInitPage", "N", "MAKER1")(1), "//TBLCONTROL/GLHeadDet_TreeData"))
        Run("FnSetToDB", "A", "CHECKER1", "HeadName", "R&D <Lab>")
        Assert.Contains("<GLHeadId>4200</GLHeadId>", Pick(Run("FnInitPage", "N", "MAKER1")(1), "//TBLCONTROL/GLHeadDet_TreeData"))
        ' FnNewFetch returns the tree as a string of branch and leaf elements, and the new name is
        ' read back intact by an XPath on its HeadCode.
        Dim strTree As String = CStr(CallScreen("OM_GLHeadCode", "FnNewFetch", "", "MAKER1", "GLHEAD", "1"))
        Assert.Contains("<branch id='1100' value='1100'", strTree)
        Assert.Contains("<leaf><leafText>Cash in Hand</leafText><HeadCode>1110</HeadCode>", strTree)
        Assert.Equal("R&D <Lab>", Pick(strTree, "//leaf[HeadCode='4200']/leafText"))
    End Sub

    <Fact>
    Public Sub NewHeadIsCheckedThenQueuedUntilAnotherUserApprovesIt()
        Dim arrRtn() As String = Run("FnFetchFrmDB", "N", "MAKER1")
        Assert.Equal("Expenditure", Pick(arrRtn(1), "//DTopLvlHeadId"))
        Assert.Equal("-1", Run("FnSetToDB", "NC", "MAKER1")(0))
        Assert.Equal("N", Approve("4200"))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM TTUnAuth WHERE MnuId = 'GLHEAD' AND ScrMVal = '4200'"))
        ' The maker approving the maker's own head answers P007 and changes nothing. A second user
        ' gets P003, which sets the flag to Y and empties the queue.
        Assert.Equal("P007", Codes(Run("FnSetToDB", "A", "MAKER1")(1)))
        Assert.Equal("P003", Codes(Run("FnSetToDB", "A", "CHECKER1")(1)))
        Assert.Equal("Y", Approve("4200"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM TTUnAuth"))
        ' Approval also creates a product row whose PrdId and GLHeadId are both the head's code.
        Assert.Equal("4200", Sql("SELECT GLHeadId FROM COM_tProduct WHERE PrdId = '4200'"))
    End Sub

    <Fact>
    Public Sub NewHeadOnAMenuWithoutApprovalIsApprovedAtOnce()
        Assert.Equal("-1", Run("FnSetToDB", "NC", "MAKER1", "evMnuId", "GLHEADA")(0))
        Assert.Equal("Auto", Sql("SELECT LstApprvdBy FROM FAS_tGLHead WHERE GLHeadId = '4200' AND Approve = 'Y'"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM TTUnAuth"))
    End Sub

    <Fact>
    Public Sub KeyMistakesAnswerTheirMessage()
        ' Each bad key answers 0 and a code: V003 for an existing head, V001 for a blank head and
        ' V004 for an unknown parent. None of them queues anything.
        Dim arrRtn() As String = Run("FnSetToDB", "NC", "MAKER1", "GLHeadId", "1110")
        Assert.Equal({"0", "V003"}, {arrRtn(0), Codes(arrRtn(1))})
        Assert.Equal("V001", Codes(Run("FnSetToDB", "NC", "MAKER1", "GLHeadId", "")(1)))
        Assert.Equal("V004", Codes(Run("FnSetToDB", "NC", "MAKER1", "TopLvlHeadId", "9999")(1)))
        Assert.Equal("V001", Codes(Run("FnFetchFrmDB", "V", "MAKER1", "GLHeadId", "")(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM TTUnAuth"))
    End Sub

    <Fact>
    Public Sub RejectMarksTheHeadRejectedAndLeavesItUnapproved()
        Run("FnSetToDB", "NC", "MAKER1")
        Assert.Equal("P004", Codes(Run("FnSetToDB", "R", "CHECKER1")(1)))
        Assert.Equal("NY", Sql("SELECT Approve || Reject FROM FAS_tGLHead WHERE GLHeadId = '4200'"))
        ' The queue entry is kept with status R, and a later approval of the rejected head answers
        ' V040.
        Assert.Equal("R", Sql("SELECT Status FROM TTUnAuth"))
        Assert.Equal("V040", Codes(Run("FnSetToDB", "A", "CHECKER1")(1)))
    End Sub

    <Fact>
    Public Sub ViewModifyAndTheQueuedAndHistoryCopies()
        ' HeadName is sent blank, so the name, category and Authorised status asserted here all
        ' come from the stored head 1110.
        Dim arrRtn() As String = Run("FnFetchFrmDB", "V", "MAKER1", "GLHeadId", "1110", "HeadName", "")
        Assert.Equal({"Cash in Hand", "Assets", "Authorised"}, {Pick(arrRtn(1), "//HeadName"), Pick(arrRtn(1), "//CatgName"), Pick(arrRtn(1), "//evRecStatus")})
        ' Viewing 4200, which this test never saved, answers P019.
        Assert.Equal("P019", Codes(Run("FnFetchFrmDB", "V", "MAKER1", "GLHeadId", "4200")(1)))
        Assert.Equal("Cash in Hand", Pick(Run("FnFetchFrmDB", "M", "MAKER1", "GLHeadId", "1110", "HeadName", "")(1), "//HeadName"))
        ' The modify is only queued. The stored name stays Cash in Hand, U by HDU_PK_ID returns
        ' the queued Cash on Hand and H returns the stored name, until another user approves the
        ' change.
        Assert.Equal("-1", Run("FnSetToDB", "MC", "MAKER1", "GLHeadId", "1110", "HeadName", "Cash on Hand", "TopLvlHeadId", "1100")(0))
        Assert.Equal("Cash in Hand", Sql("SELECT HeadName FROM FAS_tGLHead WHERE GLHeadId = '1110'"))
        arrRtn = Run("FnFetchFrmDB", "U", "MAKER1", "HDU_PK_ID", "1110")
        Assert.Equal({"Cash on Hand", "Unauthorised"}, {Pick(arrRtn(1), "//HeadName"), Pick(arrRtn(1), "//evRecStatus")})
        Assert.Equal("Cash in Hand", Pick(Run("FnFetchFrmDB", "H", "MAKER1", "HDU_PK_ID", "1110")(1), "//HeadName"))
        Run("FnSetToDB", "A", "CHECKER1", "GLHeadId", "1110")
        Assert.Equal("Cash on Hand", Sql("SELECT HeadName FROM FAS_tGLHead WHERE GLHeadId = '1110'"))
    End Sub

    <Fact>
    Public Sub ModifyOnAMenuWithoutApprovalIsWrittenAtOnce()
        Run("FnSetToDB", "MC", "MAKER1", "evMnuId", "GLHEADA", "GLHeadId", "1110", "HeadName", "Cash on Hand", "TopLvlHeadId", "1100")
        Assert.Equal("Cash on Hand", Sql("SELECT HeadName FROM FAS_tGLHead WHERE GLHeadId = '1110'"))
    End Sub

    ' M, on a menu without approval, of a head queued under GLHEAD reads the head as it stands.
    <Fact>
    Public Sub ModifyOnAnotherMenuOfAQueuedHeadReadsTheHead()
        Run("FnSetToDB", "NC", "MAKER1")
        Dim arrRtn() As String = Run("FnFetchFrmDB", "M", "MAKER1", "evMnuId", "GLHEADA", "HeadName", "")
        Assert.Equal("-1 Rent Paid EXP PL Profit and Loss", arrRtn(0) & " " & Pick(arrRtn(1), "//HeadName") & " " & Pick(arrRtn(1), "//CatgId") & " " & Pick(arrRtn(1), "//BALCATGID") & " " & Pick(arrRtn(1), "//BALCatgName"))
    End Sub

    <Fact>
    Public Sub DraftIsSavedFetchedUpdatedAndConfirmed()
        Assert.Equal("P005", Codes(Run("FnSetToDB", "NF", "MAKER1")(1)))
        ' G fetches draft 1, the first draft saved, and GF stores the changed name as the draft's
        ' display field.
        Assert.Equal("Rent Paid", Pick(Run("FnFetchFrmDB", "G", "MAKER1", "HDU_PK_ID", "1", "HeadName", "")(1), "//HeadName"))
        Run("FnSetToDB", "GF", "MAKER1", "HDU_PK_ID", "1", "HeadName", "Rent and Rates")
        Assert.Equal("Rent and Rates", Sql("SELECT DispFld FROM TTDraft WHERE DraftID = 1"))
        Assert.Equal("-1", Run("FnSetToDB", "GC", "MAKER1", "HDU_PK_ID", "1", "HeadName", "Rent and Rates")(0))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM TTDraft"))
        Assert.Equal("N", Approve("4200"))
    End Sub

    <Fact>
    Public Sub ConfirmOfAMissingDraftRollsTheHeadBack()
        ' GC for draft 7, which does not exist, answers 0 and P027 and leaves no head 4200 behind,
        ' so the head's insert does not outlast the failed draft step.
        Dim arrRtn() As String = Run("FnSetToDB", "GC", "MAKER1", "HDU_PK_ID", "7")
        Assert.Equal({"0", "P027"}, {arrRtn(0), Codes(arrRtn(1))})
        Assert.Equal("", Sql("SELECT 1 FROM FAS_tGLHead WHERE GLHeadId = '4200'"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesAnUnapprovedHeadWithItsQueueEntryButNotAnApprovedOne()
        Run("FnSetToDB", "NC", "MAKER1")
        ' Delete targets the sample's head 4200, removing the unapproved head and its queue entry
        ' together.
        Assert.Equal("P002", Codes(Run("FnDeleteFrmDB", "D", "MAKER1")(1)))
        Assert.Equal("", Sql("SELECT 1 FROM FAS_tGLHead WHERE GLHeadId = '4200'"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM TTUnAuth"))
        ' An approved head answers 0 and V099 and keeps its Y flag.
        Dim arrRtn() As String = Run("FnDeleteFrmDB", "D", "MAKER1", "GLHeadId", "1110")
        Assert.Equal({"0", "V099"}, {arrRtn(0), Codes(arrRtn(1))})
        Assert.Equal("Y", Approve("1110"))
    End Sub

    <Fact>
    Public Sub MultiCurrencyEventAndListItems()
        ' With MultiCyId set to Y in the request the task is Enable, while an onchange of
        ' MultiCyId on the plain sample answers Disable. The HDCTG list includes EXP.
        Assert.Equal("Enable", Pick(Run("FnCallFrmUIEvent", "N", "MAKER1", "MultiCyId", "Y")(1), "//evTASKNAME"))
        Assert.Equal("Disable", Pick(CallScreen("OM_GLHeadCode", "FnCallFrmUIEvent", Req("GLHeadCode"), "MultiCyId", "onchange")(1), "//evTASKNAME"))
        Assert.Contains("<ItemId>EXP</ItemId>", CStr(CallScreen("OM_GLHeadCode", "FnRtnListItem", Req("GLHeadCode"), "HDCTG")))
    End Sub
End Class
