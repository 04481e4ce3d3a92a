Namespace Global.WELNONO.FAS.DAL
    ' Vouchers: the header in INT_tMiscTxnHdr and the lines in INT_tMiscTxnDet, written from the
    ' attribute XML the voucher screens build (MiscTxnHdr / MiscTxnDet rows), their approve,
    ' reject and send-to-edit state, and the look-ups the screens make. A DAL_MiscTrans_X inherits
    ' these and adds only its own screen's members.
    Public Class DAL_MiscTrans
        Protected objTTDepr As New TTDeveloper.StrManip
        Protected objXMLMsg As New TTXMLMessage.clsXMLMessage
        ' A voucher's lines as the screens' grid holds them (ITEMDET rows).
        Protected Const strGridSel As String = "SELECT d.FASTxnID, h.BusnDt, CAST(d.TxnInsGrpSlNo AS TEXT) AS TxnInsGrpSlNo, " & _
            "d.TxnID AS TxnIDHdr, d.BrId AS BrID, d.PrdId AS PrdID, COALESCE(d.AcctId, '') AS AcctID, d.GlHeadId AS GLHeadID, " & _
            "CASE d.TxnType WHEN 'D' THEN 'Debit' ELSE 'Credit' END AS TxnType, " & _
            "CASE d.TxnType WHEN 'D' THEN d.TxnAmt ELSE 0 END AS DrAmt, CASE d.TxnType WHEN 'D' THEN 0 ELSE d.TxnAmt END AS CrAmt, " & _
            "d.TxnCyID, COALESCE(d.ValueDt, '') AS ValueDt, COALESCE(d.Narration, '') AS Narration, COALESCE(d.OptnTypeID, '') AS OptnTypeID, " & _
            "'' AS BOID, '' AS TTNDAcctlsas, 'U' AS GrdRecStatus " & _
            "FROM INT_tMiscTxnDet d JOIN INT_tMiscTxnHdr h ON h.FASTxnID = d.FASTxnID WHERE d.FASTxnID = @p0 ORDER BY d.TxnInsGrpSlNo"

        Protected Function FnAnswer(ByVal dsRtn As DataSet) As String()
            If dsRtn.Tables(0).Rows.Count = 0 Then Return New String() {"0", "", ""}
            Return New String() {"-1", objTTDepr.FnDSToXML(dsRtn), ""}
        End Function
        Protected Function FnValue(ByVal drRow As DataRow, ByVal strCol As String) As Object
            If Not drRow.Table.Columns.Contains(strCol) Then Return Nothing
            If Convert.ToString(drRow(strCol)) = "" Then Return Nothing
            Return drRow(strCol)
        End Function
        Private Function FnHdrRow(ByVal strHdr As String) As DataRow
            Dim drHdr As DataRow = objTTDepr.FnXMLToDS(strHdr).Tables(0).Rows(0)
            If Not drHdr.Table.Columns.Contains("BrID") And drHdr.Table.Columns.Contains("OprBrID") Then
                drHdr.Table.Columns("OprBrID").ColumnName = "BrID"
            End If
            Return drHdr
        End Function
        Private Function FnMsgs(ByVal Xmlstr As String) As String
            Dim ColnEntVar() As Collection = Nothing
            Dim dsReq As DataSet = Nothing
            Dim StrErrMsg As String = ""
            If Xmlstr <> "" Then objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsReq, StrErrMsg)
            Return StrErrMsg
        End Function
        Private Function FnMsg(ByVal StrErrMsg As String, ByVal strCode As String, Optional ByVal strParam As String = "") As String
            Return objXMLMsg.FuncAppendMessage(StrErrMsg, strCode, "PROCESS", objTTDepr.FNReadResource(strCode, "en-US", "MSG"), strParam)
        End Function

        ' The fields of a row the screens hand over, each kept in the column of its own name: all but
        ' the grid's row state (GrdRecStatus) and HdrUnqID, an empty one as Nothing. A field colFlds
        ' holds a value for already keeps it.
        Public Shared Sub FnAddFields(ByVal colFlds As Dictionary(Of String, Object), ByVal drRow As DataRow)
            For Each dcCol As DataColumn In drRow.Table.Columns
                Dim strCol As String = dcCol.ColumnName
                If strCol <> "GrdRecStatus" And strCol <> "HdrUnqID" Then
                    If Not colFlds.ContainsKey(strCol) Then colFlds.Add(strCol, Nothing)
                    If colFlds(strCol) Is Nothing And Convert.ToString(drRow(dcCol)) <> "" Then colFlds(strCol) = drRow(dcCol)
                End If
            Next
        End Sub
        Public Shared Function FnNewFields() As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        End Function
        ' strVerb ("INSERT", "INSERT OR REPLACE") INTO strTable the fields, as @p0, @p1, ... in their order.
        Public Shared Function FnInsertSql(ByVal strVerb As String, ByVal strTable As String, ByVal colFlds As Dictionary(Of String, Object)) As String
            Dim strCols As String = ""
            Dim strParams As String = ""
            Dim intParam As Integer = 0
            For Each strCol As String In colFlds.Keys
                If intParam > 0 Then
                    strCols = strCols & ", "
                    strParams = strParams & ", "
                End If
                strCols = strCols & strCol
                strParams = strParams & "@p" & intParam
                intParam = intParam + 1
            Next
            Return strVerb & " INTO " & strTable & " (" & strCols & ") VALUES (" & strParams & ")"
        End Function
        Public Shared Function FnValues(ByVal colFlds As Dictionary(Of String, Object)) As Object()
            Return New List(Of Object)(colFlds.Values).ToArray()
        End Function

        ' Writes the header (maker's stamps and state) and its lines; the message text is answered back.
        Public Overridable Function FnInsertMiscTran(ByVal strUnqID As String, ByVal strHdr As String, ByVal strDet As String, ByVal StrErrMsg As String, ByVal strMnuID As String, _
            ByVal strOprtn As String, ByVal strLang As String, ByVal Xmlstr As String) As String()
            Dim drHdr As DataRow = FnHdrRow(strHdr)
            Dim colFlds As Dictionary(Of String, Object) = FnNewFields()
            FnAddFields(colFlds, drHdr)
            DataSvc.ExecuteNonQuery(strUnqID, FnInsertSql("INSERT", "INT_tMiscTxnHdr", colFlds), FnValues(colFlds))
            FnSaveLines(strUnqID, drHdr("FASTxnID"), strDet, "")
            Return New String() {"-1", StrErrMsg, ""}
        End Function
        ' MC: the header's modification stamps and state, the lines as now (new ones added), the
        ' deleted lines (strDelXml, grid rows) removed.
        Public Overridable Function FnModifyMiscTran(ByVal strUnqID As String, ByVal strHdr As String, ByVal strDet As String, ByVal strDelXml As String, ByVal strMnuID As String, _
            ByVal strOprtn As String, ByVal strLang As String, ByVal Xmlstr As String) As String()
            Dim drHdr As DataRow = FnHdrRow(strHdr)
            If FnUpdHdr(strUnqID, drHdr, "") = 0 Then Return New String() {"0", FnMsg(FnMsgs(Xmlstr), "V017"), "V017"}
            FnSaveLines(strUnqID, drHdr("FASTxnID"), strDet, strDelXml)
            Return New String() {"-1", FnMsg(FnMsgs(Xmlstr), "P023", drHdr("FASTxnID")), ""}
        End Function
        ' A: the approval stamps; the voucher is approved.
        Public Function FnApproveMiscTran(ByVal strUnqID As String, ByVal strHdr As String, ByVal strDet As String, ByVal strDelXml As String, ByVal strMnuID As String, _
            ByVal strOprtn As String, ByVal strLang As String, ByVal Xmlstr As String) As String()
            If FnUpdHdr(strUnqID, FnHdrRow(strHdr), ", Approve = 'Y', Reject = 'N', SendToEdit = 'N'") = 0 Then
                Return New String() {"0", FnMsg(FnMsgs(Xmlstr), "V040"), "V040"}
            End If
            Return New String() {"-1", FnMsgs(Xmlstr), ""}
        End Function
        ' R: rejected and sent back to its maker for editing.
        Public Function FnRejectMiscTran(ByVal strUnqID As String, ByVal strHdr As String, ByVal strDet As String, ByVal strDelXml As String, ByVal strMnuID As String, _
            ByVal strOprtn As String, ByVal strLang As String, ByVal Xmlstr As String) As String()
            If FnUpdHdr(strUnqID, FnHdrRow(strHdr), ", Reject = 'Y', SendToEdit = 'Y'") = 0 Then
                Return New String() {"0", FnMsg(FnMsgs(Xmlstr), "V040"), "V040"}
            End If
            Return New String() {"-1", FnMsg(FnMsgs(Xmlstr), "P004"), ""}
        End Function
        ' Removes the voucher, its lines and its office-note attachment.
        Public Overridable Function FnDelMiscTxnMst(ByVal strUnqID As String, ByVal strFASTxnID As String, ByVal strLang As String, ByVal strOprBrID As String, ByVal strBusnsDt As String) As String()
            DataSvc.ExecuteNonQuery(strUnqID, "DELETE FROM INT_tMiscTxnDet WHERE FASTxnID = @p0; DELETE FROM INT_tOffiNoteAttch WHERE FASTxnID = @p0", strFASTxnID)
            If DataSvc.ExecuteNonQuery(strUnqID, "DELETE FROM INT_tMiscTxnHdr WHERE FASTxnID = @p0", strFASTxnID) = 0 Then
                Return New String() {"0", FnMsg("", "P019"), "P019"}
            End If
            Return New String() {"-1", "", ""}
        End Function
        ' The voucher's office-note attachment (the header's Attach) in INT_tOffiNoteAttch, approved
        ' as the voucher header the screen hands over is (its Approve); a voucher without one keeps none.
        Public Sub FnInsertOffiNoteAttch(ByVal strUnqID As String, ByVal strHdrXml As String, ByVal strMnuID As String, ByVal strOprtn As String, ByVal strUsrID As String, _
            ByVal strLogDtTime As String)
            Dim drHdr As DataRow = objTTDepr.FnXMLToDS(strHdrXml).Tables(0).Rows(0)
            If FnValue(drHdr, "Attach") Is Nothing Then Return
            DataSvc.ExecuteNonQuery(strUnqID, "INSERT OR REPLACE INTO INT_tOffiNoteAttch (FASTxnID, MnuId, Attach, Approve, LstBy, LstDt) " & _
                "VALUES (@p0, @p1, @p2, @p3, @p4, @p5)", drHdr("FASTxnID"), strMnuID, Trim(drHdr("Attach")), IIf(Convert.ToString(FnValue(drHdr, "Approve")) = "Y", "Y", "N"), strUsrID, strLogDtTime)
        End Sub
        ' "-1" while the voucher waits for approval.
        Public Function FnMiscTxnApprvdChk(ByVal strUnqID As String, ByVal strFASTxnID As String, ByVal strOprBrID As String, ByVal strBusnsDt As String) As String
            Return IIf(FnHdrFld(strUnqID, "Approve", strFASTxnID) = "N", "-1", "0")
        End Function
        ' "-1" while the voucher is open for editing by its maker.
        Public Function FnMiscTxnSendToEditChk(ByVal strUnqID As String, ByVal strFASTxnID As String, ByVal strOprBrID As String, ByVal strBusnsDt As String) As String
            Return IIf(FnHdrFld(strUnqID, "SendToEdit", strFASTxnID) = "Y", "-1", "0")
        End Function
        Public Function FnFetchRecStat(ByVal strUnqID As String, ByVal strFASTxnID As String, ByVal strBrID As String, ByVal strBusnsDt As String) As String()
            Return FnAnswer(DataSvc.ExecuteDataSet(strUnqID, "SELECT COALESCE(SendToEdit, '') AS SendToEdit, COALESCE(LstModBy, '') AS LstModBy, " & _
                "COALESCE(LstModDt, '') AS LstModDt FROM INT_tMiscTxnHdr WHERE FASTxnID = @p0", strFASTxnID))
        End Function
        Public Function FnFetchKeyDet(ByVal strUnqID As String, ByVal strFASTxnID As String) As DataSet
            Return DataSvc.ExecuteDataSet(strUnqID, "SELECT FASTxnID, BrID, IBTNo, BusnDt, Approve FROM INT_tMiscTxnHdr WHERE FASTxnID = @p0", strFASTxnID)
        End Function
        ' The voucher's reference for the branch: BrID/FASTxnID ("" for no voucher).
        Public Function FnFetchASLSRefNo(ByVal strUnqID As String, ByVal strFASTxnID As String, ByVal strOprBrID As String, ByVal strBusnsDt As String) As String
            Return Convert.ToString(DataSvc.ExecuteScalar(strUnqID, "SELECT BrID || '/' || FASTxnID FROM INT_tMiscTxnHdr WHERE FASTxnID = @p0", strFASTxnID))
        End Function
        ' A voucher's lines as grid rows (with FASTxnID and BusnDt). For M, "6" when the voucher is
        ' approved already and "0" while it waits for approval (its queued copy is the one to edit).
        Public Function FnMiscTran_Sel(ByVal strUnqID As String, ByVal strOprtn As String, ByVal strMnuID As String, ByVal strFASTxnID As String, ByVal strTxnID As String, _
            ByVal strBusnDt As String, ByVal strFlag As String) As String()
            If strOprtn = "M" Then
                Dim strApprove As String = FnHdrFld(strUnqID, "Approve", strFASTxnID)
                If strApprove = "Y" Then Return New String() {"6", "", ""}
                If strApprove = "N" Then Return New String() {"0", "", ""}
            End If
            Return FnAnswer(DataSvc.ExecuteDataSet(strUnqID, strGridSel, strFASTxnID))
        End Function
        ' An inter-branch transaction's lines as new grid rows.
        Public Function FnIBTMiscTran_Sel(ByVal strUnqID As String, ByVal strOprtn As String, ByVal strMnuID As String, ByVal strIBTNo As String, ByVal strBusnDt As String) As String()
            Return FnAnswer(DataSvc.ExecuteDataSet(strUnqID, "SELECT '' AS FASTxnID, BusnDt, '' AS TxnInsGrpSlNo, '' AS TxnIDHdr, BrID, PrdID, AcctID, GLHeadID, " & _
                "CASE TxnType WHEN 'D' THEN 'Debit' ELSE 'Credit' END AS TxnType, CASE TxnType WHEN 'D' THEN TxnAmt ELSE 0 END AS DrAmt, " & _
                "CASE TxnType WHEN 'D' THEN 0 ELSE TxnAmt END AS CrAmt, TxnCyID, @p1 AS ValueDt, Narration, '' AS OptnTypeID, '' AS BOID, " & _
                "'' AS TTNDAcctlsas, 'NI' AS GrdRecStatus FROM INT_tIBTDet WHERE IBTNo = @p0 ORDER BY SlNo", strIBTNo, strBusnDt))
        End Function
        ' The menu's default voucher line: TxnType, PrdID, GlHeadID, AcctID, OptiontypeId.
        Public Function FnGetGLHead_BVP(ByVal strUnqID As String, ByVal strMnuID As String) As String()
            Return FnAnswer(DataSvc.ExecuteDataSet(strUnqID, "SELECT TxnType, PrdID, GlHeadID, AcctID, OptiontypeId FROM FAS_tMnuDefLine WHERE MnuId = @p0", strMnuID))
        End Function
        ' The operation of a type (MISCTRANCR / MISCTRANDR) for a product: Tables(0) OprtnId,
        ' Tables(1) the product's PrdType.
        Public Function FnFetchOprId(ByVal strUnqID As String, ByVal strOprType As String, ByVal strPrdID As String) As DataSet
            Return DataSvc.ExecuteDataSet(strUnqID, "SELECT o.OprtnId FROM FAS_tOprtn o JOIN COM_tProduct p ON p.PrdType = o.PrdType WHERE o.OprtnType = @p0 AND p.PrdId = @p1; " & _
                "SELECT PrdType FROM COM_tProduct WHERE PrdId = @p1", strOprType, strPrdID)
        End Function
        ' The operation group of a type: OprtnId.
        Public Function FnFetchOprnId(ByVal strUnqID As String, ByVal strOprType As String) As DataSet
            Return DataSvc.ExecuteDataSet(strUnqID, "SELECT OprtnId FROM FAS_tOprtnGrp WHERE OprtnType = @p0", strOprType)
        End Function
        ' The business operation of an operation and side (D / C) by the line's option type (strOptnTypeID;
        ' a line of none takes the operation's transfer): Tables(0) OptnType, OptnId (the line's GL
        ' head), OptnName; Tables(1) SetlmntId, SetlmntName.
        Public Function FnFetchBusnsOprtnDet(ByVal strUnqID As String, ByVal strPrdID As String, ByVal strGLHeadID As String, ByVal strTxnType As String, _
            ByVal strOprtnID As String, ByVal strOptnTypeID As String) As DataSet
            Dim strWhere As String = " FROM FAS_tBusnsOprtn WHERE OprtnId = @p0 AND TxnType = @p1 AND OptnType = @p3"
            If Trim(strOptnTypeID) = "" Then strOptnTypeID = "TRF"
            Return DataSvc.ExecuteDataSet(strUnqID, "SELECT OptnType, @p2 AS OptnId, OptnName" & strWhere & "; SELECT SetlmntId, SetlmntName" & strWhere, _
                strOprtnID, strTxnType, strGLHeadID, strOptnTypeID)
        End Function

        Private Function FnHdrFld(ByVal strUnqID As String, ByVal strCol As String, ByVal strFASTxnID As String) As String
            Return Convert.ToString(DataSvc.ExecuteScalar(strUnqID, "SELECT " & strCol & " FROM INT_tMiscTxnHdr WHERE FASTxnID = @p0", strFASTxnID))
        End Function
        ' Updates the header's columns the XML gives (an empty field keeps the stored value), plus
        ' strSet; answers the rows changed.
        Private Function FnUpdHdr(ByVal strUnqID As String, ByVal drHdr As DataRow, ByVal strSet As String) As Integer
            Dim colFlds As Dictionary(Of String, Object) = FnNewFields()
            colFlds.Add("FASTxnID", drHdr("FASTxnID"))
            FnAddFields(colFlds, drHdr)
            Dim strSets As String = ""
            Dim intParam As Integer = 0
            For Each strCol As String In colFlds.Keys
                If intParam > 0 Then
                    If strSets <> "" Then strSets = strSets & ", "
                    strSets = strSets & strCol & " = COALESCE(@p" & intParam & ", " & strCol & ")"
                End If
                intParam = intParam + 1
            Next
            Return DataSvc.ExecuteNonQuery(strUnqID, "UPDATE INT_tMiscTxnHdr SET " & strSets & strSet & " WHERE FASTxnID = @p0", FnValues(colFlds))
        End Function
        ' Removes the lines of strDelXml (grid rows, by TxnInsGrpSlNo), then writes those of strDet (MiscTxnDet rows).
        Private Sub FnSaveLines(ByVal strUnqID As String, ByVal strFASTxnID As String, ByVal strDet As String, ByVal strDelXml As String)
            If strDelXml <> "" Then
                Dim dsDel As DataSet = objTTDepr.FnXMLToDS(strDelXml)
                For Each drDel As DataRow In dsDel.Tables(0).Rows
                    DataSvc.ExecuteNonQuery(strUnqID, "DELETE FROM INT_tMiscTxnDet WHERE FASTxnID = @p0 AND TxnInsGrpSlNo = @p1", strFASTxnID, drDel("TxnInsGrpSlNo"))
                Next
            End If
            Dim dsDet As DataSet = objTTDepr.FnXMLToDS(strDet)
            For Each drDet As DataRow In dsDet.Tables(0).Rows
                Dim colFlds As Dictionary(Of String, Object) = FnNewFields()
                colFlds.Add("FASTxnID", strFASTxnID)
                FnAddFields(colFlds, drDet)
                DataSvc.ExecuteNonQuery(strUnqID, FnInsertSql("INSERT OR REPLACE", "INT_tMiscTxnDet", colFlds), FnValues(colFlds))
            Next
        End Sub
    End Class
End Namespace
