Namespace Global.WELNONO.FAS.DAL
    ' The end-of-day checks of one branch and business date, each reading its module's table,
    ' and the branch's ready status (FAS_tBrEODStatus).
    Public Class DAL_ReadyForEOD
        Private Function FnCount(ByVal strUnqID As String, ByVal strSQL As String, ByVal strBrId As String, ByVal strBusnsDt As String) As Integer
            Return CInt(DataSvc.ExecuteScalar(strUnqID, strSQL, strBrId, strBusnsDt))
        End Function

        ' One row per account of the branch whose balance is below zero.
        Public Function FunChknegativaccts(ByVal strUnqID As String, ByVal strBrId As String, ByVal strBusnsDt As String) As DataSet
            Return DataSvc.ExecuteDataSet(strUnqID, "SELECT AcctId, AcctName, Balance FROM FAS_tAcctMst WHERE BrId = @p0 AND Balance < 0 ORDER BY AcctId", strBrId)
        End Function
        ' One row per voucher of the branch and day not yet approved.
        Public Function FunChkTxnStatus(ByVal strUnqID As String, ByVal strBrId As String, ByVal strBusnsDt As String) As DataSet
            Return DataSvc.ExecuteDataSet(strUnqID, "SELECT FASTxnID AS ""Inst.GroupID"", 'MISCELLANEOUS TRANSACTION' AS OprName FROM INT_tMiscTxnHdr " & _
                                          "WHERE BrID = @p0 AND BusnDt = @p1 AND IFNULL(Approve, 'N') <> 'Y' ORDER BY FASTxnID", strBrId, strBusnsDt)
        End Function
        ' Cashiers and vaults of the day not closed.
        Public Function FunChkBrCashierStatus(ByVal strUnqID As String, ByVal strBrId As String, ByVal strBusnsDt As String) As Integer
            Return FnCount(strUnqID, "SELECT COUNT(*) FROM CSH_tCashier WHERE BrId = @p0 AND BusnsDt = @p1 AND Closed = 'N'", strBrId, strBusnsDt)
        End Function
        Public Function FunChkBrVaultStatus(ByVal strUnqID As String, ByVal strBrId As String, ByVal strBusnsDt As String) As Integer
            Return FnCount(strUnqID, "SELECT COUNT(*) FROM CSH_tVault WHERE BrId = @p0 AND BusnsDt = @p1 AND Closed = 'N'", strBrId, strBusnsDt)
        End Function
        ' Inward documents of the day still pending, and those whose challan is not printed.
        Public Function Fn_SAM_sIDHEODValidation(ByVal strUnqID As String, ByVal strBrId As String, ByVal strBusnsDt As String) As Integer
            Return FnCount(strUnqID, "SELECT COUNT(*) FROM SAM_tInwardDoc WHERE BrId = @p0 AND BusnsDt = @p1 AND Pending = 'Y'", strBrId, strBusnsDt)
        End Function
        Public Function Fn_SAM_sChlnPrntIDHEOD(ByVal strUnqID As String, ByVal strBrId As String, ByVal strBusnsDt As String) As Integer
            Return FnCount(strUnqID, "SELECT COUNT(*) FROM SAM_tInwardDoc WHERE BrId = @p0 AND BusnsDt = @p1 AND ChlnPrinted = 'N'", strBrId, strBusnsDt)
        End Function
        ' Deposit accounts failing the day's validation: daily deposits (DDC, VRD) apart.
        Public Function Fn_SAM_sDEPAcctEODValidn(ByVal strUnqID As String, ByVal strBrId As String, ByVal strBusnsDt As String) As Integer
            Return FnCount(strUnqID, "SELECT COUNT(*) FROM DEP_tEODValidn WHERE BrId = @p0 AND BusnsDt = @p1 AND Valid = 'N' AND PrdType NOT IN ('DDC', 'VRD')", strBrId, strBusnsDt)
        End Function
        Public Function Fn_SAM_sDEPDDCVRDValidn(ByVal strUnqID As String, ByVal strBrId As String, ByVal strBusnsDt As String) As Integer
            Return FnCount(strUnqID, "SELECT COUNT(*) FROM DEP_tEODValidn WHERE BrId = @p0 AND BusnsDt = @p1 AND Valid = 'N' AND PrdType IN ('DDC', 'VRD')", strBrId, strBusnsDt)
        End Function
        ' Daily deposit collections of the day not posted.
        Public Function Fn_DEP_sDDCPostEODValdtn(ByVal strUnqID As String, ByVal strBrId As String, ByVal strBusnsDt As String) As Integer
            Return FnCount(strUnqID, "SELECT COUNT(*) FROM DEP_tDDCPosting WHERE BrId = @p0 AND BusnsDt = @p1 AND Posted = 'N'", strBrId, strBusnsDt)
        End Function
        ' Sundry entries of the day with an amount still outstanding.
        Public Function Fn_SAM_sChkSundriesAmt(ByVal strUnqID As String, ByVal strBrId As String, ByVal strBusnsDt As String) As Integer
            Return FnCount(strUnqID, "SELECT COUNT(*) FROM SAM_tSundry WHERE BrId = @p0 AND BusnsDt = @p1 AND OsAmt <> 0", strBrId, strBusnsDt)
        End Function
        ' Inter-branch transactions of the day not yet responded to.
        Public Function FunChkIBTTxnStatus(ByVal strUnqID As String, ByVal strBrId As String, ByVal strBusnsDt As String) As Integer
            Return FnCount(strUnqID, "SELECT COUNT(*) FROM IIF_tIBTTxn WHERE BrId = @p0 AND BusnsDt = @p1 AND Pending = 'Y'", strBrId, strBusnsDt)
        End Function
        ' Fixed asset depreciation of the day not posted.
        Public Function FunChkFAMDEPStatus(ByVal strUnqID As String, ByVal strBrId As String, ByVal strBusnsDt As String) As Integer
            Return FnCount(strUnqID, "SELECT COUNT(*) FROM FAM_tDepreciation WHERE BrId = @p0 AND BusnsDt = @p1 AND Posted = 'N'", strBrId, strBusnsDt)
        End Function
        ' Inward and outward clearing batches of the day not closed.
        Public Function FunChkIWOWCLRStatus(ByVal strUnqID As String, ByVal strBrId As String, ByVal strBusnsDt As String) As Integer
            Return FnCount(strUnqID, "SELECT COUNT(*) FROM IIF_tClearing WHERE BrId = @p0 AND BusnsDt = @p1 AND Closed = 'N'", strBrId, strBusnsDt)
        End Function
        ' The pay order and FD heads (REM_tPayOrderFDHead) with a balance in the branch.
        Public Function FunREM_sChkGLBalPayOrderFD(ByVal strUnqID As String, ByVal strBrId As String, ByVal strBusnsDt As String) As DataSet
            Return DataSvc.ExecuteDataSet(strUnqID, "SELECT DISTINCT r.GLHeadId AS GLHeadID, h.HeadName FROM REM_tPayOrderFDHead r " & _
                                          "JOIN FAS_tGLBal b ON b.GLHeadId = r.GLHeadId JOIN FAS_tGLHead h ON h.GLHeadId = r.GLHeadId " & _
                                          "WHERE b.BrId = @p0 AND b.Balance <> 0 ORDER BY r.GLHeadId", strBrId)
        End Function
        ' Records the branch's status for the date and frequency, by the user on the login date.
        Public Function FunUpdateBrEODStatus(ByVal strUnqID As String, ByVal strBrId As String, ByVal strBusnsDt As String, _
        ByVal strFreq As String, ByVal strReady As String, ByVal strUsrID As String, ByVal strLogDt As String) As String()
            DataSvc.ExecuteNonQuery(strUnqID, "INSERT OR REPLACE INTO FAS_tBrEODStatus (BrId, BusnsDt, Freq, Ready, UpdBy, UpdDt) " & _
                                    "VALUES (@p0, @p1, @p2, @p3, @p4, @p5)", strBrId, strBusnsDt, strFreq, strReady, strUsrID, strLogDt)
            Return New String() {"-1", "", ""}
        End Function
    End Class
End Namespace
