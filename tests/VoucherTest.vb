' The voucher screens' tests share these: a screen's answer, the checker's approval or rejection of
' a queued voucher, and counts.
Public MustInherit Class VoucherTest
    Inherits ScreenTest

    ' Voucher 1's key in the authorisation queue.
    Protected Const strKey As String = "0|1|15-Dec-2026"

    Protected Shared Function Screen(ByVal strClass As String, ByVal strEntry As String, ByVal strRequest As String, ByVal ParamArray arrExtra() As String) As String()
        Return CType(CallScreen(strClass, strEntry, strRequest, arrExtra), String())
    End Function
    ' CHECKER1 fetches the queued voucher strID (U) with strRequest and answers it with strTag (A or R).
    Protected Shared Function Check(ByVal strClass As String, ByVal strRequest As String, ByVal strTag As String, Optional ByVal strID As String = "1") As String()
        Dim arrQueued() As String = Screen(strClass, "FnFetchFrmDB", Again(strRequest, "evOprtnTag", "U", "evUsrId", "CHECKER1", "evDateTime", "2026121511000" & strID, "HDU_PK_ID", "0|" & strID & "|15-Dec-2026"))
        Return Screen(strClass, "FnSetToDB", Again(arrQueued(1), "evOprtnTag", strTag), "False")
    End Function
    ' The number of lines in a grid's XML text.
    Protected Shared Function Lines(ByVal strGridXml As String) As Integer
        Return New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(strGridXml).Tables(0).Rows.Count
    End Function
    Protected Shared Function Count(ByVal strSql As String) As Long
        Return CLng(Sql(strSql))
    End Function
End Class
