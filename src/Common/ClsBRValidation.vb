Namespace Global.WELNONO.BRValidation
    ' The menus' business rules, kept in TTBRRule: for a menu and operation, a field of the
    ' request (table and field) that must be given, not empty and not "0". strXML is a message or
    ' a screen's DataSet XML. Answers "-1", or "0" with the request and the rules' messages and the
    ' last refusing code in element 2.
    Public Class ClsBRValidation
        Dim objXMLMsg As New TTXMLMessage.clsXMLMessage
        Dim objTTDepr As New TTDeveloper.StrManip

        Public Function FnBrValidation(ByVal strMnuID As String, ByVal strXML As String, ByVal strOprtn As String, ByVal strUnqID As String, _
        ByVal strLang As String, Optional ByVal blnFlag As Boolean = False, Optional ByVal strPrm1 As String = "", _
        Optional ByVal strPrm2 As String = "", Optional ByVal strPrm3 As String = "", Optional ByVal strPrm4 As String = "", _
        Optional ByVal strPrm5 As String = "") As String()
            Dim ColnEntVar() As Collection = Nothing, dsReq As DataSet = Nothing, StrErrMsg As String = "", strCode As String = ""
            If strXML.TrimStart().StartsWith("<WELNONO") Then
                objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsReq, StrErrMsg)
            Else
                dsReq = objTTDepr.FnXMLToDS(strXML)
            End If
            Dim dsRule As DataSet = DataSvc.ExecuteDataSet(strUnqID, "SELECT TblName, FldName, MsgCode, MsgParam FROM TTBRRule WHERE MnuId = @p0 AND OprtnTag = @p1", strMnuID, strOprtn)
            For Each drRule As DataRow In dsRule.Tables(0).Rows
                Dim strVal As String = ""
                If dsReq.Tables.Contains(drRule("TblName")) AndAlso dsReq.Tables(drRule("TblName")).Columns.Contains(drRule("FldName")) AndAlso dsReq.Tables(drRule("TblName")).Rows.Count > 0 Then
                    strVal = Trim(Convert.ToString(dsReq.Tables(drRule("TblName")).Rows(0)(drRule("FldName"))))
                End If
                If strVal = "" OrElse strVal = "0" Then
                    strCode = drRule("MsgCode")
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strCode, "Validations", objTTDepr.FNReadResource(strCode, strLang, "MSG"), Convert.ToString(drRule("MsgParam")))
                End If
            Next
            Return New String() {IIf(strCode = "", "-1", "0"), objXMLMsg.FuncSetXMLString(ColnEntVar, dsReq, StrErrMsg), strCode}
        End Function
    End Class
End Namespace
