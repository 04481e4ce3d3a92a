' The service tax vouchers: OM_ServiceTaxTxn (bank payment), OM_ServiceTaxTxnCPV (cash payment)
' and OM_ServiceTaxTxn_SO, each with a menu needing approval (STTXN...) and one approving at
' once (...A). The sample pays 50000 of professional fees (head 4500: service tax 14%, GST 18%,
' TDS 10% past 30000): 4500 Dr 45000, 1130 Dr 7000, the menu's bank/cash Cr 52000, then 4500
' Dr 5000, 2410 (TDS) Cr 5000.
Public Class ServiceTaxTests
    Inherits VoucherTest


    ''' <summary>
    ''' Each call creates a new voucher from the ServiceTaxTxn sample with operation NC and the
    ''' given menu; on the fresh database the tests see FASTxnID 1 for the first call and 2 for the
    ''' second, on every screen.
    ''' </summary>
    Private Shared Function Confirm(ByVal strScreen As String, ByVal strMnuID As String) As String()
        Return Screen(strScreen, "FnSetToDB", Req("ServiceTaxTxn", "evOprtnTag", "NC", "evMnuId", strMnuID), "False")
    End Function
    ' A new voucher's lines (N) as "head side amount option type" text, with the header's tax figures.
    Private Shared Function NewLines(ByVal strScreen As String, ByVal ParamArray arrPairs() As String) As String
        ' The sample's own operation is kept, so this is the fetch the comment above calls N; the
        ' pairs override sample fields first.
        Dim arrRtn() As String = Screen(strScreen, "FnFetchFrmDB", Req("ServiceTaxTxn", arrPairs))
        ' The grid field holds XML text, which FnXMLToDS turns into a DataSet whose first table
        ' has one row per voucher line.
        Dim dsLines As System.Data.DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(Pick(arrRtn(1), "//TranDet_GrdXml"))
        Dim strLines As String = ""
        For Each drLine As System.Data.DataRow In dsLines.Tables(0).Rows
            ' A Debit line shows its DrAmt and any other line its CrAmt, so "4500 Debit 45000 TRF"
            ' reads as head 4500, DrAmt 45000, option type TRF; each line is prefixed ", ".
            strLines = strLines & ", " & drLine("GLHeadID") & " " & drLine("TxnType") & " " & IIf(drLine("TxnType") = "Debit", drLine("DrAmt"), drLine("CrAmt")) & " " & drLine("OptnTypeID")
        Next
        ' Mid from position 3 drops the first ", ". STApp and STAmt are joined with no space, so
        ' "ST Y7000" is flag Y with amount 7000, and "TDS N0" means no TDS.
        Return "ST " & Pick(arrRtn(1), "//STApp") & Pick(arrRtn(1), "//STAmt") & " TDS " & Pick(arrRtn(1), "//TDSApp") & Pick(arrRtn(1), "//TDSAmt") & " gross " & Pick(arrRtn(1), "//STGrossAmt") & ": " & Mid(strLines, 3)
    End Function

    <Theory>
    <InlineData("OM_ServiceTaxTxn")>
    <InlineData("OM_ServiceTaxTxnCPV")>
    <InlineData("OM_ServiceTaxTxn_SO")>
    Public Sub InitPageFillsTheSessionDefaults(ByVal strScreen As String)
        Dim arrRtn() As String = Screen(strScreen, "FnInitPage", Req("ServiceTaxTxn"))
        ' All three screens answer "-1" and fill branch 001, product 1000 and currency INR.
        Assert.Equal("-1 001 1000 INR", arrRtn(0) & " " & Pick(arrRtn(1), "//BrID1") & " " & Pick(arrRtn(1), "//PrdID1") & " " & Pick(arrRtn(1), "//TxnCyID"))
    End Sub

    ' N: the figures and lines of the sample, the menu's own line bank (1120, TRF) or cash (1110, CSH);
    ' an amount in paise keeps them.
    <Theory>
    <InlineData("OM_ServiceTaxTxn", "STTXN", "1120 Credit 52000 TRF")>
    <InlineData("OM_ServiceTaxTxnCPV", "STTXNCPV", "1110 Credit 52000 CSH")>
    <InlineData("OM_ServiceTaxTxn_SO", "STTXNSO", "1120 Credit 52000 TRF")>
    Public Sub NewWorksOutTheServiceTaxAndTDSLines(ByVal strScreen As String, ByVal strMnuID As String, ByVal strOwnLine As String)
        ' Lines come in posting order. The net payment 45000 plus tax 7000 gives the 52000 credit.
        ' The TDS pair of 5000 then brings head 4500 up to the full 50000.
        Assert.Equal("ST Y7000 TDS Y5000 gross 52000: 4500 Debit 45000 TRF, 1130 Debit 7000 TRF, " & strOwnLine & ", 4500 Debit 5000 TRF, 2410 Credit 5000 TRF", NewLines(strScreen, "evMnuId", strMnuID))
        ' For 50000.50, the tax stays 7000 and TDS 5000, although 14% and 10% of it are 7000.07
        ' and 5000.05. The half rupee goes to the 4500 line (45000.50) and to the gross.
        ' StartsWith stops at "11" because the own line's head differs per screen.
        Assert.StartsWith("ST Y7000 TDS Y5000 gross 52000.50: 4500 Debit 45000.50 TRF, 1130 Debit 7000 TRF, 11", NewLines(strScreen, "evMnuId", strMnuID, "cashAmt", "50000.50"))
    End Sub

    <Fact>
    Public Sub GSTTakesItsOwnRate()
        ' GST Y uses 18%: 18% of 50000 is 9000, so gross is 45000 + 9000 = 54000, while TDS stays
        ' 5000.
        Assert.StartsWith("ST Y9000 TDS Y5000 gross 54000: 4500 Debit 45000 TRF, 1130 Debit 9000 TRF, 1120 Credit 54000", NewLines("OM_ServiceTaxTxn", "GST", "Y"))
        ' Without the GST choice the voucher is refused, and nothing is saved.
        Dim arrRtn() As String = Screen("OM_ServiceTaxTxn", "FnSetToDB", Req("ServiceTaxTxn", "evOprtnTag", "NC", "GST", ""), "False")
        ' A blank GST field on save gives flag "0", V002 and no header row.
        Assert.Equal("0 V002 0", arrRtn(0) & " " & Codes(arrRtn(1)) & " " & Sql("SELECT COUNT(*) FROM INT_tMiscTxnHdr"))
    End Sub

    ' Below the limit no TDS is kept back, until the head's posted debits take the total past it.
    <Fact>
    Public Sub TDSStartsPastTheLimitCountingThePostedPayments()
        ' 20000 is below the 30000 limit, so there is no TDS and the credit is 20000 plus the 2800
        ' tax (14%).
        Assert.Equal("ST Y2800 TDS N0 gross 22800: 4500 Debit 20000 TRF, 1130 Debit 2800 TRF, 1120 Credit 22800 TRF", NewLines("OM_ServiceTaxTxn", "cashAmt", "20000"))
        ' The A menu posts this first 20000 to head 4500 at once.
        Confirm("OM_ServiceTaxTxn", "STTXNA")
        ' Posted 20000 plus this 20000 passes 30000. TDS is then 10% of the whole new payment
        ' (2000), not of the 10000 excess, so gross is 20000 + 2800 - 2000 = 20800.
        Assert.StartsWith("ST Y2800 TDS Y2000 gross 20800:", NewLines("OM_ServiceTaxTxn", "cashAmt", "20000"))
    End Sub

    ' Without service tax (rent) the payment and TDS parts only; the SO screen takes these lines
    ' from FnGetGLHead_BVP. A head without a rule is paid whole.
    <Theory>
    <InlineData("OM_ServiceTaxTxn")>
    <InlineData("OM_ServiceTaxTxn_SO")>
    Public Sub WithoutServiceTaxThePaymentAndTDSOnly(ByVal strScreen As String)
        ' Head 4600 with 200000: no service tax and TDS of 10% (20000), so payment and credit are
        ' 180000. GLHeadID1 and PrdID1 are both set to the head.
        Assert.Equal("ST N0 TDS Y20000 gross 180000: 4600 Debit 180000 TRF, 1120 Credit 180000 TRF, 4600 Debit 20000 TRF, 2410 Credit 20000 TRF", NewLines(strScreen, "GLHeadID1", "4600", "PrdID1", "4600", "cashAmt", "200000"))
        ' Head 4100 has no rule, so the 800 goes out whole as one debit and one credit.
        Assert.Equal("ST N0 TDS N0 gross 800: 4100 Debit 800 TRF, 1120 Credit 800 TRF", NewLines(strScreen, "GLHeadID1", "4100", "PrdID1", "4100", "cashAmt", "800"))
    End Sub

    <Fact>
    Public Sub ALocalTaxAddsItsJournalPair()
        ' The local tax head and amount add a 300 debit to 4500 and a 300 credit to 2100, placed
        ' after the TDS pair.
        Assert.EndsWith("2410 Credit 5000 TRF, 4500 Debit 300 TRF, 2100 Credit 300 TRF", NewLines("OM_ServiceTaxTxn", "TXTLtaxGL", "2100", "TXTLtaxGLamt", "300"))
    End Sub

    <Theory>
    <InlineData("OM_ServiceTaxTxn", "STTXN")>
    <InlineData("OM_ServiceTaxTxnCPV", "STTXNCPV")>
    <InlineData("OM_ServiceTaxTxn_SO", "STTXNSO")>
    Public Sub ConfirmQueuesWhereTheMenuNeedsApprovalElsePostsAtOnce(ByVal strScreen As String, ByVal strMnuID As String)
        ' The non-A menu queues the voucher: flag "-1", P023, voucher 1, and one TTUnAuth row
        ' matched on the base class's strKey.
        Dim arrRtn() As String = Confirm(strScreen, strMnuID)
        Assert.Equal("-1 P023 1", arrRtn(0) & " " & Codes(arrRtn(1)) & " " & Pick(arrRtn(1), "//INT_tMiscTxnHdr/FASTxnID"))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM TTUnAuth WHERE ScrMVal = @p0", strKey))
        ' All five lines are already in INT_tInstLdgr, while FAS_tGLPosting stays empty until
        ' approval.
        Assert.Equal(5L, Count("SELECT COUNT(*) FROM INT_tInstLdgr WHERE FASTxnID = '1'"))
        Assert.Equal(0L, Count("SELECT COUNT(*) FROM FAS_tGLPosting"))
        ' The A menu of the same screen gives voucher 2 and posts it: five postings, with head
        ' 1130 totalling 7000 and head 2410 totalling 5000. The CAST to INTEGER keeps decimals out
        ' of the compared text.
        arrRtn = Confirm(strScreen, strMnuID & "A")
        Assert.Equal("P023 2", Codes(arrRtn(1)) & " " & Pick(arrRtn(1), "//INT_tMiscTxnHdr/FASTxnID"))
        Assert.Equal("5 7000 5000", Sql("SELECT COUNT(*) || ' ' || CAST(SUM(CASE GLHeadId WHEN '1130' THEN Amount END) AS INTEGER) || ' ' || CAST(SUM(CASE GLHeadId WHEN '2410' THEN Amount END) AS INTEGER) FROM FAS_tGLPosting WHERE FASTxnID = '2'"))
        ' The header keeps the voucher's service tax and TDS figures.
        Assert.Equal("Y 7000 52000 5000 AAACL1234F 4500", Sql("SELECT Approve || ' ' || STAmt || ' ' || STGrossAmt || ' ' || TDSAmt || ' ' || TDSPanNo || ' ' || GLHeadID1 FROM INT_tMiscTxnHdr WHERE FASTxnID = '2'"))
    End Sub

    <Theory>
    <InlineData("OM_ServiceTaxTxn", "STTXN")>
    <InlineData("OM_ServiceTaxTxnCPV", "STTXNCPV")>
    <InlineData("OM_ServiceTaxTxn_SO", "STTXNSO")>
    Public Sub ApprovalByAnotherUserPostsTheTaxLines(ByVal strScreen As String, ByVal strMnuID As String)
        Confirm(strScreen, strMnuID)
        ' Voucher 1 is approved through the base class's Check with "A".
        Dim arrRtn() As String = Check(strScreen, Req("ServiceTaxTxn", "evMnuId", strMnuID), "A")
        Assert.Equal("-1 P003", arrRtn(0) & " " & Codes(arrRtn(1)))
        ' Approval gives GL balances of 7000 and 5000 for 1130 and 2410 in branch 001, listed in
        ' head order, and empties the queue.
        Assert.Equal("7000 5000 0", Sql("SELECT GROUP_CONCAT(CAST(Balance AS INTEGER), ' ') FROM (SELECT Balance FROM FAS_tGLBal WHERE BrId = '001' AND GLHeadId IN ('1130', '2410') ORDER BY GLHeadId)") & " " & Sql("SELECT COUNT(*) FROM TTUnAuth"))
    End Sub

    <Theory>
    <InlineData("OM_ServiceTaxTxn", "STTXN")>
    <InlineData("OM_ServiceTaxTxnCPV", "STTXNCPV")>
    <InlineData("OM_ServiceTaxTxn_SO", "STTXNSO")>
    Public Sub RejectionSendsTheVoucherBack(ByVal strScreen As String, ByVal strMnuID As String)
        Confirm(strScreen, strMnuID)
        ' Rejection answers P004 and leaves the header flags Approve N, Reject Y, SendToEdit Y,
        ' read as one text "NYY".
        Assert.Equal("P004", Codes(Check(strScreen, Req("ServiceTaxTxn", "evMnuId", strMnuID), "R")(1)))
        Assert.Equal("NYY", Sql("SELECT Approve || Reject || SendToEdit FROM INT_tMiscTxnHdr WHERE FASTxnID = '1'"))
    End Sub

    <Theory>
    <InlineData("OM_ServiceTaxTxn", "STTXN")>
    <InlineData("OM_ServiceTaxTxnCPV", "STTXNCPV")>
    <InlineData("OM_ServiceTaxTxn_SO", "STTXNSO")>
    Public Sub ViewModifyAndFetches(ByVal strScreen As String, ByVal strMnuID As String)
        Confirm(strScreen, strMnuID)
        ' V by voucher number returns the stored lines, including the TDS credit to 2410.
        Dim arrRtn() As String = Screen(strScreen, "FnFetchFrmDB", Req("ServiceTaxTxn", "evOprtnTag", "V", "evMnuId", strMnuID, "FASTxnID", "1"))
        Assert.Contains("GLHeadID=""2410""", Pick(arrRtn(1), "//TranDet_GrdXml"))
        arrRtn = Screen(strScreen, "FnFetchFrmDB", Req("ServiceTaxTxn", "evOprtnTag", "M", "evMnuId", strMnuID, "FASTxnID", "1"))
        ' M returns the queued voucher as Unauthorised with its service tax of 7000.
        Assert.Equal("Unauthorised 7000", Pick(arrRtn(1), "//evRecStatus") & " " & Pick(arrRtn(1), "//STAmt"))
        ' The M reply goes back as MC with a fixed evDateTime. The result "-1", five detail lines
        ' and a LstModDt equal to that stamp show the header takes its modified time from
        ' evDateTime.
        arrRtn = Screen(strScreen, "FnSetToDB", Again(arrRtn(1), "evOprtnTag", "MC", "evDateTime", "20261215103000"), "False")
        Assert.Equal("-1 5 20261215103000", arrRtn(0) & " " & Sql("SELECT COUNT(*) FROM INT_tMiscTxnDet WHERE FASTxnID = '1'") & " " & Sql("SELECT LstModDt FROM INT_tMiscTxnHdr WHERE FASTxnID = '1'"))
        ' U finds the queued voucher by the queue key strKey; H with the same key answers Err013.
        Assert.Equal("1", Pick(Screen(strScreen, "FnFetchFrmDB", Req("ServiceTaxTxn", "evOprtnTag", "U", "evMnuId", strMnuID, "HDU_PK_ID", strKey))(1), "//INT_tMiscTxnHdr/FASTxnID"))
        Assert.Equal("Err013", Codes(Screen(strScreen, "FnFetchFrmDB", Req("ServiceTaxTxn", "evOprtnTag", "H", "evMnuId", strMnuID, "HDU_PK_ID", strKey))(1)))
        Assert.Equal("Unauthorised -1 6 7 8 9 10 Unauthorised", EnterLinesAgain(strScreen, Req("ServiceTaxTxn", "evMnuId", strMnuID)))
    End Sub

    <Theory>
    <InlineData("OM_ServiceTaxTxn", "STTXN")>
    <InlineData("OM_ServiceTaxTxnCPV", "STTXNCPV")>
    <InlineData("OM_ServiceTaxTxn_SO", "STTXNSO")>
    Public Sub DraftIsSavedFetchedSavedAgainAndConfirmed(ByVal strScreen As String, ByVal strMnuID As String)
        ' NF saves a draft (P005); G then fetches draft 1 by HDU_PK_ID.
        Assert.Equal("P005", Codes(Screen(strScreen, "FnSetToDB", Req("ServiceTaxTxn", "evOprtnTag", "NF", "evMnuId", strMnuID), "False")(1)))
        Dim arrRtn() As String = Screen(strScreen, "FnFetchFrmDB", Req("ServiceTaxTxn", "evOprtnTag", "G", "evMnuId", strMnuID, "HDU_PK_ID", "1"))
        Assert.Equal("-1", arrRtn(0))
        ' The G reply is reused as it is, not reassigned, for both GF (saved again with P005) and
        ' GC.
        Assert.Equal("P005", Codes(Screen(strScreen, "FnSetToDB", Again(arrRtn(1), "evOprtnTag", "GF"), "False")(1)))
        arrRtn = Screen(strScreen, "FnSetToDB", Again(arrRtn(1), "evOprtnTag", "GC"), "False")
        ' GC confirms with P023, removes the draft row and writes the five detail lines.
        Assert.Equal("-1 P023 0 5", arrRtn(0) & " " & Codes(arrRtn(1)) & " " & Sql("SELECT COUNT(*) FROM TTDraft") & " " & Sql("SELECT COUNT(*) FROM INT_tMiscTxnDet"))
    End Sub

    <Theory>
    <InlineData("OM_ServiceTaxTxn", "STTXN")>
    <InlineData("OM_ServiceTaxTxnCPV", "STTXNCPV")>
    <InlineData("OM_ServiceTaxTxn_SO", "STTXNSO")>
    Public Sub DeleteRemovesAnUnapprovedVoucherOnly(ByVal strScreen As String, ByVal strMnuID As String)
        Confirm(strScreen, strMnuID)
        ' D of queued voucher 1 answers P002 and clears the header, details, ledger and queue
        ' together.
        Dim arrRtn() As String = Screen(strScreen, "FnDeleteFrmDB", Req("ServiceTaxTxn", "evOprtnTag", "D", "evMnuId", strMnuID, "FASTxnID", "1"))
        Assert.Equal("-1 P002", arrRtn(0) & " " & Codes(arrRtn(1)))
        Assert.Equal(0L, Count("SELECT (SELECT COUNT(*) FROM INT_tMiscTxnHdr) + (SELECT COUNT(*) FROM INT_tMiscTxnDet) + (SELECT COUNT(*) FROM INT_tInstLdgr) + (SELECT COUNT(*) FROM TTUnAuth)"))
        ' The next voucher is expected as number 2 though 1 was deleted; its A menu posts it at
        ' once, and D of a posted voucher answers V099.
        Confirm(strScreen, strMnuID & "A")
        Assert.Equal("V099", Codes(Screen(strScreen, "FnDeleteFrmDB", Req("ServiceTaxTxn", "evOprtnTag", "D", "evMnuId", strMnuID & "A", "FASTxnID", "2"))(1)))
    End Sub

    <Theory>
    <InlineData("OM_ServiceTaxTxn", "STTXN")>
    <InlineData("OM_ServiceTaxTxnCPV", "STTXNCPV")>
    <InlineData("OM_ServiceTaxTxn_SO", "STTXNSO")>
    Public Sub PrintAnswersTheReportUrl(ByVal strScreen As String, ByVal strMnuID As String)
        Confirm(strScreen, strMnuID & "A")
        ' P on posted voucher 1 answers a report address in //URL. VchrType is JVP on all three
        ' screens, the cash one included, and FromNo is 1 for this first voucher.
        Dim arrRtn() As String = Screen(strScreen, "FnSetToDB", Req("ServiceTaxTxn", "evOprtnTag", "P", "evMnuId", strMnuID & "A", "FASTxnID", "1"), "False")
        Assert.Equal("http://localhost/reports/FAS/VoucherList?BrID=001&VchrDt=15-Dec-2026&VchrType=JVP&OptionType=ALL&FromNo=1&ToNo=Null&Format=PDF", Pick(arrRtn(1), "//URL"))
    End Sub

    <Theory>
    <InlineData("OM_ServiceTaxTxn")>
    <InlineData("OM_ServiceTaxTxnCPV")>
    <InlineData("OM_ServiceTaxTxn_SO")>
    Public Sub FieldEventAndLists(ByVal strScreen As String)
        ' A change of the grid field makes the reply name HideKeyFlds as the task to run.
        Assert.Equal("HideKeyFlds", Pick(Screen(strScreen, "FnCallFrmUIEvent", Req("ServiceTaxTxn"), "TranDet_GrdXml", "onchange")(1), "//evTASKNAME"))
        ' FnRtnListItem returns text, read through CStr, and its TSKTY list includes TRF.
        Assert.Contains("<ItemId>TRF</ItemId>", CStr(CallScreen(strScreen, "FnRtnListItem", Req("ServiceTaxTxn"), "TSKTY")))
    End Sub

    <Theory>
    <InlineData("OM_ServiceTaxTxn", "STTXN")>
    <InlineData("OM_ServiceTaxTxnCPV", "STTXNCPV")>
    <InlineData("OM_ServiceTaxTxn_SO", "STTXNSO")>
    Public Sub UnbalancedVoucherIsRefusedAndNothingWritten(ByVal strScreen As String, ByVal strMnuID As String)
        ' The sample's 52000 bank or cash credit becomes 51000, leaving credits 1000 short of
        ' debits. If the sample stops holding exactly CrAmt="52000", the Replace changes nothing
        ' and the test no longer unbalances the voucher.
        Dim strGrid As String = Pick(Req("ServiceTaxTxn"), "//TranDet_GrdXml").Replace("CrAmt=""52000""", "CrAmt=""51000""")
        Dim arrRtn() As String = Screen(strScreen, "FnSetToDB", Req("ServiceTaxTxn", "evOprtnTag", "NC", "evMnuId", strMnuID, "TranDet_GrdXml", strGrid), "False")
        ' The voucher is refused with "0" and V006, with nothing in the header, ledger or queue.
        Assert.Equal("0 V006", arrRtn(0) & " " & Codes(arrRtn(1)))
        Assert.Equal(0L, Count("SELECT (SELECT COUNT(*) FROM INT_tMiscTxnHdr) + (SELECT COUNT(*) FROM INT_tInstLdgr) + (SELECT COUNT(*) FROM TTUnAuth)"))
    End Sub

End Class
