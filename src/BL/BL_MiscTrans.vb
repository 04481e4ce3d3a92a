Namespace Global.WELNONO.FAS.BL
    ' The voucher's own checks. Each answers "-1" with the reply, or "0" with the reply carrying
    ' the refusing message and its code in element 2. A BL_MiscTrans_X inherits these.
    Public Class BL_MiscTrans
        ''' <summary>
        ''' Both checks pass this to every parse of the request.
        ''' </summary>
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String
        Protected objXMLMsg As New TTXMLMessage.clsXMLMessage
        Protected objTTDepr As New TTDeveloper.StrManip
        Protected objBSyGen As New clsWELNONOGEN

        ' V, M: the voucher number (FASTxnID) is required.
        Public Function FnKeyFiledValdtion(ByVal strUnqID As String, ByVal XMLStr As String) As String()
            Dim ColnEntVar() As Collection = Nothing, dsOM As DataSet = Nothing, StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, ScrXmlSchema)
            Dim strOPRTN As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            ' Row 0 must exist; its FASTxnID is trimmed before the test.
            Dim strTxnID As String = Trim(dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("FASTxnID"))
            Dim strCode As String = ""
            ' Only V and M require the number, and "0" counts as missing: V with " 0 " trims to
            ' "0" and gives V002, while N with an empty number passes.
            If (strOPRTN = "V" OrElse strOPRTN = "M") AndAlso (strTxnID = "" OrElse strTxnID = "0") Then strCode = "V002"
            Return FnAnswer(ColnEntVar, dsOM, StrErrMsg, strCode, "Voucher number")
        End Function
        ' NC, MC, GC: the voucher has lines (TranDet_GrdXml), and its debits (DrAmt of Debit
        ' lines) equal its credits (CrAmt of Credit lines).
        Public Function FnRecordValdtion(ByVal strUnqID As String, ByVal XMLStr As String) As String()
            Dim ColnEntVar() As Collection = Nothing, dsOM As DataSet = Nothing, StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, ScrXmlSchema)
            ' The line grid arrives as XML inside TBLCONTROL, and its first table holds one row
            ' per line.
            Dim dsLines As DataSet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml"))
            Dim strCode As String = ""
            If dsLines.Tables.Count = 0 OrElse dsLines.Tables(0).Rows.Count = 0 Then
                strCode = "V005"
            Else
                Dim decDr As Decimal = 0, decCr As Decimal = 0
                For Each drLine As DataRow In dsLines.Tables(0).Rows
                    ' Any TxnType other than "Debit" is added from CrAmt, so for Debit 100, Credit
                    ' 60, Credit 40 both sides are 100 and the check passes; with a last credit of
                    ' 30, 100 <> 90 gives V006.
                    If drLine("TxnType") = "Debit" Then decDr += FnAmt(drLine("DrAmt")) Else decCr += FnAmt(drLine("CrAmt"))
                Next
                If decDr <> decCr Then strCode = "V006"
            End If
            Return FnAnswer(ColnEntVar, dsOM, StrErrMsg, strCode, "")
        End Function

        ''' <summary>
        ''' Blank text, and DBNull (which Convert.ToString turns into ""), count as 0; non-numeric
        ''' text makes CDec throw.
        ''' </summary>
        Protected Shared Function FnAmt(ByVal objAmt As Object) As Decimal
            If Trim(Convert.ToString(objAmt)) = "" Then
                Return 0D
            Else
                Return CDec(objAmt)
            End If
        End Function
        Protected Function FnAnswer(ByVal ColnEntVar() As Collection, ByVal dsOM As DataSet, ByVal StrErrMsg As String, ByVal strCode As String, ByVal strParam As String) As String()
            ' The en-US resource text of the code goes under "Validations", with strParam for the
            ' message to use.
            If strCode <> "" Then StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strCode, "Validations", objTTDepr.FNReadResource(strCode, "en-US", "MSG"), strParam)
            ' The reply XML is always rebuilt, so messages already in the request pass through
            ' even when this check adds none.
            Return New String() {IIf(strCode = "", "-1", "0"), objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg), strCode}
        End Function
    End Class
End Namespace
