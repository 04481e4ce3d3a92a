Namespace Global.WELNONO.FAS.DAL
    ' The bank-office entry screen (OM_BOEntry) uses the voucher family's data access, and keeps
    ' the entity of its request (Xmlstr's SAM_tBOEntity row) in table SAM_tBOEntity under the
    ' voucher's FASTxnID: written on NC, changed on MC, removed with the voucher.
    Public Class DAL_BOEntry
        Inherits DAL_MiscTrans

        ''' <summary>
        ''' The base voucher insert runs first, and the entity is stored only when it answers "-1",
        ''' so a refused voucher leaves no SAM_tBOEntity row.
        ''' </summary>
        Public Overrides Function FnInsertMiscTran(ByVal strUnqID As String, ByVal strHdr As String, ByVal strDet As String, ByVal StrErrMsg As String, ByVal strMnuID As String, _
            ByVal strOprtn As String, ByVal strLang As String, ByVal Xmlstr As String) As String()
            Dim strRtn() As String = MyBase.FnInsertMiscTran(strUnqID, strHdr, strDet, StrErrMsg, strMnuID, strOprtn, strLang, Xmlstr)
            If strRtn(0) = "-1" Then FnSaveEntity(strUnqID, strHdr, Xmlstr)
            Return strRtn
        End Function
        Public Overrides Function FnModifyMiscTran(ByVal strUnqID As String, ByVal strHdr As String, ByVal strDet As String, ByVal strDelXml As String, ByVal strMnuID As String, _
            ByVal strOprtn As String, ByVal strLang As String, ByVal Xmlstr As String) As String()
            ' The entity is rewritten only after the base modify succeeds, and the caller receives
            ' the base's answer unchanged.
            Dim strRtn() As String = MyBase.FnModifyMiscTran(strUnqID, strHdr, strDet, strDelXml, strMnuID, strOprtn, strLang, Xmlstr)
            If strRtn(0) = "-1" Then FnSaveEntity(strUnqID, strHdr, Xmlstr)
            Return strRtn
        End Function
        Public Overrides Function FnDelMiscTxnMst(ByVal strUnqID As String, ByVal strFASTxnID As String, ByVal strLang As String, ByVal strOprBrID As String, ByVal strBusnsDt As String) As String()
            ' The entity row goes first and is deleted whatever the base delete then answers.
            DataSvc.ExecuteNonQuery(strUnqID, "DELETE FROM SAM_tBOEntity WHERE FASTxnID = @p0", strFASTxnID)
            Return MyBase.FnDelMiscTxnMst(strUnqID, strFASTxnID, strLang, strOprBrID, strBusnsDt)
        End Function

        Private Sub FnSaveEntity(ByVal strUnqID As String, ByVal strHdr As String, ByVal Xmlstr As String)
            Dim ColnEntVar() As Collection = Nothing
            Dim dsReq As DataSet = Nothing
            Dim StrErrMsg As String = ""
            ' The request is parsed again here only to reach its SAM_tBOEntity table, whose row 0
            ' must exist.
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsReq, StrErrMsg)
            Dim colFlds As Dictionary(Of String, Object) = FnNewFields()
            ' The key is taken from row 0 of the header XML's first table, so the entity is filed
            ' under that voucher number and is added before the entity's own fields.
            colFlds.Add("FASTxnID", objTTDepr.FnXMLToDS(strHdr).Tables(0).Rows(0)("FASTxnID"))
            FnAddFields(colFlds, dsReq.Tables("SAM_tBOEntity").Rows(0))
            ' INSERT OR REPLACE makes a row that clashes on a unique key get replaced rather than
            ' fail, which lets the same call serve both NC and MC.
            DataSvc.ExecuteNonQuery(strUnqID, FnInsertSql("INSERT OR REPLACE", "SAM_tBOEntity", colFlds), FnValues(colFlds))
        End Sub
    End Class
End Namespace
