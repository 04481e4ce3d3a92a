Namespace Global.WELNONO.FAS.OM
    ' Instrument ledger posting: the ledger entries of a voucher's lines (INT_tInstLdgr, one per
    ' HeaderLdgr / DetailLdgr pair of the "Ledger" XML) and, once the voucher is approved, its GL
    ' postings (FAS_tGLPosting) with the account (FAS_tAcctMst) and GL (FAS_tGLBal) balances they
    ' move. Answers "-1" with the message text and "0" in element 2 (nothing to report).
    Public Class clsInstLdgrPosting
        Public Property ScrXmlCaption As String
        Private objTTDepr As New TTDeveloper.StrManip

        ' strLdgrXML: entries written (new or changed), each with every field of its HeaderLdgr and
        ' DetailLdgr rows (the header's where both carry one), its GL head (GLHeadID, the detail's
        ' OptnID) and currency (CyId, the header's CyFK); strDelXML: entries removed (the lines an MC
        ' edit deleted); strFASHdr (TransactionDetails rows) / strFASDet (FASDet row): the postings
        ' of an approved voucher, "" while it waits for approval.
        Public Function FnInsertInstLdgrEntry(ByVal strUnqID As String, ByVal strLdgrXML As String, Optional ByVal strDelXML As String = "", _
            Optional ByVal strFASHdr As String = "", Optional ByVal strFASDet As String = "", Optional ByVal strSrc As String = "", _
            Optional ByVal strLang As String = "", Optional ByVal StrErrMsg As String = "", Optional ByVal AllowOverride As Boolean = False, Optional ByVal strFlag As String = "", _
            Optional ByVal objExtra As Object = Nothing) As String()
            Dim strFASTxnID As String = ""
            For Each nodLdgr As XmlNode In FnLedgers(strDelXML)
                Dim nodHdr As XmlElement = nodLdgr.SelectSingleNode("NewDataSet/HeaderLdgr")
                DataSvc.ExecuteNonQuery(strUnqID, "DELETE FROM INT_tInstLdgr WHERE FASTxnID = @p0 AND Ldgr = @p1 AND TxnID = @p2", _
                    nodHdr.GetAttribute("FASTxnID"), nodHdr.GetAttribute("Ldgr"), nodHdr.GetAttribute("TxnID"))
            Next
            For Each nodLdgr As XmlNode In FnLedgers(strLdgrXML)
                Dim dsLdgr As DataSet = objTTDepr.FnXMLToDS(nodLdgr.InnerXml)
                Dim colFlds As Dictionary(Of String, Object) = DAL_MiscTrans.FnNewFields()
                DAL_MiscTrans.FnAddFields(colFlds, dsLdgr.Tables("HeaderLdgr").Rows(0))
                DAL_MiscTrans.FnAddFields(colFlds, dsLdgr.Tables("DetailLdgr").Rows(0))
                colFlds("GLHeadID") = colFlds("OptnID")
                colFlds("CyId") = colFlds("CyFK")
                strFASTxnID = colFlds("FASTxnID")
                ' A changed entry keeps its key, its maker's stamps and the fields it is not given.
                Dim strSets As String = ""
                For Each strCol As String In colFlds.Keys
                    If InStr(",FASTXNID,LDGR,TXNID,CRTDBY,CRTDDT,", "," & UCase(strCol) & ",") = 0 Then
                        If strSets <> "" Then strSets = strSets & ", "
                        strSets = strSets & strCol & " = COALESCE(excluded." & strCol & ", " & strCol & ")"
                    End If
                Next
                DataSvc.ExecuteNonQuery(strUnqID, DAL_MiscTrans.FnInsertSql("INSERT", "INT_tInstLdgr", colFlds) & _
                    " ON CONFLICT (FASTxnID, Ldgr, TxnID) DO UPDATE SET " & strSets, DAL_MiscTrans.FnValues(colFlds))
            Next
            If strFASHdr <> "" Then FnPostFAS(strUnqID, strFASHdr, strFASDet, strFASTxnID)
            Return New String() {"-1", StrErrMsg, "0"}
        End Function

        ' Removes a voucher's ledger entries.
        Public Function FnDeleteInstLdgrEntry(ByVal strUnqID As String, ByVal strOprBrID As String, ByVal strBusnsDt As String, ByVal strFASTxnID As String, _
            ByVal strTxnID As String, ByVal strFlag As String) As String()
            DataSvc.ExecuteNonQuery(strUnqID, "DELETE FROM INT_tInstLdgr WHERE FASTxnID = @p0", strFASTxnID)
            Return New String() {"-1", "", "0"}
        End Function

        ' One GL posting per TransactionDetails row, with its fields (BrId the account's branch AcctBrID,
        ' Amount its DrAmt or CrAmt, ValueDt its ValDt, CyId its CyID); each moves its GL head's balance and its
        ' account's, on the head's own side (debits add to A / E heads, credits to L / I heads).
        ' The voucher number is the ledger entries' (a voucher approved at once builds FASDet before
        ' its number is given).
        Private Sub FnPostFAS(ByVal strUnqID As String, ByVal strFASHdr As String, ByVal strFASDet As String, ByVal strFASTxnID As String)
            Dim xmlDet As New XmlDocument
            xmlDet.LoadXml(strFASDet)
            Dim nodFAS As XmlElement = xmlDet.SelectSingleNode("//FASDet")
            Dim xmlHdr As New XmlDocument
            xmlHdr.LoadXml(strFASHdr)
            For Each nodTxn As XmlElement In xmlHdr.SelectNodes("//TransactionDetails")
                Dim strHead As String = nodTxn.GetAttribute("GLHeadID")
                Dim strBrID As String = nodTxn.GetAttribute("AcctBrID")
                Dim decDr As Decimal = 0
                Dim decCr As Decimal = 0
                If nodTxn.GetAttribute("TxnType") = "D" Then decDr = FnAmt(nodTxn.GetAttribute("DrAmt"))
                If nodTxn.GetAttribute("TxnType") = "C" Then decCr = FnAmt(nodTxn.GetAttribute("CrAmt"))
                Dim strHeadType As String = Convert.ToString(DataSvc.ExecuteScalar(strUnqID, "SELECT HeadType FROM FAS_tGLHead WHERE GLHeadId = @p0", strHead))
                Dim decMove As Decimal = decCr - decDr
                If strHeadType = "A" Or strHeadType = "E" Then decMove = decDr - decCr
                DataSvc.ExecuteNonQuery(strUnqID, "INSERT INTO FAS_tGLPosting (BrId, BusnDt, FASTxnID, PrdId, GLHeadId, AcctId, TxnType, Amount, CyId, ValueDt, Narration, " & _
                    "CrtdBy, CrtdDt, VchType, VchNo, InitFrom, AcctBrID, OprtngBrID, AvalDt, IsRvrsl) " & _
                    "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, @p16, @p17, @p18, @p19)", _
                    strBrID, nodFAS.GetAttribute("BusnDt"), strFASTxnID, nodTxn.GetAttribute("PrdID"), strHead, nodTxn.GetAttribute("AcctID"), _
                    nodTxn.GetAttribute("TxnType"), decDr + decCr, nodTxn.GetAttribute("CyID"), nodTxn.GetAttribute("ValDt"), nodTxn.GetAttribute("Narration"), _
                    nodFAS.GetAttribute("CrtdBy"), nodFAS.GetAttribute("CrtdDt"), nodTxn.GetAttribute("VchType"), nodTxn.GetAttribute("VchNo"), _
                    nodTxn.GetAttribute("InitFrom"), strBrID, nodTxn.GetAttribute("OprtngBrID"), nodTxn.GetAttribute("AvalDt"), nodTxn.GetAttribute("IsRvrsl"))
                DataSvc.ExecuteNonQuery(strUnqID, "INSERT INTO FAS_tGLBal (BrId, GLHeadId, CyId, Balance) VALUES (@p0, @p1, @p2, @p3) " & _
                    "ON CONFLICT (BrId, GLHeadId, CyId) DO UPDATE SET Balance = Balance + excluded.Balance", strBrID, strHead, nodTxn.GetAttribute("CyID"), decMove)
                If nodTxn.GetAttribute("AcctID") <> "" Then
                    DataSvc.ExecuteNonQuery(strUnqID, "UPDATE FAS_tAcctMst SET Balance = Balance + @p2 WHERE BrId = @p0 AND AcctId = @p1", strBrID, nodTxn.GetAttribute("AcctID"), decMove)
                End If
            Next
        End Sub
        ' The Ledger elements of a ledger XML (a run of <Ledger> elements, or "").
        Private Function FnLedgers(ByVal strXML As String) As XmlNodeList
            Dim xmlDoc As New XmlDocument
            xmlDoc.LoadXml("<Ledgers>" & strXML & "</Ledgers>")
            Return xmlDoc.DocumentElement.SelectNodes("Ledger")
        End Function
        Private Shared Function FnAmt(ByVal strAmt As String) As Decimal
            If Trim(strAmt) = "" Then Return 0
            Return CDec(strAmt)
        End Function
    End Class
End Namespace
