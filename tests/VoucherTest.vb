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
    ' Voucher 1, queued, through strClass with strRequest: its status as viewed (V), then every
    ' line deleted and entered again in one modification (MC), the lines' serials after it, and
    ' its status as fetched from the queue (U). The new lines take the bulk screens' EMI choice
    ' (CBOEMI), which V does not show.
    Protected Shared Function EnterLinesAgain(ByVal strClass As String, ByVal strRequest As String) As String
        Dim arrRtn() As String = Screen(strClass, "FnFetchFrmDB", Again(strRequest, "evOprtnTag", "V", "FASTxnID", "1"))
        Dim strOut As String = Pick(arrRtn(1), "//evRecStatus")
        Dim xmlGrid As New XmlDocument
        xmlGrid.LoadXml(Pick(arrRtn(1), "//TranDet_GrdXml"))
        Dim strDelRows As String = ""
        For Each xmlLine As XmlElement In xmlGrid.SelectNodes("//ITEMDET")
            strDelRows = strDelRows & xmlLine.OuterXml
            xmlLine.SetAttribute("TxnInsGrpSlNo", "")
            xmlLine.SetAttribute("TxnIDHdr", "")
            xmlLine.SetAttribute("GrdRecStatus", "MI")
            xmlLine.SetAttribute("CBOEMI", "N")
        Next
        arrRtn = Screen(strClass, "FnFetchFrmDB", Again(strRequest, "evOprtnTag", "M", "FASTxnID", "1"))
        arrRtn = Screen(strClass, "FnSetToDB", Again(arrRtn(1), "evOprtnTag", "MC", "TranDet_GrdXml", xmlGrid.OuterXml, "TranDet_DelRows", strDelRows), "False")
        strOut = strOut & " " & arrRtn(0) & " " & Sql("SELECT GROUP_CONCAT(TxnInsGrpSlNo, ' ') FROM (SELECT TxnInsGrpSlNo FROM INT_tMiscTxnDet WHERE FASTxnID = '1' ORDER BY TxnInsGrpSlNo)")
        arrRtn = Screen(strClass, "FnFetchFrmDB", Again(strRequest, "evOprtnTag", "U", "evUsrId", "CHECKER1", "HDU_PK_ID", strKey))
        Return strOut & " " & Pick(arrRtn(1), "//evRecStatus")
    End Function
    ' The number of lines in a grid's XML text.
    Protected Shared Function Lines(ByVal strGridXml As String) As Integer
        Return New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(strGridXml).Tables(0).Rows.Count
    End Function
    Protected Shared Function Count(ByVal strSql As String) As Long
        Return CLng(Sql(strSql))
    End Function
End Class
