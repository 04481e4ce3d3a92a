Namespace Global.WELNONO.FAS.OM
    ' Instrument ledger posting: the ledger entries of a voucher's lines (INT_tInstLdgr, one per
    ' HeaderLdgr / DetailLdgr pair of the "Ledger" XML) and, once the voucher is approved, its GL
    ' postings (FAS_tGLPosting) with the account (FAS_tAcctMst) and GL (FAS_tGLBal) balances they
    ' move. Answers "-1" with the message text and "0" in element 2 (nothing to report).
    Public Class clsInstLdgrPosting
        Public Property ScrXmlCaption As String
        Private ReadOnly arrCols() As String = {"FASTxnID", "TxnID", "BrID", "PrdID", "AcctID", "OprBrID", "BusnsDt", "OprType", "OprID", "Ldgr", "GLHeadID", "TxnType", "Amount", "CyId", "ValueDt", "Narration", "InsGrpSlNo", "Approve", "CrtdBy", "CrtdDt", "LstApprvdBy", "LstApprvdDt"}

        ' strLdgrXML: entries written (new or changed); strDelXML: entries removed (the lines an MC
        ' edit deleted); strFASHdr (TransactionDetails rows) / strFASDet (FASDet row): the postings
        ' of an approved voucher, "" while it waits for approval.
        Public Function FnInsertInstLdgrEntry(ByVal strUnqID As String, ByVal strLdgrXML As String, Optional ByVal strDelXML As String = "", Optional ByVal strFASHdr As String = "", Optional ByVal strFASDet As String = "", Optional ByVal strSrc As String = "", Optional ByVal strLang As String = "", Optional ByVal StrErrMsg As String = "", Optional ByVal AllowOverride As Boolean = False, Optional ByVal strFlag As String = "", Optional ByVal objExtra As Object = Nothing) As String()
            Dim strFASTxnID As String = ""
            For Each nodLdgr As XmlNode In FnLedgers(strDelXML)
                Dim nodHdr As XmlElement = nodLdgr.SelectSingleNode("NewDataSet/HeaderLdgr")
                DataSvc.ExecuteNonQuery(strUnqID, "DELETE FROM INT_tInstLdgr WHERE FASTxnID = @p0 AND Ldgr = @p1 AND TxnID = @p2", nodHdr.GetAttribute("FASTxnID"), nodHdr.GetAttribute("Ldgr"), nodHdr.GetAttribute("TxnID"))
            Next
            For Each nodLdgr As XmlNode In FnLedgers(strLdgrXML)
                Dim nodHdr As XmlElement = nodLdgr.SelectSingleNode("NewDataSet/HeaderLdgr")
                Dim nodDet As XmlElement = nodLdgr.SelectSingleNode("NewDataSet/DetailLdgr")
                Dim arrVals As New List(Of Object)
                For Each strCol As String In arrCols
                    Dim strVal As String
                    Select Case strCol
                        Case "GLHeadID"
                            strVal = nodDet.GetAttribute("OptnID")
                        Case "TxnType", "Amount", "ValueDt", "Narration", "InsGrpSlNo"
                            strVal = nodDet.GetAttribute(strCol)
                        Case "CyId"
                            strVal = nodHdr.GetAttribute("CyFK")
                        Case Else
                            strVal = nodHdr.GetAttribute(strCol)
                    End Select
                    arrVals.Add(If(strVal = "", Nothing, strVal))
                Next
                strFASTxnID = nodHdr.GetAttribute("FASTxnID")
                ' A changed entry keeps its maker's stamps.
                Dim strSets As String = String.Join(", ", arrCols.Skip(2).Where(Function(c) c <> "Ldgr" AndAlso c <> "CrtdBy" AndAlso c <> "CrtdDt").Select(Function(c) c & " = COALESCE(excluded." & c & ", " & c & ")"))
                DataSvc.ExecuteNonQuery(strUnqID, "INSERT INTO INT_tInstLdgr (" & String.Join(", ", arrCols) & ") VALUES (" & String.Join(", ", Enumerable.Range(0, arrCols.Length).Select(Function(i) "@p" & i)) & ") ON CONFLICT (FASTxnID, Ldgr, TxnID) DO UPDATE SET " & strSets, arrVals.ToArray())
            Next
            If strFASHdr <> "" Then FnPostFAS(strUnqID, strFASHdr, strFASDet, strFASTxnID)
            Return New String() {"-1", StrErrMsg, "0"}
        End Function

        ' Removes a voucher's ledger entries.
        Public Function FnDeleteInstLdgrEntry(ByVal strUnqID As String, ByVal strOprBrID As String, ByVal strBusnsDt As String, ByVal strFASTxnID As String, ByVal strTxnID As String, ByVal strFlag As String) As String()
            DataSvc.ExecuteNonQuery(strUnqID, "DELETE FROM INT_tInstLdgr WHERE FASTxnID = @p0", strFASTxnID)
            Return New String() {"-1", "", "0"}
        End Function

        ' One GL posting per TransactionDetails row; each moves its GL head's balance and its
        ' account's, on the head's own side (debits add to A / E heads, credits to L / I heads).
        ' The voucher number is the ledger entries' (the FASDet row's when there are none: a voucher
        ' approved at once builds FASDet before its number is given).
        Private Sub FnPostFAS(ByVal strUnqID As String, ByVal strFASHdr As String, ByVal strFASDet As String, ByVal strFASTxnID As String)
            Dim xmlDet As New XmlDocument
            xmlDet.LoadXml(strFASDet)
            Dim nodFAS As XmlElement = xmlDet.SelectSingleNode("//FASDet")
            If strFASTxnID = "" Then strFASTxnID = nodFAS.GetAttribute("FASTxnID")
            Dim xmlHdr As New XmlDocument
            xmlHdr.LoadXml(strFASHdr)
            For Each nodTxn As XmlElement In xmlHdr.SelectNodes("//TransactionDetails")
                Dim strHead As String = nodTxn.GetAttribute("GLHeadID")
                Dim strBrID As String = nodTxn.GetAttribute("AcctBrID")
                Dim decDr As Decimal = If(nodTxn.GetAttribute("TxnType") = "D", FnAmt(nodTxn.GetAttribute("DrAmt")), 0D)
                Dim decCr As Decimal = If(nodTxn.GetAttribute("TxnType") = "C", FnAmt(nodTxn.GetAttribute("CrAmt")), 0D)
                Dim strHeadType As String = Convert.ToString(DataSvc.ExecuteScalar(strUnqID, "SELECT HeadType FROM FAS_tGLHead WHERE GLHeadId = @p0", strHead))
                Dim decMove As Decimal = If(strHeadType = "A" OrElse strHeadType = "E", decDr - decCr, decCr - decDr)
                DataSvc.ExecuteNonQuery(strUnqID, "INSERT INTO FAS_tGLPosting (BrId, BusnDt, FASTxnID, PrdId, GLHeadId, AcctId, TxnType, Amount, CyId, ValueDt, Narration, CrtdBy, CrtdDt) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12)",
                    strBrID, nodFAS.GetAttribute("BusnDt"), strFASTxnID, nodTxn.GetAttribute("PrdID"), strHead, nodTxn.GetAttribute("AcctID"), nodTxn.GetAttribute("TxnType"), decDr + decCr, nodTxn.GetAttribute("CyID"), nodTxn.GetAttribute("ValDt"), nodTxn.GetAttribute("Narration"), nodFAS.GetAttribute("CrtdBy"), nodFAS.GetAttribute("CrtdDt"))
                DataSvc.ExecuteNonQuery(strUnqID, "INSERT INTO FAS_tGLBal (BrId, GLHeadId, CyId, Balance) VALUES (@p0, @p1, @p2, @p3) ON CONFLICT (BrId, GLHeadId, CyId) DO UPDATE SET Balance = Balance + excluded.Balance", strBrID, strHead, nodTxn.GetAttribute("CyID"), decMove)
                If nodTxn.GetAttribute("AcctID") <> "" Then DataSvc.ExecuteNonQuery(strUnqID, "UPDATE FAS_tAcctMst SET Balance = Balance + @p2 WHERE BrId = @p0 AND AcctId = @p1", strBrID, nodTxn.GetAttribute("AcctID"), decMove)
            Next
        End Sub
        ' The Ledger elements of a ledger XML (a run of <Ledger> elements, or "").
        Private Function FnLedgers(ByVal strXML As String) As XmlNodeList
            Dim xmlDoc As New XmlDocument
            xmlDoc.LoadXml("<Ledgers>" & strXML & "</Ledgers>")
            Return xmlDoc.DocumentElement.SelectNodes("Ledger")
        End Function
        Private Shared Function FnAmt(ByVal strAmt As String) As Decimal
            Return If(Trim(strAmt) = "", 0D, CDec(strAmt))
        End Function
    End Class
End Namespace
