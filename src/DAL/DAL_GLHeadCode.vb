Namespace Global.WELNONO.FAS.DAL
    ' The chart of accounts: GL heads in FAS_tGLHead with their categories (FAS_tGLCatgMst). A
    ' head confirmed on a menu that needs approval is kept with Approve "N" until it is approved.
    Public Class DAL_GLHeadCode
        Dim objTTDepr As New TTDeveloper.StrManip
        Dim objXMLMsg As New TTXMLMessage.clsXMLMessage
        Dim objBSyGen As New clsWELNONOGEN
        ''' <summary>
        ''' The head's category (c) and that category's balance category (b) are both joined with
        ''' LEFT JOIN, so a head with no category still comes back, with null category columns.
        ''' </summary>
        Private Const strHeadSel As String = "SELECT h.GLHeadId, h.HeadName, h.HeadType, h.HeadCatg, h.TopLvlHeadId, h.PostedHead, " & _
                                             "h.DirectPosting, h.MultiCyId, h.CyId, h.HasLwLvl, c.CatgId, c.CatgName, " & _
                                             "c.BalCatgId AS BALCATGID, b.CatgName AS BALCatgName FROM FAS_tGLHead h " & _
                                             "LEFT JOIN FAS_tGLCatgMst c ON c.CatgId = h.HeadCatg LEFT JOIN FAS_tGLCatgMst b ON b.CatgId = c.BalCatgId "
        ''' <summary>
        ''' The text ends in "AND ", so each caller must append a condition; only approved heads are
        ''' ever selected.
        ''' </summary>
        Private Const strTreeSel As String = "SELECT GLHeadId AS HeadCode, GLHeadId AS value, TopLvlHeadId AS TopLevel, HasLwLvl AS HasLowLevel, " & _
                                             "HeadType, HeadCatg, PostedHead, HeadName AS branchText FROM FAS_tGLHead WHERE Approve = 'Y' AND "
        Private ReadOnly arrCols() As String = {"GLHeadId", "HeadName", "HeadType", "HeadCatg", "TopLvlHeadId", "PostedHead", "DirectPosting", _
                                                "MultiCyId", "CyId", "HasLwLvl", "CrtdBy", "CrtdDt", "LstModBy", "LstModDt", "LstApprvdBy", _
                                                "LstApprvdDt", "Approve", "Reject", "SendToEdit"}

        ''' <summary>
        ''' Only Tables(0) decides the answer: with no rows there it is "0", otherwise "-1" with
        ''' every table of the set as XML. For FnFetchData, this means that with no top-level heads
        ''' the answer is "0" even if other heads exist.
        ''' </summary>
        Private Function FnAnswer(ByVal dsRtn As DataSet) As String()
            If dsRtn.Tables(0).Rows.Count = 0 Then Return New String() {"0", "", ""}
            Return New String() {"-1", objTTDepr.FnDSToXML(dsRtn), ""}
        End Function
        ' The approved heads for the tree: Tables(0) the top-level heads, Tables(1) the others.
        Public Function FnFetchData(ByVal strUnqID As String, ByVal strOprtn As String, ByVal strMnuID As String) As String()
            ' Two statements in one batch give two tables; a head is top-level when its
            ' TopLvlHeadId equals its own GLHeadId.
            Return FnAnswer(DataSvc.ExecuteDataSet(strUnqID, strTreeSel & "GLHeadId = TopLvlHeadId ORDER BY GLHeadId; " & strTreeSel & "GLHeadId <> TopLvlHeadId ORDER BY GLHeadId"))
        End Function
        Public Function FnFetchHeadDetl(ByVal strUnqID As String) As String()
            Return FnAnswer(DataSvc.ExecuteDataSet(strUnqID, strHeadSel & "WHERE h.Approve = 'Y' ORDER BY h.GLHeadId"))
        End Function
        ' One head by strGLHead, else by strScrMVal: V and M read approved heads only, H any.
        Public Function FnFetchGLHeadDetl(ByVal strUnqID As String, ByVal strOprtn As String, ByVal strMnuID As String, _
        ByVal strGLHead As String, ByVal strType As String, ByVal strScrMVal As String) As String()
            ' @p1 is strOprtn, so H skips the Approve filter. An empty strGLHead falls back to
            ' strScrMVal.
            Return FnAnswer(DataSvc.ExecuteDataSet(strUnqID, strHeadSel & "WHERE h.GLHeadId = @p0 AND (h.Approve = 'Y' OR @p1 = 'H')", _
                                                   IIf(strGLHead <> "", strGLHead, strScrMVal), strOprtn))
        End Function
        Public Function FuncFAS_ViewUpd(ByVal strUnqID As String, ByVal strGLHead As String, ByVal strViewUpd As String) As String()
            Return FnAnswer(DataSvc.ExecuteDataSet(strUnqID, strHeadSel & "WHERE h.GLHeadId = @p0", strGLHead))
        End Function
        Public Function FnFetchRecStat(ByVal strUnqID As String, ByVal strGLHead As String) As String()
            Return FnAnswer(DataSvc.ExecuteDataSet(strUnqID, "SELECT SendToEdit, LstModBy, LstModDt FROM FAS_tGLHead WHERE GLHeadId = @p0", strGLHead))
        End Function
        Public Function FnGetDescFld(ByVal strUnqID As String, ByVal strGLHead As String) As String()
            Return FnAnswer(DataSvc.ExecuteDataSet(strUnqID, "SELECT HeadName FROM FAS_tGLHead WHERE GLHeadId = @p0", strGLHead))
        End Function
        ' "-1" while the head is not approved yet.
        Public Function FnGLHeadApprvdChk(ByVal strUnqID As String, ByVal strGLHead As String) As String
            ' Convert.ToString turns a null Approve into "", so only a stored "N" answers "-1".
            Return IIf(Convert.ToString(DataSvc.ExecuteScalar(strUnqID, "SELECT Approve FROM FAS_tGLHead WHERE GLHeadId = @p0", strGLHead)) = "N", "-1", "0")
        End Function
        ' "-1" while the head is open for editing by its maker.
        Public Function FnGLHeadSendToEditChk(ByVal strUnqID As String, ByVal strGLHead As String) As String
            Return IIf(Convert.ToString(DataSvc.ExecuteScalar(strUnqID, "SELECT SendToEdit FROM FAS_tGLHead WHERE GLHeadId = @p0", strGLHead)) = "Y", "-1", "0")
        End Function
        Public Function FnDelGLHeadIdMst(ByVal strUnqID As String, ByVal strGLHead As String, ByVal strLang As String) As String()
            Dim intRows As Integer = DataSvc.ExecuteNonQuery(strUnqID, "DELETE FROM FAS_tGLHead WHERE GLHeadId = @p0", strGLHead)
            ' "-1" when at least one row was deleted, "0" when no head matched.
            Return New String() {IIf(intRows > 0, "-1", "0"), "", ""}
        End Function
        Public Function FnInsGLHeadIdMst(ByVal strXML As String) As String()
            Return FnSaveHead(strXML, "INSERT")
        End Function
        ' MC: on a menu that needs approval only the modification stamps change, and the new
        ' values wait in the authorisation queue; otherwise they are written at once. R marks the
        ' head rejected and sends it back to its maker.
        Public Function FnMODGLHeadIdMst(ByVal strXML As String) As String()
            Dim ColnEntVar() As Collection = Nothing, dsHead As DataSet = Nothing, StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsHead, StrErrMsg)
            Dim strUnqID As String = FnUnqID(ColnEntVar)
            ' Only the first FAS_tGLHead row of the message is used.
            Dim strGLHead As String = dsHead.Tables("FAS_tGLHead").Rows(0)("GLHeadId")
            ' Reject is checked before approval, so an R never reaches the approval check or the
            ' full save.
            If objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag") = "R" Then
                DataSvc.ExecuteNonQuery(strUnqID, "UPDATE FAS_tGLHead SET Reject = 'Y', SendToEdit = 'Y' WHERE GLHeadId = @p0", strGLHead)
                Return New String() {"-1", StrErrMsg, ""}
            End If
            ' Element 0 of FnChkApprv being "-1" means the menu needs approval; in that case only
            ' the two stamps are written here.
            If New TTUnAuthorized.TTUnAuthorized().FnChkApprv(strUnqID, objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId"))(0) = "-1" Then
                Dim drHead As DataRow = dsHead.Tables("FAS_tGLHead").Rows(0)
                ' These values go in as given, without the COALESCE that FnSaveHead uses.
                DataSvc.ExecuteNonQuery(strUnqID, "UPDATE FAS_tGLHead SET LstModBy = @p1, LstModDt = @p2 WHERE GLHeadId = @p0", strGLHead, FnValue(drHead, "LstModBy"), FnValue(drHead, "LstModDt"))
                Return New String() {"-1", StrErrMsg, ""}
            End If
            ' FnSaveHead parses strXML again itself.
            Return FnSaveHead(strXML, "UPDATE")
        End Function
        ' Writes the approved head, new or modified, with its approval stamps.
        Public Function FnAPPMODGLHeadIdMst(ByVal strXML As String) As String()
            Return FnSaveHead(strXML, "UPDATE")
        End Function
        ' A posted head gets a product of its own, through which vouchers post to it.
        Public Function FnInsGLHeadCreateProductMN(ByVal strUnqID As String, ByVal strGLHead As String, ByVal strHeadName As String, _
        ByVal strHeadType As String, ByVal strCrtdBy As String, ByVal strPostHead As String) As String
            ' The head's own id serves as both PrdId and GLHeadId. Because of OR IGNORE, a product
            ' that already has this PrdId is left unchanged.
            If strPostHead = "Y" Then
                DataSvc.ExecuteNonQuery(strUnqID, "INSERT OR IGNORE INTO COM_tProduct (PrdId, PrdName, PrdType, GLHeadId, CrtdBy) " & _
                                        "VALUES (@p0, @p1, 'GL', @p0, @p2)", strGLHead, strHeadName, strCrtdBy)
            End If
            ' The answer is "-1" whether or not a product was written, and also for a head that is
            ' not posted.
            Return "-1"
        End Function

        ' INSERT or UPDATE the head of the message's FAS_tGLHead; the fields the message lacks keep
        ' their stored values on UPDATE.
        Private Function FnSaveHead(ByVal strXML As String, ByVal strMode As String) As String()
            Dim ColnEntVar() As Collection = Nothing, dsHead As DataSet = Nothing, StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsHead, StrErrMsg)
            Dim strUnqID As String = FnUnqID(ColnEntVar)
            Dim drHead As DataRow = dsHead.Tables("FAS_tGLHead").Rows(0)
            Dim arrVals As New List(Of Object)
            Dim strSets As String = ""
            Dim strParams As String = ""
            ' Each column adds its value and a placeholder. With 19 columns this gives @p0 to @p18
            ' and a parameter list ", @p0, @p1, …"; Substring(2) removes the leading ", ". SET
            ' starts at i = 1 with ", HeadName = COALESCE(@p1, HeadName)" and is trimmed the same
            ' way.
            For i As Integer = 0 To arrCols.Length - 1
                arrVals.Add(FnValue(drHead, arrCols(i)))
                strParams &= ", @p" & i
                ' COALESCE keeps the stored value wherever FnValue gave Nothing, which is what
                ' lets a partial message update only the fields it has.
                If i > 0 Then strSets &= ", " & arrCols(i) & " = COALESCE(@p" & i & ", " & arrCols(i) & ")"
            Next
            Dim intRows As Integer
            If strMode = "INSERT" Then
                ' On INSERT, a Nothing value goes in as it is, with no stored value to fall back
                ' on.
                intRows = DataSvc.ExecuteNonQuery(strUnqID, "INSERT INTO FAS_tGLHead (" & String.Join(", ", arrCols) & ") VALUES (" & strParams.Substring(2) & ")", _
                                                  arrVals.ToArray())
            Else
                intRows = DataSvc.ExecuteNonQuery(strUnqID, "UPDATE FAS_tGLHead SET " & strSets.Substring(2) & " WHERE GLHeadId = @p0", arrVals.ToArray())
            End If
            ' No row changed (for UPDATE, no head with this GLHeadId) answers "0" with message
            ' V017 and its code in element 2.
            If intRows = 0 Then Return New String() {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", "en-US", "MSG")), "V017"}
            Return New String() {"-1", StrErrMsg, ""}
        End Function
        Private Function FnValue(ByVal drHead As DataRow, ByVal strCol As String) As Object
            ' A missing column and an empty string are treated alike, so through this path a
            ' column can never be set to an empty string.
            If Not drHead.Table.Columns.Contains(strCol) OrElse Convert.ToString(drHead(strCol)) = "" Then Return Nothing
            Return drHead(strCol)
        End Function
        Private Function FnUnqID(ByVal ColnEntVar() As Collection) As String
            ' The three values are concatenated with no separator.
            Return objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId") & objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId") & objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
        End Function
    End Class
End Namespace
