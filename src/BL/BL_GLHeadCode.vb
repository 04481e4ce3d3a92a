Namespace Global.WELNONO.FAS.BL
    ' The key checks of a GL head. Each answers "-1" with the reply, or "0" with the reply
    ' carrying the refusing message.
    Public Class BL_GLHeadCode
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String
        Dim objXMLMsg As New TTXMLMessage.clsXMLMessage
        Dim objTTDepr As New TTDeveloper.StrManip
        Dim objBSyGen As New clsWELNONOGEN

        ' N: a given GLHeadId must be new. V, M: the GLHeadId is required.
        Public Function FnKeyValdtion(ByVal XMLStr As String) As String()
            Return FnCheck(XMLStr, False)
        End Function
        ' NC, GC: a new GLHeadId, and a parent that exists (or the head itself, at the top
        ' level). MC: the GLHeadId is required.
        Public Function FnKeyFiledValdtion(ByVal XMLStr As String) As String()
            Return FnCheck(XMLStr, True)
        End Function

        Private Function FnCheck(ByVal XMLStr As String, ByVal blnConfirm As Boolean) As String()
            Dim ColnEntVar() As Collection = Nothing, dsOM As DataSet = Nothing, StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, ScrXmlSchema)
            Dim strOPRTN As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            Dim strUnqID As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId") & objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId") & objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            Dim drHead As DataRow = dsOM.Tables("FAS_tGLHead").Rows(0)
            Dim strGLHead As String = Trim(drHead("GLHeadId"))
            Dim strTop As String = Trim(drHead("TopLvlHeadId"))
            Dim blnNew As Boolean = strOPRTN = "N" OrElse strOPRTN = "NC" OrElse strOPRTN = "GC"
            Dim strCode As String = ""
            If strGLHead = "" Then
                If blnConfirm OrElse Not blnNew Then strCode = "V001"
            ElseIf blnNew AndAlso DataSvc.ExecuteScalar(strUnqID, "SELECT 1 FROM FAS_tGLHead WHERE GLHeadId = @p0", strGLHead) IsNot Nothing Then
                strCode = "V003"
            ElseIf blnConfirm AndAlso blnNew AndAlso strTop <> strGLHead AndAlso DataSvc.ExecuteScalar(strUnqID, "SELECT 1 FROM FAS_tGLHead WHERE GLHeadId = @p0", strTop) Is Nothing Then
                strCode = "V004"
            End If
            If strCode <> "" Then StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strCode, "Validations", objTTDepr.FNReadResource(strCode, "en-US", "MSG"))
            Return New String() {IIf(strCode = "", "-1", "0"), objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg), strCode}
        End Function
    End Class
End Namespace
