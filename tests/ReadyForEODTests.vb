
''' <summary>
''' Checks the OM_ReadyForEOD screen, each test on the fresh database that ScreenTest's constructor
''' points at. A test seeds rows with Sql, builds a request from the ReadyForEOD sample with Req,
''' calls a screen entry through the host and reads the returned array. Element 0 is the result
''' flag: "-1" on a clean or init run, something else when blocked, and "0" when a key field is
''' missing. Element 1 is the reply XML, whose message codes Codes lists in order. A clean branch
''' gets P034 and a row in FAS_tBrEODStatus; each open item gets its own code instead, and no status
''' row is written.
''' </summary>
Public Class ReadyForEODTests
    Inherits ScreenTest

    ''' <summary>
    ''' Sends the sample, with any name/value pairs overwritten, to FnSetToDB, always passing
    ''' "False" as the extra argument; with no pairs, the sample's own branch 001 and business day
    ''' are checked.
    ''' </summary>
    Private Function RunChecks(ByVal ParamArray arrPairs() As String) As String()
        Return CallScreen("OM_ReadyForEOD", "FnSetToDB", Req("ReadyForEOD", arrPairs), "False")
    End Function

    <Fact>
    Public Sub InitPageOpensOnTheUsersBranchAndDay()
        ' BrId and BusnsDt are blanked in the sample, so the asserted values can only come from
        ' evBrID and evBusnsDt; OprBrID is expected to follow the same branch.
        Dim arrRtn() As String = CallScreen("OM_ReadyForEOD", "FnInitPage", Req("ReadyForEOD", "evBrID", "002", "evBusnsDt", "16-Dec-2026", "BrId", "", "BusnsDt", ""))
        Assert.Equal("-1", arrRtn(0))
        Assert.Equal("002", Pick(arrRtn(1), "//TBLCONTROL/BrId"))
        Assert.Equal("002", Pick(arrRtn(1), "//TBLCONTROL/OprBrID"))
        Assert.Equal("16-Dec-2026", Pick(arrRtn(1), "//TBLCONTROL/BusnsDt"))
    End Sub

    <Fact>
    Public Sub CleanBranchIsMarkedReady()
        Dim arrRtn() As String = RunChecks()
        Assert.Equal("-1", arrRtn(0))
        Assert.Equal("P034", Codes(arrRtn(1)))
        Assert.Contains("Branch 001", Pick(arrRtn(1), "//Msg"))
        ' Besides Ready = 'Y', the query pins the key of the written row: branch 001, the sample's
        ' day, frequency D and updater EODUSER. If any of these differs, Sql returns "" and the
        ' assert fails.
        Assert.Equal("Y", Sql("SELECT Ready FROM FAS_tBrEODStatus WHERE BrId = '001' AND BusnsDt = '15-Dec-2026' AND Freq = 'D' AND UpdBy = 'EODUSER'"))
    End Sub

    <Fact>
    Public Sub BlockersAreAllListed()
        ' Two blockers at once: an unapproved header and an account of branch 001 at -5. The reply
        ' keeps both codes in this order, so the checks don't stop at the first one found.
        Sql("INSERT INTO INT_tMiscTxnHdr (FASTxnID, BrID, BusnDt, Approve) VALUES ('T0001', '001', '15-Dec-2026', 'N')")
        Sql("INSERT INTO FAS_tAcctMst VALUES ('001', 'A1', '2100', '2100', 'Acct one', -5)")
        Dim arrRtn() As String = RunChecks()
        Assert.NotEqual("-1", arrRtn(0))
        Assert.Equal("P033 V148", Codes(arrRtn(1)))
        Assert.Contains("Count is:1", Pick(arrRtn(1), "//Msg[@Code='P033']"))
        Assert.Contains("T0001", Pick(arrRtn(1), "//Msg[@Code='V148']"))
        ' A blocked run leaves FAS_tBrEODStatus empty.
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FAS_tBrEODStatus"))
    End Sub

    <Fact>
    Public Sub FetchAndListAnswerAsTheCodeSays()
        ' FnFetchFrmDB answers "-1" for operation N and leaves element 1 Nothing for V;
        ' FnRtnListItem takes the list name FREQ as its extra argument.
        Assert.Equal("-1", CStr(CallScreen("OM_ReadyForEOD", "FnFetchFrmDB", Req("ReadyForEOD", "evOprtnTag", "N"))(0)))
        Assert.Null(CallScreen("OM_ReadyForEOD", "FnFetchFrmDB", Req("ReadyForEOD", "evOprtnTag", "V"))(1))
        Assert.Contains("<ItemText>Month end</ItemText>", CStr(CallScreen("OM_ReadyForEOD", "FnRtnListItem", Req("ReadyForEOD"), "FREQ")))
    End Sub

    <Fact>
    Public Sub MissingKeyFieldRunsNoCheck()
        Sql("INSERT INTO INT_tMiscTxnHdr (FASTxnID, BrID, BusnDt, Approve) VALUES ('T0001', '001', '15-Dec-2026', 'N')")
        ' Freq is blanked while an open header exists: the reply is only V002 with flag "0" and no
        ' V148, so the key-field check comes before any module check.
        Dim arrRtn() As String = RunChecks("Freq", "")
        Assert.Equal("0", arrRtn(0))
        Assert.Equal("V002", Codes(arrRtn(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FAS_tBrEODStatus"))
    End Sub

    ' Each check counts its module's open rows of the branch and day only: a done row, another
    ' branch's row and another day's row don't block; an open row of the branch and day does.
    <Theory>
    <InlineData("INT_tMiscTxnHdr (FASTxnID, BrID, BusnDt, Approve)", "(@p0 || @p1 || @p2, @p0, @p1, @p2)", "N", "Y", "V148")>
    <InlineData("CSH_tCashier", "(@p0, @p1, 'C1', @p2)", "N", "Y", "V146")>
    <InlineData("CSH_tVault", "(@p0, @p1, 'V1', @p2)", "N", "Y", "V147")>
    <InlineData("SAM_tInwardDoc", "(@p0, @p1, 'D1', @p2, 'Y')", "Y", "N", "V215")>
    <InlineData("SAM_tInwardDoc", "(@p0, @p1, 'D1', 'N', @p2)", "N", "Y", "V234")>
    <InlineData("DEP_tEODValidn", "(@p0, @p1, 'X1', 'TD', @p2)", "N", "Y", "V216")>
    <InlineData("DEP_tEODValidn", "(@p0, @p1, 'X1', 'VRD', @p2)", "N", "Y", "V219")>
    <InlineData("DEP_tDDCPosting", "(@p0, @p1, 'X1', @p2)", "N", "Y", "V235")>
    <InlineData("SAM_tSundry", "(@p0, @p1, 'S1', @p2)", "5", "0", "V244")>
    <InlineData("IIF_tIBTTxn", "(@p0, @p1, 'I1', @p2)", "Y", "N", "V300")>
    <InlineData("FAM_tDepreciation", "(@p0, @p1, 'F1', @p2)", "N", "Y", "V403")>
    <InlineData("IIF_tClearing", "(@p0, @p1, 'B1', 'IW', @p2)", "N", "Y", "V569")>
    Public Sub CheckCountsOpenRowsOfTheBranchAndDay(ByVal strTable As String, ByVal strValues As String, ByVal strOpen As String, ByVal strDone As String, ByVal strCode As String)
        ' In each value list, @p0 is the branch, @p1 the day and @p2 the open or done value. The
        ' header builds its id from all three, so each insert gets its own id. The two InwardDoc
        ' cases put the flag in different columns: V215 when the fourth column is Y, V234 when the
        ' fifth is N. The sundry table uses a number: 5 is open, 0 is done.
        Dim strInsert As String = "INSERT INTO " & strTable & " VALUES " & strValues
        Sql(strInsert, "001", "15-Dec-2026", strDone)
        Sql(strInsert, "002", "15-Dec-2026", strOpen)
        Sql(strInsert, "001", "14-Dec-2026", strOpen)
        ' With only the done row and the two rows of another branch or day, the run still ends in
        ' P034 alone.
        Assert.Equal("P034", Codes(RunChecks()(1)))
        Sql(strInsert, "001", "15-Dec-2026", strOpen)
        ' Once an open row of branch 001 on the day exists, only the module's code is expected and
        ' P034 no longer appears.
        Assert.Equal(strCode, Codes(RunChecks()(1)))
    End Sub

    ' Negative balances count per account of the branch; pay order and FD heads with a balance
    ' are reported but don't block.
    <Fact>
    Public Sub NegativeAccountsBlockPayOrderBalancesOnlyReport()
        ' Branch 002's negative account and branch 001's account at +5 block nothing, so no
        ' negative-account code is expected.
        Sql("INSERT INTO FAS_tAcctMst VALUES ('002', 'B1', '2100', '2100', 'Other branch', -5), ('001', 'A2', '2100', '2100', 'In credit', 5)")
        ' INSERT OR REPLACE lets these rows overwrite any GL balance rows with the same key
        ' already in the database: head 2200 holds 100, head 2300 holds 0 and head 2100 holds 50.
        Sql("INSERT OR REPLACE INTO FAS_tGLBal VALUES ('001', '2200', 'INR', 100), ('001', '2300', 'INR', 0), ('001', '2100', 'INR', 50)")
        Dim arrRtn() As String = RunChecks()
        ' V574 comes before P034 in the same reply, so the report doesn't stop the ready mark.
        Assert.Equal("V574 P034", Codes(arrRtn(1)))
        ' The V574 message is expected to end with the entry for head 2200, the head holding 100.
        Assert.EndsWith("\n2200 -- Pay Orders Payable", Pick(arrRtn(1), "//Msg[@Code='V574']"))
    End Sub
End Class
