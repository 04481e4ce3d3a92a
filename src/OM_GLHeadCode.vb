Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml
Imports WELNONO.FAS.DAL
Imports WELNONO.FAS.BL
Imports WELNONOFRW.FRW
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.WELNONOGEN
Imports WELNONO.DAL_WELNONO
''' <summary>
''' Serves a GL head code maintenance screen, covering fetch, save, draft, approve, reject and
''' delete of GL head records, plus the XML tree of the head hierarchy. Each public entry point
''' takes a request XML and parses it into dsOM and the entity-variable collection ColnEntVar. It
''' then reads the user, menu, operation tag and branch, and opens a connection keyed by those
''' values. FnFetchFrmDB, FnSetToDB and FnDeleteFrmDB route on the operation tag to private
''' routines; these share the parsed state through class fields and wrap writes in a transaction on
''' the same key. Results come back as a status array whose element 0 is "-1" when the step
''' succeeded and whose element 1 is usually the re-serialised response XML. The hierarchy tree is
''' built as text by recursive descent over rows returned by the DAL.
''' </summary>
Public Class OM_GLHeadCode
    Dim objAdds As New DAL_Address
    ''' <summary>
    ''' Reads and changes entries of the entity-variable collection by name, through
    ''' FnRtnEntColValue and FnChngEntColValues; request values such as user, menu and operation tag
    ''' are read this way.
    ''' </summary>
    Dim objBSyGen As New clsWELNONOGEN
    ''' <summary>
    ''' Supplies list items and writes record-status entity variables into ColnEntVar through
    ''' FnReturnRecStatusEnt, whose last two flags differ between the fetch paths.
    ''' </summary>
    Dim objDALBSy As New clsWELNONO
    ''' <summary>
    ''' Business layer that validates the key and key fields of the request; it receives the schema
    ''' and caption before each entry point dispatches.
    ''' </summary>
    Dim objBL As New BL_GLHeadCode
    Dim objDAL As New DAL_GLHeadCode
    ''' <summary>
    ''' Connection and transaction manager whose every call takes strUnqID. Create, begin, commit,
    ''' rollback and close in different methods reach the same connection only when they pass the
    ''' same key.
    ''' </summary>
    Dim objTxn As New DAComCon
    ''' <summary>
    ''' Parses request XML into ColnEntVar and dsOM (FuncGetXMLString), serialises them back
    ''' (FuncSetXMLString) and appends coded messages to StrErrMsg.
    ''' </summary>
    Dim objXMLMsg As New TTXMLMessage.clsXMLMessage
    Dim objBConfg As New CBS_Config.CBS_Config
    Dim objSeqGen As New TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' Store of pending-approval copies of a record, addressed by menu, key value and branch;
    ''' inserting, updating, fetching, approving, rejecting and deleting those copies all go through
    ''' this object.
    ''' </summary>
    Dim objUnAuth As New TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Converts between XML strings and datasets (FnXMLToDS, FnDSToXML) and reads message text for
    ''' a code and language (FNReadResource).
    ''' </summary>
    Dim objTTDepr As New TTDeveloper.StrManip
    ''' <summary>
    ''' Draft store addressed by the HDU_PK_ID value carried in TBLCONTROLDEF.
    ''' </summary>
    Dim objDrafts As New TTDraft.DAL_Draft
    ''' <summary>
    ''' Working dataset of the current request. FuncGetXMLString fills it, and most methods read or
    ''' write row 0 of its tables, chiefly FAS_tGLHead, TBLCONTROL and TBLCONTROLDEF. The approve,
    ''' fetch and unauthorised-copy paths can replace it with a dataset rebuilt from stored XML.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' Entity variables of the request, such as evUsrId, evMnuId and evOprtnTag. They are
    ''' serialised together with dsOM, so changes made here reach the response.
    ''' </summary>
    Dim ColnEntVar() As Collection
    ''' <summary>
    ''' Language passed to every message lookup. It starts as "en-US" and is replaced by
    ''' evUsrBrwLang only when GetXMlData runs, so later calls on the same instance use that
    ''' language.
    ''' </summary>
    Dim strLang As String = "en-US"
    ''' <summary>
    ''' Set to "Y" once a connection or transaction is in place, so Catch blocks know to close or
    ''' roll back. Nothing in this class sets it back.
    ''' </summary>
    Dim strTxnFlg As String
    Dim strKeyID As String
    ''' <summary>
    ''' Key value of the current head, normally its GLHeadId, or the HDU_PK_ID on the draft and
    ''' unauthorised paths. It addresses unauthorised and draft records.
    ''' </summary>
    Dim strScrMVal As String
    Dim strConn As String
    ''' <summary>
    ''' Message text built up across steps. FuncAppendMessage returns it with one more coded entry,
    ''' and several DAL calls overwrite it with their element 1.
    ''' </summary>
    Dim StrErrMsg As String
    Dim XMLSchema As String
    Dim strScrID As String
    Dim strUsrID As String
    Dim strOPRTN As String
    Dim strMnuID As String
    Dim strLogDt As String
    Dim strLogDtTime As String
    ''' <summary>
    ''' Connection key formed by joining user, menu and date-time with no separator; for example
    ''' "U7", "M12" and "0930" give "U7M12093". Private methods reuse it, so they must run after an
    ''' entry point has set it.
    ''' </summary>
    Dim strUnqID As String
    Dim XMLCaption As String
    Dim strTName As String
    ''' <summary>
    ''' Dataset handed to FnBuildXML. Table 0 supplies the root rows and table 1 is searched for the
    ''' children of each head.
    ''' </summary>
    Dim dsHeadCode As New DataSet
    Dim drTopLwl() As DataRow
    Dim drAllHdCd() As DataRow
    Dim drLeafChild() As DataRow
    ''' <summary>
    ''' Tree text that FnBuildXML and FuncAppendChildNodes append to piece by piece.
    ''' </summary>
    Dim strXML As String
    Dim xmlDoc As New XmlDocument
    Dim strOprBrID As String
    ''' <summary>
    ''' Display name, taken from HeadName, that is stored alongside unauthorised and draft records.
    ''' </summary>
    Dim strDispFld As String
    ''' <summary>
    ''' When non-empty, FnSetUnAuthorize also makes sure an unauthorised entry exists under this
    ''' parent menu. An unset value compares equal to "" in Visual Basic, so it counts as no parent.
    ''' </summary>
    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    Dim _ParentXML As String
    ''' <summary>
    ''' Schema passed to each FuncGetXMLString parse and copied to objBL by the three dispatching
    ''' entry points, so it must be set before any of them is called.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal Value As String)
            XMLSchema = Value
        End Set
    End Property
    ''' <summary>
    ''' Caption copied only to objBL, before it validates the request.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return XMLCaption
        End Get
        Set(ByVal Value As String)
            XMLCaption = Value
        End Set
    End Property
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property
    ''' <summary>
    ''' XML stored as the parent menu's unauthorised entry when FnSetUnAuthorize finds none for that
    ''' parent.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property
    ''' <summary>
    ''' Read-side entry point. The "N" tag only validates the key; "V", "M", "H", "G" and "U" load
    ''' the record through FnView. On success the result is re-parsed, enriched with the top-level
    ''' head name and the record's edit and modification status, and re-serialised. A result other
    ''' than "-1" is returned exactly as the step produced it.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String) As String()
        Try
            Dim strStatus(2) As String
            Dim strRecStat() As String
            ReDim strRecStat(2)
            ' dsOM is not reset here, so the parse supplies both the entity variables and the
            ' FAS_tGLHead row read below.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strTName = "FAS_tGLHead"
            ' Must be built before FuncCreateConnection, because the Finally block closes the
            ' connection under this same key.
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' Both values come from row 0, so the request must carry at least one FAS_tGLHead row
            ' even for the "N" tag.
            strScrMVal = dsOM.Tables(strTName).Rows(0)("GLHeadId")
            strDispFld = dsOM.Tables(strTName).Rows(0)("HeadName")
            Dim dsRecStat As DataSet
            Select Case strOPRTN
                Case "N"
                    strStatus = objBL.FnKeyValdtion(XMLStr)
                Case "V", "M", "H", "G", "U"
                    strStatus = FnView(XMLStr)
                    If strStatus(0) = "-1" Then
                        ' Rebuilds element 1 from the current dsOM and ColnEntVar, which the view
                        ' paths may have replaced with a stored copy.
                        strStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
            End Select
            If strStatus(0) = "-1" Then
                ' Re-parsing the step's response makes dsOM and ColnEntVar match what the step
                ' returned before the extra fields are added.
                objXMLMsg.FuncGetXMLString(strStatus(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                ' Runs while the connection is still open and fills DTopLvlHeadId from
                ' TopLvlHeadId.
                FnAssignDescrFlds()
                If strOPRTN <> "N" Then
                    dsRecStat = New DataSet
                    ' Record status is skipped for "N", since no stored record is looked up on
                    ' that path.
                    strRecStat = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTName).Rows(0)("GLHeadId"))
                    If strRecStat(0) = "-1" Then
                        dsRecStat = objTTDepr.FnXMLToDS(strRecStat(1))
                        ' Copies SendToEdit, LstModBy and LstModDt of the stored row into entity
                        ' variables so the screen can show them.
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecStat.Tables(0).Rows(0)("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecStat.Tables(0).Rows(0)("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecStat.Tables(0).Rows(0)("LstModDt"))
                    End If
                End If
                ' Forced to "-1" because the status lookup above may fail without failing the
                ' fetch.
                strStatus(0) = "-1"
                strStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strStatus
        Catch ex As Exception
            Throw
        Finally
            ' The connection is closed on both success and exception, so callers never hold it
            ' open between calls.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Write-side entry point. "NC", "MC", "A", "GC" and "R" go to FnConfirm, which commits the
    ''' record; "NF" and "GF" save a draft. Each of those routines begins and ends its own
    ''' transaction on the connection opened here.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String) As String()
        Try
            Dim strStatus(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strTName = "FAS_tGLHead"
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            Select Case strOPRTN
                ' FnConfirm splits these tags further into insert, modify, approve and reject.
                Case "NC", "MC", "A", "GC", "R" : strStatus = FnConfirm(XMLStr)
                Case "NF", "GF" : strStatus = FnSetDraft(XMLStr)
            End Select
            Return strStatus
        Catch ex As Exception
            Throw
        Finally
            ' Closing here comes after the routine has already committed or rolled back its
            ' transaction.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Delete entry point for the "D" tag. The master row and its unauthorised copies are removed
    ''' inside one ReadCommitted transaction, which is committed only when the final status is "-1".
    ''' The outer Finally closes the connection and the inner Catch rolls back first.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String) As String()
        Try
            Dim strStatus() As String
            Try
                ReDim strStatus(2)
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
                strTName = "FAS_tGLHead"
                strUnqID = strUsrID & strMnuID & strLogDtTime
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUnqID, strConn)
                ' The transaction starts before any check, so the checks and the deletes below
                ' read and write within it.
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                ' Visual Basic names are case-insensitive, so Objbl is the same objBL field.
                Objbl.ScrXmlCaption = XMLCaption
                Objbl.ScrXmlSchema = XMLSchema
                strScrMVal = dsOM.Tables(strTName).Rows(0)("GLHeadId")
                strDispFld = dsOM.Tables(strTName).Rows(0)("HeadName")
                Select Case strOPRTN
                    Case "D"
                        ' An approved head takes this path. Its unauthorised copies are removed
                        ' first, and the master row is deleted only if that succeeds.
                        strStatus(0) = objDAL.FnGLHeadApprvdChk(strUnqID, dsOM.Tables(strTName).Rows(0)("GLHeadId"))
                        If strStatus(0) = "-1" Then
                            strStatus = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If strStatus(0) = "-1" Then
                                strStatus = objDAL.FnDelGLHeadIdMst(strUnqID, dsOM.Tables(strTName).Rows(0)("GLHeadId"), strLang)
                                If strStatus(0) = "-1" Then
                                    ' On success the P002 message is appended; a failing master
                                    ' delete instead hands its element 1 to StrErrMsg and is
                                    ' reported as "0".
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"))
                                    strStatus(1) = StrErrMsg
                                Else
                                    StrErrMsg = strStatus(1)
                                    strStatus(0) = "0"
                                End If
                            End If
                        Else
                            ' A head that is not approved can still be deleted when this
                            ' SendToEdit check returns "-1"; otherwise V099 is reported and
                            ' nothing is deleted.
                            strStatus(0) = objDAL.FnGLHeadSendToEditChk(strUnqID, dsOM.Tables(strTName).Rows(0)("GLHeadId"))
                            If strStatus(0) = "-1" Then
                                strStatus = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                                If strStatus(0) = "-1" Then
                                    strStatus = objDAL.FnDelGLHeadIdMst(strUnqID, dsOM.Tables(strTName).Rows(0)("GLHeadId"), strLang)
                                    If strStatus(0) = "-1" Then
                                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"))
                                    Else
                                        StrErrMsg = strStatus(1)
                                        strStatus(0) = "0"
                                    End If
                                End If
                            Else
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"))
                            End If
                        End If
                        ' Both branches above end with a status in element 0, and this single test
                        ' decides commit or rollback for all of them.
                        If strStatus(0) = "-1" Then
                            objTxn.FuncCommitTransaction(strUnqID)
                        Else
                            objTxn.FuncRollbackTransaction(strUnqID)
                        End If
                End Select
                ' The response carries whatever messages were gathered, including V099 or the DAL
                ' error text.
                strStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Return strStatus
            Catch ex As Exception
                ' Rolls back before rethrowing, so a partial delete is not left pending on the
                ' connection.
                objTxn.FuncRollbackTransaction(strUnqID)
                Throw
            End Try
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' UI event handler that opens no connection. It toggles evTASKNAME between "Enable" and
    ''' "Disable" from the MultiCyId flag of the first head row and always reports "-1".
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String) As String()
        Try
            Dim strStatus(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Any value other than "Y", including an empty one, disables.
            If dsOM.Tables("FAS_tGLHead").Rows(0)("MultiCyId") = "Y" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "Enable")
            Else
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "Disable")
            End If
            strStatus(0) = "-1"
            strStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strStatus
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds the first response for the screen: evTASKNAME is enabled, the head tree XML from
    ''' GetXMlData is stored in TBLCONTROL, and so is the branch of the request.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String) As String()
        Try
            Dim strstatus(2) As String
            Dim strTreeXML As String
            ' A fresh dataset is created before parsing, so nothing from an earlier call on this
            ' instance carries into the page.
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "Enable")
            ' GetXMlData re-parses the same XML into dsOM and opens and closes its own connection,
            ' so the TBLCONTROL row written below belongs to that second parse.
            strTreeXML = GetXMlData(XMLStr)
            dsOM.Tables("TBLCONTROL").Rows(0)("GLHeadDet_TreeData") = strTreeXML
            dsOM.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strstatus(0) = "-1"
            strstatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strstatus
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns list items for the given purpose as XML, through objDALBSy.FnRtnListItem and
    ''' FnDSToXML, instead of a status array.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String) As String
        Try
            Dim colParam As New Collection
            Dim colRtnFld As New Collection
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strUnqID = strUsrID & strMnuID & strLogDtTime
            Select Case purpose
                Case "TXNTYP"
                Case "HDCTG"
                Case "CY"
            End Select
            ' colRtnFld and colParam reach the DAL empty, and dsOM is replaced by the list
            ' dataset.
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, colRtnFld, colParam)
            Return objTTDepr.FnDSToXML(dsOM)
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Second-level dispatch for the read tags. "V" and "M" validate the key and then load the
    ''' stored head, while "G", "H" and "U" load by HDU_PK_ID through FnFetchHDU.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()
        Try
            Dim strStatus(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case strOPRTN
                Case "V", "M"
                    strStatus = objBL.FnKeyValdtion(XMLStr)
                    If strStatus(0) = "-1" Then
                        strStatus = FnFetchGLHeadDetl(XMLStr)
                    End If

                ' These tags skip key validation, because they are addressed by HDU_PK_ID rather
                ' than by GLHeadId.
                Case "G", "H", "U"
                    strStatus = FnFetchHDU(XMLStr)
            End Select
            Return strStatus
        Catch ex As Exception
            Throw
        End Try
    End Function
    'Btn New
    Public Function FnNewFetch(ByVal strUsrID As String, ByVal strMnuID As String, ByVal strLogDt As String) As String
        ' Fetches the head rows for the "N" tag and returns the tree text built from them, not a
        ' status array. The connection key joins user, menu and the passed log date, so it opens
        ' its own connection. The connection is closed on success, and also on exception once
        ' strTxnFlg is set.
        Try
            Dim strStatus(2) As String
            Dim strStatus1(2) As String
            Dim dsFetch As New DataSet
            Dim objScrDAL As WELNONO.FAS.DAL.DAL_GLHeadCode = Me.objDAL
            Dim dr As DataRow
            strConn = objBConfg.GetCnStr
            strUnqID = strUsrID & strMnuID & strLogDt
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTxnFlg = "Y"
            strStatus1 = objScrDAL.FnFetchData(strUnqID, "N", strMnuID)
            If strStatus1(0) = "-1" Then
                strStatus(0) = "-1"
                strStatus(1) = strStatus1(1)
                ' Element 1 is XML from the DAL, turned into the two-table dataset that FnBuildXML
                ' expects.
                FnBuildXML(objTTDepr.FnXMLToDS(strStatus(1)))
            End If
            objTxn.FuncCloseConnection(strUnqID)
            ' If the fetch does not return "-1", no tree is built and strXML is returned as it
            ' stands.
            Return strXML
        Catch ex As Exception
            If strTxnFlg = "Y" Then objTxn.FuncCloseConnection(strUnqID)
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Like FnNewFetch, but it passes the current operation tag to the DAL and stores the tree text
    ''' in the TreeView column of the first table of dsOM.
    ''' </summary>
    Private Function FnFetchData(ByVal XMLstr As String) As String()
        Try
            Dim strStatus(2) As String
            Dim strStatus1(2) As String
            Dim dsFetch As New DataSet
            Dim dstTbl As New DataTable("FAS_tGLHead")
            Dim objScrDAL As WELNONO.FAS.DAL.DAL_GLHeadCode = Me.objDAL
            Dim dr As DataRow
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strConn = objBConfg.GetCnStr
            ' The key uses strLogDt rather than the date-time, so it differs from the key set by
            ' the entry points and names a separate connection.
            strUnqID = strUsrID & strMnuID & strLogDt
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTxnFlg = "Y"
            strStatus1 = objScrDAL.FnFetchData(strUnqID, strOPRTN, strMnuID)
            If strStatus1(0) = "-1" Then
                strStatus(0) = "-1"
                strStatus(1) = strStatus1(1)
                FnBuildXML(objTTDepr.FnXMLToDS(strStatus(1)))
                dsOM.Tables(0).Rows(0)("TreeView") = strXML
            End If
            objTxn.FuncCloseConnection(strUnqID)
            Return strStatus
        Catch ex As Exception
            If strTxnFlg = "Y" Then objTxn.FuncCloseConnection(strUnqID)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes the tree root and one branch per root row, and leaves each branch's children and
    ''' closing tag to FuncAppendChildNodes. If there are no tables or table 0 has no rows, strXML
    ''' is left as it was.
    ''' </summary>
    Private Function FnBuildXML(ByVal dsHdCd As DataSet) As String
        Try
            Dim i As Int32 = 0
            Dim j As Int32 = 0
            dsHeadCode = dsHdCd

            If dsHeadCode.Tables.Count > 0 Then
                If dsHeadCode.Tables(0).Rows.Count > 0 Then
                    strXML = strXML & "<tree>"
                    ' A root is a row whose TopLevel column equals its own HeadCode.
                    drTopLwl = dsHeadCode.Tables(0).Select("TopLevel=HeadCode")
                    drAllHdCd = dsHeadCode.Tables(1).Select("TopLevel<>HeadCode")
                    For i = 0 To drTopLwl.Length - 1
                        ' Every attribute value passes through FnXMLText, so quotes and angle
                        ' brackets in the data cannot break the markup.
                        strXML = strXML & "<branch id='" & FnXMLText(drTopLwl(i)("HeadCode")) & "' value='" & FnXMLText(drTopLwl(i)("value")) & "' TopLevel='" & FnXMLText(drTopLwl(i)("TopLevel")) & "' HasLowLevel='" & FnXMLText(drTopLwl(i)("HasLowLevel")) & "' HeadType='" & FnXMLText(drTopLwl(i)("HeadType")) & "' HeadCatg='" & FnXMLText(drTopLwl(i)("HeadCatg")) & "' PostedHead='" & FnXMLText(drTopLwl(i)("PostedHead")) & "'>"
                        strXML = strXML & "<branchText>" & FnXMLText(drTopLwl(i)("branchText")) & "</branchText>"
                        ' This call also writes the root's closing branch tag, whether or not
                        ' children are found.
                        FuncAppendChildNodes(drTopLwl(i)("HeadCode"))
                    Next
                    strXML = strXML & "</tree>"

                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Appends the descendants of one head and then the closing tag of that head's branch, which
    ''' the caller opened. Children are the table-1 rows whose TopLevel equals the parent. A child
    ''' that has children of its own becomes a nested branch handled by recursion, and a childless
    ''' one becomes a leaf. For example, with B and D under root A and C under B, the output is
    ''' branch A, branch B, leaf C, close B, leaf D, close A.
    ''' </summary>
    Private Function FuncAppendChildNodes(ByVal strParentHdCd As String) As String
        Try
            Dim i As Int32 = 0
            Dim j As Int32 = 0
            Dim drParentHdCd() As DataRow
            ' Table 1 must hold no row whose TopLevel equals its own HeadCode and no cycle; such a
            ' row would be selected as its own descendant and the recursion would not end.
            drParentHdCd = dsHeadCode.Tables(1).Select("TopLevel='" & strParentHdCd & "'")
            If drParentHdCd.Length > 0 Then
                For j = 0 To drParentHdCd.Length - 1
                    ' This look-ahead only decides between branch and leaf. The recursive call
                    ' below repeats the same select.
                    drLeafChild = dsHeadCode.Tables(1).Select("TopLevel='" & drParentHdCd(j)("HeadCode") & "'")
                    If drLeafChild.Length > 0 Then
                        strXML = strXML & "<branch id='" & FnXMLText(drParentHdCd(j)("HeadCode")) & "' value='" & FnXMLText(drParentHdCd(j)("value")) & "' HasLowLevel='" & FnXMLText(drParentHdCd(j)("HasLowLevel")) & "' HeadType='" & FnXMLText(drParentHdCd(j)("HeadType")) & "' HeadCatg='" & FnXMLText(drParentHdCd(j)("HeadCatg")) & "' PostedHead='" & FnXMLText(drParentHdCd(j)("PostedHead")) & "'>"
                        strXML = strXML & "<branchText>" & FnXMLText(drParentHdCd(j)("branchText")) & "</branchText>"
                        ' The recursive call closes this nested branch before the loop moves to
                        ' the next sibling.
                        FuncAppendChildNodes(drParentHdCd(j)("HeadCode"))
                    Else
                        ' Leaf data is written as child elements, unlike branches, which carry
                        ' their data as attributes.
                        strXML = strXML & "<leaf>"
                        strXML = strXML & "<leafText>" & FnXMLText(drParentHdCd(j)("branchText")) & "</leafText>"
                        strXML = strXML & "<HeadCode>" & FnXMLText(drParentHdCd(j)("HeadCode")) & "</HeadCode>"
                        strXML = strXML & "<link>" & FnXMLText(drParentHdCd(j)("value")) & "</link>"
                        strXML = strXML & "<TopLevel>" & FnXMLText(drParentHdCd(j)("TopLevel")) & "</TopLevel>"
                        strXML = strXML & "<HasLowLevel>" & FnXMLText(drParentHdCd(j)("HasLowLevel")) & "</HasLowLevel>"
                        strXML = strXML & "<HeadType>" & FnXMLText(drParentHdCd(j)("HeadType")) & "</HeadType>"
                        strXML = strXML & "<HeadCatg>" & FnXMLText(drParentHdCd(j)("HeadCatg")) & "</HeadCatg>"
                        strXML = strXML & "<PostedHead>" & FnXMLText(drParentHdCd(j)("PostedHead")) & "</PostedHead>"
                        strXML = strXML & "</leaf>"
                    End If
                Next
                ' Closes the branch of strParentHdCd after all of its children.
                strXML = strXML & "</branch>"
            Else
                ' With no children the tag is still closed, so every branch opened by a caller is
                ' balanced.
                strXML = strXML & "</branch>"
            End If
            Return strXML
        Catch ex As Exception
            Throw
        End Try
    End Function
    ' A value of the tree as XML text, with & < > ' and " escaped.
    Private Function FnXMLText(ByVal objVal As Object) As String
        Return System.Security.SecurityElement.Escape(objVal & "")
    End Function
    ''' <summary>
    ''' Loads the record named by HDU_PK_ID. "U" loads the unauthorised copy, "G" the draft and "H"
    ''' the stored head. An empty key yields status "0" and the request echoed back. Success under
    ''' "H" or "U" also sets record-status entity variables, with different flags.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Try
            Dim strStatus(2) As String
            Dim strStatus1(2) As String
            Dim dsHDUFetch As New DataSet
            Dim objScrDAL As WELNONO.FAS.DAL.DAL_GLHeadCode = Me.objDAL
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' This key comes from TBLCONTROLDEF, not from FAS_tGLHead, because drafts and
            ' unauthorised entries have their own identifiers.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            If strKeyID <> "" Then
                Select Case strOPRTN
                    Case "U"
                        strScrMVal = strKeyID
                        ' Uses the connection opened by FnFetchFrmDB under strUnqID.
                        strStatus1 = objUnAuth.FnGETUnAuth(strUnqID, strScrMVal)
                        If strStatus1(0) = "-1" Then
                            dsHDUFetch = objTTDepr.FnXMLToDS(strStatus1(1))
                            ' The whole dataset is replaced by the one saved in the stored XmlStr.
                            ' HDU_PK_ID is written back so the response still names the entry it
                            ' was loaded from.
                            dsOM = objTTDepr.FnXMLToDS(dsHDUFetch.Tables(0).Rows(0)("XmlStr"))
                            dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strKeyID
                        End If
                    Case "G"
                        strScrMVal = strKeyID
                        strStatus1 = objDrafts.FnGetDraft(strUnqID, strScrMVal)
                        If strStatus1(0) = "-1" Then
                            dsHDUFetch = objTTDepr.FnXMLToDS(strStatus1(1))
                            dsOM = objTTDepr.FnXMLToDS(dsHDUFetch.Tables(0).Rows(0)("XmlStr"))
                            dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strKeyID
                        End If
                    Case "H"
                        strScrMVal = strKeyID
                        ' The key is passed as the last argument with an empty GLHeadId, and only
                        ' the head fields are copied into the request row.
                        strStatus1 = objScrDAL.FnFetchGLHeadDetl(strUnqID, strOPRTN, strMnuID, "", "T", strScrMVal)
                        If strStatus1(0) = "-1" Then
                            dsHDUFetch = objTTDepr.FnXMLToDS(strStatus1(1))
                            dsOM.Tables(strTName).Rows(0)("GLHeadId") = dsHDUFetch.Tables(0).Rows(0)("GLHeadId")
                            dsOM.Tables(strTName).Rows(0)("HeadName") = dsHDUFetch.Tables(0).Rows(0)("HeadName")
                            dsOM.Tables(strTName).Rows(0)("HeadType") = dsHDUFetch.Tables(0).Rows(0)("HeadType")
                            dsOM.Tables(strTName).Rows(0)("HeadCatg") = dsHDUFetch.Tables(0).Rows(0)("HeadCatg")
                            dsOM.Tables(strTName).Rows(0)("TopLvlHeadId") = dsHDUFetch.Tables(0).Rows(0)("TopLvlHeadId")
                            dsOM.Tables(strTName).Rows(0)("PostedHead") = dsHDUFetch.Tables(0).Rows(0)("PostedHead")
                            dsOM.Tables(strTName).Rows(0)("DirectPosting") = dsHDUFetch.Tables(0).Rows(0)("DirectPosting")
                            dsOM.Tables(strTName).Rows(0)("MultiCyId") = dsHDUFetch.Tables(0).Rows(0)("MultiCyId")
                            dsOM.Tables(strTName).Rows(0)("CyId") = dsHDUFetch.Tables(0).Rows(0)("CyId")
                            dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strKeyID
                        End If
                End Select
            Else
                ' Element 1 is set to the raw request, but the response below is rebuilt from dsOM
                ' either way.
                strStatus1(0) = "0"
                strStatus1(1) = XMLstr
            End If
            If strStatus1(0) = "-1" Then
                strStatus(0) = "-1"
                ' No status variables are set for "G"; "H" passes "Y" and "U" passes "N" as the
                ' first flag.
                If strOPRTN = "H" Then
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                ElseIf strOPRTN = "U" Then
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                End If
                strStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                strStatus(0) = "0"
                strStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strStatus
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Loads the head named by GLHeadId into the FAS_tGLHead and FAS_tGLCatgMst rows. If it is not
    ''' found under "M", the code tries the pending unauthorised copy and then FuncFAS_ViewUpd.
    ''' Failure appends P019 for "V" and V017 for any other tag.
    ''' </summary>
    Private Function FnFetchGLHeadDetl(ByVal XMLstr As String) As String()
        Try
            Dim strStatus(2) As String
            Dim strStatus1(2) As String
            Dim dsHead, dsHDUFetch As New DataSet
            Dim blnViewUpd As Boolean
            Dim objScrDAL As WELNONO.FAS.DAL.DAL_GLHeadCode = Me.objDAL
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strTxnFlg = "Y"
            Dim strGLHead As String = dsOM.Tables(strTName).Rows(0)("GLHeadId")
            ' "T" and 0 are passed as they stand. A result of "-1" means a row was found, and the
            ' fields are copied from its first row.
            strStatus1 = objScrDAL.FnFetchGLHeadDetl(strUnqID, strOPRTN, strMnuID, strGLHead, "T", 0)
            If strStatus1(0) = "-1" Then
                dsHDUFetch = objTTDepr.FnXMLToDS(strStatus1(1))
                dsOM.Tables(strTName).Rows(0)("GLHeadId") = dsHDUFetch.Tables(0).Rows(0)("GLHeadId")
                dsOM.Tables(strTName).Rows(0)("HeadName") = dsHDUFetch.Tables(0).Rows(0)("HeadName")
                dsOM.Tables(strTName).Rows(0)("HeadType") = dsHDUFetch.Tables(0).Rows(0)("HeadType")
                dsOM.Tables(strTName).Rows(0)("HeadCatg") = dsHDUFetch.Tables(0).Rows(0)("HeadCatg")
                dsOM.Tables(strTName).Rows(0)("TopLvlHeadId") = dsHDUFetch.Tables(0).Rows(0)("TopLvlHeadId")
                dsOM.Tables(strTName).Rows(0)("PostedHead") = dsHDUFetch.Tables(0).Rows(0)("PostedHead")
                dsOM.Tables(strTName).Rows(0)("DirectPosting") = dsHDUFetch.Tables(0).Rows(0)("DirectPosting")
                dsOM.Tables(strTName).Rows(0)("MultiCyId") = dsHDUFetch.Tables(0).Rows(0)("MultiCyId")
                dsOM.Tables(strTName).Rows(0)("CyId") = dsHDUFetch.Tables(0).Rows(0)("CyId")
                ' DataSet table names match without regard to case when only one table has that
                ' name, so Fas_tGlHead reaches the same FAS_tGLHead table.
                dsOM.Tables("Fas_tGlHead").Rows(0)("HasLwLvl") = dsHDUFetch.Tables(0).Rows(0)("HasLwLvl")
                dsOM.Tables("FAS_tGLCatgMst").Rows(0)("CatgId") = dsHDUFetch.Tables(0).Rows(0)("CatgId")
                dsOM.Tables("FAS_tGLCatgMst").Rows(0)("CatgName") = dsHDUFetch.Tables(0).Rows(0)("CatgName")
                dsOM.Tables("FAS_tGLCatgMst").Rows(0)("BALCATGID") = dsHDUFetch.Tables(0).Rows(0)("BALCATGID")
                dsOM.Tables("FAS_tGLCatgMst").Rows(0)("BALCatgName") = dsHDUFetch.Tables(0).Rows(0)("BALCatgName")
                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
            Else
                ' The fallback runs only for "M" and only when the fetch reported exactly "0".
                If strOPRTN = "M" And strStatus1(0) = "0" Then
                    strScrMVal = strGLHead
                    ' strScrMVal is set first because the unauthorised copy is addressed by the
                    ' head id.
                    strStatus1 = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If strStatus1(0) = "-1" Then
                        dsHDUFetch = objTTDepr.FnXMLToDS(strStatus1(1))
                        ' When a pending copy exists, its saved dataset replaces dsOM, so the
                        ' modify screen shows the unapproved values.
                        dsOM = objTTDepr.FnXMLToDS(dsHDUFetch.Tables(0).Rows(0)("XmlStr"))
                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                    Else
                        ' blnViewUpd is never assigned, so CStr gives "False" here.
                        strStatus1 = objScrDAL.FuncFAS_ViewUpd(strUnqID, strGLHead, CStr(blnViewUpd))
                        dsHead = objTTDepr.FnXMLToDS(strStatus1(1))
                        dsOM.Tables("FAS_tGLHead").Rows(0)("GLHeadId") = dsHead.Tables("Table").Rows(0)("GLHeadId")
                        dsOM.Tables("FAS_tGLHead").Rows(0)("HeadName") = dsHead.Tables("Table").Rows(0)("HeadName")
                        dsOM.Tables("FAS_tGLHead").Rows(0)("HeadType") = dsHead.Tables("Table").Rows(0)("HeadType")
                        dsOM.Tables("FAS_tGLHead").Rows(0)("HeadCatg") = dsHead.Tables("Table").Rows(0)("HeadCatg")
                        ' TopLvlHeadId is copied into both columns, so DTopLvlHeadId holds the id
                        ' until FnAssignDescrFlds replaces it with the name.
                        dsOM.Tables("FAS_tGLHead").Rows(0)("DTopLvlHeadId") = dsHead.Tables("Table").Rows(0)("TopLvlHeadId")
                        dsOM.Tables("FAS_tGLHead").Rows(0)("TopLvlHeadId") = dsHead.Tables("Table").Rows(0)("TopLvlHeadId")
                        dsOM.Tables("FAS_tGLHead").Rows(0)("PostedHead") = dsHead.Tables("Table").Rows(0)("PostedHead")
                        dsOM.Tables("FAS_tGLHead").Rows(0)("DirectPosting") = dsHead.Tables("Table").Rows(0)("DirectPosting")
                        dsOM.Tables("FAS_tGLHead").Rows(0)("MultiCyId") = dsHead.Tables("Table").Rows(0)("MultiCyId")
                        dsOM.Tables("FAS_tGLHead").Rows(0)("CyId") = dsHead.Tables("Table").Rows(0)("CyId")

                        dsOM.Tables("Fas_tGlHead").Rows(0)("HasLwLvl") = dsHead.Tables("Table").Rows(0)("HasLwLvl")
                        dsOM.Tables("FAS_tGLCatgMst").Rows(0)("CatgId") = dsHead.Tables("Table").Rows(0)("CatgId")
                        dsOM.Tables("FAS_tGLCatgMst").Rows(0)("CatgName") = dsHead.Tables("Table").Rows(0)("CatgName")
                        dsOM.Tables("FAS_tGLCatgMst").Rows(0)("BALCATGID") = dsHead.Tables("Table").Rows(0)("BALCATGID")
                        dsOM.Tables("FAS_tGLCatgMst").Rows(0)("BALCatgName") = dsHead.Tables("Table").Rows(0)("BALCatgName")
                        ' Forced to "-1" because this path copies the returned row without
                        ' checking the DAL status.
                        strStatus1(0) = "-1"
                    End If
                End If
            End If
            If strStatus1(0) = "-1" Then
                strStatus(0) = "-1"
                ' Only "V" sets record-status variables at this point; the other successful paths
                ' have set them above.
                If strOPRTN = "V" Then
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                End If
                strStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                strStatus(0) = "0"
                ' Message code and category depend on the tag, and the status is reported as "0".
                If strOPRTN = "V" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"))
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"))
                End If
                strStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strStatus
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Routes the write tags: "NC" and "GC" insert, "MC" modifies, "A" approves and "R" rejects.
    ''' Any other tag returns a status array with nothing set.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String) As String()
        Try
            Dim strStatus(2) As String
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strStatus = FnInsGLHeadIdMst(XMLStr)
            ElseIf strOPRTN = "MC" Then
                strStatus = FnModGLHeadIdMst(XMLStr)
            ElseIf strOPRTN = "A" Then
                strStatus = FnApprove(XMLStr)
            ElseIf strOPRTN = "R" Then
                strStatus = FnReject(XMLStr)
            End If
            Return strStatus
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Inserts a new head. After field validation, the approval setting decides whether the row is
    ''' stored approved or left for approval, and the insert is run in a transaction. A draft is
    ''' deleted for "GC", and an unauthorised copy is queued when approval is needed. Commit happens
    ''' only when every step returns "-1".
    ''' </summary>
    Private Function FnInsGLHeadIdMst(ByVal Xmlstr As String) As String()
        Try
            Dim dsTmpHead As New DataSet
            Dim strStatus(2) As String
            Dim strStatus1(2) As String
            Dim strStatus2(2) As String
            Dim strStatus3(2) As String
            Dim strErrCode As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The copy drops the three control tables so that only data tables reach the DAL,
            ' while dsOM keeps them for the response.
            dsTmpHead = dsOM.Copy
            dsTmpHead.Tables.Remove("TBLCONTROL")
            dsTmpHead.Tables.Remove("TBLCONTROLDEF")
            dsTmpHead.Tables.Remove("TBLOMTASK")
            ' Both values are set before FnSetUnAuthorize, which reads them from the fields.
            strScrMVal = dsOM.Tables(strTName).Rows(0)("GLHeadId")
            strDispFld = dsOM.Tables(strTName).Rows(0)("HeadName")
            ' A validation failure returns the business-layer status unchanged.
            strStatus3 = objBL.FnKeyFiledValdtion(Xmlstr)
            If strStatus3(0) = "-1" Then
                ' A result of "0" is the no-approval case, where the row is written as approved by
                ' "Auto" on the log date.
                strStatus = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strStatus(0) = "0" Then
                    ' FnAssignToDS writes to the first remaining table of the copy and adds a new
                    ' column each time, so each name may be assigned only once.
                    FnAssignToDS(dsTmpHead, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsTmpHead, "LSTAPPRVDDT", strLogDt)
                    FnAssignToDS(dsTmpHead, "APPROVE", "Y")
                    FnAssignToDS(dsTmpHead, "REJECT", "N")
                    FnAssignToDS(dsTmpHead, "SENDTOEDIT", "N")
                Else
                    ' Empty values leave these columns null, because FnAssignToDS skips blank
                    ' values.
                    FnAssignToDS(dsTmpHead, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsTmpHead, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsTmpHead, "APPROVE", "N")
                    FnAssignToDS(dsTmpHead, "REJECT", "")
                    FnAssignToDS(dsTmpHead, "SENDTOEDIT", "Y")
                End If
                FnAssignToDS(dsTmpHead, "CRTDBY", strUsrID)
                FnAssignToDS(dsTmpHead, "CRTDDT", strLogDt)
                ' The transaction starts only after validation and column setup, so no write
                ' happens if these steps fail.
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ' The DAL receives the stripped copy serialised with the entity variables. Element
                ' 1 holds its message and element 2 its error code.
                strStatus2 = objDAL.FnInsGLHeadIdMst(objXMLMsg.FuncSetXMLString(ColnEntVar, dsTmpHead, StrErrMsg))
                StrErrMsg = strStatus2(1)
                strErrCode = strStatus2(2)
                ' A "GC" insert comes from a draft, so the draft named by HDU_PK_ID is deleted in
                ' the same transaction.
                If strOPRTN = "GC" And strStatus2(0) = "-1" Then
                    strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    strStatus2 = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                    ' A failed draft delete appends P027 and leaves a "0" status, which rolls the
                    ' insert back.
                    If strStatus2(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"))

                    Else
                        strStatus2(1) = StrErrMsg
                    End If
                End If
                If strStatus2(0) = "-1" Then
                    ' The approval setting is checked a second time. When it returns "-1", the
                    ' full dsOM, control tables included, is stored as the unauthorised copy.
                    strStatus2 = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                    If strStatus2(0) = "-1" Then
                        ' strLogDt and strUsrID land in the ModDt and ModBy parameters, in that
                        ' order.
                        strStatus2 = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDt, strUsrID)
                        If strStatus2(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"))
                        End If
                    Else
                        ' No approval needed, so the insert alone counts as success.
                        strStatus2(0) = "-1"
                    End If
                End If
                If strStatus2(0) = "-1" Then
                    objTxn.FuncCommitTransaction(strUnqID)
                    strStatus1(0) = "-1"
                    strStatus1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    objTxn.FuncRollbackTransaction(strUnqID)
                    strStatus1(0) = "0"
                    strStatus1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
                Return strStatus1
            Else
                ' Reached when validation fails, before this method begins any transaction.
                objTxn.FuncRollbackTransaction(strUnqID)
                Return strStatus3
            End If
        Catch ex As Exception
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Modifies an existing head the same way FnInsGLHeadIdMst inserts one, but it stamps LSTMODBY
    ''' and LSTMODDT. It has no draft step and rejects only a validation status of exactly "0".
    ''' </summary>
    Private Function FnModGLHeadIdMst(ByVal Xmlstr As String) As String()
        Try
            Dim strStatus(2) As String
            Dim dsTmpHead As New DataSet
            Dim strStatus1(2) As String
            Dim strStatus2(2) As String
            Dim strStatus3(2) As String
            Dim strErrCode As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsTmpHead = dsOM.Copy
            dsTmpHead.Tables.Remove("TBLCONTROL")
            dsTmpHead.Tables.Remove("TBLCONTROLDEF")
            dsTmpHead.Tables.Remove("TBLOMTASK")
            strScrMVal = dsOM.Tables(strTName).Rows(0)("GLHeadId")
            strDispFld = dsOM.Tables(strTName).Rows(0)("HeadName")
            strStatus3 = objBL.FnKeyFiledValdtion(Xmlstr)
            ' Only "0" stops the update; any other validation result continues.
            If strStatus3(0) = "0" Then
                objTxn.FuncRollbackTransaction(strUnqID)
                Return strStatus3
            Else
                FnAssignToDS(dsTmpHead, "LSTMODBY", strUsrID)
                FnAssignToDS(dsTmpHead, "LSTMODDT", strLogDt)
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ' Runs in the transaction begun just above. Failure of the update itself, the
                ' approval check or the unauthorised write rolls back.
                strStatus2 = objDAL.FnMODGLHeadIdMst(objXMLMsg.FuncSetXMLString(ColnEntVar, dsTmpHead, StrErrMsg))
                StrErrMsg = strStatus2(1)
                strErrCode = strStatus2(2)
                If strStatus2(0) = "-1" Then
                    ' As in the insert, "-1" here means approval is required and the full dsOM is
                    ' queued through FnSetUnAuthorize, which updates an existing unauthorised copy
                    ' for "MC".
                    strStatus2 = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                    If strStatus2(0) = "-1" Then
                        strStatus2 = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDt, strUsrID)
                        If strStatus2(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"))
                        End If
                    Else
                        ' When no approval is required, the committed update alone counts as
                        ' success.
                        strStatus2(0) = "-1"
                    End If
                End If
                If strStatus2(0) = "-1" Then
                    objTxn.FuncCommitTransaction(strUnqID)
                    strStatus1(0) = "-1"
                    strStatus1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    objTxn.FuncRollbackTransaction(strUnqID)
                    strStatus1(0) = "0"
                    strStatus1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
                Return strStatus1
            End If
        Catch ex As Exception
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds a string column to the first table and fills every row with the value. A blank value
    ''' leaves the new column null, and adding a name that already exists throws.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim i As Int32
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            For i = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(i)(ItmName) = ItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Same as the two-argument form but aimed at a named table; FnApprove uses it to copy approval
    ''' columns into FAS_tGLHead.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal strTblName As String)
        Try
            Dim i As Int32
            DSet.Tables(strTblName).Columns.Add(ItmName, System.Type.GetType("System.String"))
            For i = 0 To DSet.Tables(strTblName).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(strTblName).Rows(i)(ItmName) = ItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes or updates the unauthorised copy of the current record. For "MC", an existing copy
    ''' under this menu is updated with ModBy and ModDt. Otherwise a new copy is inserted, preceded,
    ''' when a parent menu is set and has none, by a copy under the parent holding _ParentXML. Any
    ''' failed insert is reported as "0".
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Try
            Dim strStatus(2) As String
            Dim MnuStatus(2) As String
            With objUnAuth
                ' FuncInitComp runs before any lookup, once per call.
                .FuncInitComp()
                If Oprtn = "MC" Then
                    ' "0" here means no pending copy exists yet under this menu, so one must be
                    ' inserted.
                    MnuStatus = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    If MnuStatus(0) = "0" Then
                        If _ParentMnuId <> "" Then
                            MnuStatus = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If MnuStatus(0) = "0" Then
                                ' The parent entry is inserted before the child; if it fails, the
                                ' child is not written and the status is set to "0".
                                MnuStatus = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, _ParentXML)
                                If MnuStatus(0) = "-1" Then
                                    MnuStatus = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                    ' Any status other than "-1" is reduced to "0" so callers need
                                    ' test only for those two values.
                                    If MnuStatus(0) <> "-1" Then
                                        MnuStatus(0) = "0"
                                    End If
                                Else
                                    MnuStatus(0) = "0"
                                End If
                            Else
                                MnuStatus = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                If MnuStatus(0) <> "-1" Then
                                    MnuStatus(0) = "0"
                                End If
                            End If
                        Else
                            MnuStatus = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                            If MnuStatus(0) <> "-1" Then
                                MnuStatus(0) = "0"
                            End If
                        End If
                    Else
                        ' An existing copy is overwritten in place with the new XML, and the
                        ' result is returned unchanged.
                        MnuStatus = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                    End If
                Else
                    ' Tags other than "MC" do not look for an existing copy under this menu and
                    ' always insert one.
                    If _ParentMnuId <> "" Then
                        MnuStatus = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If MnuStatus(0) = "0" Then
                            MnuStatus = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, _ParentXML)
                            If MnuStatus(0) = "-1" Then
                                MnuStatus = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                If MnuStatus(0) <> "-1" Then
                                    MnuStatus(0) = "0"
                                End If
                            Else
                                MnuStatus(0) = "0"
                            End If
                        Else
                            MnuStatus = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                            If MnuStatus(0) <> "-1" Then
                                MnuStatus(0) = "0"
                            End If
                        End If
                    Else
                        MnuStatus = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                        If MnuStatus(0) <> "-1" Then
                            MnuStatus(0) = "0"
                        End If
                    End If
                End If
            End With
            Return MnuStatus
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Approves the pending copy of a head in one transaction. The result code of
    ''' objUnAuth.FnApprove picks the message. Code "1" applies the approved values to the master
    ''' row, runs FnInsGLHeadCreateProductMN and deletes the pending copy. Code "2" counts as
    ''' success with P014, while codes "3", "4" and "5" report P007, V040 or P008 and roll back.
    ''' </summary>
    Private Function FnApprove(ByVal Xmlstr As String) As String()
        Try
            Dim strGLHead, strHeadName, strHeadType, strPostHead, strCrtdBy As String
            Dim StrConfirm As String
            Dim dsTmpHead, dsHead, dsUnAuthOM As New DataSet
            Dim strStatus(2) As String
            Dim strStatus1(2) As String
            Dim strStatus2(2) As String
            ' These values come from dsOM as parsed by FnSetToDB from the same request, before
            ' dsOM is replaced by the stored copy below.
            strGLHead = dsOM.Tables("FAS_tGLHead").Rows(0)("GLHeadId")
            strHeadName = dsOM.Tables("FAS_tGLHead").Rows(0)("HeadName")
            strHeadType = dsOM.Tables("FAS_tGLHead").Rows(0)("HeadType")
            strPostHead = dsOM.Tables("FAS_tGLHead").Rows(0)("PostedHead")
            strCrtdBy = strUsrID
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrMVal = dsOM.Tables(strTName).Rows(0)("GLHeadId")
            dsTmpHead = dsOM.Copy
            dsTmpHead.Tables.Remove("TBLCONTROL")
            dsTmpHead.Tables.Remove("TBLCONTROLDEF")
            dsTmpHead.Tables.Remove("TBLOMTASK")
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"
            With objUnAuth
                ' Element 1 of a "1" result is XML whose first column holds the stored request and
                ' whose other columns carry the approval fields.
                strStatus = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDt)
                If strStatus(0) = "1" Then
                    dsHead = objTTDepr.FnXMLToDS(strStatus(1))
                    dsUnAuthOM = objTTDepr.FnXMLToDS(dsHead.Tables(0).Rows(0)(0))
                    ' The stored copy becomes the working dataset, so the response shows the
                    ' values that were approved rather than the request.
                    dsOM = dsUnAuthOM.Copy
                    dsTmpHead = dsUnAuthOM.Copy
                    ' Only TBLCONTROLDEF is dropped here; the other control tables of the stored
                    ' copy go to the DAL.
                    dsTmpHead.Tables.Remove("TBLCONTROLDEF")
                    Dim intCnt As Integer
                    ' The loop starts at 1 to skip the stored-XML column; each other column
                    ' becomes a new column of FAS_tGLHead with that row's value.
                    For intCnt = 1 To dsHead.Tables(0).Columns.Count - 1
                        FnAssignToDS(dsTmpHead, dsHead.Tables(0).Columns(intCnt).ToString, dsHead.Tables(0).Rows(0)(intCnt), strTName)
                    Next
                    strStatus = objDAL.FnAPPMODGLHeadIdMst(objXMLMsg.FuncSetXMLString(ColnEntVar, dsTmpHead, StrErrMsg))
                    StrErrMsg = strStatus(1)
                    If strStatus(0) = "-1" Then
                        strStatus1(0) = objDAL.FnInsGLHeadCreateProductMN( _
                            strUnqID, strGLHead, strHeadName, _
                            strHeadType, strCrtdBy, strPostHead)
                        ' The pending copy is removed only after the master update succeeds. If
                        ' the removal fails, the status is not "-1" and the approval is rolled
                        ' back.
                        strStatus = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If strStatus(0) = "-1" Then
                            StrConfirm = "P003"
                        Else
                            StrConfirm = "E002"
                        End If
                    End If
                ElseIf strStatus(0) = "2" Then
                    ' Treated as success, so the transaction is committed with the P014 message.
                    StrConfirm = "P014"
                    strStatus(0) = "-1"
                ElseIf strStatus(0) = "3" Then
                    StrConfirm = "P007"
                ElseIf strStatus(0) = "4" Then
                    StrConfirm = "V040"
                ElseIf strStatus(0) = "5" Then
                    StrConfirm = "P008"
                End If
            End With
            ' The chosen code is appended once, after the branch that picked it.
            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrConfirm, "PROCESS", objTTDepr.FNReadResource(StrConfirm, strLang, "MSG"))
            ' Commit happens only for "-1", which comes from a successful copy removal or from
            ' code "2".
            If strStatus(0) = "-1" Then
                strStatus2(0) = "-1"
                objTxn.FuncCommitTransaction(strUnqID)
            Else
                strStatus2(0) = "0"
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            strStatus2(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strStatus2
        Catch ex As Exception
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Rejects the pending copy. Unless objUnAuth.FnReject reports "0", the master row is then
    ''' updated from the raw request XML. P004 is appended and the transaction committed on "-1";
    ''' otherwise E002 is appended and it rolls back.
    ''' </summary>
    Private Function FnReject(ByVal Xmlstr As String) As String()
        Try
            Dim strStatus(2) As String
            Dim dsTmpHead As New DataSet
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrMVal = dsOM.Tables(strTName).Rows(0)("GLHeadId")
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"
            strStatus = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
            ' The request is passed with its control tables, unlike the stripped copy used for
            ' insert and modify.
            If strStatus(0) <> "0" Then
                strStatus = objDAL.FnMODGLHeadIdMst(Xmlstr)
                StrErrMsg = strStatus(1)
            End If
            If strStatus(0) = "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strLang, "MSG"))
                objTxn.FuncCommitTransaction(strUnqID)
            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"))
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            strStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strStatus
        Catch ex As Exception
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Saves the request as a draft. An empty HDU_PK_ID inserts a new draft, and any other value
    ''' updates that draft. The transaction is committed with P005 on "-1", or rolled back with
    ''' P026.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        Try
            Dim strStatus(2) As String
            Dim strDraftID As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The whole dataset, control tables included, is stored so that the "G" fetch can
            ' restore the screen exactly.
            Dim strDraftXML As String = objTTDepr.FnDSToXML(dsOM)
            strScrMVal = dsOM.Tables(strTName).Rows(0)("GLHeadId")
            strDispFld = dsOM.Tables(strTName).Rows(0)("HeadName")
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"
            ' The key is read after the transaction begins; if reading it throws, the Catch rolls
            ' back.
            strDraftID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            With objDrafts
                If strDraftID = "" Then
                    strStatus = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, strDraftXML, strUsrID, strLogDt)
                Else
                    strStatus = .FnUpdateDraft(strUnqID, strDraftID, strDispFld, strDraftXML, strUsrID, strLogDt)
                End If
            End With
            If strStatus(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"))
                strStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"))
                strStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strStatus
        Catch ex As Exception
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns the head hierarchy as dataset XML for the page tree, using its own connection, which
    ''' is closed in Finally. It also sets strLang from the request for later message lookups on
    ''' this instance.
    ''' </summary>
    Public Function GetXMlData(ByVal XMLStr As String) As String
        Try
            Dim dsHead As New DataSet
            Dim strStatus(2) As String
            dsHead.DataSetName = "DETAIL"
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' This is the only place strLang changes from its "en-US" default.
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strConn = objBConfg.GetCnStr
            strUnqID = strUsrID & strMnuID & strLogDtTime

            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' Element 1 is read without checking element 0, and the returned XML is that of the
            ' dataset rebuilt from it.
            strStatus = objDAL.FnFetchHeadDetl(strUnqID)
            dsHead = objTTDepr.FnXMLToDS(strStatus(1))
            Return dsHead.GetXml
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Looks up the name of the head in TopLvlHeadId and writes it into DTopLvlHeadId for display.
    ''' It needs the connection under strUnqID to be open, and leaves the field unchanged when the
    ''' lookup does not return "-1".
    ''' </summary>
    Private Function FnAssignDescrFlds()
        Try
            Dim dsFetch As New DataSet
            Dim Stat As String()
            Stat = objDAL.FnGetDescFld(strUnqID, dsOM.Tables(strTName).Rows(0)("TopLvlHeadId"))
            If Stat(0) = "-1" Then
                dsFetch = objTTDepr.FnXMLToDS(Stat(1))
                ' Overwrites the id that the fetch paths placed in DTopLvlHeadId with the
                ' top-level head's name.
                dsOM.Tables(strTName).Rows(0)("DTopLvlHeadId") = dsFetch.Tables(0).Rows(0)("HeadName")
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function
End Class
