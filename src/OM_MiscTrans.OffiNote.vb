Imports TTDataAccess.FRW.TTDataAccess
Partial Public Class OM_MiscTrans

    ' Keeps the voucher's office-note attachment (the header's Attach) in INT_tOffiNoteAttch, on
    ' confirm (NC), modify (MC) and approve (A), inside the screen's transaction; a voucher without
    ' one keeps none.
    Private Sub FnInsertOffiNoteAttch(ByVal strHdrXml As String, ByVal strMnuID As String, ByVal AllowOverride As Boolean)
        Dim dsHdr As DataSet
        Try
            dsHdr = objTTDepr.FnXMLToDS(strHdrXml, "")
            With dsHdr.Tables(0).Rows(0)
                If dsHdr.Tables(0).Columns.Contains("Attach") AndAlso Trim(.Item("Attach")) <> "" Then
                    DataSvc.ExecuteNonQuery(strUnqID, "INSERT OR REPLACE INTO INT_tOffiNoteAttch (FASTxnID, MnuId, Attach, Approve, LstBy, LstDt) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)", .Item("FASTxnID"), strMnuID, .Item("Attach"), If(strOPRTN = "A", "Y", "N"), strUsrID, strLogDtTime)
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Sub

End Class
