' Stand-in for the framework's WELNONOFRW.FRW.TTDraft (not available): drafts of a screen kept
' whole as XML in the table TTDraft, keyed by DraftID.
Namespace WELNONOFRW.FRW.TTDraft
    Public Class DAL_Draft
        Private objTTDepr As New TTDeveloper.StrManip
        ' Answers the new DraftID in element 1.
        Public Function FnInsertDraft(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMVal As String, _
        ByVal strOprBrID As String, ByVal strDispFld As String, ByVal strXML As String, ByVal strUsrID As String, _
        ByVal strLogDt As String) As String()
            DataSvc.ExecuteNonQuery(strUnqID, "INSERT INTO TTDraft (MnuId, ScrMVal, OprBrId, DispFld, XmlStr, CrtdBy, CrtdDt) " & _
                                    "VALUES (@p0,@p1,@p2,@p3,@p4,@p5,@p6)", _
                                    strMnuID, strScrMVal, strOprBrID, strDispFld, strXML, strUsrID, strLogDt)
            Return New String() {"-1", CStr(DataSvc.ExecuteScalar(strUnqID, "SELECT last_insert_rowid()")), ""}
        End Function
        Public Function FnUpdateDraft(ByVal strUnqID As String, ByVal strDraftID As String, ByVal strDispFld As String, _
        ByVal strXML As String, ByVal strUsrID As String, ByVal strLogDt As String) As String()
            Dim intRows As Integer = DataSvc.ExecuteNonQuery(strUnqID, _
                                    "UPDATE TTDraft SET DispFld=@p1, XmlStr=@p2, CrtdBy=@p3, CrtdDt=@p4 WHERE DraftID=@p0", _
                                    strDraftID, strDispFld, strXML, strUsrID, strLogDt)
            Return New String() {IIf(intRows > 0, "-1", "0"), strDraftID, ""}
        End Function
        Public Function FnGetDraft(ByVal strUnqID As String, ByVal strDraftID As String) As String()
            Dim dsDraft As DataSet = DataSvc.ExecuteDataSet(strUnqID, "SELECT XmlStr, DraftID, MnuId, ScrMVal, OprBrId, DispFld, CrtdBy, CrtdDt FROM TTDraft WHERE DraftID=@p0", strDraftID)
            If dsDraft.Tables(0).Rows.Count = 0 Then Return New String() {"0", "", ""}
            Return New String() {"-1", objTTDepr.FnDSToXML(dsDraft), ""}
        End Function
        Public Function FnDeleteDraft(ByVal strUnqID As String, ByVal strDraftID As String) As String()
            Dim intRows As Integer = DataSvc.ExecuteNonQuery(strUnqID, "DELETE FROM TTDraft WHERE DraftID=@p0", strDraftID)
            Return New String() {IIf(intRows > 0, "-1", "0"), "", ""}
        End Function
    End Class
End Namespace
