
' The cash vouchers: payment (OM_MiscTrans_CPV, _CPVSO) and receipt (_CRV, _CRVSO). Each screen's
' menu (CPV ...) needs approval, its ...A menu approves at once. The sample voucher pays 1000 for
' 4100 and 500 to the sundry deposit SD0100001 (head 2100) out of cash 1110 (1500); every screen
' takes the same request, so each test runs over the four.
Public Class CashVoucherTests
    Inherits VoucherTest

    ''' <summary>
    ''' Replacement grid for the modify test. It keeps serial 1 (4100 debited 1000) and serial 3
    ''' (cash 1110 credited 1000), so the voucher stays balanced at 1000 against 1000 once the 500
    ''' deposit line is dropped. Serials are not renumbered, which is why the stored lines later
    ''' read 1:1000 and 3:1000.
    ''' </summary>
    Private Const strGrid As String = "<NewDataSet><ITEMDET TxnInsGrpSlNo=""1"" TxnIDHdr=""1"" BrID=""001"" PrdID=""4100"" AcctID="""" GLHeadID=""4100"" TxnType=""Debit"" DrAmt=""1000"" CrAmt=""0"" TxnCyID=""INR"" ValueDt=""15-Dec-2026"" Narration=""Stationery"" OptnTypeID=""CSH"" BOID="""" TTNDAcctlsas="""" GrdRecStatus=""U"" />" & _
        "<ITEMDET TxnInsGrpSlNo=""3"" TxnIDHdr=""2"" BrID=""001"" PrdID=""1110"" AcctID="""" GLHeadID=""1110"" TxnType=""Credit"" DrAmt=""0"" CrAmt=""1000"" TxnCyID=""INR"" ValueDt=""15-Dec-2026"" Narration=""Paid in cash"" OptnTypeID=""CSH"" BOID="""" TTNDAcctlsas="""" GrdRecStatus=""U"" /></NewDataSet>"
    ''' <summary>
    ''' The deposit line that the modify reports as removed. Its serial 2 is the one missing from
    ''' strGrid, and with it gone only GL heads remain, so every ledger row then reads GL.
    ''' </summary>
    Private Const strDelRow As String = "<ITEMDET TxnInsGrpSlNo=""2"" TxnIDHdr=""1"" BrID=""001"" PrdID=""SD01"" AcctID=""SD0100001"" GLHeadID=""2100"" TxnType=""Debit"" DrAmt=""500"" CrAmt=""0"" TxnCyID=""INR"" ValueDt=""15-Dec-2026"" Narration="""" OptnTypeID=""CSH"" BOID="""" TTNDAcctlsas="""" GrdRecStatus=""U"" />"

    ' The sample request for a screen on its menu (strScr), with further fields set.
    Private Shared Function R(ByVal strScr As String, ByVal ParamArray arrPairs() As String) As String
        ' Each request names the screen as MiscTrans_ plus strScr and uses strScr as the menu, so
        ' the plain menu is the one that queues for approval. Confirm passes evMnuId again through
        ' arrPairs and relies on that later value winning, as the ...A case shows by posting at
        ' once.
        Return Again(Req("CashVoucher", "evScrId", "MiscTrans_" & strScr, "evMnuId", strScr), arrPairs)
    End Function
    Private Shared Function Confirm(ByVal strScr As String, ByVal strMnuID As String) As String()
        ' Saves the sample as a new voucher (tag NC) on the given menu. With nothing stored yet,
        ' the first call gets FASTxnID 1 and the next gets 2, and later tests address the vouchers
        ' by those numbers.
        Return Screen("OM_MiscTrans_" & strScr, "FnSetToDB", R(strScr, "evOprtnTag", "NC", "evMnuId", strMnuID), "False")
    End Function

    <Theory, InlineData("CPV"), InlineData("CPVSO"), InlineData("CRV"), InlineData("CRVSO")>
    Public Sub InitPageFillsTheSessionDefaults(ByVal strScr As String)
        ' Element 0 of the answer is -1 when the call succeeds and 0 when a save is refused, as
        ' the unbalanced test shows; element 1 is the screen's XML.
        Dim arrRtn() As String = Screen("OM_MiscTrans_" & strScr, "FnInitPage", R(strScr))
        Assert.Equal("-1", arrRtn(0))
        Assert.Equal("001 INR 15-Dec-2026 001", Pick(arrRtn(1), "//INT_tMiscTxnDet/BrId") & " " & Pick(arrRtn(1), "//INT_tMiscTxnDet/TxnCyID") & " " & Pick(arrRtn(1), "//INT_tMiscTxnDet/ValueDt") & " " & Pick(arrRtn(1), "//OprBrID"))
    End Sub

    ' The default line is the cash head, credited on a payment, debited on a receipt, where the
    ' cash amount goes; an inter-branch transaction's number brings its lines.
    <Theory, InlineData("CPV", "Credit 1110 CSH 1500/"), InlineData("CPVSO", "Credit 1110 CSH 1500/"), InlineData("CRV", "Debit 1110 CSH /1500"), InlineData("CRVSO", "Debit 1110 CSH /1500")>
    Public Sub NewGivesTheCashLineOrAnIBTsLines(ByVal strScr As String, ByVal strLine As String)
        ' A fetch with no key answers a new voucher. The expected string is type, head, option,
        ' then CrAmt/DrAmt, so CPV's "Credit 1110 CSH 1500/" puts 1500 in the credit column with
        ' the debit column empty, and a receipt shows the reverse, /1500.
        Dim arrRtn() As String = Screen("OM_MiscTrans_" & strScr, "FnFetchFrmDB", R(strScr))
        Assert.Equal(strLine, Pick(arrRtn(1), "//INT_tMiscTxnDet/TxnType") & " " & Pick(arrRtn(1), "//INT_tMiscTxnDet/GlHeadID") & " " & Pick(arrRtn(1), "//INT_tMiscTxnDet/OptnTypeID") & " " & Pick(arrRtn(1), "//TBLCONTROL/CrAmt") & "/" & Pick(arrRtn(1), "//TBLCONTROL/DrAmt"))
        ' Giving an inter-branch number replaces the default line with that transaction's lines,
        ' two here.
        Assert.Equal(2, Lines(Pick(Screen("OM_MiscTrans_" & strScr, "FnFetchFrmDB", R(strScr, "IBTNo", "IBT7001"))(1), "//TranDet_GrdXml")))
    End Sub

    <Theory, InlineData("CPV"), InlineData("CPVSO"), InlineData("CRV"), InlineData("CRVSO")>
    Public Sub ConfirmQueuesWhereTheMenuNeedsApprovalElsePostsAtOnce(ByVal strScr As String)
        Dim arrRtn() As String = Confirm(strScr, strScr)
        Assert.Equal("-1 P023 1", arrRtn(0) & " " & Codes(arrRtn(1)) & " " & Pick(arrRtn(1), "//INT_tMiscTxnHdr/FASTxnID"))
        Assert.Equal(strScr, Sql("SELECT MnuId FROM TTUnAuth WHERE ScrMVal = @p0", strKey))
        ' A queued voucher already holds one ledger row per line, three for 1000, 500 and 1500,
        ' but nothing reaches FAS_tGLPosting until it is approved.
        Assert.Equal(3L, Count("SELECT COUNT(*) FROM INT_tInstLdgr WHERE FASTxnID = '1'"))
        ' Each ledger entry carries its maker.
        Assert.Equal("MAKER1", Sql("SELECT GROUP_CONCAT(DISTINCT COALESCE(CrtdBy, '-')) FROM INT_tInstLdgr WHERE FASTxnID = '1'"))
        Assert.Equal(0L, Count("SELECT COUNT(*) FROM FAS_tGLPosting"))
        ' The same request on the A menu approves voucher 2 as Auto and posts three GL rows. The
        ' first voucher's queue entry stays the only one.
        arrRtn = Confirm(strScr, strScr & "A")
        Assert.Equal("P023 2", Codes(arrRtn(1)) & " " & Pick(arrRtn(1), "//INT_tMiscTxnHdr/FASTxnID"))
        Assert.Equal("Y Auto", Sql("SELECT Approve || ' ' || LstApprvdBy FROM INT_tMiscTxnHdr WHERE FASTxnID = '2'"))
        Assert.Equal(3L, Count("SELECT COUNT(*) FROM FAS_tGLPosting WHERE FASTxnID = '2'"))
        Assert.Equal(1L, Count("SELECT COUNT(*) FROM TTUnAuth"))
        ' Cash lines are saved as cash, in the lines and the ledger.
        Assert.Equal("CSH CSH Cash credit", Sql("SELECT d.OptnType || ' ' || l.OptnType || ' ' || l.OptnName FROM INT_tMiscTxnDet d JOIN INT_tInstLdgr l ON l.TxnID = d.TxnID AND l.GLHeadID = d.GlHeadId WHERE d.FASTxnID = '2' AND d.GlHeadId = '1110'"))
    End Sub

    <Theory, InlineData("CPV"), InlineData("CPVSO"), InlineData("CRV"), InlineData("CRVSO")>
    Public Sub ApprovalPaysOutOfCashAndClearsTheQueue(ByVal strScr As String)
        Confirm(strScr, strScr)
        Dim arrRtn() As String = Check("OM_MiscTrans_" & strScr, R(strScr), "A")
        Assert.Equal("-1 P003", arrRtn(0) & " " & Codes(arrRtn(1)))
        ' The inner query sorts the heads descending, so the three balances read 4100, 2100, 1110:
        ' 1000, -500 and -1500. The same figures hold for payments and receipts alike.
        Assert.Equal("1000 -500 -1500", Sql("SELECT GROUP_CONCAT(Balance, ' ') FROM (SELECT CAST(Balance AS INTEGER) AS Balance FROM FAS_tGLBal WHERE BrId = '001' AND GLHeadId IN ('4100', '2100', '1110') ORDER BY GLHeadId DESC)"))
        ' The deposit account's own balance moves with its head, to -500.
        Assert.Equal(-500.0, CDbl(Sql("SELECT Balance FROM FAS_tAcctMst WHERE AcctId = 'SD0100001'")))
        Assert.Equal(0L, Count("SELECT COUNT(*) FROM TTUnAuth"))
    End Sub

    <Theory, InlineData("CPV"), InlineData("CPVSO"), InlineData("CRV"), InlineData("CRVSO")>
    Public Sub RejectionSendsTheVoucherBack(ByVal strScr As String)
        Confirm(strScr, strScr)
        ' Rejection answers P004 and leaves the header not approved, rejected and sent to edit.
        Assert.Equal("P004", Codes(Check("OM_MiscTrans_" & strScr, R(strScr), "R")(1)))
        Assert.Equal("NYY", Sql("SELECT Approve || Reject || SendToEdit FROM INT_tMiscTxnHdr WHERE FASTxnID = '1'"))
    End Sub

    <Theory, InlineData("CPV"), InlineData("CPVSO"), InlineData("CRV"), InlineData("CRVSO")>
    Public Sub ViewModifyWithADeletedLineAndFetches(ByVal strScr As String)
        Confirm(strScr, strScr)
        Assert.Equal(3, Lines(Pick(Screen("OM_MiscTrans_" & strScr, "FnFetchFrmDB", R(strScr, "evOprtnTag", "V", "FASTxnID", "1"))(1), "//TranDet_GrdXml")))
        ' Modify (M) reads the queued voucher as Unauthorised. Its answer is fed straight back
        ' with tag MC, with the grid swapped for strGrid and strDelRow listed as deleted.
        Dim arrRtn() As String = Screen("OM_MiscTrans_" & strScr, "FnFetchFrmDB", R(strScr, "evOprtnTag", "M", "FASTxnID", "1"))
        Assert.Equal("Unauthorised", Pick(arrRtn(1), "//evRecStatus"))
        arrRtn = Screen("OM_MiscTrans_" & strScr, "FnSetToDB", Again(arrRtn(1), "evOprtnTag", "MC", "TranDet_GrdXml", strGrid, "TranDet_DelRows", strDelRow), "False")
        Assert.Equal("-1 P023", arrRtn(0) & " " & Codes(arrRtn(1)))
        ' Only serials 1 and 3 remain, each at 1000, so the 1500 voucher becomes a 1000 one.
        Assert.Equal("1:1000 3:1000", Sql("SELECT GROUP_CONCAT(TxnInsGrpSlNo || ':' || CAST(TxnAmt AS INTEGER), ' ') FROM INT_tMiscTxnDet WHERE FASTxnID = '1'"))
        Assert.Equal("GL GL", Sql("SELECT GROUP_CONCAT(Ldgr, ' ') FROM INT_tInstLdgr WHERE FASTxnID = '1'"))
        ' By queue key, U returns the queued copy with its two lines, while H answers Err013 for
        ' this voucher.
        Assert.Equal(2, Lines(Pick(Screen("OM_MiscTrans_" & strScr, "FnFetchFrmDB", R(strScr, "evOprtnTag", "U", "HDU_PK_ID", strKey))(1), "//TranDet_GrdXml")))
        Assert.Equal("Err013", Codes(Screen("OM_MiscTrans_" & strScr, "FnFetchFrmDB", R(strScr, "evOprtnTag", "H", "HDU_PK_ID", strKey))(1)))
        Assert.Equal("Unauthorised -1 4 5 Unauthorised", EnterLinesAgain("OM_MiscTrans_" & strScr, R(strScr)))
    End Sub

    <Theory, InlineData("CPV"), InlineData("CPVSO"), InlineData("CRV"), InlineData("CRVSO")>
    Public Sub DraftIsSavedFetchedSavedAgainAndConfirmed(ByVal strScr As String)
        ' NF saves the sample only as a draft and answers P005. With nothing stored yet the draft
        ' gets key 1, which G then fetches.
        Assert.Equal("P005", Codes(Screen("OM_MiscTrans_" & strScr, "FnSetToDB", R(strScr, "evOprtnTag", "NF"), "False")(1)))
        Dim arrRtn() As String = Screen("OM_MiscTrans_" & strScr, "FnFetchFrmDB", R(strScr, "evOprtnTag", "G", "HDU_PK_ID", "1"))
        Assert.Equal(3, Lines(Pick(arrRtn(1), "//TranDet_GrdXml")))
        Assert.Equal("P005", Codes(Screen("OM_MiscTrans_" & strScr, "FnSetToDB", Again(arrRtn(1), "evOprtnTag", "GF"), "False")(1)))
        ' GC confirms the fetched draft. The draft is removed from TTDraft and the voucher is
        ' queued just as a direct confirm would be.
        arrRtn = Screen("OM_MiscTrans_" & strScr, "FnSetToDB", Again(arrRtn(1), "evOprtnTag", "GC"), "False")
        Assert.Equal("-1 P023", arrRtn(0) & " " & Codes(arrRtn(1)))
        Assert.Equal(0L, Count("SELECT COUNT(*) FROM TTDraft"))
        Assert.Equal(1L, Count("SELECT COUNT(*) FROM TTUnAuth"))
    End Sub

    <Theory, InlineData("CPV"), InlineData("CPVSO"), InlineData("CRV"), InlineData("CRVSO")>
    Public Sub DeleteRemovesAnUnapprovedVoucherOnly(ByVal strScr As String)
        Confirm(strScr, strScr)
        ' Deleting the queued voucher removes its header, lines, ledger rows and queue entry
        ' together, so the single sum of the four counts must be zero.
        Dim arrRtn() As String = Screen("OM_MiscTrans_" & strScr, "FnDeleteFrmDB", R(strScr, "evOprtnTag", "D", "FASTxnID", "1"))
        Assert.Equal("-1 P002", arrRtn(0) & " " & Codes(arrRtn(1)))
        Assert.Equal(0L, Count("SELECT (SELECT COUNT(*) FROM INT_tMiscTxnHdr) + (SELECT COUNT(*) FROM INT_tMiscTxnDet) + (SELECT COUNT(*) FROM INT_tInstLdgr) + (SELECT COUNT(*) FROM TTUnAuth)"))
        ' A voucher that was approved at once cannot be deleted, and the attempt answers V099.
        Confirm(strScr, strScr & "A")
        Assert.Equal("V099", Codes(Screen("OM_MiscTrans_" & strScr, "FnDeleteFrmDB", R(strScr, "evOprtnTag", "D", "FASTxnID", "2"))(1)))
    End Sub

    ' Printing answers the voucher list's URL; FnLSASMSG (not on CRVSO) answers the reference.
    <Theory, InlineData("CPV", True), InlineData("CPVSO", True), InlineData("CRV", True), InlineData("CRVSO", False)>
    Public Sub PrintAnswersTheReportUrlAndConfirmTheReference(ByVal strScr As String, ByVal blnLSAS As Boolean)
        ' Confirming on the A menu approves voucher 1 before it is printed.
        Confirm(strScr, strScr & "A")
        Dim arrRtn() As String = Screen("OM_MiscTrans_" & strScr, "FnSetToDB", R(strScr, "evOprtnTag", "P", "FASTxnID", "1"), "False")
        ' The report link's FromNo carries the FASTxnID, and the voucher type in the link reads
        ' JVP on every cash screen.
        Assert.Equal("http://localhost/reports/FAS/VoucherList?BrID=001&VchrDt=15-Dec-2026&VchrType=JVP&OptionType=ALL&FromNo=1&ToNo=Null&Format=PDF", Pick(arrRtn(1), "//URL"))
        ' Printing without a FASTxnID answers V002.
        Assert.Equal("V002", Codes(Screen("OM_MiscTrans_" & strScr, "FnSetToDB", R(strScr, "evOprtnTag", "P"), "False")(1)))
        If blnLSAS Then
            arrRtn = Screen("OM_MiscTrans_" & strScr, "FnLSASMSG", R(strScr, "evOprtnTag", "NC", "FASTxnID", "1"), "False")
            ' FnLSASMSG answers the branch and the number joined by a slash in element 0, and the
            ' number alone in element 1.
            Assert.Equal("001/1 1", arrRtn(0) & " " & arrRtn(1))
        End If
    End Sub

    <Theory, InlineData("CPV"), InlineData("CPVSO"), InlineData("CRV"), InlineData("CRVSO")>
    Public Sub FieldEventAndLists(ByVal strScr As String)
        ' A change to the line grid asks the page to run HideKeyFlds, and the CY list includes
        ' INR.
        Assert.Equal("HideKeyFlds", Pick(Screen("OM_MiscTrans_" & strScr, "FnCallFrmUIEvent", R(strScr), "TranDet_GrdXml", "onchange")(1), "//evTASKNAME"))
        Assert.Contains("<ItemId>INR</ItemId>", CStr(CallScreen("OM_MiscTrans_" & strScr, "FnRtnListItem", R(strScr), "CY")))
    End Sub

    <Theory, InlineData("CPV"), InlineData("CPVSO"), InlineData("CRV"), InlineData("CRVSO")>
    Public Sub UnbalancedVoucherIsRefusedAndNothingWritten(ByVal strScr As String)
        ' The sample's cash line credits 1500 against debits of 1000 and 500. Cutting it to 1400
        ' leaves 1500 against 1400, which every screen refuses with 0 and V006.
        Dim strLines As String = Pick(R(strScr), "//TranDet_GrdXml").Replace("CrAmt=""1500""", "CrAmt=""1400""")
        Dim arrRtn() As String = Screen("OM_MiscTrans_" & strScr, "FnSetToDB", R(strScr, "evOprtnTag", "NC", "TranDet_GrdXml", strLines), "False")
        Assert.Equal("0 V006", arrRtn(0) & " " & Codes(arrRtn(1)))
        Assert.Equal(0L, Count("SELECT (SELECT COUNT(*) FROM INT_tMiscTxnHdr) + (SELECT COUNT(*) FROM INT_tInstLdgr) + (SELECT COUNT(*) FROM TTUnAuth)"))
    End Sub

End Class
