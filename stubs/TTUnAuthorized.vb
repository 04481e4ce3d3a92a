' Stand-in for the framework's WELNONOFRW.FRW.TTUnAuthorized (not available): the maker-checker
' queue, table TTUnAuth, one entry per menu and record key (ScrMVal); TTMenu.ApprvReqd tells
' whether a menu's records need approval.
Namespace WELNONOFRW.FRW.TTUnAuthorized
    Public Class TTUnAuthorized
        Private objTTDepr As New TTDeveloper.StrManip
        Private Const strEntry As String = "SELECT XmlStr, KeyID, MnuId, ScrMVal, OprBrId, DispFld, Status, CrtdBy, CrtdDt, LstModBy, LstModDt FROM TTUnAuth "
        Public Sub FuncInitComp()
        End Sub
        ' "-1" when the menu's records need approval, "0" when they are approved at once.
        Public Function FnChkApprv(ByVal strUnqID As String, ByVal strMnuID As String) As String()
            Dim objReqd As Object = DataSvc.ExecuteScalar(strUnqID, "SELECT ApprvReqd FROM TTMenu WHERE MnuId=@p0", strMnuID)
            Return New String() {IIf(Convert.ToString(objReqd) = "N", "0", "-1"), "", ""}
        End Function
        Public Function FnInsertUnAuth(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMVal As String, _
        ByVal strOprBrID As String, ByVal strDispFld As String, ByVal strUsrID As String, ByVal strLogDt As String, _
        ByVal strXML As String) As String()
            DataSvc.ExecuteNonQuery(strUnqID, "INSERT INTO TTUnAuth (MnuId, ScrMVal, OprBrId, DispFld, XmlStr, Status, CrtdBy, CrtdDt) " & _
                                    "VALUES (@p0,@p1,@p2,@p3,@p4,'U',@p5,@p6)", _
                                    strMnuID, strScrMVal, strOprBrID, strDispFld, strXML, strUsrID, strLogDt)
            Return New String() {"-1", CStr(DataSvc.ExecuteScalar(strUnqID, "SELECT last_insert_rowid()")), ""}
        End Function
        ' A modified entry waits for approval again.
        Public Function FnUpdateUnAuth(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMVal As String, _
        ByVal strOprBrID As String, ByVal strDispFld As String, ByVal strXML As String, ByVal strModBy As String, _
        ByVal strModDt As String) As String()
            Dim intRows As Integer = DataSvc.ExecuteNonQuery(strUnqID, _
                                    "UPDATE TTUnAuth SET DispFld=@p2, XmlStr=@p3, Status='U', LstModBy=@p4, LstModDt=@p5 " & _
                                    "WHERE MnuId=@p0 AND ScrMVal=@p1", _
                                    strMnuID, strScrMVal, strDispFld, strXML, strModBy, strModDt)
            Return New String() {IIf(intRows > 0, "-1", "0"), "", ""}
        End Function
        Public Function FnFetchFrmUnAuth(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strOprBrID As String) As String()
            Return FnAnswer(DataSvc.ExecuteDataSet(strUnqID, strEntry & "WHERE MnuId=@p0 AND ScrMVal=@p1", strMnuID, strScrMVal))
        End Function
        ' The queued copy of a record, by its key (HDU_PK_ID).
        Public Function FnGETUnAuth(ByVal strUnqID As String, ByVal strKeyID As String) As String()
            Return FnAnswer(DataSvc.ExecuteDataSet(strUnqID, strEntry & "WHERE ScrMVal=@p0 ORDER BY KeyID DESC", strKeyID))
        End Function
        Private Function FnAnswer(ByVal dsEntry As DataSet) As String()
            If dsEntry.Tables(0).Rows.Count = 0 Then Return New String() {"0", "", ""}
            Return New String() {"-1", objTTDepr.FnDSToXML(dsEntry), ""}
        End Function
        ' "1" approved, with the stored XML and the approval stamps; "3" the approver made or last
        ' modified the record; "4" no entry waits for approval.
        Public Function FnApprove(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMVal As String, _
        ByVal strOprBrID As String, ByVal strUsrID As String, ByVal strLogDt As String) As String()
            Dim dsEntry As DataSet = DataSvc.ExecuteDataSet(strUnqID, _
                                    "SELECT XmlStr, @p2 AS LSTAPPRVDBY, @p3 AS LSTAPPRVDDT, 'Y' AS APPROVE, 'N' AS REJECT, " & _
                                    "'N' AS SENDTOEDIT, CrtdBy, LstModBy FROM TTUnAuth WHERE MnuId=@p0 AND ScrMVal=@p1 AND Status='U'", _
                                    strMnuID, strScrMVal, strUsrID, strLogDt)
            If dsEntry.Tables(0).Rows.Count = 0 Then Return New String() {"4", "", ""}
            Dim drEntry As DataRow = dsEntry.Tables(0).Rows(0)
            If IIf(Convert.ToString(drEntry("LstModBy")) <> "", drEntry("LstModBy"), drEntry("CrtdBy")) = strUsrID Then Return New String() {"3", "", ""}
            dsEntry.Tables(0).Columns.Remove("CrtdBy")
            dsEntry.Tables(0).Columns.Remove("LstModBy")
            Return New String() {"1", objTTDepr.FnDSToXML(dsEntry), ""}
        End Function
        ' A rejected entry stays, sent back to its maker for editing.
        Public Function FnReject(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strOprBrID As String) As String()
            Dim intRows As Integer = DataSvc.ExecuteNonQuery(strUnqID, "UPDATE TTUnAuth SET Status='R' WHERE MnuId=@p0 AND ScrMVal=@p1 AND Status='U'", strMnuID, strScrMVal)
            Return New String() {IIf(intRows > 0, "-1", "0"), "", ""}
        End Function
        Public Function FnDeleteUnAuth(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strOprBrID As String) As String()
            Dim intRows As Integer = DataSvc.ExecuteNonQuery(strUnqID, "DELETE FROM TTUnAuth WHERE MnuId=@p0 AND ScrMVal=@p1", strMnuID, strScrMVal)
            Return New String() {IIf(intRows > 0, "-1", "0"), "", ""}
        End Function
        ' Deletes whatever the queue holds for the record; none is no failure.
        Public Function FnDelUnAuthRecs(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strLang As String) As String()
            DataSvc.ExecuteNonQuery(strUnqID, "DELETE FROM TTUnAuth WHERE MnuId=@p0 AND ScrMVal=@p1", strMnuID, strScrMVal)
            Return New String() {"-1", "", ""}
        End Function
    End Class
End Namespace
