Namespace Global.WELNONO.FAS.BL
    ' The operation tags of the ready-for-EOD screen and the check of its key fields.
    Public Class BL_ReadyForEOD
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String
        Dim objXMLMsg As New TTXMLMessage.clsXMLMessage
        Dim objTTDepr As New TTDeveloper.StrManip
        Dim objBSyGen As New clsWELNONOGEN

        ' The evOprtnTag values the screen compares with: FnFetchFrmDB answers N, R and U with
        ' the screen; FnSetToDB runs the checks for E.
        Public Class EnumOperation
            Public Const Normal As String = "N"
            Public Const Verify As String = "V"
            Public Const Authorise As String = "A"
            Public Const Hold As String = "H"
            Public Const Reopen As String = "R"
            Public Const Unauthorise As String = "U"
            Public Const edit As String = "E"
        End Class

        ' TBLCONTROL must name the branch, the business date and the frequency. Answers "-1" with
        ' the reply, or "0" with the reply carrying V002 for the first one missing.
        Public Function FnKeyFiledValdtion(ByVal strUnqID As String, ByVal XMLStr As String) As String()
            Dim ColnEntVar() As Collection = Nothing, dsOM As DataSet = Nothing, StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, ScrXmlSchema)
            Dim drCtrl As DataRow = dsOM.Tables("TBLCONTROL").Rows(0)
            Dim arrFlds() As String = {"BrId", "BusnsDt", "Freq"}
            Dim arrNames() As String = {"Branch", "Business date", "Frequency"}
            For i As Integer = 0 To arrFlds.GetUpperBound(0)
                If Trim(Convert.ToString(drCtrl(arrFlds(i)))) = "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", objTTDepr.FNReadResource("V002", "en-US", "MSG"), arrNames(i))
                    Return New String() {"0", objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg), "V002"}
                End If
            Next
            Return New String() {"-1", objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg), ""}
        End Function
    End Class
End Namespace
