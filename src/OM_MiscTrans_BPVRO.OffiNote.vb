Partial Public Class OM_MiscTrans_BPVRO

    ' Keeps the voucher's office-note attachment (the header's Attach) on confirm (NC), modify (MC)
    ' and approve (A), inside the screen's transaction.
    Private Sub FnInsertOffiNoteAttch(ByVal strHdrXml As String, ByVal strMnuID As String, ByVal AllowOverride As Boolean)
        objDAL.FnInsertOffiNoteAttch(strUnqID, strHdrXml, strMnuID, strOPRTN, strUsrID, strLogDtTime)
    End Sub

End Class
