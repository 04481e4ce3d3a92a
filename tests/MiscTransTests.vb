
' The miscellaneous transaction voucher (OM_MiscTrans): MISCTRAN needs approval, MISCTRANA
' approves at once. The sample voucher debits 4100 by 1500 and credits 1110 by 1000 and the
' sundry deposit SD0100001 (head 2100) by 500.
Public Class MiscTransTests
    Inherits VoucherTest

    ''' <summary>
    ''' Replacement grid for the modify test. Serial 1 debits 4100 by 1000 and serial 2 credits cash
    ''' 1110 by 1000, both as TRF, so the voucher drops from 1500 to a balanced 1000.
    ''' </summary>
    Private Const strGrid As String = "<NewDataSet><ITEMDET TxnInsGrpSlNo=""1"" TxnIDHdr=""1"" BrID=""001"" PrdID=""4100"" AcctID="""" GLHeadID=""4100"" TxnType=""Debit"" DrAmt=""1000"" CrAmt=""0"" TxnCyID=""INR"" ValueDt=""15-Dec-2026"" Narration=""Stationery"" OptnTypeID=""TRF"" BOID="""" TTNDAcctlsas="""" GrdRecStatus=""U"" />" & _
        "<ITEMDET TxnInsGrpSlNo=""2"" TxnIDHdr=""2"" BrID=""001"" PrdID=""1110"" AcctID="""" GLHeadID=""1110"" TxnType=""Credit"" DrAmt=""0"" CrAmt=""1000"" TxnCyID=""INR"" ValueDt=""15-Dec-2026"" Narration=""Paid in cash"" OptnTypeID=""TRF"" BOID="""" TTNDAcctlsas="""" GrdRecStatus=""U"" /></NewDataSet>"
    ''' <summary>
    ''' The 500 sundry deposit credit, serial 3, which the modify reports as removed. Without it,
    ''' only GL heads remain.
    ''' </summary>
    Private Const strDelRow As String = "<ITEMDET TxnInsGrpSlNo=""3"" TxnIDHdr=""1"" BrID=""001"" PrdID=""SD01"" AcctID=""SD0100001"" GLHeadID=""2100"" TxnType=""Credit"" DrAmt=""0"" CrAmt=""500"" TxnCyID=""INR"" ValueDt=""15-Dec-2026"" Narration="""" OptnTypeID=""TRF"" BOID="""" TTNDAcctlsas="""" GrdRecStatus=""U"" />"

    Private Shared Function Confirm(ByVal strMnuID As String) As String()
        ' Each confirm carries the attachment bill.pdf, which is stored in INT_tOffiNoteAttch with
        ' an approval flag that follows the voucher's.
        Return Screen("OM_MiscTrans", "FnSetToDB", Req("MiscTrans", "evOprtnTag", "NC", "evMnuId", strMnuID, "Attach", "bill.pdf"), "False")
    End Function

    <Fact>
    Public Sub InitPageFillsTheSessionDefaults()
        Dim arrRtn() As String = Screen("OM_MiscTrans", "FnInitPage", Req("MiscTrans"))
        Assert.Equal("-1", arrRtn(0))
        ' The header's business date and the line's value date are both filled, and they answer
        ' the same day.
        Assert.Equal("001 15-Dec-2026 INR 15-Dec-2026", Pick(arrRtn(1), "//INT_tMiscTxnDet/BrId") & " " & Pick(arrRtn(1), "//INT_tMiscTxnHdr/BusnDt") & " " & Pick(arrRtn(1), "//TxnCyID") & " " & Pick(arrRtn(1), "//INT_tMiscTxnDet/ValueDt"))
    End Sub

    <Fact>
    Public Sub NewGivesTheMenusDefaultLineOrAnIBTsLines()
        Dim arrRtn() As String = Screen("OM_MiscTrans", "FnFetchFrmDB", Req("MiscTrans"))
        ' With no key, the fetch offers one debit line to 4100. An inter-branch number brings that
        ' transaction's two lines instead.
        Assert.Equal("Debit 4100", Pick(arrRtn(1), "//INT_tMiscTxnDet/TxnType") & " " & Pick(arrRtn(1), "//INT_tMiscTxnDet/GlHeadID"))
        arrRtn = Screen("OM_MiscTrans", "FnFetchFrmDB", Req("MiscTrans", "IBTNo", "IBT7001"))
        Assert.Equal(2, Lines(Pick(arrRtn(1), "//TranDet_GrdXml")))
    End Sub

    <Fact>
    Public Sub ConfirmQueuesWhereTheMenuNeedsApprovalElsePostsAtOnce()
        Dim arrRtn() As String = Confirm("MISCTRAN")
        ' MISCTRAN queues voucher 1 with one TTUnAuth entry under strKey and three ledger rows,
        ' one per line, and no GL postings yet.
        Assert.Equal("-1 P023 1", arrRtn(0) & " " & Codes(arrRtn(1)) & " " & Pick(arrRtn(1), "//INT_tMiscTxnHdr/FASTxnID"))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM TTUnAuth WHERE ScrMVal = @p0", strKey))
        Assert.Equal(3L, Count("SELECT COUNT(*) FROM INT_tInstLdgr WHERE FASTxnID = '1'"))
        Assert.Equal(0L, Count("SELECT COUNT(*) FROM FAS_tGLPosting"))
        ' MISCTRANA approves voucher 2 at once, attachment included, posts three GL rows and adds
        ' nothing to the queue.
        arrRtn = Confirm("MISCTRANA")
        Assert.Equal("P023 2", Codes(arrRtn(1)) & " " & Pick(arrRtn(1), "//INT_tMiscTxnHdr/FASTxnID"))
        ' On a menu that approves at once, the office note is approved with the voucher.
        Assert.Equal("bill.pdf Y", Sql("SELECT Attach || ' ' || Approve FROM INT_tOffiNoteAttch WHERE FASTxnID = '2'"))
        Assert.Equal(3L, Count("SELECT COUNT(*) FROM FAS_tGLPosting WHERE FASTxnID = '2'"))
        Assert.Equal(1L, Count("SELECT COUNT(*) FROM TTUnAuth"))
    End Sub

    <Fact>
    Public Sub ApprovalByAnotherUserMovesTheBalancesAndClearsTheQueue()
        Confirm("MISCTRAN")
        ' While the voucher is queued nothing is posted, so the deposit's balance is still 0 and
        ' the attachment is still N.
        Assert.Equal(0.0, CDbl(Sql("SELECT Balance FROM FAS_tAcctMst WHERE AcctId = 'SD0100001'")))
        Assert.Equal("bill.pdf N", Sql("SELECT Attach || ' ' || Approve FROM INT_tOffiNoteAttch WHERE FASTxnID = '1'"))
        ' Approval by Check marks the attachment Y and credits the deposit with 500. With the
        ' heads sorted descending, it leaves 4100 at 1500, 2100 at 500 and cash 1110 at -1000.
        Dim arrRtn() As String = Check("OM_MiscTrans", Req("MiscTrans"), "A")
        Assert.Equal("Y", Sql("SELECT Approve FROM INT_tOffiNoteAttch WHERE FASTxnID = '1'"))
        Assert.Equal("-1 P003", arrRtn(0) & " " & Codes(arrRtn(1)))
        Assert.Equal(500.0, CDbl(Sql("SELECT Balance FROM FAS_tAcctMst WHERE AcctId = 'SD0100001'")))
        Assert.Equal("1500 500 -1000", CStr(Sql("SELECT GROUP_CONCAT(Balance, ' ') FROM (SELECT CAST(Balance AS INTEGER) AS Balance FROM FAS_tGLBal WHERE BrId = '001' AND GLHeadId IN ('4100', '1110', '2100') ORDER BY GLHeadId DESC)")))
        Assert.Equal(0L, Count("SELECT COUNT(*) FROM TTUnAuth"))
    End Sub

    <Fact>
    Public Sub RejectionSendsTheVoucherBack()
        Confirm("MISCTRAN")
        ' Rejection answers P004 and leaves the header with Approve N, Reject Y and SendToEdit Y.
        Assert.Equal("P004", Codes(Check("OM_MiscTrans", Req("MiscTrans"), "R")(1)))
        Assert.Equal("NYY", CStr(Sql("SELECT Approve || Reject || SendToEdit FROM INT_tMiscTxnHdr WHERE FASTxnID = '1'")))
    End Sub

    <Fact>
    Public Sub ViewModifyWithADeletedLineAndFetches()
        Confirm("MISCTRAN")
        Assert.Equal(3, Lines(Pick(Screen("OM_MiscTrans", "FnFetchFrmDB", Req("MiscTrans", "evOprtnTag", "V", "FASTxnID", "1"))(1), "//TranDet_GrdXml")))
        ' M returns the queued voucher as Unauthorised. Its answer goes back with MC, with the
        ' grid swapped for strGrid and strDelRow listed as deleted.
        Dim arrRtn() As String = Screen("OM_MiscTrans", "FnFetchFrmDB", Req("MiscTrans", "evOprtnTag", "M", "FASTxnID", "1"))
        Assert.Equal("Unauthorised", Pick(arrRtn(1), "//evRecStatus"))
        arrRtn = Screen("OM_MiscTrans", "FnSetToDB", Again(arrRtn(1), "evOprtnTag", "MC", "TranDet_GrdXml", strGrid, "TranDet_DelRows", strDelRow), "False")
        Assert.Equal("-1", arrRtn(0))
        ' Two lines and two GL ledger rows are left, and the 4100 ledger row drops from 1500 to
        ' 1000.
        Assert.Equal(2L, Count("SELECT COUNT(*) FROM INT_tMiscTxnDet WHERE FASTxnID = '1'"))
        Assert.Equal("GL GL", CStr(Sql("SELECT GROUP_CONCAT(Ldgr, ' ') FROM INT_tInstLdgr WHERE FASTxnID = '1'")))
        Assert.Equal("1000", CStr(Sql("SELECT CAST(Amount AS INTEGER) FROM INT_tInstLdgr WHERE FASTxnID = '1' AND GLHeadID = '4100'")))
        ' U by the queue key returns voucher 1, while H answers Err013.
        Assert.Equal("1", Pick(Screen("OM_MiscTrans", "FnFetchFrmDB", Req("MiscTrans", "evOprtnTag", "U", "HDU_PK_ID", strKey))(1), "//INT_tMiscTxnHdr/FASTxnID"))
        Assert.Equal("Err013", Codes(Screen("OM_MiscTrans", "FnFetchFrmDB", Req("MiscTrans", "evOprtnTag", "H", "HDU_PK_ID", strKey))(1)))
        Assert.Equal("Unauthorised -1 3 4 Unauthorised", EnterLinesAgain("OM_MiscTrans", Req("MiscTrans")))
    End Sub

    <Fact>
    Public Sub DraftIsSavedFetchedSavedAgainAndConfirmed()
        ' NF saves only a draft (P005). G fetches it as key 1, GF saves the fetched answer again,
        ' and GC confirms it, which empties TTDraft.
        Assert.Equal("P005", Codes(Screen("OM_MiscTrans", "FnSetToDB", Req("MiscTrans", "evOprtnTag", "NF"), "False")(1)))
        Dim arrRtn() As String = Screen("OM_MiscTrans", "FnFetchFrmDB", Req("MiscTrans", "evOprtnTag", "G", "HDU_PK_ID", "1"))
        Assert.Equal("-1", arrRtn(0))
        Assert.Equal("P005", Codes(Screen("OM_MiscTrans", "FnSetToDB", Again(arrRtn(1), "evOprtnTag", "GF"), "False")(1)))
        arrRtn = Screen("OM_MiscTrans", "FnSetToDB", Again(arrRtn(1), "evOprtnTag", "GC"), "False")
        Assert.Equal("-1 P023", arrRtn(0) & " " & Codes(arrRtn(1)))
        Assert.Equal(0L, Count("SELECT COUNT(*) FROM TTDraft"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesAnUnapprovedVoucherOnly()
        Confirm("MISCTRAN")
        ' Deleting the queued voucher removes its header, lines, ledger rows and queue entry at
        ' once. The voucher approved at once, number 2, answers V099 instead.
        Dim arrRtn() As String = Screen("OM_MiscTrans", "FnDeleteFrmDB", Req("MiscTrans", "evOprtnTag", "D", "FASTxnID", "1"))
        Assert.Equal("-1 P002", arrRtn(0) & " " & Codes(arrRtn(1)))
        Assert.Equal(0L, Count("SELECT (SELECT COUNT(*) FROM INT_tMiscTxnHdr) + (SELECT COUNT(*) FROM INT_tMiscTxnDet) + (SELECT COUNT(*) FROM INT_tInstLdgr) + (SELECT COUNT(*) FROM TTUnAuth)"))
        Confirm("MISCTRANA")
        Assert.Equal("V099", Codes(Screen("OM_MiscTrans", "FnDeleteFrmDB", Req("MiscTrans", "evOprtnTag", "D", "FASTxnID", "2"))(1)))
    End Sub

    <Fact>
    Public Sub PrintAnswersTheReportUrlAndConfirmTheReference()
        Confirm("MISCTRANA")
        ' P with FASTxnID 1 answers the voucher list report link with FromNo set to 1. FnLSASMSG
        ' answers V002 without a number, and 001/1 with 1 when given one.
        Dim arrRtn() As String = Screen("OM_MiscTrans", "FnSetToDB", Req("MiscTrans", "evOprtnTag", "P", "FASTxnID", "1"), "False")
        Assert.Equal("http://localhost/reports/FAS/VoucherList?BrID=001&VchrDt=15-Dec-2026&VchrType=JVP&OptionType=ALL&FromNo=1&ToNo=Null&Format=PDF", Pick(arrRtn(1), "//URL"))
        Assert.Equal("V002", Codes(Screen("OM_MiscTrans", "FnLSASMSG", Req("MiscTrans", "evOprtnTag", "P"), "False")(1)))
        arrRtn = Screen("OM_MiscTrans", "FnLSASMSG", Req("MiscTrans", "evOprtnTag", "NC", "FASTxnID", "1"), "False")
        Assert.Equal("001/1 1", arrRtn(0) & " " & arrRtn(1))
    End Sub

    <Fact>
    Public Sub FieldEventListsAndFieldValues()
        Assert.Equal("HideKeyFlds", Pick(Screen("OM_MiscTrans", "FnCallFrmUIEvent", Req("MiscTrans"), "TranDet_GrdXml", "onchange")(1), "//evTASKNAME"))
        Assert.Contains("<ItemId>INR</ItemId>", CStr(CallScreen("OM_MiscTrans", "FnRtnListItem", Req("MiscTrans"), "CY")))
        ' FnGetFldValues reads a single header field, here BusnDt, back as a plain string.
        Assert.Equal("15-Dec-2026", CStr(CallScreen("OM_MiscTrans", "FnGetFldValues", Req("MiscTrans"), "INT_tMiscTxnHdr", "BusnDt")))
    End Sub

    <Fact>
    Public Sub UnbalancedOrEmptyVoucherIsRefusedAndNothingWritten()
        ' This local strGrid hides the class constant. It holds the sample request's grid, which
        ' debits 1500 against credits of 1000 and 500.
        Dim strGrid As String = Pick(Req("MiscTrans"), "//TranDet_GrdXml")
        ' Cutting the cash credit to 900 leaves 1500 against 1400, which is refused with 0 and
        ' V006. An empty grid answers V005, and neither attempt writes anything.
        Dim arrRtn() As String = Screen("OM_MiscTrans", "FnSetToDB", Req("MiscTrans", "evOprtnTag", "NC", "TranDet_GrdXml", strGrid.Replace("CrAmt=""1000""", "CrAmt=""900""")), "False")
        Assert.Equal("0 V006", arrRtn(0) & " " & Codes(arrRtn(1)))
        Assert.Equal("V005", Codes(Screen("OM_MiscTrans", "FnSetToDB", Req("MiscTrans", "evOprtnTag", "NC", "TranDet_GrdXml", "<NewDataSet />"), "False")(1)))
        Assert.Equal(0L, Count("SELECT (SELECT COUNT(*) FROM INT_tMiscTxnHdr) + (SELECT COUNT(*) FROM INT_tInstLdgr) + (SELECT COUNT(*) FROM TTUnAuth)"))
    End Sub

End Class
