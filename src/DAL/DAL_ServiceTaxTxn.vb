Namespace Global.WELNONO.FAS.DAL
    ' The service tax vouchers: a payment for a service booked to an expense head, with the service
    ' tax paid on it and the TDS kept back. The expense head's rule (FAS_tSTRule) gives the rates,
    ' the TDS limit and the tax heads. DAL_ServiceTaxTxnCPV and DAL_ServiceTaxTxn_SO inherit these.
    Public Class DAL_ServiceTaxTxn
        Inherits DAL_MiscTrans

        ' The figures of a payment of strAmt to the head strGLHeadID at branch strBrID, as Table:
        ' service tax at the rule's rate (its GST rate where strGST is "Y") on the eligible part
        ' of the amount; TDS at the rule's rate once the head's debits posted at the branch
        ' (TCumAmt) and this amount pass the rule's limit (TLimit). Whole rupees; STGrossAmt is
        ' the net payment (amount + service tax - TDS). A head without a rule has neither. The
        ' rule goes by the head alone (the product and account are the screen's own).
        Public Function FnGetSTDET(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, _
            ByVal strGLHeadID As String, ByVal strAmt As String, Optional ByVal strGST As String = "N") As String()
            Dim dsST As DataSet = DataSvc.ExecuteDataSet(strUnqID, "SELECT COALESCE(r.STRegNo, '') AS STRegNo, COALESCE(r.PANNo, '') AS TDSPANNo, " & _
                "COALESCE(CASE @p2 WHEN 'Y' THEN r.GSTPercent ELSE r.STPercent END, 0) AS STPercent, " & _
                "COALESCE(r.STEligiblePercentage, 0) AS STEligiblePercentage, COALESCE(r.TDSPercent, 0) AS TDSPercent, COALESCE(r.TLimit, 0) AS TLimit, " & _
                "(SELECT COALESCE(SUM(Amount), 0) FROM FAS_tGLPosting WHERE BrId = @p0 AND GLHeadId = @p1 AND TxnType = 'D') AS TCumAmt " & _
                "FROM (SELECT 1) LEFT JOIN FAS_tSTRule r ON r.GLHeadId = @p1", strBrID, strGLHeadID, strGST)
            Dim drST As DataRow = dsST.Tables(0).Rows(0)
            Dim decAmt As Decimal = FnNum(strAmt)
            Dim decST As Decimal = Math.Round(decAmt * CDec(drST("STEligiblePercentage")) * CDec(drST("STPercent")) / 10000D, MidpointRounding.AwayFromZero)
            Dim blnTDS As Boolean = CDec(drST("TDSPercent")) > 0 And CDec(drST("TCumAmt")) + decAmt > CDec(drST("TLimit"))
            Dim decTDS As Decimal = 0
            If blnTDS Then decTDS = Math.Round(decAmt * CDec(drST("TDSPercent")) / 100D, MidpointRounding.AwayFromZero)
            Dim arrNames() As String = {"STApp", "STAmt", "STGrossAmt", "TDSApp", "TDSAmt", "GST"}
            Dim arrFigs() As String = {IIf(decST > 0, "Y", "N"), decST.ToString(), (decAmt + decST - decTDS).ToString(), IIf(blnTDS, "Y", "N"), decTDS.ToString(), IIf(strGST = "Y", "Y", "N")}
            For i As Integer = 0 To arrNames.Length - 1
                dsST.Tables(0).Columns.Add(arrNames(i))
                drST(arrNames(i)) = arrFigs(i)
            Next
            Return New String() {"-1", objTTDepr.FnDSToXML(dsST), ""}
        End Function

        ' The voucher's lines as grid rows: the payment part (the expense head strGLHeadID debited
        ' with the amount less TDS, strCashAmt; the rule's service tax head with strSTAmt; the
        ' menu's own line (FAS_tMnuDefLine: bank or cash, its option type) credited with the net payment strAmt),
        ' then the journal part (the expense head debited and the rule's TDS head credited with
        ' strTDSAmt; the same with a local tax head strTaxGL and its amount strTaxAmt where given).
        ' Lines of no amount are left out; strGST does not change them. The expense lines take the
        ' account's product where an account is given, else the head's.
        Public Function FnGetGLHead_BVP_ST(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strGLHeadID As String, ByVal strAmt As String, ByVal strTDSAmt As String, _
            ByVal strBrID As String, ByVal strValueDt As String, ByVal strAcctID As String, ByVal strNarration As String, ByVal strSTAmt As String, _
            ByVal strCashAmt As String, ByVal strTaxGL As String, ByVal strTaxAmt As String, Optional ByVal strGST As String = "N") As String()
            Dim dsHeads As DataSet = DataSvc.ExecuteDataSet(strUnqID, "SELECT COALESCE((SELECT PrdId FROM FAS_tAcctMst WHERE BrId = @p0 AND AcctId = @p1), " & _
                "(SELECT MIN(PrdId) FROM COM_tProduct WHERE GLHeadId = @p2 AND PrdType = 'GL'), @p2) AS PrdID, " & _
                "r.STGLHeadId, r.TDSGLHeadId, m.PrdID AS MnuPrdID, m.GlHeadID AS MnuGLHeadID, m.OptiontypeId AS MnuOptnTypeID " & _
                "FROM (SELECT 1) LEFT JOIN FAS_tSTRule r ON r.GLHeadId = @p2 LEFT JOIN FAS_tMnuDefLine m ON m.MnuId = @p3", strBrID, strAcctID, strGLHeadID, strMnuID)
            Dim drHeads As DataRow = dsHeads.Tables(0).Rows(0)
            Dim dtLines As New DataTable("Table")
            Dim arrCols() As String = {"TxnInsGrpSlNo", "TxnIDHdr", "BrID", "PrdID", "AcctID", "GLHeadID", "TxnType", "DrAmt", "CrAmt", "TxnCyID", "ValueDt", _
                "Narration", "OptnTypeID", "BOID", "TTNDAcctlsas", "GrdRecStatus"}
            For Each strCol As String In arrCols
                dtLines.Columns.Add(strCol)
            Next
            Dim strExpPrd As String = drHeads("PrdID")
            Dim strSTGL As String = Convert.ToString(drHeads("STGLHeadId"))
            Dim strTDSGL As String = Convert.ToString(drHeads("TDSGLHeadId"))
            FnLine(dtLines, strExpPrd, strAcctID, strGLHeadID, "Debit", strCashAmt, "TRF")
            FnLine(dtLines, strSTGL, "", strSTGL, "Debit", strSTAmt, "TRF")
            FnLine(dtLines, Convert.ToString(drHeads("MnuPrdID")), "", Convert.ToString(drHeads("MnuGLHeadID")), "Credit", strAmt, _
                Convert.ToString(drHeads("MnuOptnTypeID")))
            FnLine(dtLines, strExpPrd, strAcctID, strGLHeadID, "Debit", strTDSAmt, "TRF")
            FnLine(dtLines, strTDSGL, "", strTDSGL, "Credit", strTDSAmt, "TRF")
            FnLine(dtLines, strExpPrd, strAcctID, strGLHeadID, "Debit", strTaxAmt, "TRF")
            FnLine(dtLines, strTaxGL, "", strTaxGL, "Credit", strTaxAmt, "TRF")
            Dim strCyID As String = Convert.ToString(DataSvc.ExecuteScalar(strUnqID, "SELECT BrCyId FROM COM_tBranch WHERE BrId = @p0", strBrID))
            For Each drLine As DataRow In dtLines.Rows
                drLine("BrID") = strBrID
                drLine("TxnCyID") = strCyID
                drLine("ValueDt") = strValueDt
                drLine("Narration") = strNarration
            Next
            Dim dsLines As New DataSet
            dsLines.Tables.Add(dtLines)
            Return New String() {"-1", objTTDepr.FnDSToXML(dsLines), ""}
        End Function

        ' Adds a grid line of a side, amount and option type, where the amount is not nothing.
        Private Shared Sub FnLine(ByVal dtLines As DataTable, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strGLHeadID As String, ByVal strTxnType As String, _
            ByVal strAmt As String, ByVal strOptnTypeID As String)
            If FnNum(strAmt) = 0 Then Return
            Dim strDrAmt As String = "0"
            Dim strCrAmt As String = strAmt
            If strTxnType = "Debit" Then
                strDrAmt = strAmt
                strCrAmt = "0"
            End If
            dtLines.Rows.Add("", "", "", strPrdID, strAcctID, strGLHeadID, strTxnType, strDrAmt, strCrAmt, "", "", "", strOptnTypeID, "", "", "NI")
        End Sub
        Private Shared Function FnNum(ByVal strNum As String) As Decimal
            If Trim(strNum) = "" Then Return 0
            Return CDec(strNum)
        End Function
    End Class

    ' The cash payment voucher: its menu's own line, and that line's option type, come from
    ' FAS_tMnuDefLine (OptiontypeId) as on the other service tax screens.
    Public Class DAL_ServiceTaxTxnCPV
        Inherits DAL_ServiceTaxTxn
    End Class

    Public Class DAL_ServiceTaxTxn_SO
        Inherits DAL_ServiceTaxTxn
        ' A payment without service tax: the lines of FnGetGLHead_BVP_ST with none, strAmt being
        ' the amount less TDS.
        Public Overloads Function FnGetGLHead_BVP(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strGLHeadID As String, ByVal strAmt As String, _
            ByVal strTDSAmt As String, ByVal strBrID As String, ByVal strValueDt As String, ByVal strAcctID As String, ByVal strNarration As String, ByVal strTaxGL As String, _
            ByVal strTaxAmt As String) As String()
            Return FnGetGLHead_BVP_ST(strUnqID, strMnuID, strGLHeadID, strAmt, strTDSAmt, strBrID, strValueDt, strAcctID, strNarration, "0", strAmt, _
                strTaxGL, strTaxAmt)
        End Function
    End Class
End Namespace
