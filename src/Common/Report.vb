Namespace Global.WELNONO.DAL_Reports
    Public Class DAL_Report
        Dim objTTDepr As New TTDeveloper.StrManip
        ' A report's parameters in their order (TTRptParam): ParameterName, ParamTblName,
        ' ParameterField, ParamSection, ParamValue; "0" for a report without any.
        Public Function FnGetParamByOrder(ByVal strUnqID As String, ByVal strRptID As String) As String()
            Dim dsParam As DataSet = DataSvc.ExecuteDataSet(strUnqID, "SELECT ParameterName, ParamTblName, ParameterField, ParamSection, ParamValue " & _
                                                            "FROM TTRptParam WHERE RptId = @p0 ORDER BY SortNo", strRptID)
            If dsParam.Tables(0).Rows.Count = 0 Then Return New String() {"0", "", ""}
            Return New String() {"-1", objTTDepr.FnDSToXML(dsParam), ""}
        End Function
    End Class
End Namespace

Namespace Global.WELNONO.OM_Reports
    Public Class Report
        ' The report's URL on the report server (setting WELNONO_REPORTURL, else
        ' http://localhost/reports): the report's path (TTReport, else its Id) and the parameters
        ' ("Name=value" or "Name") in their order, values escaped.
        Public Function ViewReport(ByVal strUnqID As String, ByVal strRptID As String, ByVal strUsrID As String, ByVal arrParams() As String, _
        Optional ByVal objPrm1 As Object = Nothing, Optional ByVal objPrm2 As Object = Nothing) As String
            Dim strBase As String = Environment.GetEnvironmentVariable("WELNONO_REPORTURL")
            If strBase = "" Then strBase = "http://localhost/reports"
            Dim strPath As String = Convert.ToString(DataSvc.ExecuteScalar(strUnqID, "SELECT RptPath FROM TTReport WHERE RptId = @p0", strRptID))
            If strPath = "" Then strPath = strRptID
            Dim lstParams As New List(Of String)
            For Each strParam As String In arrParams
                Dim intEq As Integer = strParam.IndexOf("=")
                If intEq < 0 Then
                    lstParams.Add(Uri.EscapeDataString(strParam))
                Else
                    lstParams.Add(Uri.EscapeDataString(strParam.Substring(0, intEq)) & "=" & Uri.EscapeDataString(strParam.Substring(intEq + 1)))
                End If
            Next
            Return strBase.TrimEnd("/"c) & "/" & strPath & "?" & String.Join("&", lstParams)
        End Function
    End Class
End Namespace
