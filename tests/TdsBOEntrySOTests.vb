
' The TDS voucher (OM_MiscTransTDS), the bank-office entry (OM_BOEntry) and the standing-order
' voucher (OM_MiscTrans_SO), each through its sample request (three lines, one a credit to the
' sundry deposit SD0100001). Each menu needs approval; its "A" twin posts at once.
Public Class TdsBOEntrySOTests
    Inherits VoucherTest


    ''' <summary>
    ''' Screen names are "OM_" plus the sample's name, so one string picks both screen and request;
    ''' each call creates a new voucher under operation NC and the given menu.
    ''' </summary>
    Private Shared Function Confirm(ByVal strScreen As String, ByVal strMnuID As String) As String()
        Return Screen("OM_" & strScreen, "FnSetToDB", Req(strScreen, "evOprtnTag", "NC", "evMnuId", strMnuID), "False")
    End Function

    <Theory>
    <InlineData("MiscTransTDS", "//INT_tMiscTxnDet/ValueDt")>
    <InlineData("BOEntry", "//SAM_tBOEntity/InstrDt")>
    <InlineData("MiscTrans_SO", "//INT_tMiscTxnDet/ValueDt")>
    Public Sub InitPageFillsTheBusinessDate(ByVal strScreen As String, ByVal strPath As String)
        ' Each screen puts the business day in a different field, so the XPath comes with the
        ' case.
        Dim arrRtn() As String = Screen("OM_" & strScreen, "FnInitPage", Req(strScreen))
        Assert.Equal("-1 15-Dec-2026", arrRtn(0) & " " & Pick(arrRtn(1), strPath))
    End Sub

    ' N: the menu's default line (TDS, SO) or an IBT number's lines; the bank-office entry starts
    ' a new group "0" and keeps the screen's lines.
    <Theory>
    <InlineData("MiscTransTDS", "//INT_tMiscTxnDet/GlHeadID", "4100", 2)>
    <InlineData("BOEntry", "//SAM_tBOEntity/InsGrpID", "0", 3)>
    <InlineData("MiscTrans_SO", "//INT_tMiscTxnDet/GlHeadID", "4100", 2)>
    Public Sub NewGivesTheScreensDefaults(ByVal strScreen As String, ByVal strPath As String, ByVal strValue As String, ByVal intIBTLines As Integer)
        ' The plain fetch gives the screen's default: head 4100 on the TDS and SO line, and group
        ' id "0" for the bank-office entity.
        Assert.Equal(strValue, Pick(Screen("OM_" & strScreen, "FnFetchFrmDB", Req(strScreen))(1), strPath))
        ' With IBT number IBT7001, TDS and SO give two grid lines; the bank-office entry's three
        ' are the sample's own.
        Dim strGrid As String = Pick(Screen("OM_" & strScreen, "FnFetchFrmDB", Req(strScreen, "IBTNo", "IBT7001"))(1), "//TranDet_GrdXml")
        Assert.Equal(intIBTLines, New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(strGrid).Tables(0).Rows.Count)
    End Sub

    ' Every posting carries the voucher type and where it came from (JVSO for a standing order).
    <Theory>
    <InlineData("MiscTransTDS", "MISCTDS", "JV FAS")>
    <InlineData("BOEntry", "BOENTRY", "JV FAS")>
    <InlineData("MiscTrans_SO", "MISCSO", "JVSO JVSO")>
    Public Sub ConfirmQueuesWhereTheMenuNeedsApprovalElsePostsAtOnce(ByVal strScreen As String, ByVal strMnuID As String, ByVal strVchFrom As String)
        ' The non-A menu queues voucher 1, with one TTUnAuth row under strKey and no GL posting.
        Dim arrRtn() As String = Confirm(strScreen, strMnuID)
        Assert.Equal("-1 P023 1", arrRtn(0) & " " & Codes(arrRtn(1)) & " " & Pick(arrRtn(1), "//INT_tMiscTxnHdr/FASTxnID"))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM TTUnAuth WHERE ScrMVal = @p0", strKey))
        Assert.Equal(0L, Count("SELECT COUNT(*) FROM FAS_tGLPosting"))
        ' The A menu posts voucher 2 at once.
        arrRtn = Confirm(strScreen, strMnuID & "A")
        Assert.Equal("P023 2", Codes(arrRtn(1)) & " " & Pick(arrRtn(1), "//INT_tMiscTxnHdr/FASTxnID"))
        ' DISTINCT folds the three postings' VchType and InitFrom to one pair such as "JV FAS";
        ' postings with mixed pairs would show as a list and fail.
        Assert.Equal("3 " & strVchFrom, Sql("SELECT COUNT(*) || ' ' || GROUP_CONCAT(DISTINCT VchType || ' ' || InitFrom) FROM FAS_tGLPosting WHERE FASTxnID = '2'"))
        ' The queue still holds only voucher 1's row, since posting at once adds none.
        Assert.Equal(1L, Count("SELECT COUNT(*) FROM TTUnAuth"))
    End Sub

    <Theory>
    <InlineData("MiscTransTDS", "MISCTDS", 900.0)>
    <InlineData("BOEntry", "BOENTRY", 500.0)>
    <InlineData("MiscTrans_SO", "MISCSO", 500.0)>
    Public Sub ApprovalPostsTheVoucherAndClearsTheQueue(ByVal strScreen As String, ByVal strMnuID As String, ByVal dblBalance As Double)
        Confirm(strScreen, strMnuID)
        ' Check with "A" on the sample request approves voucher 1.
        Dim arrRtn() As String = Check("OM_" & strScreen, Req(strScreen), "A")
        Assert.Equal("-1 P003", arrRtn(0) & " " & Codes(arrRtn(1)))
        ' Approval brings sundry deposit SD0100001 to 900 after the TDS voucher and to 500 after
        ' the other two.
        Assert.Equal(dblBalance, CDbl(Sql("SELECT Balance FROM FAS_tAcctMst WHERE AcctId = 'SD0100001'")))
        Assert.Equal(0L, Count("SELECT COUNT(*) FROM TTUnAuth"))
    End Sub

    <Theory>
    <InlineData("MiscTransTDS", "MISCTDS")>
    <InlineData("BOEntry", "BOENTRY")>
    <InlineData("MiscTrans_SO", "MISCSO")>
    Public Sub RejectionSendsTheVoucherBack(ByVal strScreen As String, ByVal strMnuID As String)
        Confirm(strScreen, strMnuID)
        ' Rejection answers P004 and leaves voucher 1 as Approve N, Reject Y, SendToEdit Y.
        Assert.Equal("P004", Codes(Check("OM_" & strScreen, Req(strScreen), "R")(1)))
        Assert.Equal("NYY", CStr(Sql("SELECT Approve || Reject || SendToEdit FROM INT_tMiscTxnHdr WHERE FASTxnID = '1'")))
    End Sub

    ' M of a queued voucher gives the queued copy (its lines numbered by the confirm).
    <Theory>
    <InlineData("MiscTransTDS", "MISCTDS")>
    <InlineData("BOEntry", "BOENTRY")>
    <InlineData("MiscTrans_SO", "MISCSO")>
    Public Sub ViewModifyWithADeletedLineAndFetches(ByVal strScreen As String, ByVal strMnuID As String)
        Confirm(strScreen, strMnuID)
        Dim xmlGrid As New XmlDocument
        ' The V fetch of the queued voucher supplies the grid that is edited below; its three
        ' ITEMDET lines are asserted next.
        xmlGrid.LoadXml(Pick(Screen("OM_" & strScreen, "FnFetchFrmDB", Req(strScreen, "evOprtnTag", "V", "FASTxnID", "1"))(1), "//TranDet_GrdXml"))
        Dim arrLines As XmlNodeList = xmlGrid.SelectNodes("//ITEMDET")
        Assert.Equal(3, arrLines.Count)
        ' The third line is deleted; the first is cut down to the second's credit.
        Dim strDelRow As String = arrLines(2).OuterXml
        ' strDelRow holds the third line's XML from before its removal, so it can be sent as
        ' TranDet_DelRows.
        arrLines(2).ParentNode.RemoveChild(arrLines(2))
        ' Giving the first line the second line's credit keeps the two remaining lines balanced;
        ' otherwise the save would meet the unbalanced-voucher refusal, V006.
        CType(arrLines(0), XmlElement).SetAttribute("DrAmt", CType(arrLines(1), XmlElement).GetAttribute("CrAmt"))
        ' M of voucher 1 answers no messages, and its grid still carries TxnInsGrpSlNo 3 from the
        ' confirm.
        Dim arrRtn() As String = Screen("OM_" & strScreen, "FnFetchFrmDB", Req(strScreen, "evOprtnTag", "M", "FASTxnID", "1"))
        Assert.Equal("", Codes(arrRtn(1)))
        Assert.Contains("TxnInsGrpSlNo=""3""", Pick(arrRtn(1), "//TranDet_GrdXml"))
        ' The M reply is resent as MC; Again swaps in the edited grid from V and the removed line
        ' in one pass.
        arrRtn = Screen("OM_" & strScreen, "FnSetToDB", Again(arrRtn(1), "evOprtnTag", "MC", "TranDet_GrdXml", xmlGrid.OuterXml, "TranDet_DelRows", strDelRow), "False")
        Assert.Equal("-1", arrRtn(0))
        ' Both detail and ledger rows drop to two, so the deleted line leaves both tables.
        Assert.Equal(2L, Count("SELECT COUNT(*) FROM INT_tMiscTxnDet WHERE FASTxnID = '1'"))
        Assert.Equal(2L, Count("SELECT COUNT(*) FROM INT_tInstLdgr WHERE FASTxnID = '1'"))
        ' U by strKey finds voucher 1; H answers Err013.
        Assert.Equal("1", Pick(Screen("OM_" & strScreen, "FnFetchFrmDB", Req(strScreen, "evOprtnTag", "U", "HDU_PK_ID", strKey))(1), "//FASTxnID"))
        Assert.Equal("Err013", Codes(Screen("OM_" & strScreen, "FnFetchFrmDB", Req(strScreen, "evOprtnTag", "H", "HDU_PK_ID", strKey))(1)))
        Assert.Equal("Unauthorised -1 3 4 Unauthorised", EnterLinesAgain("OM_" & strScreen, Req(strScreen)))
    End Sub

    <Theory>
    <InlineData("MiscTransTDS")>
    <InlineData("BOEntry")>
    <InlineData("MiscTrans_SO")>
    Public Sub DraftIsSavedFetchedSavedAgainAndConfirmed(ByVal strScreen As String)
        ' NF saves a draft with P005, and G fetches it as draft 1.
        Assert.Equal("P005", Codes(Screen("OM_" & strScreen, "FnSetToDB", Req(strScreen, "evOprtnTag", "NF"), "False")(1)))
        Dim arrRtn() As String = Screen("OM_" & strScreen, "FnFetchFrmDB", Req(strScreen, "evOprtnTag", "G", "HDU_PK_ID", "1"))
        Assert.Equal("-1", arrRtn(0))
        ' The G reply is reused unchanged for GF (P005 again) and for GC.
        Assert.Equal("P005", Codes(Screen("OM_" & strScreen, "FnSetToDB", Again(arrRtn(1), "evOprtnTag", "GF"), "False")(1)))
        arrRtn = Screen("OM_" & strScreen, "FnSetToDB", Again(arrRtn(1), "evOprtnTag", "GC"), "False")
        ' GC confirms with P023 and leaves TTDraft empty.
        Assert.Equal("-1 P023", arrRtn(0) & " " & Codes(arrRtn(1)))
        Assert.Equal(0L, Count("SELECT COUNT(*) FROM TTDraft"))
    End Sub

    <Theory>
    <InlineData("MiscTransTDS", "MISCTDS")>
    <InlineData("BOEntry", "BOENTRY")>
    <InlineData("MiscTrans_SO", "MISCSO")>
    Public Sub DeleteRemovesAnUnapprovedVoucherOnly(ByVal strScreen As String, ByVal strMnuID As String)
        Confirm(strScreen, strMnuID)
        ' D of queued voucher 1 answers P002 and clears the header, details, ledger and queue.
        Dim arrRtn() As String = Screen("OM_" & strScreen, "FnDeleteFrmDB", Req(strScreen, "evOprtnTag", "D", "FASTxnID", "1"))
        Assert.Equal("-1 P002", arrRtn(0) & " " & Codes(arrRtn(1)))
        Assert.Equal(0L, Count("SELECT (SELECT COUNT(*) FROM INT_tMiscTxnHdr) + (SELECT COUNT(*) FROM INT_tMiscTxnDet) + (SELECT COUNT(*) FROM INT_tInstLdgr) + (SELECT COUNT(*) FROM TTUnAuth)"))
        ' The A menu posts voucher 2, and D of a posted voucher answers V099.
        Confirm(strScreen, strMnuID & "A")
        Assert.Equal("V099", Codes(Screen("OM_" & strScreen, "FnDeleteFrmDB", Req(strScreen, "evOprtnTag", "D", "FASTxnID", "2"))(1)))
    End Sub

    <Theory>
    <InlineData("MiscTransTDS", "MISCTDS")>
    <InlineData("BOEntry", "BOENTRY")>
    <InlineData("MiscTrans_SO", "MISCSO")>
    Public Sub PrintAnswersTheReportUrlAndNeedsTheVoucherNumber(ByVal strScreen As String, ByVal strMnuID As String)
        Confirm(strScreen, strMnuID & "A")
        ' P on posted voucher 1 answers the report address, with VchrType JVP on every screen.
        Dim arrRtn() As String = Screen("OM_" & strScreen, "FnSetToDB", Req(strScreen, "evOprtnTag", "P", "FASTxnID", "1"), "False")
        Assert.Equal("http://localhost/reports/FAS/VoucherList?BrID=001&VchrDt=15-Dec-2026&VchrType=JVP&OptionType=ALL&FromNo=1&ToNo=Null&Format=PDF", Pick(arrRtn(1), "//URL"))
        ' Without FASTxnID, the same print answers V002.
        Assert.Equal("V002", Codes(Screen("OM_" & strScreen, "FnSetToDB", Req(strScreen, "evOprtnTag", "P"), "False")(1)))
    End Sub

    ' FnLSASMSG (TDS and SO only): the voucher's reference, and V002 without a voucher number.
    <Theory>
    <InlineData("MiscTransTDS", "MISCTDSA")>
    <InlineData("MiscTrans_SO", "MISCSOA")>
    Public Sub ReferenceMessageAnswersTheVouchersReference(ByVal strScreen As String, ByVal strMnuID As String)
        ' The A menu posts voucher 1 at once before the reference is asked for.
        Confirm(strScreen, strMnuID)
        Dim arrRtn() As String = Screen("OM_" & strScreen, "FnLSASMSG", Req(strScreen, "evOprtnTag", "NC", "FASTxnID", "1"), "False")
        ' FnLSASMSG answers plain values, not XML: "001/1" (branch 001, voucher 1) in element 0
        ' and "1" in element 1.
        Assert.Equal("001/1 1", arrRtn(0) & " " & arrRtn(1))
        ' Without FASTxnID it answers V002.
        Assert.Equal("V002", Codes(Screen("OM_" & strScreen, "FnLSASMSG", Req(strScreen, "evOprtnTag", "P"), "False")(1)))
    End Sub

    <Theory>
    <InlineData("MiscTransTDS")>
    <InlineData("BOEntry")>
    <InlineData("MiscTrans_SO")>
    Public Sub FieldEventAndLists(ByVal strScreen As String)
        ' A grid change names HideKeyFlds as the task, and the CY list includes INR.
        Assert.Equal("HideKeyFlds", Pick(Screen("OM_" & strScreen, "FnCallFrmUIEvent", Req(strScreen), "TranDet_GrdXml", "onchange")(1), "//evTASKNAME"))
        Assert.Contains("<ItemId>INR</ItemId>", CStr(CallScreen("OM_" & strScreen, "FnRtnListItem", Req(strScreen), "CY")))
    End Sub

    <Theory>
    <InlineData("MiscTransTDS")>
    <InlineData("BOEntry")>
    <InlineData("MiscTrans_SO")>
    Public Sub UnbalancedVoucherIsRefusedAndNothingWritten(ByVal strScreen As String)
        ' Every DrAmt whose text starts with 1 gets a 2 instead (100 would become 200), so debits
        ' outgrow credits; the test relies on the sample having such a debit.
        Dim strGrid As String = Pick(Req(strScreen), "//TranDet_GrdXml").Replace("DrAmt=""1", "DrAmt=""2")
        Dim arrRtn() As String = Screen("OM_" & strScreen, "FnSetToDB", Req(strScreen, "evOprtnTag", "NC", "TranDet_GrdXml", strGrid), "False")
        ' The voucher is refused with "0" and V006, and no header, ledger or queue row is written.
        Assert.Equal("0 V006", arrRtn(0) & " " & Codes(arrRtn(1)))
        Assert.Equal(0L, Count("SELECT (SELECT COUNT(*) FROM INT_tMiscTxnHdr) + (SELECT COUNT(*) FROM INT_tInstLdgr) + (SELECT COUNT(*) FROM TTUnAuth)"))
    End Sub

    ' The TDS and SO screens keep the office note (Attach) of a confirmed voucher.
    <Theory>
    <InlineData("MiscTransTDS", "MISCTDS")>
    <InlineData("MiscTrans_SO", "MISCSO")>
    Public Sub ConfirmKeepsTheOfficeNote(ByVal strScreen As String, ByVal strMnuID As String)
        ' No evMnuId is passed, so the note row's MnuId is the sample's own menu, which the test
        ' expects to be the non-A MISCTDS or MISCSO.
        Screen("OM_" & strScreen, "FnSetToDB", Req(strScreen, "evOprtnTag", "NC", "Attach", "NOTE-7"), "False")
        ' The note is stored with voucher 1 and Approve N.
        Assert.Equal(strMnuID & " NOTE-7 N", CStr(Sql("SELECT MnuId || ' ' || Attach || ' ' || Approve FROM INT_tOffiNoteAttch WHERE FASTxnID = '1'")))
    End Sub

    ' The TDS voucher's credit lines take the "TDS Credit" operations, its debit lines MISCTRANDR;
    ' a credit line in cash keeps its option type CSH.
    <Fact>
    Public Sub TdsCreditLinesTakeTheTdsOperations()
        ' Only the line whose text ends "at source" has its option type changed from TRF to CSH.
        Dim strGrid As String = Pick(Req("MiscTransTDS"), "//TranDet_GrdXml").Replace("at source"" OptnTypeID=""TRF""", "at source"" OptnTypeID=""CSH""")
        ' The A menu posts at once, so the ledger rows and GL balance exist after this call.
        Screen("OM_MiscTransTDS", "FnSetToDB", Req("MiscTransTDS", "evOprtnTag", "NC", "evMnuId", "MISCTDSA", "TranDet_GrdXml", strGrid), "False")
        ' InsGrpSlNo is cast to a number because text order would put "10" before "2". The debit
        ' to 4100 takes GLMISCDR, the credits take SDTDSCR and GLTDSCR, and the cash line keeps
        ' CSH.
        Assert.Equal("4100 GLMISCDR TRF,2100 SDTDSCR TRF,2400 GLTDSCR CSH", CStr(Sql("SELECT GROUP_CONCAT(GLHeadID || ' ' || OprID || ' ' || OptnType) FROM (SELECT GLHeadID, OprID, OptnType FROM INT_tInstLdgr ORDER BY CAST(InsGrpSlNo AS INTEGER))")))
        ' The cash TDS credit leaves head 2400's branch 001 balance at 100.
        Assert.Equal(100.0, CDbl(Sql("SELECT Balance FROM FAS_tGLBal WHERE BrId = '001' AND GLHeadId = '2400'")))
    End Sub

    ' The bank-office entry keeps its entity under the voucher's number, changes it on MC and
    ' removes it with the voucher.
    <Fact>
    Public Sub BankOfficeEntityIsKeptChangedAndRemovedWithTheVoucher()
        ' NC with OppBrId 002 and an instrument date stores the entity under voucher number 1.
        Screen("OM_BOEntry", "FnSetToDB", Req("BOEntry", "evOprtnTag", "NC", "OppBrId", "002", "InstrDt", "12-Dec-2026"), "False")
        Assert.Equal("1 002 12-Dec-2026", Sql("SELECT FASTxnID || ' ' || OppBrId || ' ' || InstrDt FROM SAM_tBOEntity"))
        Dim arrRtn() As String = Screen("OM_BOEntry", "FnFetchFrmDB", Req("BOEntry", "evOprtnTag", "M", "FASTxnID", "1"))
        ' M then MC with OppBrId 001 answers "-1", and the row read back shows 001 under voucher
        ' 1.
        Assert.Equal("-1", Screen("OM_BOEntry", "FnSetToDB", Again(arrRtn(1), "evOprtnTag", "MC", "OppBrId", "001"), "False")(0))
        Assert.Equal("1 001", Sql("SELECT FASTxnID || ' ' || OppBrId FROM SAM_tBOEntity"))
        ' D of the voucher also removes its entity row.
        Screen("OM_BOEntry", "FnDeleteFrmDB", Req("BOEntry", "evOprtnTag", "D", "FASTxnID", "1"))
        Assert.Equal(0L, Count("SELECT COUNT(*) FROM SAM_tBOEntity"))
    End Sub

End Class
