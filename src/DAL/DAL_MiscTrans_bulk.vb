Namespace Global.WELNONO.FAS.DAL
    ' The bulk vouchers (journal, bank receipt, cash receipt): the voucher's members and, on
    ' approval, the adjustment of the pre-advance payment the voucher names.
    Public Class DAL_MiscTrans_bulk
        Inherits DAL_MiscTrans

        ' A (strPreAdvID from the header's preadvpay, "" for none): the voucher's total (its debit
        ' lines of strDet, MiscTxnDet rows) is adjusted against the open pre-advance payment, up to
        ' what is outstanding, and the adjustment recorded; the payment closes when nothing is left.
        ' Answers "-1" with "0" in element 2 when there is nothing to adjust, else the adjustment's
        ' text (the parameter of message P042); "0" with message V600 for a payment not open.
        Public Function FnPreAdvancePayement(ByVal strUnqID As String, ByVal strHdr As String, ByVal strDet As String, ByVal strOprtn As String, ByVal strPreAdvID As String) As String()
            strPreAdvID = Trim(strPreAdvID)
            If strPreAdvID = "" Then Return New String() {"-1", "", "0"}
            Dim drHdr As DataRow = objTTDepr.FnXMLToDS(strHdr).Tables(0).Rows(0)
            Dim dsPay As DataSet = DataSvc.ExecuteDataSet(strUnqID, "SELECT Amount - AdjAmt AS Outstanding FROM FAS_tPreAdvPay " & _
                                                          "WHERE PreAdvId = @p0 AND BrId = @p1 AND Status = 'O'", strPreAdvID, drHdr("OprBrID"))
            If dsPay.Tables(0).Rows.Count = 0 Then
                Dim strMsg As String = objXMLMsg.FuncAppendMessage("", "V600", "Validations", objTTDepr.FNReadResource("V600", "en-US", "MSG"), strPreAdvID)
                Return New String() {"0", strMsg, "V600"}
            End If
            Dim decTotal As Decimal = 0
            For Each drDet As DataRow In objTTDepr.FnXMLToDS(strDet).Tables(0).Rows
                If drDet("TxnType") = "D" Then decTotal += CDec(drDet("TxnAmt"))
            Next
            Dim decAdj As Decimal = Math.Min(decTotal, CDec(dsPay.Tables(0).Rows(0)("Outstanding")))
            DataSvc.ExecuteNonQuery(strUnqID, "INSERT INTO FAS_tPreAdvAdj (PreAdvId, FASTxnID, Amount, AdjBy, AdjDt) VALUES (@p0, @p1, @p2, @p3, @p4)", _
                                    strPreAdvID, drHdr("FASTxnID"), decAdj, drHdr("LstApprvdBy"), drHdr("LstApprvdDt"))
            DataSvc.ExecuteNonQuery(strUnqID, "UPDATE FAS_tPreAdvPay SET AdjAmt = AdjAmt + @p1, " & _
                                    "Status = CASE WHEN Amount - AdjAmt - @p1 <= 0 THEN 'C' ELSE 'O' END WHERE PreAdvId = @p0", strPreAdvID, decAdj)
            Return New String() {"-1", "", "pre-advance payment " & strPreAdvID & " adjusted by " & decAdj & ", " & (CDec(dsPay.Tables(0).Rows(0)("Outstanding")) - decAdj) & " outstanding"}
        End Function
    End Class
    Public Class DAL_MiscTrans_BRV_bulk
        Inherits DAL_MiscTrans_bulk
    End Class
    Public Class DAL_MiscTrans_CRV_bulk
        Inherits DAL_MiscTrans_bulk
    End Class
End Namespace
