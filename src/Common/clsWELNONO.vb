Namespace Global.WELNONO.DAL_WELNONO
    Public Class clsWELNONO
        Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
        ' The drop-down list of a purpose: currencies (CY), GL head categories (HDCTG), else the
        ' items of that purpose in TTListItem (TXNTYP, TSKTY, FREQ, ...).
        Public Function FnRtnListItem(ByVal strUnqID As String, ByVal strPurpose As String, ByVal colRtnFld As Collection, ByVal colParam As Collection) As DataSet
            Select Case strPurpose
                Case "CY"
                    Return DataSvc.ExecuteDataSet(strUnqID, "SELECT CyId AS ItemId, CyName AS ItemText FROM COM_tCurrency ORDER BY CyId")
                Case "HDCTG"
                    Return DataSvc.ExecuteDataSet(strUnqID, "SELECT CatgId AS ItemId, CatgName AS ItemText FROM FAS_tGLCatgMst ORDER BY CatgId")
                Case Else
                    Return DataSvc.ExecuteDataSet(strUnqID, "SELECT ItemId, ItemText FROM TTListItem WHERE Purpose=@p0 ORDER BY SortNo", strPurpose)
            End Select
        End Function
        ' Puts the record's status into the entity variables: evRecStatus "Unauthorised" or
        ' "Rejected" while the record waits in the authorisation queue, else "Authorised"; with the
        ' queue entry's maker or modifier and date.
        Public Sub FnReturnRecStatusEnt(ByVal strUnqID As String, ByVal strLang As String, ByVal strMnuID As String, ByVal strScrMVal As String, _
        ByRef ColnEntVar() As Collection, ByVal strOprtn As String, ByVal strOprBrID As String, ByVal strFlag1 As String, _
        ByVal strFlag2 As String)
            Dim dsEntry As DataSet = DataSvc.ExecuteDataSet(strUnqID, "SELECT Status, CrtdBy, CrtdDt, LstModBy, LstModDt FROM TTUnAuth WHERE MnuId=@p0 AND ScrMVal=@p1", strMnuID, strScrMVal)
            If dsEntry.Tables(0).Rows.Count = 0 Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evRecStatus", "Authorised")
            Else
                Dim drEntry As DataRow = dsEntry.Tables(0).Rows(0)
                objBSyGen.FnChngEntColValues(ColnEntVar, "evRecStatus", IIf(drEntry("Status") = "R", "Rejected", "Unauthorised"))
                objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", IIf(IsDBNull(drEntry("LstModBy")), drEntry("CrtdBy"), drEntry("LstModBy")))
                objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", IIf(IsDBNull(drEntry("LstModDt")), drEntry("CrtdDt"), drEntry("LstModDt")))
            End If
        End Sub
    End Class
End Namespace
