
' The bank payment (BPV, BPVRO, BPVSO) and bank receipt (BRV, BRVRO, BRVSO) voucher screens, each
' run with the shared request BankVoucher.xml: menu X needs approval, XA approves at once. The
' voucher debits 4100 by 1000 and 2100 by 500 and credits the bank (1120) by 1500.
Public Class BankVoucherTests
    Inherits VoucherTest

    Private Const strGrid As String = "<NewDataSet><ITEMDET TxnInsGrpSlNo=""1"" TxnIDHdr=""1"" BrID=""001"" PrdID=""4100"" AcctID="""" GLHeadID=""4100"" TxnType=""Debit"" DrAmt=""1000"" CrAmt=""0"" TxnCyID=""INR"" ValueDt=""15-Dec-2026"" Narration=""Office rent"" OptnTypeID=""TRF"" BOID="""" TTNDAcctlsas="""" GrdRecStatus=""U"" />" & _
        "<ITEMDET TxnInsGrpSlNo=""3"" TxnIDHdr=""3"" BrID=""001"" PrdID=""1120"" AcctID="""" GLHeadID=""1120"" TxnType=""Credit"" DrAmt=""0"" CrAmt=""1000"" TxnCyID=""INR"" ValueDt=""15-Dec-2026"" Narration=""Cheque 000123"" OptnTypeID=""TRF"" BOID="""" TTNDAcctlsas="""" GrdRecStatus=""U"" /></NewDataSet>"
    Private Const strDelRow As String = "<ITEMDET TxnInsGrpSlNo=""2"" TxnIDHdr=""2"" BrID=""001"" PrdID=""2100"" AcctID="""" GLHeadID=""2100"" TxnType=""Debit"" DrAmt=""500"" CrAmt=""0"" TxnCyID=""INR"" ValueDt=""15-Dec-2026"" Narration="""" OptnTypeID=""TRF"" BOID="""" TTNDAcctlsas="""" GrdRecStatus=""U"" />"

    ' The screen's request: the sample on menu strScr (or strMnu), with the pairs' fields set.
    Private Shared Function ScrReq(ByVal strScr As String, ByVal ParamArray arrPairs() As String) As String
        ' The screen id and the menu both come from strScr, and the pairs are applied on top of
        ' that. Passing "evMnuId" as a pair is how Confirm moves a voucher onto another menu while
        ' keeping the same screen.
        Return Again(Req("BankVoucher", "evScrId", "MiscTrans_" & strScr, "evMnuId", strScr), arrPairs)
    End Function
    Private Shared Function Confirm(ByVal strScr As String, ByVal strMnuID As String) As String()
        ' Confirms a new voucher ("NC") on screen strScr under menu strMnuID. Passing strScr gives
        ' the menu that needs approval, and strScr & "A" gives the twin that approves at once.
        Return Screen("OM_MiscTrans_" & strScr, "FnSetToDB", ScrReq(strScr, "evOprtnTag", "NC", "evMnuId", strMnuID), "False")
    End Function

    <Theory>
    <InlineData("BPV")> <InlineData("BPVRO")> <InlineData("BPVSO")> <InlineData("BRV")> <InlineData("BRVRO")> <InlineData("BRVSO")>
    Public Sub InitPageFillsTheSessionDefaults(ByVal strScr As String)
        Dim arrRtn() As String = Screen("OM_MiscTrans_" & strScr, "FnInitPage", ScrReq(strScr))
        ' All four values are joined into one string so that a failure shows them together. "-1"
        ' is the success code, 001 is the branch, 15-Dec-2026 is the value date, and OprBrID is
        ' the operating branch.
        Assert.Equal("-1 001 15-Dec-2026 001", arrRtn(0) & " " & Pick(arrRtn(1), "//INT_tMiscTxnDet/BrId") & " " & Pick(arrRtn(1), "//INT_tMiscTxnDet/ValueDt") & " " & Pick(arrRtn(1), "//OprBrID"))
    End Sub

    ' The bank line is the default: credited by a payment, debited by a receipt.
    <Theory>
    <InlineData("BPV", "Credit")> <InlineData("BPVRO", "Credit")> <InlineData("BPVSO", "Credit")> <InlineData("BRV", "Debit")> <InlineData("BRVRO", "Debit")> <InlineData("BRVSO", "Debit")>
    Public Sub NewGivesTheBankLineOrAnIBTsLines(ByVal strScr As String, ByVal strSide As String)
        Dim arrRtn() As String = Screen("OM_MiscTrans_" & strScr, "FnFetchFrmDB", ScrReq(strScr))
        ' With no FASTxnID in the request, the fetch returns the default bank line on GL 1120, on
        ' the side given by strSide.
        Assert.Equal(strSide & " 1120 HideKeyFlds", Pick(arrRtn(1), "//INT_tMiscTxnDet/TxnType") & " " & Pick(arrRtn(1), "//INT_tMiscTxnDet/PrdID") & " " & Pick(arrRtn(1), "//evTASKNAME"))
        ' Adding IBTNo IBT7001 to the same request makes the fetch return a grid of 2 lines
        ' instead of the single bank line.
        Assert.Equal(2, Lines(Pick(Screen("OM_MiscTrans_" & strScr, "FnFetchFrmDB", ScrReq(strScr, "IBTNo", "IBT7001"))(1), "//TranDet_GrdXml")))
    End Sub

    <Theory>
    <InlineData("BPV")> <InlineData("BPVRO")> <InlineData("BPVSO")> <InlineData("BRV")> <InlineData("BRVRO")> <InlineData("BRVSO")>
    Public Sub ConfirmQueuesWhereTheMenuNeedsApprovalElsePostsAtOnce(ByVal strScr As String)
        Dim arrRtn() As String = Confirm(strScr, strScr)
        ' This is the first voucher in the test, so it gets FASTxnID 1. P023 is the only message
        ' code expected.
        Assert.Equal("-1 P023 1", arrRtn(0) & " " & Codes(arrRtn(1)) & " " & Pick(arrRtn(1), "//INT_tMiscTxnHdr/FASTxnID"))
        ' Expects one queue entry under strKey, 3 instrument-ledger rows (one per sample line:
        ' 4100, 2100 and 1120) and no GL postings, because posting waits for approval.
        Assert.Equal("1 3 0", Sql("SELECT (SELECT COUNT(*) FROM TTUnAuth WHERE ScrMVal = @p0) || ' ' || (SELECT COUNT(*) FROM INT_tInstLdgr) || ' ' || (SELECT COUNT(*) FROM FAS_tGLPosting)", strKey))
        Assert.Equal("P023", Codes(Confirm(strScr, strScr & "A")(1)))
        ' On the approve-at-once menu, the second voucher (FASTxnID 2) is marked Approve Y and
        ' already has its 3 GL postings.
        Assert.Equal("Y 3", Sql("SELECT Approve || ' ' || (SELECT COUNT(*) FROM FAS_tGLPosting WHERE FASTxnID = '2') FROM INT_tMiscTxnHdr WHERE FASTxnID = '2'"))
    End Sub

    <Theory>
    <InlineData("BPV")> <InlineData("BPVRO")> <InlineData("BPVSO")> <InlineData("BRV")> <InlineData("BRVRO")> <InlineData("BRVSO")>
    Public Sub ApprovalMovesTheBankBalanceAndClearsTheQueue(ByVal strScr As String)
        Confirm(strScr, strScr)
        Dim arrRtn() As String = Check("OM_MiscTrans_" & strScr, ScrReq(strScr), "A")
        Assert.Equal("-1 P003", arrRtn(0) & " " & Codes(arrRtn(1)))
        ' ORDER BY GLHeadId DESC lists the heads as 4100, 2100, 1120, so the expected balances
        ' follow that order. The CAST to INTEGER keeps stored decimals out of the string compare.
        Assert.Equal("1000 -500 -1500", Sql("SELECT GROUP_CONCAT(Balance, ' ') FROM (SELECT CAST(Balance AS INTEGER) AS Balance FROM FAS_tGLBal WHERE BrId = '001' AND GLHeadId IN ('4100', '2100', '1120') ORDER BY GLHeadId DESC)"))
        ' After approval no queue entry is left at all, not just none for strKey.
        Assert.Equal(0L, Count("SELECT COUNT(*) FROM TTUnAuth"))
    End Sub

    ' The RO screens keep the voucher's office-note attachment, approved with the voucher.
    <Theory>
    <InlineData("BPVRO")> <InlineData("BRVRO")>
    Public Sub OfficeNoteIsKeptAndApprovedWithTheVoucher(ByVal strScr As String)
        ' Confirms on the menu that needs approval, with an attachment name added.
        Screen("OM_MiscTrans_" & strScr, "FnSetToDB", ScrReq(strScr, "evOprtnTag", "NC", "Attach", "Note17.pdf"), "False")
        ' The attachment row is stored under the screen's menu and is still unapproved (N).
        Assert.Equal("Note17.pdf N", Sql("SELECT Attach || ' ' || Approve FROM INT_tOffiNoteAttch WHERE FASTxnID = '1' AND MnuId = @p0", strScr))
        Check("OM_MiscTrans_" & strScr, ScrReq(strScr), "A")
        ' This check filters on FASTxnID only, so it relies on voucher 1 being the only voucher in
        ' the test.
        Assert.Equal("Y", Sql("SELECT Approve FROM INT_tOffiNoteAttch WHERE FASTxnID = '1'"))
    End Sub

    <Theory>
    <InlineData("BPV")> <InlineData("BPVRO")> <InlineData("BPVSO")> <InlineData("BRV")> <InlineData("BRVRO")> <InlineData("BRVSO")>
    Public Sub RejectionSendsTheVoucherBack(ByVal strScr As String)
        Confirm(strScr, strScr)
        Assert.Equal("P004", Codes(Check("OM_MiscTrans_" & strScr, ScrReq(strScr), "R")(1)))
        ' Three one-letter flags are concatenated in this order: Approve N, Reject Y, SendToEdit
        ' Y.
        Assert.Equal("NYY", Sql("SELECT Approve || Reject || SendToEdit FROM INT_tMiscTxnHdr WHERE FASTxnID = '1'"))
    End Sub

    <Theory>
    <InlineData("BPV")> <InlineData("BPVRO")> <InlineData("BPVSO")> <InlineData("BRV")> <InlineData("BRVRO")> <InlineData("BRVSO")>
    Public Sub ViewModifyWithADeletedLineAndFetches(ByVal strScr As String)
        Confirm(strScr, strScr)
        ' Viewing ("V") voucher 1 shows all 3 sample lines.
        Assert.Equal(3, Lines(Pick(Screen("OM_MiscTrans_" & strScr, "FnFetchFrmDB", ScrReq(strScr, "evOprtnTag", "V", "FASTxnID", "1"))(1), "//TranDet_GrdXml")))
        Dim arrRtn() As String = Screen("OM_MiscTrans_" & strScr, "FnFetchFrmDB", ScrReq(strScr, "evOprtnTag", "M", "FASTxnID", "1"))
        ' A voucher still in the queue comes back marked Unauthorised when fetched for
        ' modification.
        Assert.Equal("Unauthorised", Pick(arrRtn(1), "//evRecStatus"))
        ' The fetched reply is reused, so its other fields carry over. Only the grid is replaced
        ' by strGrid, and the 2100 line is listed as deleted.
        arrRtn = Screen("OM_MiscTrans_" & strScr, "FnSetToDB", Again(arrRtn(1), "evOprtnTag", "MC", "TranDet_GrdXml", strGrid, "TranDet_DelRows", strDelRow), "False")
        Assert.Equal("-1 P023", arrRtn(0) & " " & Codes(arrRtn(1)))
        Assert.Equal("4100 1120", Sql("SELECT GROUP_CONCAT(GlHeadId, ' ') FROM INT_tMiscTxnDet WHERE FASTxnID = '1'"))
        ' Each of the two remaining lines has a ledger amount of 1000, so the modified voucher
        ' still balances (1000 = 1000).
        Assert.Equal("1000 1000", Sql("SELECT GROUP_CONCAT(CAST(Amount AS INTEGER), ' ') FROM INT_tInstLdgr WHERE FASTxnID = '1'"))
        ' An "U" fetch by the queue key returns the queued copy of voucher 1.
        Assert.Equal("1", Pick(Screen("OM_MiscTrans_" & strScr, "FnFetchFrmDB", ScrReq(strScr, "evOprtnTag", "U", "HDU_PK_ID", strKey))(1), "//INT_tMiscTxnHdr/FASTxnID"))
        ' An "H" fetch with the same key is expected to answer Err013.
        Assert.Equal("Err013", Codes(Screen("OM_MiscTrans_" & strScr, "FnFetchFrmDB", ScrReq(strScr, "evOprtnTag", "H", "HDU_PK_ID", strKey))(1)))
        Assert.Equal("Unauthorised -1 4 5 Unauthorised", EnterLinesAgain("OM_MiscTrans_" & strScr, ScrReq(strScr)))
    End Sub

    <Theory>
    <InlineData("BPV")> <InlineData("BPVRO")> <InlineData("BPVSO")> <InlineData("BRV")> <InlineData("BRVRO")> <InlineData("BRVSO")>
    Public Sub DraftIsSavedFetchedSavedAgainAndConfirmed(ByVal strScr As String)
        ' "NF" saves the sample as a draft (P005) instead of confirming it.
        Assert.Equal("P005", Codes(Screen("OM_MiscTrans_" & strScr, "FnSetToDB", ScrReq(strScr, "evOprtnTag", "NF"), "False")(1)))
        ' The draft is fetched back by its key "1".
        Dim arrRtn() As String = Screen("OM_MiscTrans_" & strScr, "FnFetchFrmDB", ScrReq(strScr, "evOprtnTag", "G", "HDU_PK_ID", "1"))
        Assert.Equal("-1", arrRtn(0))
        ' "GF" saves the fetched draft once more and still answers P005.
        Assert.Equal("P005", Codes(Screen("OM_MiscTrans_" & strScr, "FnSetToDB", Again(arrRtn(1), "evOprtnTag", "GF"), "False")(1)))
        Assert.Equal("P023", Codes(Screen("OM_MiscTrans_" & strScr, "FnSetToDB", Again(arrRtn(1), "evOprtnTag", "GC"), "False")(1)))
        ' Confirming the draft removes it from TTDraft and leaves one queue entry.
        Assert.Equal("0 1", Sql("SELECT (SELECT COUNT(*) FROM TTDraft) || ' ' || (SELECT COUNT(*) FROM TTUnAuth)"))
    End Sub

    <Theory>
    <InlineData("BPV")> <InlineData("BPVRO")> <InlineData("BPVSO")> <InlineData("BRV")> <InlineData("BRVRO")> <InlineData("BRVSO")>
    Public Sub DeleteRemovesAnUnapprovedVoucherOnly(ByVal strScr As String)
        Confirm(strScr, strScr)
        ' Only a voucher that is still queued can be deleted. Voucher 1 here was confirmed on the
        ' menu that needs approval.
        Dim arrRtn() As String = Screen("OM_MiscTrans_" & strScr, "FnDeleteFrmDB", ScrReq(strScr, "evOprtnTag", "D", "FASTxnID", "1"))
        Assert.Equal("-1 P002", arrRtn(0) & " " & Codes(arrRtn(1)))
        ' The four counts are added together, so the header, its lines, its ledger rows and its
        ' queue entry must all be gone for the total to be 0.
        Assert.Equal(0L, Count("SELECT (SELECT COUNT(*) FROM INT_tMiscTxnHdr) + (SELECT COUNT(*) FROM INT_tMiscTxnDet) + (SELECT COUNT(*) FROM INT_tInstLdgr) + (SELECT COUNT(*) FROM TTUnAuth)"))
        Confirm(strScr, strScr & "A")
        Assert.Equal("V099", Codes(Screen("OM_MiscTrans_" & strScr, "FnDeleteFrmDB", ScrReq(strScr, "evOprtnTag", "D", "FASTxnID", "2"))(1)))
    End Sub

    <Theory>
    <InlineData("BPV")> <InlineData("BPVRO")> <InlineData("BPVSO")> <InlineData("BRV")> <InlineData("BRVRO")> <InlineData("BRVSO")>
    Public Sub PrintAnswersTheReportUrlAndConfirmTheReference(ByVal strScr As String)
        Confirm(strScr, strScr & "A")
        Dim arrRtn() As String = Screen("OM_MiscTrans_" & strScr, "FnSetToDB", ScrReq(strScr, "evOprtnTag", "P", "FASTxnID", "1"), "False")
        ' The report URL is the same for all six screens: branch 001, date 15-Dec-2026, VchrType
        ' JVP, and FromNo=1 for voucher 1.
        Assert.Equal("http://localhost/reports/FAS/VoucherList?BrID=001&VchrDt=15-Dec-2026&VchrType=JVP&OptionType=ALL&FromNo=1&ToNo=Null&Format=PDF", Pick(arrRtn(1), "//URL"))
        ' Without a FASTxnID, the "P" request answers V002.
        Assert.Equal("V002", Codes(Screen("OM_MiscTrans_" & strScr, "FnLSASMSG", ScrReq(strScr, "evOprtnTag", "P"), "False")(1)))
        arrRtn = Screen("OM_MiscTrans_" & strScr, "FnLSASMSG", ScrReq(strScr, "evOprtnTag", "NC", "FASTxnID", "1"), "False")
        ' On "NC", the first element carries the reference "001/1" (branch 001, voucher 1) and the
        ' second carries "1".
        Assert.Equal("001/1 1", arrRtn(0) & " " & arrRtn(1))
    End Sub

    <Theory>
    <InlineData("BPV")> <InlineData("BPVRO")> <InlineData("BPVSO")> <InlineData("BRV")> <InlineData("BRVRO")> <InlineData("BRVSO")>
    Public Sub FieldEventAndLists(ByVal strScr As String)
        Assert.Equal("HideKeyFlds", Pick(Screen("OM_MiscTrans_" & strScr, "FnCallFrmUIEvent", ScrReq(strScr), "TranDet_GrdXml", "onchange")(1), "//evTASKNAME"))
        ' The "CY" list is expected to include INR, the currency used on every sample line.
        Assert.Contains("<ItemId>INR</ItemId>", CStr(CallScreen("OM_MiscTrans_" & strScr, "FnRtnListItem", ScrReq(strScr), "CY")))
    End Sub

    <Theory>
    <InlineData("BPV")> <InlineData("BPVRO")> <InlineData("BPVSO")> <InlineData("BRV")> <InlineData("BRVRO")> <InlineData("BRVSO")>
    Public Sub UnbalancedVoucherIsRefusedAndNothingWritten(ByVal strScr As String)
        ' The sample credits the bank by 1500 against 1500 of debits. Lowering the credit to 1400
        ' leaves debits 100 higher. If the sample ever stops holding CrAmt="1500", Replace changes
        ' nothing and the voucher stays balanced.
        Dim strLines As String = Pick(ScrReq(strScr), "//TranDet_GrdXml").Replace("CrAmt=""1500""", "CrAmt=""1400""")
        Dim arrRtn() As String = Screen("OM_MiscTrans_" & strScr, "FnSetToDB", ScrReq(strScr, "evOprtnTag", "NC", "TranDet_GrdXml", strLines), "False")
        ' The refusal answers "0" with V006.
        Assert.Equal("0 V006", arrRtn(0) & " " & Codes(arrRtn(1)))
        ' Header, ledger and queue all stay empty, so nothing is written before the check fails.
        Assert.Equal(0L, Count("SELECT (SELECT COUNT(*) FROM INT_tMiscTxnHdr) + (SELECT COUNT(*) FROM INT_tInstLdgr) + (SELECT COUNT(*) FROM TTUnAuth)"))
    End Sub

    ' The header keeps the payment's cheque (number, date, payee) through approval.
    <Fact>
    Public Sub BankPaymentKeepsItsChequeThroughApproval()
        ' The cheque fields are given on confirm, on the menu that needs approval.
        Screen("OM_MiscTrans_BPV", "FnSetToDB", ScrReq("BPV", "evOprtnTag", "NC", "TXTCHQNo", "004711", "TTDCHQDt", "14-Dec-2026", "TXTInFavour", "Metro Traders"), "False")
        Assert.Equal("-1", Check("OM_MiscTrans_BPV", ScrReq("BPV"), "A")(0))
        ' After approval, the header still holds the cheque number, date and payee exactly as
        ' sent.
        Assert.Equal("Y 004711 14-Dec-2026 Metro Traders", Sql("SELECT Approve || ' ' || TXTCHQNo || ' ' || TTDCHQDt || ' ' || TXTInFavour FROM INT_tMiscTxnHdr WHERE FASTxnID = '1'"))
    End Sub

End Class
