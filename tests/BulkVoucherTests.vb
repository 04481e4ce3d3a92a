' The bulk vouchers: journal (OM_MiscTrans_bulk, menu BULKJV), bank receipt (OM_MiscTrans_BRV_bulk,
' BULKBRV) and cash receipt (OM_MiscTrans_CRV_bulk, BULKCRV), each menu needing approval and its
' ...A twin approving at once. The sample voucher (MiscTrans_bulk) debits 4100 by 1500 and credits
' 1110 by 1000 and the sundry deposit SD0100001 by 500; its header names the pre-advance payment
' PA001 (2000 open; PA002: 800 open).
Public Class BulkVoucherTests
    Inherits VoucherTest

    ''' <summary>
    ''' Two balanced lines, 4100 debited by 1000 and cash 1110 credited by 1000. Both are flagged
    ''' CBOEMI N.
    ''' </summary>
    Private Const strGrid As String = "<NewDataSet><ITEMDET TxnInsGrpSlNo=""1"" TxnIDHdr=""1"" BrID=""001"" PrdID=""4100"" AcctID="""" GLHeadID=""4100"" TxnType=""Debit"" DrAmt=""1000"" CrAmt=""0"" TxnCyID=""INR"" ValueDt=""15-Dec-2026"" Narration=""Stationery"" OptnTypeID=""TRF"" BOID="""" CBOEMI=""N"" TTNDAcctlsas="""" GrdRecStatus=""U"" />" & _
        "<ITEMDET TxnInsGrpSlNo=""2"" TxnIDHdr=""2"" BrID=""001"" PrdID=""1110"" AcctID="""" GLHeadID=""1110"" TxnType=""Credit"" DrAmt=""0"" CrAmt=""1000"" TxnCyID=""INR"" ValueDt=""15-Dec-2026"" Narration=""Paid in cash"" OptnTypeID=""TRF"" BOID="""" CBOEMI=""N"" TTNDAcctlsas="""" GrdRecStatus=""U"" /></NewDataSet>"
    Private Const strDelRow As String = "<ITEMDET TxnInsGrpSlNo=""3"" TxnIDHdr=""1"" BrID=""001"" PrdID=""SD01"" AcctID=""SD0100001"" GLHeadID=""2100"" TxnType=""Credit"" DrAmt=""0"" CrAmt=""500"" TxnCyID=""INR"" ValueDt=""15-Dec-2026"" Narration="""" OptnTypeID=""TRF"" BOID="""" CBOEMI=""N"" TTNDAcctlsas="""" GrdRecStatus=""U"" />"

    ' The sample request for a menu, with the named elements changed.
    Private Shared Function Bulk(ByVal strMnuID As String, ByVal ParamArray arrPairs() As String) As String
        ' All three bulk screens share the one sample. Only the menu changes, and unlike the
        ' bank-voucher helper the screen id is not set.
        Return Again(Req("MiscTrans_bulk", "evMnuId", strMnuID), arrPairs)
    End Function
    Private Shared Function Confirm(ByVal strScreen As String, ByVal strMnuID As String, ByVal ParamArray arrPairs() As String) As String()
        ' "NC" is set first and the caller's pairs after it, so a caller can replace the grid or
        ' the pre-advance payment.
        Return Screen(strScreen, "FnSetToDB", Again(Bulk(strMnuID, "evOprtnTag", "NC"), arrPairs), "False")
    End Function

    <Theory>
    <InlineData("OM_MiscTrans_bulk", "BULKJV", "4100 ")>
    <InlineData("OM_MiscTrans_BRV_bulk", "BULKBRV", "1120 TRF")>
    <InlineData("OM_MiscTrans_CRV_bulk", "BULKCRV", "1110 CSH")>
    Public Sub InitPageAndNewGiveTheDefaultsAndTheMenusDefaultLine(ByVal strScreen As String, ByVal strMnuID As String, ByVal strLine As String)
        Dim arrRtn() As String = Screen(strScreen, "FnInitPage", Bulk(strMnuID))
        Assert.Equal("-1 001 15-Dec-2026", arrRtn(0) & " " & Pick(arrRtn(1), "//INT_tMiscTxnDet/BrId") & " " & Pick(arrRtn(1), "//INT_tMiscTxnDet/ValueDt"))
        arrRtn = Screen(strScreen, "FnFetchFrmDB", Bulk(strMnuID))
        ' strLine holds the GL head and option type of the menu's default line. The journal has no
        ' option type, so its expected text ends in a space ("4100 "). The bank receipt gives
        ' "1120 TRF" and the cash receipt "1110 CSH".
        Assert.Equal("-1 Debit " & strLine, arrRtn(0) & " " & Pick(arrRtn(1), "//INT_tMiscTxnDet/TxnType") & " " & Pick(arrRtn(1), "//INT_tMiscTxnDet/GlHeadID") & " " & Pick(arrRtn(1), "//INT_tMiscTxnDet/OptnTypeID"))
    End Sub

    <Theory>
    <InlineData("OM_MiscTrans_bulk", "BULKJV")>
    <InlineData("OM_MiscTrans_BRV_bulk", "BULKBRV")>
    <InlineData("OM_MiscTrans_CRV_bulk", "BULKCRV")>
    Public Sub ConfirmQueuesWhereTheMenuNeedsApprovalElsePostsAtOnce(ByVal strScreen As String, ByVal strMnuID As String)
        Dim arrRtn() As String = Confirm(strScreen, strMnuID)
        Assert.Equal("-1 P023 1", arrRtn(0) & " " & Codes(arrRtn(1)) & " " & Pick(arrRtn(1), "//INT_tMiscTxnHdr/FASTxnID"))
        Assert.Equal("1 3 0", Sql("SELECT (SELECT COUNT(*) FROM TTUnAuth WHERE ScrMVal = @p0) || ' ' || (SELECT COUNT(*) FROM INT_tInstLdgr) || ' ' || (SELECT COUNT(*) FROM FAS_tGLPosting)", strKey))
        arrRtn = Confirm(strScreen, strMnuID & "A")
        ' The second voucher, on the approve-at-once twin, gets FASTxnID 2.
        Assert.Equal("P023 2", Codes(arrRtn(1)) & " " & Pick(arrRtn(1), "//INT_tMiscTxnHdr/FASTxnID"))
        ' Joining the postings to their header shows 3 postings for voucher 2 and Approve Y.
        Assert.Equal("3 Y", Sql("SELECT COUNT(*) || ' ' || MAX(h.Approve) FROM FAS_tGLPosting p JOIN INT_tMiscTxnHdr h ON h.FASTxnID = p.FASTxnID WHERE p.FASTxnID = '2'"))
    End Sub

    <Theory>
    <InlineData("OM_MiscTrans_bulk", "BULKJV")>
    <InlineData("OM_MiscTrans_BRV_bulk", "BULKBRV")>
    <InlineData("OM_MiscTrans_CRV_bulk", "BULKCRV")>
    Public Sub ApprovalPostsAdjustsThePreAdvancePaymentAndClearsTheQueue(ByVal strScreen As String, ByVal strMnuID As String)
        Confirm(strScreen, strMnuID)
        Dim arrRtn() As String = Check(strScreen, Bulk(strMnuID), "A")
        ' Approval answers P003 and, because the header names PA001, also P042.
        Assert.Equal("-1 P003 P042", arrRtn(0) & " " & Codes(arrRtn(1)))
        ' The voucher's debit total of 1500 is taken from PA001's 2000 open, leaving 2000 - 1500 =
        ' 500 outstanding.
        Assert.Equal("Ledger posting: pre-advance payment PA001 adjusted by 1500, 500 outstanding", Pick(arrRtn(1), "//Msg[@Code='P042']"))
        ' The Approve subquery has no filter, so it relies on this test's single header.
        Assert.Equal("3 0 Y", Sql("SELECT (SELECT COUNT(*) FROM FAS_tGLPosting) || ' ' || (SELECT COUNT(*) FROM TTUnAuth) || ' ' || (SELECT Approve FROM INT_tMiscTxnHdr)"))
    End Sub

    <Theory>
    <InlineData("OM_MiscTrans_bulk", "BULKJV")>
    <InlineData("OM_MiscTrans_BRV_bulk", "BULKBRV")>
    <InlineData("OM_MiscTrans_CRV_bulk", "BULKCRV")>
    Public Sub RejectionSendsTheVoucherBack(ByVal strScreen As String, ByVal strMnuID As String)
        Confirm(strScreen, strMnuID)
        Assert.Equal("P004", Codes(Check(strScreen, Bulk(strMnuID), "R")(1)))
        ' The queue entry stays in place with status R after rejection.
        Assert.Equal("NYY R", Sql("SELECT Approve || Reject || SendToEdit || ' ' || (SELECT Status FROM TTUnAuth) FROM INT_tMiscTxnHdr"))
    End Sub

    <Theory>
    <InlineData("OM_MiscTrans_bulk", "BULKJV")>
    <InlineData("OM_MiscTrans_BRV_bulk", "BULKBRV")>
    <InlineData("OM_MiscTrans_CRV_bulk", "BULKCRV")>
    Public Sub ViewModifyWithADeletedLineAndFetches(ByVal strScreen As String, ByVal strMnuID As String)
        Confirm(strScreen, strMnuID)
        Assert.Equal(3, Lines(Pick(Screen(strScreen, "FnFetchFrmDB", Bulk(strMnuID, "evOprtnTag", "V", "FASTxnID", "1"))(1), "//TranDet_GrdXml")))
        Dim arrRtn() As String = Screen(strScreen, "FnFetchFrmDB", Bulk(strMnuID, "evOprtnTag", "M", "FASTxnID", "1"))
        Assert.Equal("Unauthorised", Pick(arrRtn(1), "//evRecStatus"))
        arrRtn = Screen(strScreen, "FnSetToDB", Again(arrRtn(1), "evOprtnTag", "MC", "TranDet_GrdXml", strGrid, "TranDet_DelRows", strDelRow), "False")
        Assert.Equal("-1 P023", arrRtn(0) & " " & Codes(arrRtn(1)))
        ' Two detail lines remain, with ledger amounts 1000 and 1000. GROUP_CONCAT's default
        ' separator is a comma.
        Assert.Equal("2 1000,1000", Sql("SELECT (SELECT COUNT(*) FROM INT_tMiscTxnDet) || ' ' || GROUP_CONCAT(CAST(Amount AS INTEGER)) FROM INT_tInstLdgr"))
        Assert.Equal("1", Pick(Screen(strScreen, "FnFetchFrmDB", Bulk(strMnuID, "evOprtnTag", "U", "HDU_PK_ID", strKey))(1), "//INT_tMiscTxnHdr/FASTxnID"))
        Assert.Equal("Err013", Codes(Screen(strScreen, "FnFetchFrmDB", Bulk(strMnuID, "evOprtnTag", "H", "HDU_PK_ID", strKey))(1)))
        ' The whole result string is compared, including the two counts in the middle.
        Assert.Equal("Unauthorised -1 3 4 Unauthorised", EnterLinesAgain(strScreen, Bulk(strMnuID)))
    End Sub

    <Theory>
    <InlineData("OM_MiscTrans_bulk", "BULKJV")>
    <InlineData("OM_MiscTrans_BRV_bulk", "BULKBRV")>
    <InlineData("OM_MiscTrans_CRV_bulk", "BULKCRV")>
    Public Sub DraftIsSavedFetchedSavedAgainAndConfirmed(ByVal strScreen As String, ByVal strMnuID As String)
        Assert.Equal("P005", Codes(Screen(strScreen, "FnSetToDB", Bulk(strMnuID, "evOprtnTag", "NF"), "False")(1)))
        Dim arrRtn() As String = Screen(strScreen, "FnFetchFrmDB", Bulk(strMnuID, "evOprtnTag", "G", "HDU_PK_ID", "1"))
        ' "GF" resaves the fetched draft and answers P005.
        Assert.Equal("P005", Codes(Screen(strScreen, "FnSetToDB", Again(arrRtn(1), "evOprtnTag", "GF"), "False")(1)))
        ' "GC" then confirms it from the same fetched reply.
        arrRtn = Screen(strScreen, "FnSetToDB", Again(arrRtn(1), "evOprtnTag", "GC"), "False")
        ' Confirming leaves no draft behind.
        Assert.Equal("-1 P023 0", arrRtn(0) & " " & Codes(arrRtn(1)) & " " & Sql("SELECT COUNT(*) FROM TTDraft"))
    End Sub

    <Theory>
    <InlineData("OM_MiscTrans_bulk", "BULKJV")>
    <InlineData("OM_MiscTrans_BRV_bulk", "BULKBRV")>
    <InlineData("OM_MiscTrans_CRV_bulk", "BULKCRV")>
    Public Sub DeleteRemovesAnUnapprovedVoucherOnly(ByVal strScreen As String, ByVal strMnuID As String)
        Confirm(strScreen, strMnuID)
        Dim arrRtn() As String = Screen(strScreen, "FnDeleteFrmDB", Bulk(strMnuID, "evOprtnTag", "D", "FASTxnID", "1"))
        Assert.Equal("-1 P002", arrRtn(0) & " " & Codes(arrRtn(1)))
        Assert.Equal(0L, Count("SELECT (SELECT COUNT(*) FROM INT_tMiscTxnHdr) + (SELECT COUNT(*) FROM INT_tMiscTxnDet) + (SELECT COUNT(*) FROM INT_tInstLdgr) + (SELECT COUNT(*) FROM TTUnAuth)"))
        Confirm(strScreen, strMnuID & "A")
        ' Unlike the bank-voucher test, the delete request here names the approve-at-once menu the
        ' voucher was confirmed on.
        Assert.Equal("V099", Codes(Screen(strScreen, "FnDeleteFrmDB", Bulk(strMnuID & "A", "evOprtnTag", "D", "FASTxnID", "2"))(1)))
    End Sub

    <Theory>
    <InlineData("OM_MiscTrans_bulk", "BULKJV")>
    <InlineData("OM_MiscTrans_BRV_bulk", "BULKBRV")>
    <InlineData("OM_MiscTrans_CRV_bulk", "BULKCRV")>
    Public Sub PrintAnswersTheReportUrlAndTheReference(ByVal strScreen As String, ByVal strMnuID As String)
        Confirm(strScreen, strMnuID & "A")
        ' On these screens the report URL comes from FnLSASMSG with "P" and a FASTxnID, not from
        ' FnSetToDB.
        Dim arrRtn() As String = Screen(strScreen, "FnLSASMSG", Bulk(strMnuID, "evOprtnTag", "P", "FASTxnID", "1"), "False")
        Assert.Equal("http://localhost/reports/FAS/VoucherList?BrID=001&VchrDt=15-Dec-2026&VchrType=JVP&OptionType=ALL&FromNo=1&ToNo=Null&Format=PDF", Pick(arrRtn(1), "//URL"))
        ' FnSetToDB with "P" and a FASTxnID answers P010.
        Assert.Equal("P010", Codes(Screen(strScreen, "FnSetToDB", Bulk(strMnuID, "evOprtnTag", "P", "FASTxnID", "1"), "False")(1)))
        ' Without a FASTxnID it answers V002.
        Assert.Equal("V002", Codes(Screen(strScreen, "FnSetToDB", Bulk(strMnuID, "evOprtnTag", "P"), "False")(1)))
        arrRtn = Screen(strScreen, "FnLSASMSG", Bulk(strMnuID, "evOprtnTag", "NC", "FASTxnID", "1"), "False")
        ' "001/1" is branch 001 and voucher 1.
        Assert.Equal("001/1 1", arrRtn(0) & " " & arrRtn(1))
    End Sub

    <Theory>
    <InlineData("OM_MiscTrans_bulk", "BULKJV")>
    <InlineData("OM_MiscTrans_BRV_bulk", "BULKBRV")>
    <InlineData("OM_MiscTrans_CRV_bulk", "BULKCRV")>
    Public Sub FieldEventAndLists(ByVal strScreen As String, ByVal strMnuID As String)
        Assert.Equal("HideKeyFlds", Pick(Screen(strScreen, "FnCallFrmUIEvent", Bulk(strMnuID), "TranDet_GrdXml", "onchange")(1), "//evTASKNAME"))
        Assert.Contains("<ItemId>INR</ItemId>", CStr(CallScreen(strScreen, "FnRtnListItem", Bulk(strMnuID), "CY")))
    End Sub

    <Theory>
    <InlineData("OM_MiscTrans_bulk", "BULKJV")>
    <InlineData("OM_MiscTrans_BRV_bulk", "BULKBRV")>
    <InlineData("OM_MiscTrans_CRV_bulk", "BULKCRV")>
    Public Sub UnbalancedVoucherIsRefusedAndNothingWritten(ByVal strScreen As String, ByVal strMnuID As String)
        ' The sample credits 1110 by 1000 and SD0100001 by 500. Cutting the first credit to 900
        ' makes credits 1400 against debits of 1500.
        Dim strBad As String = Pick(Req("MiscTrans_bulk"), "//TranDet_GrdXml").Replace("CrAmt=""1000""", "CrAmt=""900""")
        Dim arrRtn() As String = Confirm(strScreen, strMnuID, "TranDet_GrdXml", strBad)
        Assert.Equal("0 V006", arrRtn(0) & " " & Codes(arrRtn(1)))
        Assert.Equal(0L, Count("SELECT (SELECT COUNT(*) FROM INT_tMiscTxnHdr) + (SELECT COUNT(*) FROM INT_tInstLdgr) + (SELECT COUNT(*) FROM TTUnAuth)"))
    End Sub

    ' The adjustment is capped at what is outstanding and closes the payment; a closed payment
    ' refuses the next approval, which stays queued; a voucher naming none reports nothing.
    <Fact>
    Public Sub PreAdvancePaymentIsAdjustedUpToItsOutstandingThenClosed()
        ' Three vouchers are queued as 1, 2 and 3. The first two name PA002 (800 open) and the
        ' third names no payment.
        Confirm("OM_MiscTrans_bulk", "BULKJV", "preadvpay", "PA002")
        Confirm("OM_MiscTrans_bulk", "BULKJV", "preadvpay", "PA002")
        Confirm("OM_MiscTrans_bulk", "BULKJV", "preadvpay", "")
        ' The last argument of Check matches the FASTxnID that each following assert inspects: 1
        ' here, then 2, then 3.
        Assert.Equal("P003 P042", Codes(Check("OM_MiscTrans_bulk", Bulk("BULKJV"), "A", "1")(1)))
        ' Voucher 1 debits 1500 but PA002 has only 800 open. The adjustment is therefore capped at
        ' 800, the payment is closed (C), and voucher 1's adjustments sum to 800.
        Assert.Equal("800 C 800", Sql("SELECT CAST(AdjAmt AS INTEGER) || ' ' || Status || ' ' || (SELECT CAST(SUM(Amount) AS INTEGER) FROM FAS_tPreAdvAdj WHERE FASTxnID = '1') FROM FAS_tPreAdvPay WHERE PreAdvId = 'PA002'"))
        Dim arrRtn() As String = Check("OM_MiscTrans_bulk", Bulk("BULKJV"), "A", "2")
        ' PA002 is closed now, so approving voucher 2 is refused with "0" and V600.
        Assert.Equal("0 V600", arrRtn(0) & " " & Codes(arrRtn(1)))
        ' Voucher 2 stays unapproved and its queue entry, under the literal key shown, is still
        ' there.
        Assert.Equal("N 1", Sql("SELECT Approve || ' ' || (SELECT COUNT(*) FROM TTUnAuth WHERE ScrMVal = '0|2|15-Dec-2026') FROM INT_tMiscTxnHdr WHERE FASTxnID = '2'"))
        arrRtn = Check("OM_MiscTrans_bulk", Bulk("BULKJV"), "A", "3")
        ' Voucher 3 names no payment, so its approval answers P003 without P042.
        Assert.Equal("-1 P003", arrRtn(0) & " " & Codes(arrRtn(1)))
    End Sub

    ' An approved bank receipt keeps its instrument in the ledger entry of its debit line, and each
    ' line its EMI flag.
    <Fact>
    Public Sub BankReceiptKeepsItsInstrumentAndLinesTheirEMIFlag()
        ' Replace changes every CBOEMI="N" in the grid, so all three lines go in flagged Y.
        Confirm("OM_MiscTrans_BRV_bulk", "BULKBRV", "TranDet_GrdXml", Pick(Bulk("BULKBRV"), "//TranDet_GrdXml").Replace("CBOEMI=""N""", "CBOEMI=""Y"""))
        Check("OM_MiscTrans_BRV_bulk", Bulk("BULKBRV"), "A")
        ' Only the debit-side ledger entry (TxnType 'D') is read. It carries the approval flag and
        ' the instrument: type, MICR number, cheque number and date, and drawee bank and branch.
        Assert.Equal("Y CHQ 400002 123456 14-Dec-2026 State Bank Main Road", Sql("SELECT Approve || ' ' || InstrTyp || ' ' || TXTMICRNO || ' ' || TxnChqNo || ' ' || TxnChqDt || ' ' || TxnDraweeBnk || ' ' || TxnDraweeBrn FROM INT_tInstLdgr WHERE TxnType = 'D'"))
        ' All three detail lines keep EMICHG Y after approval.
        Assert.Equal("Y,Y,Y", Sql("SELECT GROUP_CONCAT(EMICHG) FROM INT_tMiscTxnDet"))
    End Sub

End Class
