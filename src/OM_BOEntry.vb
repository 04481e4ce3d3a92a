Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
Imports WELNONO.DAL
Imports WELNONO.FAS.DAL
Imports DAL_Reports = WELNONO.DAL_Reports
Imports OM_Reports = WELNONO.OM_Reports
Imports TTDataAccess.FRW

''' <summary>
''' Screen back end for a miscellaneous transaction entry with drafts, approval and ledger posting.
''' Each public entry point parses the request XML into the entity-value collection ColnEntVar and
''' the dataset dsOM. It copies the entity values it needs into string fields, opens a connection
''' keyed by strUnqID and dispatches on the operation tag. Saves turn the screen data into
''' MiscTxnHdr, MiscTxnDet, ledger and FAS XML, then write, post and queue it in one transaction.
''' Most methods return a string array: element 0 holds the status, with "-1" taken as success
''' throughout, and element 1 holds the XML sent back to the screen.
''' </summary>
Public Class OM_BOEntry

#Region "Class Level Declaration"

    Dim objAdds As New DAL_Address
    '**Ent Vars Declaration
    Dim objBSyGen As New WELNONOGEN.clsWELNONOGEN
    ''' <summary>
    ''' Supplies the list items returned by FnRtnListItem and fills the record-status entity values
    ''' after a view or after a stored draft or pending record is loaded.
    ''' </summary>
    Dim objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Business validation: record checks before NC, MC and GC confirms, and key-field checks
    ''' before a view or modify. Its caption and schema are copied from this instance at the start
    ''' of each entry point, so it parses the request XML with the same shape.
    ''' </summary>
    Private objBL As New BL.BL_BOEntry
    ''' <summary>
    ''' Database access for the entry itself: insert, modify, approve, reject and delete, the status
    ''' and approval checks, and the operation, option and key lookups the XML builders depend on.
    ''' </summary>
    Private objDAL As New FAS.DAL.DAL_BOEntry
    ''' <summary>
    ''' Posts the ledger blocks, and the FAS records when they were built, and removes posted ledger
    ''' entries during a delete. Its caption is set just before each posting call.
    ''' </summary>
    Private objILP As New clsInstLdgrPosting

    ''Comp Decl
    Private objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    ''' <summary>
    ''' Converts between request XML and the pair ColnEntVar and dsOM, builds the response XML from
    ''' them plus the collected messages, and appends message entries to StrErrMsg.
    ''' </summary>
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Source of the connection string that each entry point reads just before opening its
    ''' connection.
    ''' </summary>
    Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Number sequences per purpose and branch: GetNextValue reads the next value and SetNextValue
    ''' stores it. FnSetAutoNum combines the two for group numbers, TxnIDs and BRDIDs.
    ''' </summary>
    Private objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' Pending-approval store. It answers whether a menu needs approval, inserts, updates, fetches
    ''' and deletes pending records, and approves or rejects them. Records are found by menu id
    ''' together with the key held in strScrMVal.
    ''' </summary>
    Private objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' String and XML helper used everywhere: DataSet to XML and back, the attribute-format XML
    ''' handed to the DAL and the posting calls, and message text looked up by code and language
    ''' through FNReadResource.
    ''' </summary>
    Private objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' Draft store used by NF and GF saves, by the G fetch, and to remove the draft a GC save came
    ''' from.
    ''' </summary>
    Private objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Private objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' Branch validation run by Fnprint before the report parameters are built, unless
    ''' AllowOverride is set.
    ''' </summary>
    Private objbr As New WELNONO.BRValidation.ClsBRValidation
    ''' <summary>
    ''' Renders a report from its code and a name=value parameter list and returns the URL placed in
    ''' TBLCONTROLDEF.URL.
    ''' </summary>
    Private objViewReport As New OM_Reports.Report
    ''' <summary>
    ''' Supplies the ordered parameter rows of a report code, each with its name, table, field,
    ''' section and stored value.
    ''' </summary>
    Private objReports As New DAL_Reports.DAL_Report
    '*_DataSet
    Private dsOM As DataSet
    Private ds As New DataSet
    ''' <summary>
    ''' Entity values of the request: user, menu, branch, dates and operation tag. They are read
    ''' with FnRtnEntColValue and go back to the screen inside every response built by
    ''' FuncSetXMLString, so changes made here are visible to the caller.
    ''' </summary>
    Private ColnEntVar(), ColnEntVar1() As Collection
    ''' <summary>
    ''' Language for message text and for the approval, delete and DAL calls. It stays en-US unless
    ''' Fnprint replaces it.
    ''' </summary>
    Private strLang As String = "en-US"
    ''' <summary>
    ''' strTxnFlg becomes "Y" once a path begins its transaction, and the catch blocks roll back
    ''' only then. StrErrMsg accumulates message entries across the steps of one call and is carried
    ''' into the response XML.
    ''' </summary>
    Private strTxnFlg, strKeyID, strConn, StrErrMsg, XMLSchema As String

    'Col Vars
    Private strMsgs As String
    ''' <summary>
    ''' The fields from here down to strLogDtTime are copied from the entity values by the entry
    ''' points. The private helpers read them instead of parsing again, so they only hold valid
    ''' values after an entry point has set them for this request.
    ''' </summary>
    Private strScrID As String
    Private strUsrID As String
    Private strOPRTN As String
    Private strMnuID As String
    Private strOptnTypeID As String
    Private strLogDt As String
    Private strLogDtTime As String
    ''' <summary>
    ''' Key of the connection and transaction, made of user id, menu id and log date-time joined
    ''' without separators. For example, user U1, menu M7 and date-time D give "U1M7D". Fnprint
    ''' reuses the value left by FnSetToDB, and FnSetAutoNum passes it to the sequence calls.
    ''' </summary>
    Private strUnqID As String
    ''' <summary>
    ''' Name of the header table in dsOM. Every read of the header row through dsOM uses this name,
    ''' so an entry point sets it before any helper runs.
    ''' </summary>
    Private strTNameHdr As String
    Private strTNameDet As String
    ''' <summary>
    ''' Branch from evBrId. It is used for the sequence numbers, OprBrID in the MiscTxn and ledger
    ''' headers, and OprtngBrID and BrID in the FAS records.
    ''' </summary>
    Private strBrId As String
    ''' <summary>
    ''' Branch from evBrID, passed to the pending-approval store and to the approval, status and
    ''' delete calls of objDAL.
    ''' </summary>
    Private strOprBrID As String
    ''' <summary>
    ''' Display field stored with pending and draft records. Each save and delete path sets it to ""
    ''' before use.
    ''' </summary>
    Private strDispFld As String
    ''' <summary>
    ''' Branch currency from evBrCyId, written as CyID on every FAS TransactionDetails row.
    ''' </summary>
    Private strCyId As String
    ''' <summary>
    ''' FAS TransactionDetails rows, one per grid line, rebuilt by FnInitDSForFAS before each fill.
    ''' </summary>
    Private DsFas As New DataSet
    Private strXML As String
    Private XMLCaption As String
    Private xmlDoc As New System.Xml.XmlDocument
    Private strTxnId As String
    Private StrVchId As String
    ''' <summary>
    ''' Group number of the entry. NC and GC draw a new one, while the other tags take the header's
    ''' FASTxnID. FnBuildMiscTxnHdrDS sets it, and the ledger builders and the rebuilt NC/GC
    ''' approval key read it afterwards.
    ''' </summary>
    Private strIGrp As String
    Private strBusnsDt As String
    ''' <summary>
    ''' Scratch tables for ledger blocks. Each grid line adds one row to each, is written out as one
    ''' Ledger block and then has its rows removed.
    ''' </summary>
    Private dsOwnHdr As DataSet
    Private dsOwnDet As DataSet
    ''' <summary>
    ''' Header and detail rows of the MiscTxn XML sent to the DAL, rebuilt by FnInitializesDS before
    ''' each save.
    ''' </summary>
    Private dsMiscHdr As DataSet
    Private dsMiscDet As DataSet
    ''' <summary>
    ''' Single FASDet summary row, rebuilt by FnInitFASDS.
    ''' </summary>
    Private dsFasDet As DataSet
    Private dsApproval As DataSet
    ''' <summary>
    ''' Highest group serial found before any new serial is issued. FnBuildMiscTxnDetDS sets it and
    ''' FnBuildHdrDS starts from it.
    ''' </summary>
    Private intFinVal As Integer
    ''' <summary>
    ''' Key of the pending-approval and draft records in the form IBTNo|FASTxnID|BusnDt. After a U
    ''' fetch it holds the HDU key instead.
    ''' </summary>
    Private strScrMVal As String = ""
    ''' <summary>
    ''' When not empty, FnSetUnAuthorize queues _ParentXML under this menu id before this screen's
    ''' own pending record.
    ''' </summary>
    Private _ParentMnuId As String
    Private strscreenxml As String
    Private strerrmsg1 As String

    Private _ParentScrId As String
    Private _ParentXML As String
#End Region

#Region "Interface Functions"

#Region "Public SubRoutines"
    ''' <summary>
    ''' Set by the caller. It is passed into every FuncGetXMLString parse and copied to objBL at
    ''' each entry point.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal value As String)
            XMLSchema = value
        End Set
    End Property

    ''' <summary>
    ''' Caption copied to objBL at each entry point and to objILP before every posting call.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return XMLCaption
        End Get
        Set(ByVal value As String)
            XMLCaption = value
        End Set
    End Property
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    ''' <summary>
    ''' Read only by FnSetUnAuthorize, which queues the parent's XML under this id when it is not
    ''' empty.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property
    ''' <summary>
    ''' Screen XML queued under the parent menu when that menu has no pending record under the same
    ''' key yet.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the next sequence value without calling SetNextValue, unlike FnSetAutoNum. It returns
    ''' Nothing when no row comes back.
    ''' </summary>
    Private Function FuncGenCode(ByVal strUniqueID As String, ByVal strPurpose As String, Optional ByVal strBranchID As String = "")
        Try
            Dim dsSeq, dsVal As New DataSet
            Dim strNextVal As String
            dsSeq = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strUniqueID, strPurpose, strBranchID))
            If dsSeq.Tables.Count > 0 Then
                If dsSeq.Tables(0).Rows.Count > 0 Then
                    strNextVal = dsSeq.Tables(0).Rows(0)("Value")
                    Return strNextVal
                End If
            End If
        Catch
            Throw
        End Try
    End Function


#End Region

#End Region

#Region "Main FX"
    ''' <summary>
    ''' Loads a record for display. Request state lives in class-level fields, so one instance
    ''' serves one call at a time.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strResult() As String = New String(2) {}
            strResult = New String(2) {}
            Dim strInGetRes() As String = New String(2) {}
            Dim dsres As New DataSet
            ' The parse comes first: it fills ColnEntVar and dsOM, which every following line
            ' reads. A request without the expected tables fails with an exception on the first
            ' table access below.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            ' Both evBrId and evBrID are read. strBrId feeds sequences and header fields, while
            ' strOprBrID feeds the approval store and the status calls.
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strCyId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            strBusnsDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            ' User, menu and log date-time joined. The same string keys the connection and the
            ' transaction in objTxn, so every call within the request must pass it.
            strUnqID = strUsrID & strMnuID & strLogDtTime
            ' The connection opened here under strUnqID is closed in Finally, whether the fetch
            ' returns or throws.
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' The header table name differs per entry point: SAM_tBOEntity here, INT_tMiscTxnHdr
            ' for saving and deleting. FnView and FnFetchDetls read whichever was set last.
            strTNameHdr = "SAM_tBOEntity"
            ' objBL parses the same request XML during key-field validation, so it gets this
            ' instance's caption and schema before FnView can call it.
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' A blank group id is stored as "0". N always resets it to "0".
            If Trim(dsOM.Tables(strTNameHdr).Rows(0)("InsGrpID")) = "" Then
                dsOM.Tables(strTNameHdr).Rows(0)("InsGrpID") = "0"
            End If
            ' N gives a blank screen with group "0", and V, M, H, G and U load a record through
            ' FnView. Any other tag leaves dsOM as parsed and only echoes it back with the current
            ' messages.
            Select Case strOPRTN
                Case "N"
                    'Code for Default Value 0
                    dsOM.Tables(strTNameHdr).Rows(0)("InsGrpID") = "0"
                Case "V", "M", "H", "G", "U"
                    strInGetRes = Me.FnView(XMLStr)
            End Select
            ' strInGetRes starts empty, so N skips this block.
            If strInGetRes(0) = "-1" Then
                ' Parsing the XML from FnView replaces ColnEntVar and dsOM with the loaded record,
                ' so the status lookup below reads the loaded FASTxnID rather than the one typed
                ' on the screen.
                objXMLMsg.FuncGetXMLString(strInGetRes(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                If Not strOPRTN = "N" Then
                    Dim dsUnAuth As New DataSet
                    ' The edit status, last modifier and modification date of the record are
                    ' copied into the entity values shown on the screen.
                    strResult = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strBrId, strBusnsDt)
                    If strResult(0) = "-1" Then
                        dsUnAuth = objTTDepr.FnXMLToDS(strResult(1))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsUnAuth.Tables(0).Rows(0)("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsUnAuth.Tables(0).Rows(0)("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsUnAuth.Tables(0).Rows(0)("LstModDt"))
                    End If
                End If
                strInGetRes(0) = "-1"
                strInGetRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            ' The caller always receives "-1" here. An unsuccessful fetch shows only through the
            ' messages carried in StrErrMsg.
            strInGetRes(0) = "-1"
            strInGetRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strInGetRes
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function


    ''' <summary>
    ''' Dispatches a save by operation tag. NC, MC, GC, A and R go through FnConfirm; NF and GF save
    ''' a draft; P prints. Any other tag returns an empty result.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strResult() As String = New String(2) {}
            ' Parsed here only to read the entity values and the control row. The dispatch below
            ' passes the original XMLStr on, and each callee parses it again.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strCyId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            strBusnsDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' Save and delete work on INT_tMiscTxnHdr, which FnSetMiscTran, FnSetDraft and Fnprint
            ' read through strTNameHdr.
            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' A blank IBTNo becomes "0" before it is used in approval and draft keys.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
            End If
            ' FnSetDraft begins its own transaction on the connection opened above. FnConfirm and
            ' Fnprint also run under this key, and nothing is written for a tag outside these
            ' cases.
            Select Case strOPRTN
                Case "NC", "MC", "A"
                    strResult = FnConfirm(XMLStr, AllowOverride)
                Case "GC", "R"
                    strResult = FnConfirm(XMLStr, AllowOverride)
                Case "NF", "GF"
                    strResult = FnSetDraft(XMLStr)
                Case "P"
                    strResult = Fnprint(XMLStr, AllowOverride)
            End Select
            Return strResult
        Catch
            Throw
        Finally
            ' Finally closes the connection on every outcome, including a throw from any of the
            ' callees.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Deletes an entry inside a RepeatableRead transaction. Commit and rollback happen only for
    ''' tag D.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strResult(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strBusnsDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strTNameHdr = "INT_tMiscTxnHdr"
            strUnqID = strUsrID + strMnuID + strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' The whole delete chain, including the ledger deletion, runs inside this one
            ' transaction, so a failure at any step undoes the steps before it.
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' Approval key format: IBTNo|FASTxnID|BusnDt. IBTNo 0 and FASTxnID 1045 give "0|1045|"
            ' followed by BusnDt.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""
            Select Case strOPRTN
                Case "D"
                    ' When this check returns "-1", the pending record, the entry and its posted
                    ' ledger entries are removed in turn. Any step not returning "-1" stops the
                    ' chain.
                    strResult(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strOprBrID, strBusnsDt)
                    'check the record is applied
                    If strResult(0) = "-1" Then
                        ' Removes the pending approval records stored for this menu under
                        ' strScrMVal before the entry itself is deleted.
                        strResult = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If strResult(0) = "-1" Then
                            strResult = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                            If strResult(0) = "-1" Then
                                ' The posted ledger entries of the group are removed last, only
                                ' after the pending record and the entry are gone.
                                strResult = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), "", "Y")
                                If strResult(0) = "-1" Then
                                    ' P002 is added only after all three deletions have returned
                                    ' "-1".
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                    strResult(1) = StrErrMsg
                                Else
                                    ' A failed ledger deletion keeps its message and forces "0",
                                    ' so the check below rolls back the two deletions already
                                    ' made.
                                    StrErrMsg = strResult(1)
                                    strResult(0) = "0"
                                End If
                            End If
                        End If
                    Else
                        ' Otherwise only an entry passing the send-to-edit check is deleted, with
                        ' no ledger step. Any other entry gets V099.
                        strResult(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strOprBrID, strBusnsDt)
                        If strResult(0) = "-1" Then
                            strResult = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If strResult(0) = "-1" Then
                                strResult = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                                If strResult(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                Else
                                    StrErrMsg = strResult(1)
                                    strResult(0) = "0"
                                End If
                            End If
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"), "")
                        End If


                    End If
                    ' Only a chain that ended in "-1" commits. For example, pending delete "-1",
                    ' entry delete "-1" and ledger delete "0" leave status "0", and everything
                    ' rolls back.
                    If strResult(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
            End Select
            ' The response carries dsOM and the collected messages for every tag, whatever the
            ' outcome of the delete.
            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strResult
        Catch ex As Exception
            ' A throw anywhere, including inside the DAL calls, rolls back before rethrowing, and
            ' Finally then closes the connection.
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Every UI event passes through FnSetTaskGrp and returns "-1" with the current screen data.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strRes(2) As String
            Dim strRes1(2) As String
            Dim dsResult As New DataSet
            strRes1(0) = "-1"
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            ' FnSetTaskGrp may change evTASKNAME in ColnEntVar, and the response built next
            ' carries that change. No connection is opened on this path.
            dsOM = FnSetTaskGrp(dsOM)

            strRes1(0) = "-1"
            strRes1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strRes1
        Catch
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Defaults the opposite branch to the login branch, and both the business and instrument dates
    ''' to the business date.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strRes(2) As String
            ' A fresh DataSet before parsing means no table from an earlier request on this
            ' instance survives into this one.
            dsOM = New DataSet

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The defaults go into SAM_tBOEntity, the header table of the fetch path, not
            ' INT_tMiscTxnHdr used by saves.
            dsOM.Tables("SAM_tBOEntity").Rows(0)("OppBrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("SAM_tBOEntity").Rows(0)("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("SAM_tBOEntity").Rows(0)("InstrDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")


            strRes(0) = "-1"
            strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Return strRes
        Catch
            Throw
        End Try
    End Function
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Try
            Dim cln1, cln2 As New Collection
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' The key is built for the list lookup, but no connection is opened here.
            ' objDALBSy.FnRtnListItem receives only the key, the purpose and two empty
            ' collections.
            strUnqID = strUsrID & strMnuID & strLogDtTime

            Select Case purpose
                Case "TSKTY"
                Case "CY"
            End Select

            ' dsOM is replaced by the list data, and the list, not the screen, is what goes back
            ' as XML.
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, cln2, cln1)

            Return objTTDepr.FnDSToXML(dsOM)
        Catch
            Throw
        End Try
    End Function

#End Region

#Region "Initialising Function"


#End Region

#Region "Pricvate SubRoutines"
    ''' <summary>
    ''' Runs the confirm, approve and reject tags. Only NC, MC and GC go through FnRecordValdtion; A
    ''' and R skip it. A validation result of "0" stops the call before anything is written.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim AplRes() As String = New String(2) {}

            ' Starting at "-1" lets A and R reach FnSetMiscTran without any validation call.
            AplRes(0) = "-1"
            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                AplRes = objBL.FnRecordValdtion(strUnqID, XMLStr)
            End If
            ' Any validation status other than "0" counts as a pass, so a status such as "1" also
            ' proceeds to the write.
            If AplRes(0) <> "0" Then
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                    AplRes = FnSetMiscTran(XMLStr, AllowOverride)
                End If
            End If
            ' When validation stops the call, its own array and messages go back to FnSetToDB
            ' unchanged.
            Return AplRes
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Core write path for a miscellaneous entry. It builds every XML payload first, then opens a
    ''' RepeatableRead transaction keyed by strUnqID, writes the entry, posts it to the ledgers and
    ''' queues it for approval. A final result of "-1" commits; any other value rolls back.
    ''' </summary>
    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean)

        Dim strReturnVal1, ProcessCode As String
        Dim dsTranMst, dsResult As New DataSet
        Dim strTransType, strTransName As String
        Dim strContraOprtnName As String
        Dim AplRes() As String = New String(2) {}
        Dim aRes() As String = New String(2) {}
        Dim Approveresult() As String = New String(2) {}
        Dim strMiscHdr, strMiscDet, strLdgrXML As String
        Dim strDelXML As String
        Dim dsTrnDetlXML, dsTranDet As DataSet
        Dim strLdgrDelXML, sFASHdr, sFASDet As String
        ' Empty FAS strings mean no FAS records are posted unless a branch below builds them,
        ' which happens for an auto-approved NC or GC and for A.
        sFASHdr = "" : sFASDet = ""
        Try
            ' Reset first, so that a "Y" left by an earlier call cannot trigger a rollback before
            ' this call has opened its own transaction.
            strTxnFlg = "N"


            ' Parsed again so dsOM holds exactly this save's screen data before it is copied.
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Draft key of the screen, used after a GC save to delete the draft the entry came
            ' from.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strTxnId = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            StrVchId = ""
            ' This key uses the screen's FASTxnID. MC, A and R keep it, while NC and GC rebuild it
            ' after the insert with the new group number.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""
            ' dsTranMst is a copy of the screen data with four tables removed. Every builder
            ' reads dsTranMst.Tables(0) as the header row, so after these removals the header
            ' table must be the first table left.
            dsTranMst = dsOM.Copy()
            ' The grid rows travel as XML in TBLCONTROL.TranDet_GrdXml. This parsed set is what
            ' the builders treat as detail lines.
            dsTranDet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml"))
            dsTranMst.Tables.Remove("INT_tMiscTxnDet")
            dsTranMst.Tables.Remove("TBLCONTROLDEF")
            dsTranMst.Tables.Remove("TBLCONTROL")
            dsTranMst.Tables.Remove("TBLOMTASK")
            ' The FAS records are built before FnBuildMiscTxnHdrDS draws the new group number. For
            ' NC and GC, FnBuildFASDet therefore carries whatever FASTxnID the screen sent.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                'New Confirm flow
                Approveresult = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                ' When no approval applies, the entry is approved on the spot with "Auto" as
                ' approver, and FAS records are built. Otherwise sFASHdr and sFASDet stay empty
                ' and the entry waits with SendToEdit set to Y.
                If Approveresult(0) = "0" Then 'Not Applied for Approval
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                    FnAssignToDS(dsTranMst, "APPROVE", "Y")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")
                    ' DsFas is rebuilt so FnBuildFASRecs, which writes Rows(i) right after each
                    ' Add, starts from row 0 with no rows left from an earlier save.
                    Call FnInitDSForFAS()
                    sFASHdr = FnBuildFASRecs(dsTranMst, dsTranDet)
                    ' The same reset for dsFasDet, which FnBuildFASDet fills at row 0.
                    FnInitFASDS()
                    sFASDet = FnBuildFASDet(dsTranMst, dsTranDet)
                Else
                    ' FnAssignToDS skips empty values. These calls only make sure the columns
                    ' exist and leave any existing approver values as they were.
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsTranMst, "APPROVE", "N")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")
                End If

                ' Creator fields are set for NC and GC on both the auto-approved and the pending
                ' path.
                FnAssignToDS(dsTranMst, "CRTDBY", strUsrID)
                FnAssignToDS(dsTranMst, "CRTDDT", strLogDtTime)

            ElseIf strOPRTN = "MC" Then 'Modify Confirm
                ' For MC the entry returns to pending: modifier and time are recorded, with
                ' Approve N and SendToEdit Y.
                FnAssignToDS(dsTranMst, "LSTMODBY", strUsrID)
                FnAssignToDS(dsTranMst, "LSTMODDT", strLogDtTime)
                FnAssignToDS(dsTranMst, "APPROVE", "N")
                FnAssignToDS(dsTranMst, "REJECT", "N")
                FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")

            ElseIf strOPRTN = "A" Then
                ' Approval records the approver and time, then builds FAS records the same way the
                ' NC auto-approval does.
                FnAssignToDS(dsTranMst, "APPROVE", "Y")
                FnAssignToDS(dsTranMst, "REJECT", "N")
                FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")
                FnAssignToDS(dsTranMst, "LSTAPPRVDBY", strUsrID)
                FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                Call FnInitDSForFAS()
                sFASHdr = FnBuildFASRecs(dsTranMst, dsTranDet)
                FnInitFASDS()
                sFASDet = FnBuildFASDet(dsTranMst, dsTranDet)
            End If
            ' Order matters here. The header builder sets strIGrp. The detail builder fills TxnIDs
            ' and serials and sets intFinVal. FnBuildHdrDS then reads all three, so the three
            ' calls cannot be reordered.
            FnInitializesDS()
            strMiscHdr = FnBuildMiscTxnHdrDS(dsTranMst, dsTranDet)
            strMiscDet = FnBuildMiscTxnDetDS(dsTranMst, dsTranDet)
            strLdgrXML = FnBuildHdrDS(dsTranMst, dsTranDet)
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' The sequence numbers and lookups drawn by the builders above happen before this
                ' transaction begins.
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                strTxnFlg = "Y"
                ' StrErrMsg and the raw request XML go in with the two MiscTxn payloads. Element 1
                ' of the result then becomes the message list below.
                AplRes = objDAL.FnInsertMiscTran(strUnqID, strMiscHdr, strMiscDet, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)
                If AplRes(0) = "-1" Then
                    ' The approval key is rebuilt with the new group number, so the pending record
                    ' written later is found under IBTNo|group|BusnDt.
                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & strIGrp & "|" & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                    dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") = strIGrp
                    ' Every grid row is marked "U" in the XML returned to the screen, and the
                    ' header's FASTxnID now holds the new group number.
                    FnAssignToDS(dsTranDet, "GrdRecStatus", "U")
                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    StrErrMsg = AplRes(1)
                    ' FnAssgnMsgParam places the new group number into the P023 text. For example,
                    ' group 1045 yields the P023 message carrying 1045.
                    strMsgs = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs, "")
                    'Post the transaction to the ledgers
                    objILP.ScrXmlCaption = XMLCaption
                    ' The delete-XML argument is empty for NC and GC. The FAS strings are filled
                    ' only when the entry was auto-approved.
                    AplRes = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", sFASHdr, sFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    ' A GC save that posted successfully also removes the draft it came from. If
                    ' the draft delete returns "0", P027 is added and the whole save rolls back.
                    ' On success, the accumulated messages are put back into AplRes(1).
                    If strOPRTN = "GC" And AplRes(0) = "-1" Then
                        AplRes = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        If AplRes(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                        Else
                            AplRes(1) = StrErrMsg
                        End If
                    ElseIf AplRes(0) <> "-1" Then
                        StrErrMsg = AplRes(1)
                    End If
                Else
                    ' A failed insert keeps its messages, and nothing is posted or queued.
                    StrErrMsg = AplRes(1)
                End If
            ElseIf strOPRTN = "MC" Then
                ' TranDet_DelRows holds the removed grid rows as bare row elements. They are
                ' wrapped in a NewDataSet root so they can be parsed and turned into "WH" ledger
                ' blocks for the posting call.
                If dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows") = "" Then
                    strDelXML = ""
                    strLdgrDelXML = ""
                Else
                    strDelXML = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows") & "</NewDataSet>"
                    ' FnBuildDelXMl runs after FnBuildHdrDS and reuses dsOwnHdr and dsOwnDet,
                    ' which that call left empty and with BRDID already added.
                    strLdgrDelXML = FnBuildDelXMl(dsTranMst, objTTDepr.FnXMLToDS(strDelXML))
                End If
                ' For MC the transaction opens only after all payloads, including the delete
                ' blocks and their lookups, are built.
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                strTxnFlg = "Y"
                ' The DAL receives the wrapped removed rows, while the posting call below receives
                ' the "WH" ledger blocks built from them.
                AplRes = objDAL.FnModifyMiscTran(strUnqID, strMiscHdr, strMiscDet, strDelXML, strMnuID, strOPRTN, strLang, Xmlstr)
                If AplRes(0) = "-1" Then
                    StrErrMsg = AplRes(1)
                    ' The grid XML sent back carries the serials and TxnIDs issued for lines added
                    ' during the edit.
                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)

                    'Post the transaction to the ledgers
                    objILP.ScrXmlCaption = XMLCaption
                    ' One posting call receives both the ledger blocks of the current lines and
                    ' the delete blocks of the removed ones.
                    AplRes = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, strLdgrDelXML, sFASHdr, sFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    If AplRes(0) <> "-1" Then
                        StrErrMsg = AplRes(1)
                    End If
                Else
                    StrErrMsg = AplRes(1)
                End If


            ElseIf strOPRTN = "R" Then
                'this flow to update the record for rejection
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                strTxnFlg = "Y"
                ' If FnReject does not return "-1", AplRes keeps no result, so the final check
                ' rolls the transaction back.
                aRes = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If aRes(0) = "-1" Then
                    ' The header XML for R carries Reject Y as its only flag, and the DAL's
                    ' messages replace StrErrMsg.
                    AplRes = objDAL.FnRejectMiscTran(strUnqID, strMiscHdr, strMiscDet, "", strMnuID, strOPRTN, strLang, Xmlstr)
                    StrErrMsg = AplRes(1)
                End If
            ElseIf strOPRTN = "A" Then
                strLdgrDelXML = "" ''Variable to String .. Build For Delete
                strMsgs = ""

                With objUnAuth
                    ' The transaction opens before FnApprove, so the approval, the update, the
                    ' posting and the pending-record delete commit or roll back together.
                    objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                    strTxnFlg = "Y"
                    AplRes = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)
                    ' Only "1" from FnApprove goes on to update and post. "2" adds P014 and is
                    ' counted as success, so the transaction commits. "3", "4" and "5" only choose
                    ' a message and roll back. Any other code adds no message.
                    If AplRes(0) = "1" Then
                        ' The delete-XML argument is empty for an approval, since no grid lines
                        ' are removed on this path.
                        AplRes = objDAL.FnApproveMiscTran(strUnqID, strMiscHdr, strMiscDet, strLdgrDelXML, strMnuID, strOPRTN, strLang, Xmlstr)

                        If AplRes(0) = "-1" Then
                            StrErrMsg = AplRes(1)
                            objILP.ScrXmlCaption = XMLCaption
                            ' This posting uses the FAS records built at the start of the A
                            ' branch.
                            AplRes = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", sFASHdr, sFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)

                        End If
                        If AplRes(0) = "-1" Then
                            strMsgs = ""
                            ' A third result value other than "0" from the ledger posting is shown
                            ' to the user as a P042 message.
                            If AplRes(2) <> "0" Then
                                strMsgs = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(AplRes(2).ToString, objTTDepr.FNReadResource("P042", strLang, "MSG"))
                            End If
                            ' After posting, the pending approval record is removed. If that
                            ' fails, E002 is reported and the result is no longer "-1", so
                            ' everything rolls back.
                            AplRes = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                            If AplRes(0) = "-1" Then
                                ProcessCode = "P003"
                            Else
                                ProcessCode = "E002"
                            End If
                        Else
                            StrErrMsg = AplRes(1)
                        End If
                    ElseIf AplRes(0) = "2" Then
                        ProcessCode = "P014"
                        AplRes(0) = "-1"
                    ElseIf AplRes(0) = "3" Then
                        ProcessCode = "P007"
                    ElseIf AplRes(0) = "4" Then
                        ProcessCode = "V040"
                    ElseIf AplRes(0) = "5" Then
                        ProcessCode = "P008"
                    End If
                End With
                ' ProcessCode is unset on the failing paths, and then no process message is added.
                If ProcessCode <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, ProcessCode, "PROCESS", objTTDepr.FNReadResource(ProcessCode, strLang, "MSG"), "")
                    If strMsgs <> "" Then
                        ' P042 follows the process message only on the full approval path, the one
                        ' place where strMsgs can be filled.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                    End If
                End If

            End If


            ' FnChkApprv answers "0" when no approval applies (see the NC branch). In every other
            ' case, the saved screen XML is queued for a checker inside the same transaction.
            If AplRes(0) = "-1" And (strOPRTN = "NC" Or strOPRTN = "GC" Or strOPRTN = "MC") Then
                AplRes = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                ' "-1" means an approval step applies to this menu, and any other answer is
                ' treated as success.
                If AplRes(0) = "-1" Then 'All good.
                    ' The whole dsOM is queued, including the new FASTxnID and the renumbered grid
                    ' for NC and GC. Log time and user are passed as modification date and user,
                    ' which only the MC update reads.
                    AplRes = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)
                    ' A status of "0" adds E002 and stays "0", so the check below rolls back the
                    ' write and the posting.
                    If AplRes(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    ' With no approval step the entry was already approved and posted above, so
                    ' the earlier success stands.
                    AplRes(0) = "-1"
                End If
            End If
            ' Example: NC with approval applied: insert "-1", posting "-1", FnChkApprv "-1" and
            ' queue "-1" lead to a commit, and "-1" is returned.
            If AplRes(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                aRes(0) = "-1"
                ' Both outcomes send dsOM and the messages back, and only element 0 differs.
                aRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                aRes(0) = "0"
                aRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If


            Return aRes
        Catch
            ' strTxnFlg is set as each branch opens its transaction. The rollback only runs once
            ' it reads "Y".
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If

            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the single MiscTxnHdr row. For NC and GC, a new IGRP number for the branch becomes
    ''' both InsGrpID and FASTxnID. Other tags reuse the header's FASTxnID.
    ''' </summary>
    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim drddd1, drddd2() As DataRow
            Dim drMiscHdr As DataRow
            Dim dsResult, dsKeyDet As New DataSet
            ' dsMiscHdr was rebuilt just before this call, so the row added here is row 0, which
            ' the With block below fills.
            drMiscHdr = dsMiscHdr.Tables("MiscTxnHdr").NewRow()
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(drMiscHdr)
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strTxnId = ""
                ' The group number comes from the IGRP sequence of the branch and is drawn before
                ' the save transaction opens.
                strIGrp = FnSetAutoNum("IGRP", strBrId)
            ElseIf strOPRTN = "MC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                dsKeyDet = objDAL.FnFetchKeyDet(strUnqID, dsTranMst.Tables(0).Rows(0)("FASTxnID"))
                strTxnId = ""
                strIGrp = dsTranMst.Tables(0).Rows(0)("FASTxnID")
            End If
            With dsMiscHdr.Tables(0).Rows(0)
                .Item("OprBrID") = strBrId
                ' IBTNo is read from dsOM, since TBLCONTROL was removed from dsTranMst.
                .Item("IBTNo") = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")
                .Item("InsGrpID") = strIGrp
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0)("IsRvrsl")
                .Item("JVNo") = ""
                .Item("FASTxnID") = strIGrp
                .Item("TxnID") = ""
                ' Only the columns a tag sets carry values. For MC, Approve and the creator fields
                ' stay empty; for A, the creator fields and GrdRecStatus stay empty.
                If strOPRTN = "NC" Or strOPRTN = "GC" Then
                    .Item("Approve") = dsTranMst.Tables(0).Rows(0)("Approve")
                    .Item("Reject") = dsTranMst.Tables(0).Rows(0)("Reject")
                    .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0)("SendToEdit")
                    .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0)("CrtdDt")
                    .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0)("CrtdBy")
                    .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0)("LstApprvdDt")
                    .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0)("LstApprvdBy")
                    ' "I" marks the header as an insert, while MC marks it "U".
                    .Item("GrdRecStatus") = "I"
                ElseIf strOPRTN = "MC" Then
                    .Item("LstModDt") = dsTranMst.Tables(0).Rows(0)("LstModDt")
                    .Item("LstModBy") = dsTranMst.Tables(0).Rows(0)("LstModBy")
                    .Item("Reject") = dsTranMst.Tables(0).Rows(0)("Reject")
                    .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0)("SendToEdit")
                    .Item("GrdRecStatus") = "U"
                ElseIf strOPRTN = "A" Then
                    .Item("Approve") = dsTranMst.Tables(0).Rows(0)("Approve")
                    .Item("Reject") = dsTranMst.Tables(0).Rows(0)("Reject")
                    .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0)("SendToEdit")
                    .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0)("LstApprvdDt")
                    .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0)("LstApprvdBy")
                ElseIf strOPRTN = "R" Then
                    ' A reject only sets Reject to Y. The other flags stay empty in the header
                    ' XML.
                    .Item("Reject") = "Y"
                End If

            End With

            dsMiscHdr.DataSetName = "NewDataSet"
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            ' The attribute-format XML of this one-row set is the header string handed to the DAL.
            FnBuildMiscTxnHdrDS = objTTDepr.FnXMLInAttrFrmt(dsMiscHdr)

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Turns the grid into MiscTxnDet rows. It gives new lines a group serial and TxnID and writes
    ''' them back into the grid rows, so the ledger XML and the returned grid carry the same
    ''' numbers.
    ''' </summary>
    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String


        Try
            Dim drddd1, drddd2() As DataRow
            Dim drDet As DataRow
            Dim dsOprID, dsBusnsOprtnDet As New DataSet
            Dim strTxnNo, strPrdId, strTrType, strOptnID, strTranType, strOPType, strOprtnID, strFASAmt As String
            Dim i As Integer
            Dim IntrCnt, j, sgnSlNo, intMaxSlNo As Integer
            Dim str1, StrId, strGLHeadId As String
            Dim strPrdType As String
            Dim dsDelRows As New DataSet
            ' First pass over the grid. For example, serials 1 and 3 plus a blank line give
            ' intMaxSlNo 3.
            intMaxSlNo = 0
            For IntrCnt = 0 To dsTranDet.Tables(0).Rows.Count - 1
                If Trim(dsTranDet.Tables(0).Rows(IntrCnt)("TxnInsGrpSlNo")) <> "" Then
                    ' CInt throws on a serial that is not numeric.
                    If CInt(dsTranDet.Tables(0).Rows(IntrCnt)("TxnInsGrpSlNo")) > intMaxSlNo Then
                        intMaxSlNo = dsTranDet.Tables(0).Rows(IntrCnt)("TxnInsGrpSlNo")
                    End If
                End If
            Next

            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows")) <> "" Then
                dsDelRows = objTTDepr.FnXMLToDS("<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows") & "</NewDataSet>")
                For IntrCnt = 0 To dsDelRows.Tables(0).Rows.Count - 1
                    If CInt(dsDelRows.Tables(0).Rows(IntrCnt)("TxnInsGrpSlNo")) > intMaxSlNo Then
                        intMaxSlNo = dsDelRows.Tables(0).Rows(IntrCnt)("TxnInsGrpSlNo")
                    End If
                Next
            End If
            ' intFinVal keeps the maximum before any new serial is given out. FnBuildHdrDS starts
            ' from it.
            intFinVal = intMaxSlNo
            For IntrCnt = 0 To dsTranDet.Tables(0).Rows.Count - 1


                ' dsMiscDet was rebuilt before this call, so the row added on pass IntrCnt sits at
                ' index IntrCnt, which the With block below relies on.
                drDet = dsMiscDet.Tables("MiscTxnDet").NewRow()
                dsMiscDet.Tables("MiscTxnDet").Rows.Add(drDet)
                strPrdId = dsTranDet.Tables(0).Rows(IntrCnt)("PrdID")
                strGLHeadId = dsTranDet.Tables(0).Rows(IntrCnt)("GLHeadID")
                strTranType = dsTranDet.Tables(0).Rows(IntrCnt)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(IntrCnt)("OptnTypeID")
                ' Only the first grid line may take its BOID as its operation id. Every other line
                ' is looked up by product and direction.
                If IntrCnt = 0 Then
                    If Trim(dsTranDet.Tables(0).Rows(IntrCnt)("BOID")) <> "" Then
                        strOprtnID = dsTranDet.Tables(0).Rows(IntrCnt)("BOID")
                        ' With a BOID the lookup still runs, because its second table supplies the
                        ' PrdType read below.
                        dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                    Else
                        If dsTranDet.Tables(0).Rows(IntrCnt)("TxnType") = "Credit" Then
                            dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                            strOprtnID = dsOprID.Tables(0).Rows(0)("OprtnId")
                        Else
                            dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdId)
                            strOprtnID = dsOprID.Tables(0).Rows(0)("OprtnId")
                        End If
                    End If
                Else
                    If dsTranDet.Tables(0).Rows(IntrCnt)("TxnType") = "Credit" Then
                        dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                        strOprtnID = dsOprID.Tables(0).Rows(0)("OprtnId")
                    Else
                        dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdId)
                        strOprtnID = dsOprID.Tables(0).Rows(0)("OprtnId")
                    End If
                End If
                ' The product type from the lookup picks the TXN sequence used for a new TxnID
                ' (PrdType & "TXN").
                strPrdType = dsOprID.Tables(1).Rows(0)("PrdType")

                ' The lookup is keyed by product, GL head, D or C, the chosen operation id and the
                ' option type. Its first row supplies OptnType and OptnId.
                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdId, strGLHeadId, IIf(strTranType = "Debit", "D", "C"), strOprtnID, strOptnTypeID)


                With dsMiscDet.Tables(0).Rows(IntrCnt)
                    ' Example: with maximum 3, two blank lines get 4 and 5. Each is written both
                    ' to the MiscTxnDet row and back into the grid row.
                    If Trim(dsTranDet.Tables(0).Rows(IntrCnt)("TxnInsGrpSlNo")) = "" Then
                        .Item("TxnInsGrpSlNo") = intMaxSlNo + 1
                        dsTranDet.Tables(0).Rows(IntrCnt)("TxnInsGrpSlNo") = intMaxSlNo + 1
                        intMaxSlNo = intMaxSlNo + 1
                    Else
                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(IntrCnt)("TxnInsGrpSlNo")
                    End If
                    ' A line without TxnIDHdr draws a TxnID from the branch sequence named by
                    ' PrdType & "TXN" and keeps it in the grid row, so FnBuildHdrDS and the
                    ' returned grid see the same id.
                    If Trim(dsTranDet.Tables(0).Rows(IntrCnt)("TxnIDHdr")) = "" Then
                        dsTranDet.Tables(0).Rows(IntrCnt)("TxnIDHdr") = FnSetAutoNum(strPrdType & "TXN", strBrId)
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(IntrCnt)("TxnIDHdr")
                    Else
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(IntrCnt)("TxnIDHdr")
                    End If

                    .Item("BrId") = dsTranDet.Tables(0).Rows(IntrCnt)("BrID")
                    .Item("PrdId") = dsTranDet.Tables(0).Rows(IntrCnt)("PrdID")
                    .Item("AcctId") = dsTranDet.Tables(0).Rows(IntrCnt)("AcctID")
                    .Item("GlHeadId") = dsTranDet.Tables(0).Rows(IntrCnt)("GlHeadID")
                    If dsTranDet.Tables(0).Rows(IntrCnt)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                    Else
                        .Item("OprType") = "MISCTRANDR"
                    End If
                    .Item("OprID") = strOprtnID
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(IntrCnt)("OptnTypeID")
                    .Item("OptnID") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnId")
                    ' Any TxnType other than "Debit" is stored as "C", and its amount is taken
                    ' from CrAmt.
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(IntrCnt)("TxnType") = "Debit", "D", "C")
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(IntrCnt)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(IntrCnt)("DrAmt"), dsTranDet.Tables(0).Rows(IntrCnt)("CrAmt"))
                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(IntrCnt)("TxnCyID")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(IntrCnt)("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(IntrCnt)("Narration")
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    'MiscTxn Should be Unauth Records only
                    If strOPRTN = "NC" Then
                        ' NC lines go out as NI. Every other tag passes the grid's own status,
                        ' such as MI or NI for lines added during a modify.
                        .Item("GrdRecStatus") = "NI"
                    Else
                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(IntrCnt)("GrdRecStatus")
                    End If
                End With
            Next
            dsMiscDet.DataSetName = "NewDataSet"
            dsMiscDet.Tables(0).TableName = "MiscTxndet"
            FnBuildMiscTxnDetDS = objTTDepr.FnXMLInAttrFrmt(dsMiscDet)
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds one &lt;Ledger&gt;&lt;NewDataSet&gt;header, detail&lt;/NewDataSet&gt;&lt;/Ledger&gt;
    ''' block per grid line and concatenates them. Two grid lines give two Ledger blocks. With no
    ''' grid lines the result is Nothing.
    ''' </summary>
    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim drLdgrHdr, drLdgrDet As DataRow
            Dim strGLNodeID, strGLHeadID, strTrType, strLdgr As String
            Dim strLdgrXML, strTrnDets As String
            Dim dsCrOprID, dsDrOprID, dsCrOprnID, dsDrOprnID, dsBusnsOprtnDet As New DataSet
            Dim IntrCnt, j, intInsGrpSlNo, intRow As Integer

            intRow = 0
            ' Starting point for the serials issued in this method. It equals the maximum found by
            ' FnBuildMiscTxnDetDS before it issued its own.
            intInsGrpSlNo = intFinVal

            ' dsOwnDet is recreated by FnInitializesDS before each call. Adding BRDID a second
            ' time to the same table would throw.
            dsOwnDet.Tables("DetailLdgr").Columns.Add("BRDID", System.Type.GetType("System.String"))


            For IntrCnt = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drLdgrHdr = dsOwnHdr.Tables("HeaderLdgr").NewRow()
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drLdgrHdr)
                ' Four lookups per line: the product-specific operation ids of both directions,
                ' and the default operation ids of both directions used for contra ids below.
                dsCrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(IntrCnt)("PrdID"))
                dsDrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(IntrCnt)("PrdID"))
                dsCrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsDrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                ' The ledger name comes from the credit-side product lookup, whatever the line's
                ' direction.
                strLdgr = dsCrOprID.Tables(1).Rows(0)("PrdType")
                ' intRow stays 0. Each pass adds one row and removes it at the end of the loop,
                ' so row 0 is always the current line.
                With dsOwnHdr.Tables(0).Rows(intRow)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(IntrCnt)("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(IntrCnt)("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(IntrCnt)("AcctID")
                    .Item("OprBrID") = strBrId
                    ' TxnID comes from the matching row of dsMiscDet. This relies on
                    ' FnBuildMiscTxnDetDS having filled it in at the same index first.
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(IntrCnt)("TxnID")
                    ' Header FASTxnID and InsGrpID both hold the group number.
                    .Item("FASTxnID") = strIGrp
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    If dsTranDet.Tables(0).Rows(IntrCnt)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        ' Here a line's own BOID overrides the looked-up operation id on every
                        ' line.
                        If Trim(dsTranDet.Tables(0).Rows(IntrCnt)("BOID")) = "" Then
                            .Item("OprID") = dsCrOprID.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(IntrCnt)("BOID")
                        End If

                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(IntrCnt)("BOID")) = "" Then
                            .Item("OprID") = dsDrOprID.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(IntrCnt)("BOID")
                        End If

                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0)("IsRvrsl")
                    ' NC and GC lines are inserts stamped with the creator and approval fields of
                    ' the header.
                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        .Item("GrdRecStatus") = "I"
                        .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0)("CrtdDt")
                        .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0)("CrtdBy")
                        .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0)("LstApprvdBy")
                        .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0)("LstApprvdDt")
                        .Item("Approve") = dsTranMst.Tables(0).Rows(0)("Approve")
                        .Item("Reject") = dsTranMst.Tables(0).Rows(0)("Reject")
                        .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0)("SendToEdit")
                    ElseIf strOPRTN = "MC" Then
                        ' In MC, lines added during the edit (MI or NI) are sent as inserts and
                        ' existing lines as updates.
                        If dsTranDet.Tables(0).Rows(IntrCnt)("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(IntrCnt)("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"
                            .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0)("LstModDt")
                            .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0)("LstModBy")
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If

                        ' In MC, CrtdDt and CrtdBy always end up as the modifier and modification
                        ' time, whatever the line status.
                        .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0)("LstModDt")
                        .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0)("LstModBy")

                        .Item("LstModDt") = dsTranMst.Tables(0).Rows(0)("LstModDt")
                        .Item("LstModBy") = dsTranMst.Tables(0).Rows(0)("LstModBy")
                        .Item("Approve") = dsTranMst.Tables(0).Rows(0)("Approve")
                        .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0)("SendToEdit")
                    ElseIf strOPRTN = "A" Then
                        .Item("Approve") = dsTranMst.Tables(0).Rows(0)("Approve")
                        .Item("Reject") = dsTranMst.Tables(0).Rows(0)("Reject")
                        .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0)("SendToEdit")
                        ' On approval, the ledger rows are stamped with the approver as creator.
                        .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0)("LstApprvdDt")
                        .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0)("LstApprvdBy")
                        .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0)("LstApprvdDt")
                        .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0)("LstApprvdBy")
                    End If
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(IntrCnt)("TxnCyID")
                    ' HdrUnqID numbers the blocks 1, 2, 3 in grid order, and the detail row
                    ' repeats it to tie detail to header within the block.
                    .Item("HdrUnqID") = IntrCnt + 1
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("FrmIDH") = "N"
                    .Item("Ldgr") = strLdgr
                    .Item("TxnSrc") = "M"
                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"
                End With
                dsOwnHdr.DataSetName = "NewDataSet"
                'Ledger Opening Tag
                strLdgrXML = strLdgrXML & "<Ledger><" & dsOwnHdr.DataSetName & ">"
                ' Header rows pass through GetTagValue with the dataset name and sit right after
                ' the opening NewDataSet tag, followed by the detail rows.
                strLdgrXML = strLdgrXML & WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), dsOwnHdr.DataSetName)

                drLdgrDet = dsOwnDet.Tables("DetailLdgr").NewRow()
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drLdgrDet)
                Dim prdid As String = dsTranDet.Tables(0).Rows(IntrCnt)("PrdID")
                Dim glheadid As String = dsTranDet.Tables(0).Rows(IntrCnt)("GLHeadID")
                Dim strtrntype As String = dsTranDet.Tables(0).Rows(IntrCnt)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(IntrCnt)("OptnTypeID")
                Dim strOprId As String = dsOwnHdr.Tables(0).Rows(intRow)("OprID")
                ' The lookup uses the OprID chosen for the header, BOID or default, so header and
                ' detail agree on the operation.
                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, prdid, glheadid, IIf(strtrntype = "Debit", "D", "C"), strOprId, strOptnTypeID)
                With dsOwnDet.Tables(0).Rows(intRow)
                    ' Each header carries exactly one detail row.
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(IntrCnt)("OptnTypeID")
                    .Item("OptnName") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnName")
                    ' OptnID carries the grid line's GL head id.
                    .Item("OptnID") = dsTranDet.Tables(0).Rows(IntrCnt)("GLHeadID")
                    ' Settlement id and name come from the second table of the operation lookup.
                    .Item("SetlmntID") = dsBusnsOprtnDet.Tables(1).Rows(0)("SetlmntId")
                    .Item("SetlmntOptnName") = dsBusnsOprtnDet.Tables(1).Rows(0)("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(IntrCnt)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(IntrCnt)("DrAmt"), dsTranDet.Tables(0).Rows(IntrCnt)("CrAmt"))
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(IntrCnt)("TxnID")
                    .Item("FASTxnID") = strIGrp
                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        .Item("GrdRecStatus") = "I"
                    ElseIf strOPRTN = "MC" Then
                        If dsTranDet.Tables(0).Rows(IntrCnt)("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(IntrCnt)("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If
                    End If

                    ' TokenNo is the Int32 column of the detail table, so it gets a number rather
                    ' than text.
                    .Item("TokenNo") = 0
                    ' Only BRS ledger lines that are new (MI or NI) draw a BRDID from the BRS
                    ' sequence of the branch.
                    If strLdgr = "BRS" Then
                        If dsTranDet.Tables(0).Rows(IntrCnt)("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(IntrCnt)("GrdRecStatus") = "NI" Then
                            .Item("BRDID") = FnSetAutoNum(strLdgr, strBrId)
                        End If
                    End If
                    ' The check reads the first grid line's BOID on every pass. When it is set,
                    ' every later line uses it as contra, and the first line takes the default
                    ' operation of the opposite side.
                    If Trim(dsTranDet.Tables(0).Rows(0)("BOID")) <> "" Then
                        If IntrCnt <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0)("BOID")
                        Else
                            If strtrntype = "Credit" Then
                                .Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0)("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0)("OprtnId")
                            End If
                        End If
                    Else
                        ' Without a BOID, a credit line's contra is the default debit operation
                        ' and a debit line's contra is the default credit operation.
                        If strtrntype = "Credit" Then
                            .Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0)("OprtnId")
                        End If
                    End If
                    .Item("TxnBrID") = ""
                    .Item("TxnPrdID") = ""
                    .Item("TxnACNo") = ""
                    .Item("TxnJVNo") = ""
                    .Item("TxnChqNo") = ""
                    .Item("TxnChqDt") = ""
                    .Item("TxnDraweeBnk") = ""
                    .Item("TxnDraweeBrn") = ""
                    .Item("TxnInFavourof") = ""
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(IntrCnt)("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(IntrCnt)("Narration")
                    ' Same value as the header's HdrUnqID, which ties this detail row to its
                    ' header.
                    .Item("HdrUnqID") = IntrCnt + 1
                    If dsTranDet.Tables(0).Rows(IntrCnt)("TxnInsGrpSlNo") = " " Then
                        .Item("InsGrpSlNo") = intInsGrpSlNo + 1
                        intInsGrpSlNo = intInsGrpSlNo + 1
                    Else
                        .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(IntrCnt)("TxnInsGrpSlNo")
                    End If
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strLdgr
                    .Item("TxnType") = IIf(strtrntype = "Debit", "D", "C")
                End With

                dsOwnDet.DataSetName = "NewDataSet"
                strLdgrXML = strLdgrXML & WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), dsOwnDet.DataSetName)
                ' EndLedger with The Current Node
                strLdgrXML = strLdgrXML & "</" & "NewDataSet" & "></Ledger>"
                ' Removing the rows leaves both tables empty, which is what the next pass and
                ' FnBuildDelXMl rely on to work at row 0.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next

            FnBuildHdrDS = strLdgrXML
            Return strLdgrXML
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds the same Ledger blocks as FnBuildHdrDS for grid lines removed during a modify. Every
    ''' row is marked "WH" and keeps its stored TxnIDHdr and serial. It runs after FnBuildHdrDS has
    ''' emptied dsOwnHdr and dsOwnDet, so index intRow stays 0.
    ''' </summary>
    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try

            Dim drLdgrHdr, drLdgrDet As DataRow
            Dim strGLNodeID, strGLHeadID, strTrType, strLdgr As String
            Dim strLdgrDelXML, strTrnDets As String
            Dim dsCrOprID, dsDrOprID, dsCrOprnID, dsDrOprnID, dsBusnsOprtnDet, dsOprLst As New DataSet
            Dim IntrCnt, j, intRow, sgnSlNo As Integer


            intRow = 0

            For IntrCnt = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drLdgrHdr = dsOwnHdr.Tables("HeaderLdgr").NewRow()
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drLdgrHdr)
                dsCrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(IntrCnt)("PrdID"))
                dsDrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(IntrCnt)("PrdID"))
                dsCrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsDrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                strLdgr = dsCrOprID.Tables(1).Rows(0)("PrdType")
                With dsOwnHdr.Tables(0).Rows(intRow)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(IntrCnt)("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(IntrCnt)("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(IntrCnt)("AcctID")
                    .Item("OprBrID") = strBrId
                    ' Removed lines keep their stored TxnIDHdr. Nothing is read from dsMiscDet,
                    ' whose rows match only the remaining grid.
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(IntrCnt)("TxnIDHdr")
                    ' For MC, strIGrp equals the header FASTxnID, so FASTxnID and InsGrpID carry
                    ' the same number.
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    If dsTranDet.Tables(0).Rows(IntrCnt)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(IntrCnt)("BOID")) = "" Then
                            .Item("OprID") = dsCrOprID.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(IntrCnt)("BOID")
                        End If

                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(IntrCnt)("BOID")) = "" Then
                            .Item("OprID") = dsDrOprID.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(IntrCnt)("BOID")
                        End If

                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                    ' WH appears on both header and detail of every removed line.
                    .Item("GrdRecStatus") = "WH"

                    .Item("CyFK") = dsTranDet.Tables(0).Rows(IntrCnt)("TxnCyID")

                    ' Delete blocks carry no HdrUnqID in header or detail.
                    .Item("HdrUnqID") = ""

                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strLdgr
                    .Item("TxnSrc") = "M"
                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"

                End With
                dsOwnHdr.DataSetName = "NewDataSet"
                'Ledger Opening Tag
                strLdgrDelXML = strLdgrDelXML & "<Ledger><" & dsOwnHdr.DataSetName & ">"
                strLdgrDelXML = strLdgrDelXML & WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), dsOwnHdr.DataSetName)

                drLdgrDet = dsOwnDet.Tables("DetailLdgr").NewRow()
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drLdgrDet)
                Dim prdid As String = dsTranDet.Tables(0).Rows(IntrCnt)("PrdID")
                Dim glheadid As String = dsTranDet.Tables(0).Rows(IntrCnt)("GLHeadID")
                Dim strtrntype As String = dsTranDet.Tables(0).Rows(IntrCnt)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(IntrCnt)("OptnTypeID")
                Dim strOprId As String = dsOwnHdr.Tables(0).Rows(intRow)("OprID")
                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, prdid, glheadid, IIf(strtrntype = "Debit", "D", "C"), strOprId, strOptnTypeID)
                With dsOwnDet.Tables(0).Rows(intRow)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(IntrCnt)("OptnTypeID")
                    .Item("OptnName") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnName")
                    ' OptnID here comes from the lookup's OptnId, not from the GL head.
                    .Item("OptnID") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnId")
                    .Item("SetlmntID") = dsBusnsOprtnDet.Tables(1).Rows(0)("SetlmntId")
                    .Item("SetlmntOptnName") = dsBusnsOprtnDet.Tables(1).Rows(0)("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(IntrCnt)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(IntrCnt)("DrAmt"), dsTranDet.Tables(0).Rows(IntrCnt)("CrAmt"))
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(IntrCnt)("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")

                    .Item("GrdRecStatus") = "WH"

                    .Item("TokenNo") = 0

                    ' The BOID check reads the first removed row, not the first grid line.
                    If Trim(dsTranDet.Tables(0).Rows(0)("BOID")) <> "" Then
                        If IntrCnt <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0)("BOID")
                        Else
                            If strtrntype = "Credit" Then
                                .Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0)("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0)("OprtnId")
                            End If
                        End If
                    Else
                        If strtrntype = "Credit" Then
                            .Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0)("OprtnId")
                        End If
                    End If
                    .Item("TxnBrID") = ""
                    .Item("TxnPrdID") = ""
                    .Item("TxnACNo") = ""
                    .Item("TxnJVNo") = ""
                    .Item("TxnChqNo") = ""
                    .Item("TxnChqDt") = ""
                    .Item("TxnDraweeBnk") = ""
                    .Item("TxnDraweeBrn") = ""
                    .Item("TxnInFavourof") = ""
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    ' ValueDt goes out empty for removed lines.
                    .Item("ValueDt") = ""
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(IntrCnt)("Narration")
                    .Item("HdrUnqID") = ""
                    ' The stored serial is kept; FnBuildMiscTxnDetDS counted it when choosing new
                    ' serials.
                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(IntrCnt)("TxnInsGrpSlNo")
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strLdgr
                End With

                dsOwnDet.DataSetName = "NewDataSet"
                strLdgrDelXML = strLdgrDelXML & WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), dsOwnDet.DataSetName)
                ' EndLedger with The Current Node
                strLdgrDelXML = strLdgrDelXML & "</" & "NewDataSet" & "></Ledger>"
                ' Removing both rows leaves the tables empty for the next removed line, so row 0
                ' is again the current one.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next

            FnBuildDelXMl = strLdgrDelXML
            Return strLdgrDelXML
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns a dataset with the source schema, holding only the rows whose TxnType equals
    ''' strFilterTyp. With no match, the table is empty.
    ''' </summary>
    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet
        Dim dr1() As Object
        Dim ResultDS As New DataSet
        Dim dtr1 As New DataTable
        Dim dr2 As DataRow = dtr1.NewRow
        Dim strDrType As String
        Dim NewDS As DataSet

        Dim dsCopy As DataSet
        dsCopy = dsTranDet.Copy

        Dim strFileSchema As String = dsCopy.GetXmlSchema.ToString
        Dim Rd As Object = New System.IO.StringReader(strFileSchema)
        ResultDS.ReadXmlSchema(Rd)

        If dsCopy.Tables(0).DefaultView.Count Then
            dtr1 = dsCopy.Tables(0).Copy()
        End If
        ''Filter To Dr Record
        dr1 = dsCopy.Tables(0).Select("TxnType = '" & strFilterTyp & "'")
        Dim i As Integer

        For i = 0 To dr1.Length - 1
            ResultDS.Tables(0).LoadDataRow(dr1(i).ItemArray(), False)
        Next
        Return ResultDS
    End Function

    ''' <summary>
    ''' Recreates all four working datasets, so rows and the BRDID column from an earlier save never
    ''' carry over.
    ''' </summary>
    Private Function FnInitializesDS()
        Try
            Call FnInitMiscHdrDS()
            Call FnInitMiscDetDS()
            ' Rebuilding dsOwnDet drops the BRDID column added by the previous FnBuildHdrDS, so
            ' the next save can add it again.
            Call FnInitOwnHdrDS()
            Call FnInitOwnDetlDS()

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' These columns are the fields of every HeaderLdgr row sent to ledger posting.
    ''' </summary>
    Private Function FnInitOwnHdrDS()
        Try
            dsOwnHdr = New DataSet
            dsOwnHdr.Tables.Add("Table")
            ' The builders look the table up as HeaderLdgr, the name given here. Every column is
            ' String, and the ledger XML is written from these columns.
            dsOwnHdr.Tables(0).TableName = "HeaderLdgr"
            Dim dcol As DataColumnCollection = dsOwnHdr.Tables(0).Columns
            With dcol
                .Add("BrID", System.Type.GetType("System.String"))
                .Add("PrdID", System.Type.GetType("System.String"))
                .Add("AcctID", System.Type.GetType("System.String"))
                .Add("OprBrID", System.Type.GetType("System.String"))
                .Add("TxnID", System.Type.GetType("System.String"))
                .Add("FASTxnID", System.Type.GetType("System.String"))
                .Add("GrdRecStatus", System.Type.GetType("System.String"))
                .Add("InsGrpID", System.Type.GetType("System.String"))
                .Add("JVNo", System.Type.GetType("System.String"))
                .Add("OprType", System.Type.GetType("System.String"))
                .Add("OprID", System.Type.GetType("System.String"))
                .Add("BusnsDt", System.Type.GetType("System.String"))
                .Add("CrtdDt", System.Type.GetType("System.String"))
                .Add("CrtdBy", System.Type.GetType("System.String"))
                .Add("CyFK", System.Type.GetType("System.String"))
                .Add("LstModDt", System.Type.GetType("System.String"))
                .Add("LstModBy", System.Type.GetType("System.String"))
                .Add("LstApprvdBy", System.Type.GetType("System.String"))
                .Add("LstApprvdDt", System.Type.GetType("System.String"))
                .Add("Approve", System.Type.GetType("System.String"))
                .Add("Reject", System.Type.GetType("System.String"))
                .Add("SendToEdit", System.Type.GetType("System.String"))
                .Add("HdrUnqID", System.Type.GetType("System.String"))
                .Add("MnLdgrInsGrpID", System.Type.GetType("System.String"))
                .Add("MnLdgrInsGrpSlNo", System.Type.GetType("System.String"))
                .Add("FrmIDH", System.Type.GetType("System.String"))
                .Add("Ldgr", System.Type.GetType("System.String"))
                .Add("TxnSrc", System.Type.GetType("System.String"))
                .Add("RVersion", System.Type.GetType("System.String"))
                .Add("SunRevBrId", System.Type.GetType("System.String"))
                .Add("SunRevBusnsDt", System.Type.GetType("System.String"))
                .Add("SunRevTxnId", System.Type.GetType("System.String"))
                .Add("SunReversed", System.Type.GetType("System.String"))
                .Add("IsRvrsl", System.Type.GetType("System.String"))

            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' TokenNo is the only non-string column. BRDID is added later by FnBuildHdrDS.
    ''' </summary>
    Private Function FnInitOwnDetlDS()
        Try
            dsOwnDet = New DataSet
            ' Created directly under the name DetailLdgr, which the builders use for NewRow and
            ' Rows.Add.
            dsOwnDet.Tables.Add("DetailLdgr")
            Dim dldgd As DataColumnCollection = dsOwnDet.Tables(0).Columns
            With dldgd
                .Add("TxnIDSubSlNo", System.Type.GetType("System.String"))
                .Add("OptnType", System.Type.GetType("System.String"))
                .Add("OptnTypeID", System.Type.GetType("System.String"))
                .Add("OptnName", System.Type.GetType("System.String"))
                .Add("OptnID", System.Type.GetType("System.String"))
                .Add("SetlmntID", System.Type.GetType("System.String"))
                .Add("SetlmntOptnName", System.Type.GetType("System.String"))
                .Add("Amount", System.Type.GetType("System.String"))
                .Add("TxnID", System.Type.GetType("System.String"))
                .Add("FASTxnID", System.Type.GetType("System.String"))
                .Add("GrdRecStatus", System.Type.GetType("System.String"))
                .Add("TokenNo", System.Type.GetType("System.Int32"))
                .Add("ContraOprtnID", System.Type.GetType("System.String"))
                .Add("TxnBrID", System.Type.GetType("System.String"))
                .Add("TxnPrdID", System.Type.GetType("System.String"))
                .Add("TxnACNo", System.Type.GetType("System.String"))
                .Add("TxnJVNo", System.Type.GetType("System.String"))
                .Add("TxnChqNo", System.Type.GetType("System.String"))
                .Add("TxnChqDt", System.Type.GetType("System.String"))
                .Add("TxnDraweeBnk", System.Type.GetType("System.String"))
                .Add("TxnDraweeBrn", System.Type.GetType("System.String"))
                .Add("TxnInFavourof", System.Type.GetType("System.String"))
                .Add("ValueDt", System.Type.GetType("System.String"))
                .Add("AvailDt", System.Type.GetType("System.String"))
                .Add("Narration", System.Type.GetType("System.String"))
                .Add("Realised", System.Type.GetType("System.String"))
                .Add("RealisedDt", System.Type.GetType("System.String"))
                .Add("HdrUnqID", System.Type.GetType("System.String"))
                .Add("InsGrpSlNo", System.Type.GetType("System.String"))
                .Add("MnLdgrInsGrpID", System.Type.GetType("System.String"))
                .Add("MnLdgrInsGrpSlNo", System.Type.GetType("System.String"))
                .Add("Ldgr", System.Type.GetType("System.String"))

                .Add("TxnType", System.Type.GetType("System.String"))
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    Private Function FnInitMiscHdrDS()
        Try
            dsMiscHdr = New DataSet
            dsMiscHdr.Tables.Add("Table")
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            Dim dcol As DataColumnCollection = dsMiscHdr.Tables(0).Columns
            With dcol
                .Add("OprBrID", System.Type.GetType("System.String"))
                .Add("IBTNo", System.Type.GetType("System.String"))
                .Add("InsGrpID", System.Type.GetType("System.String"))
                .Add("BusnDt", System.Type.GetType("System.String"))
                .Add("IsRvrsl", System.Type.GetType("System.String"))
                .Add("JVNo", System.Type.GetType("System.String"))
                .Add("FASTxnID", System.Type.GetType("System.String"))
                .Add("TxnID", System.Type.GetType("System.String"))
                .Add("Approve", System.Type.GetType("System.String"))
                .Add("Reject", System.Type.GetType("System.String"))
                .Add("SendToEdit", System.Type.GetType("System.String"))

                .Add("CrtdDt", System.Type.GetType("System.String"))
                .Add("CrtdBy", System.Type.GetType("System.String"))
                .Add("LstModDt", System.Type.GetType("System.String"))
                .Add("LstModBy", System.Type.GetType("System.String"))
                ' ApprvdDt and ApprvdBy are not set by FnBuildMiscTxnHdrDS, so they go out empty
                ' in the header XML.
                .Add("ApprvdDt", System.Type.GetType("System.String"))
                .Add("ApprvdBy", System.Type.GetType("System.String"))
                .Add("LstApprvdDt", System.Type.GetType("System.String"))
                .Add("LstApprvdBy", System.Type.GetType("System.String"))

                .Add("GrdRecStatus", System.Type.GetType("System.String"))

            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    Private Function FnInitMiscDetDS()
        Try
            dsMiscDet = New DataSet
            dsMiscDet.Tables.Add("Table")
            ' FnBuildMiscTxnDetDS fills each of these columns for every grid line.
            dsMiscDet.Tables(0).TableName = "MiscTxnDet"
            Dim dcol As DataColumnCollection = dsMiscDet.Tables(0).Columns
            With dcol
                .Add("TxnInsGrpSlNo", System.Type.GetType("System.String"))
                .Add("TxnID", System.Type.GetType("System.String"))

                .Add("BrId", System.Type.GetType("System.String"))
                .Add("PrdId", System.Type.GetType("System.String"))
                .Add("AcctId", System.Type.GetType("System.String"))
                .Add("GlHeadId", System.Type.GetType("System.String"))

                .Add("OprType", System.Type.GetType("System.String"))
                .Add("OprID", System.Type.GetType("System.String"))


                .Add("OptnType", System.Type.GetType("System.String"))
                .Add("OptnTypeID", System.Type.GetType("System.String"))
                .Add("OptnID", System.Type.GetType("System.String"))

                .Add("TxnType", System.Type.GetType("System.String"))
                .Add("TxnAmt", System.Type.GetType("System.String"))
                .Add("TxnCyID", System.Type.GetType("System.String"))
                .Add("ValueDt", System.Type.GetType("System.String"))
                .Add("AvailDt", System.Type.GetType("System.String"))
                .Add("ProcessingDt", System.Type.GetType("System.String"))
                .Add("Narration", System.Type.GetType("System.String"))
                .Add("Realised", System.Type.GetType("System.String"))
                .Add("RealisedDt", System.Type.GetType("System.String"))


                .Add("GrdRecStatus", System.Type.GetType("System.String"))

            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    Private Function FnInitFASDS()
        Try
            ' One FASDet table with five string columns, each filled by FnBuildFASDet.
            dsFasDet = New DataSet
            dsFasDet.Tables.Add("Table")
            dsFasDet.Tables(0).TableName = "FASDet"
            Dim dcolFAS As DataColumnCollection = dsFasDet.Tables(0).Columns
            With dcolFAS
                .Add("BrID", System.Type.GetType("System.String"))
                .Add("BusnDt", System.Type.GetType("System.String"))
                .Add("CrtdBy", System.Type.GetType("System.String"))
                .Add("CrtdDt", System.Type.GetType("System.String"))
                .Add("FASTxnID", System.Type.GetType("System.String"))

            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' A single FAS row for the whole group, dated with strLogDt rather than the date-time.
    ''' </summary>
    Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim drDet As DataRow
            Dim dblAmt() As Double
            Dim i, j As Integer
            drDet = dsFasDet.Tables("FASDet").NewRow()
            dsFasDet.Tables("FASDet").Rows.Add(drDet)
            ' Row 0 is the row just added, because FnInitFASDS rebuilt the set right before.
            With dsFasDet.Tables(0).Rows(0)
                .Item("BrID") = strBrId
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                .Item("CrtdBy") = strUsrID
                ' CrtdDt is strLogDt, the log date rather than the date-time used elsewhere.
                .Item("CrtdDt") = strLogDt
                .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")

            End With


            Return objTTDepr.FnXMLInAttrFrmt(dsFasDet)
        Catch
            Throw
        End Try
    End Function

#End Region


#Region "FAS "
    ''' <summary>
    ''' V and M pass key validation before loading; G, U and H load a saved draft or pending record.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()
        Try
            Dim AplRes(2) As String
            ' Parsed again, while strOPRTN and strUnqID are still those set by FnFetchFrmDB.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            Select Case strOPRTN
                Case "V", "M"
                    ' A key-validation status other than "-1" returns the validator's own array
                    ' without loading anything.
                    AplRes = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If AplRes(0) = "-1" Then
                        AplRes = FnFetchDetls(XMLStr)
                    End If
                Case "G", "U", "H"
                    AplRes = FnFetchHDU(XMLStr)
            End Select
            Return AplRes
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Prints the journal voucher for the current group. It reuses strUnqID from FnSetToDB rather
    ''' than rebuilding it.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)

        Dim strRptCode, query As String
        Dim strReportRes() As String = New String(3) {}
        Dim strRes() As String = New String(2) {}
        Dim strurl As String = ""
        Dim dsreortpara As DataSet
        Dim dsReport As New DataSet
        Dim dsResult As New DataSet
        Dim strf_date As String
        Dim strf_no As String
        Dim strReturnVal As String
        Dim AplRes(2) As String
        Dim ProcessCode As String
        Dim Result() As String = New String(2) {}
        Dim dsChkPrm As New DataSet
        Dim strReceiptNo As String
        Dim strPrnBrId As String

        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            ' The request's browser language replaces the field value and stays for later calls on
            ' the same instance.
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strPrnBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")

            strConn = objBConfg.GetCnStr
            ' A connection is opened under strUnqID as left by FnSetToDB, and Finally closes it.
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strRptCode = "VchrLst"
            ' The whole screen as XML, passed to branch validation.
            strXML = objTTDepr.FnDSToXML(dsOM)
            Dim dsreportXML As New DataSet()
            ' The second column of TBLCONTROL is read by position and parsed as a dataset.
            ' Reordering that table's columns changes what is parsed.
            dsreportXML = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item(1))
            dsreportXML.Tables(0).TableName = "TBLCONTROL"
            ' Seven columns are added to the parsed control table so the report parameters can
            ' read voucher date, type, ranges and option.
            dsreportXML.Tables(0).Columns.Add("VchrDt")
            dsreportXML.Tables(0).Columns.Add("VchrType")
            dsreportXML.Tables(0).Columns.Add("FromDate")
            dsreportXML.Tables(0).Columns.Add("OptionType")
            dsreportXML.Tables(0).Columns.Add("ToDate")
            dsreportXML.Tables(0).Columns.Add("FromNo")
            dsreportXML.Tables(0).Columns.Add("ToNo")
            dsreportXML.Tables(0).Rows(0)("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            dsreportXML.Tables(0).Rows(0)("VchrType") = "JVP" 'Journal Voucher
            dsreportXML.Tables(0).Rows(0)("FromDate") = ""
            dsreportXML.Tables(0).Rows(0)("OptionType") = "ALL"
            dsreportXML.Tables(0).Rows(0)("ToDate") = ""
            dsreportXML.Tables(0).Rows(0)("FromNo") = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            dsreportXML.Tables(0).Rows(0)("ToNo") = ""

            ' The parsed control data must have at least two rows, or setting Rows(1) throws.
            dsreportXML.Tables(0).Rows(1)("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            dsreportXML.Tables(0).Rows(1)("VchrType") = "JVP"
            dsreportXML.Tables(0).Rows(1)("FromDate") = ""
            dsreportXML.Tables(0).Rows(1)("OptionType") = "ALL"
            dsreportXML.Tables(0).Rows(1)("ToDate") = ""
            dsreportXML.Tables(0).Rows(1)("FromNo") = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            dsreportXML.Tables(0).Rows(1)("ToNo") = ""

            Dim i As Integer
            ' With AllowOverride True, branch validation is skipped.
            If Not AllowOverride = ("True") Then

                AplRes = objbr.FnBrValidation(strMnuID, strXML, strOPRTN, strUnqID, strLang, False, "", "", "", "", "")
            Else
                AplRes(0) = "-1"
            End If
            ' A validation status of 0 returns the validator's array unchanged, and any other
            ' status goes on to the report.
            If AplRes(0) = 0 Then
                'Flag error generated from Validation
            Else
                AplRes(0) = "-1"
                'First Get the Parameter Names from the Table by Passing the Param

                AplRes = objReports.FnGetParamByOrder(strUnqID, strRptCode)
                If AplRes(0) = "-1" Then
                    dsChkPrm = objTTDepr.FnXMLToDS(AplRes(1))
                    ' One slot per parameter row. strPrmname ends up as the name=value list passed
                    ' to ViewReport.
                    Dim strPrmname(dsChkPrm.Tables(0).Rows.Count - 1) As String
                    Dim strPrmfield(dsChkPrm.Tables(0).Rows.Count - 1) As String
                    Dim strTblname(dsChkPrm.Tables(0).Rows.Count - 1) As String
                    ' Report parameters come in the stored order. D takes a field from the control
                    ' data, H an entity value, X the voucher number and V the stored literal, each as
                    ' name=value.
                    For i = 0 To dsChkPrm.Tables(0).Rows.Count - 1
                        strPrmname(i) = dsChkPrm.Tables(0).Rows(i)("ParameterName")
                        strTblname(i) = dsChkPrm.Tables(0).Rows(i)("ParamTblName")
                        strPrmfield(i) = dsChkPrm.Tables(0).Rows(i)("ParameterField")
                        ' strXML is reused here to hold the parameter section code.
                        strXML = dsChkPrm.Tables(0).Rows(i)("ParamSection")
                        If strXML = "D" Then
                            ' Example: a D row naming table TBLCONTROL and field VchrType yields
                            ' name=JVP, and a blank field yields name=Null.
                            strPrmname(i) = strPrmname(i) & "=" & FnGetFldValues(dsreportXML, strTblname(i), strPrmfield(i))
                        ElseIf strXML = "H" Then
                            strPrmname(i) = strPrmname(i) & "=" & objBSyGen.FnRtnEntColValue(ColnEntVar, strPrmfield(i))
                        ElseIf strXML = "X" Then
                            strPrmname(i) = strPrmname(i) & "=" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
                        ElseIf strXML = "V" Then
                            strPrmname(i) = strPrmname(i) + "=" + dsChkPrm.Tables(0).Rows(i)("ParamValue")
                        End If
                    Next
                    ' The connection is closed before the report is rendered. Finally closes it
                    ' again.
                    objTxn.FuncCloseConnection(strUnqID)
                    strurl = objViewReport.ViewReport(strUnqID, strRptCode, strUsrID, strPrmname, Nothing, Nothing)
                    AplRes(0) = "-1"

                    ' The rendered report's URL goes back to the screen in TBLCONTROLDEF.URL.
                    dsOM.Tables("TBLCONTROLDEF").Rows(0)("URL") = strurl
                    strReceiptNo = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID").ToString
                    ' P010 carries the fixed text "Receipt Number " followed by the group's
                    ' FASTxnID.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " & strReceiptNo, "")
                    AplRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    ' V002 is added when the parameter list for the report code cannot be read.
                    AplRes(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"), "")
                    AplRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If

            End If
            Return AplRes
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    ''' <summary>
    ''' Returns row 0 of the named table's field, with a blank value sent as the text "Null". It
    ''' returns Nothing when no table has that name.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Try
            Dim Value As Object
            Dim Cnt As Integer

            ' Linear search by table name: the first match returns, and a matching table with no
            ' rows throws on Rows(0).
            For Cnt = 0 To Ds.Tables.Count - 1
                If Ds.Tables(Cnt).TableName = TableName Then
                    Value = Ds.Tables(Cnt).Rows(0)(FieldName)
                    ' Example: a value of two spaces trims to length 0 and becomes "Null".
                    If Len(Trim(Value)) = 0 Then
                        Value = "Null"
                    End If
                    Return Value
                End If
            Next Cnt
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' V shows a record the select returns, with FASTxnID and BusnDt dropped from the grid. M is
    ''' refused with V038 when the select returns a record. When the select returns "0", M reads the
    ''' pending record keyed IBTNo|FASTxnID|BusnDt instead.
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        Try
            Dim drDet As DataRow
            Dim strResult(2), StrReturn(2), strIbtNo, StrBusDate As String
            Dim strFasTxnId, strTransID As String
            Dim dsItemDet As New DataSet
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strTxnFlg = "Y"
            ' A blank IBTNo becomes "0", so strScrMVal below never starts with an empty segment.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
            End If
            strIbtNo = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")
            strFasTxnId = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            StrBusDate = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            ' The select runs by operation tag, menu, FASTxnID and BusnDt of the screen.
            StrReturn = objDAL.FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strFasTxnId, strTransID, StrBusDate, "0")

            If StrReturn(0) = "-1" Then
                If strOPRTN = "V" Then
                    dsItemDet = objTTDepr.FnXMLToDS(StrReturn(1))
                    dsItemDet.Tables(0).TableName = "ITEMDET"
                    ' Dropping FASTxnID and BusnDt leaves only the line columns in the grid.
                    dsItemDet.Tables(0).Columns.Remove("FASTxnID")
                    dsItemDet.Tables(0).Columns.Remove("BusnDt")
                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsItemDet)
                    strScrMVal = strIbtNo & "|" & strFasTxnId & "|" & StrBusDate
                    ' Record-status entity values are filled for the key just built.
                    Call objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                    StrReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    StrReturn(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", objTTDepr.FNReadResource("V038", strLang, "MSG"), "")
                    StrReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    ' Element 2 "0" makes the outcome below pass V038 on without adding another
                    ' message.
                    StrReturn(2) = "0"
                End If
            ElseIf strOPRTN = "M" And StrReturn(0) = "0" Then
                strScrMVal = strIbtNo & "|" & strFasTxnId & "|" & StrBusDate
                StrReturn = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If StrReturn(0) = "-1" Then
                    ' FnChkRtnDS replaces dsOM with the pending XML and keeps the current
                    ' HDU_PK_ID.
                    StrReturn = FnChkRtnDS(objTTDepr.FnXMLToDS(StrReturn(1)), XMLstr)
                End If
            End If
            If StrReturn(0) = "-1" Then
                strResult(0) = "-1"
                strResult(1) = StrReturn(1)
            ElseIf StrReturn(0) = "6" Then
                strResult(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            ElseIf StrReturn(2) = "0" Then
                strResult(0) = "0"
                strResult(1) = StrReturn(1)
            Else
                ' Any other failure gets P019 for V and V017 for M. For example, V where the
                ' select returns "0" and element 2 is not "0" gets P019.
                strResult(0) = "0"
                If strOPRTN = "V" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                End If
                strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strResult
        Catch
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Loads a saved screen by HDU_PK_ID: G from drafts, U from the pending approval store. H reads
    ''' nothing, so Result(0) stays unset and Err013 is returned.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Try
            Dim StrError, strReturnVal, sRes, strquery As String
            Dim aRes(2), ProcessCode As String, Result(2) As String
            Dim dsTmp, dsResult As New DataSet
            Dim dtDayTrans As New DataTable(strTNameHdr)
            Dim dtTranMst As New DataTable("TBLCONTROL")
            Dim dtCntrl As New DataTable("TBLCONTROLDEF")
            Dim dtFAS_DayTrans As New DataTable("FAS_tDayTrans")
            '**Validate Actions
            'Definitions
            'NA-NotApplicable
            'G-Get
            'U-GetUnAuth
            'H-GetHst
            'M-Modify
            'A-Approve
            'R-Reject
            'D-Delete
            'NC-'NewConfirm
            'MC-ModifyConfirm
            'GC-GetConfirm
            'NF-NewFresh
            'MF-ModifyFresh
            'GF-GetFresh

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' HDU_PK_ID of the screen chooses which stored record is loaded.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strTxnFlg = "Y"
            If Not strKeyID = "" Then
                If strOPRTN = "G" Then
                    ' G fetches the draft and then unpacks it into dsOM.
                    Result = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If Result(0) = "-1" Then
                        Result = FnChkRtnDS(objTTDepr.FnXMLToDS(Result(1)), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    ' U fetches the pending record and then unpacks it into dsOM.
                    Result = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If Result(0) = "-1" Then
                        Result = FnChkRtnDS(objTTDepr.FnXMLToDS(Result(1)), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "H" Then
                End If
            Else
                ' With no key, the call fails with the message for its operation tag.
                Result(0) = "0"
                Result(1) = XMLstr
            End If

            ' Error codes by tag: Err012 for G, Err011 for U and Err013 for H.
            If Not Result(0) = "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error", objTTDepr.FNReadResource("Err012", strLang, "MSG"), "")
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error", objTTDepr.FNReadResource("Err013", strLang, "MSG"), "")
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error", objTTDepr.FNReadResource("Err011", strLang, "MSG"), "")
                End If

                ' The failed response carries the current dsOM together with the error.
                Result(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return Result
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Queues the screen XML as a pending approval record under strScrMVal. When a parent menu is
    ''' set and has no pending record yet, the parent's XML is queued first and then this screen's.
    ''' Any failed insert returns "0".
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Try
            Dim AplRes(2), Result(2) As String
            Dim ProcessCode As String ''= P-Process ,E-Error,V-Verification Error
            With objUnAuth
                ' FuncInitComp runs before any store call on this path.
                .FuncInitComp()
                ' In MC, an existing pending record is updated in place. Only when none exists
                ' does it fall back to the insert path.
                If Oprtn = "MC" Then  'Modify Confirm
                    ' For MC, this menu's pending record is looked up under strScrMVal.
                    Result = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    If Result(0) = "0" Then
                        If _ParentMnuId <> "" Then
                            Result = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If Result(0) = "0" Then
                                ' Parent first: _ParentXML goes under the parent menu, then this
                                ' screen under its own menu. A failed parent insert skips the
                                ' second insert.
                                Result = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                                If Result(0) = "-1" Then
                                    Result = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                    If Not Result(0) = "-1" Then
                                        Result(0) = "0"
                                    End If
                                Else
                                    Result(0) = "0"
                                End If
                            Else
                                Result = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If Not Result(0) = "-1" Then
                                    Result(0) = "0"
                                End If
                            End If
                        Else
                            Result = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If Not Result(0) = "-1" Then
                                Result(0) = "0"
                            End If
                        End If
                    Else
                        ' An existing record is overwritten with the new XML, ModBy and ModDt.
                        Result = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                    End If
                Else
                    ' Every other tag inserts. Example: NC with a parent menu set and no parent
                    ' record gives two inserts under the same key, parent first, then this screen.
                    If _ParentMnuId <> "" Then
                        Result = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If Result(0) = "0" Then
                            Result = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                            If Result(0) = "-1" Then
                                Result = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If Not Result(0) = "-1" Then
                                    Result(0) = "0"
                                End If
                            Else
                                Result(0) = "0"
                            End If
                        Else
                            Result = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If Not Result(0) = "-1" Then
                                Result(0) = "0"
                            End If
                        End If
                    Else
                        ' With no parent menu, a single insert under this screen's own menu.
                        Result = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If Not Result(0) = "-1" Then
                            Result(0) = "0"
                        End If
                    End If

                End If
            End With

            Return Result
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Saves the screen as a draft in its own transaction. An empty HDU_PK_ID inserts a new draft;
    ''' otherwise the existing draft is updated.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        Try
            Dim AplRes(2) As String
            Dim strDraftKeyID As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Dim StrDSXml As String
            ' The draft stores the whole screen as XML.
            StrDSXml = objTTDepr.FnDSToXML(dsOM)
            Dim strMenuId As String
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")

            strDispFld = ""


            ' The transaction runs on the connection opened by FnSetToDB under the same key.
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
            strTxnFlg = "Y"
            strDraftKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            With objDrafts
                ' An empty key inserts a new draft, and any other key updates that draft.
                If strDraftKeyID = "" Then
                    AplRes = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, StrDSXml, strUsrID, strLogDtTime)
                Else
                    AplRes = .FnUpdateDraft(strUnqID, strDraftKeyID, strDispFld, StrDSXml, strUsrID, strLogDtTime)
                End If
            End With

            If AplRes(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                ' P005 follows a commit, and P026 follows a rollback.
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                AplRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                AplRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            objTxn.FuncCloseConnection(strUnqID)
            Return AplRes
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try

    End Function
    ''' <summary>
    ''' A stored draft or pending record holds the whole screen XML in its first cell. That XML
    ''' replaces dsOM, but the HDU_PK_ID of the current request is kept.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Try
            Dim i As Integer
            Dim NewDS As New DataSet
            Dim strResult(2) As String
            Dim strHDUKeyID As String
            Dim dsResultMst As DataSet
            Dim strScrXML As String
            ' The request is parsed only to keep its HDU_PK_ID before dsOM is replaced.
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strHDUKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    ' The first cell of the first row holds the stored screen XML.
                    strScrXML = DS.Tables(0).Rows(0)(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(strScrXML)
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy()
                            dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strHDUKeyID
                            strResult(0) = "-1"
                            ' The decision uses the class-level strOPRTN, not the Oprtn argument.
                            If strOPRTN = "U" Then strScrMVal = strHDUKeyID
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                ' Status entity values are filled for M, U and H loads, and G
                                ' loads skip them.
                                Call objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If
                            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            ' Stored XML that parses to no rows returns "0" with the current dsOM.
                            strResult(0) = "0"
                            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        strResult(0) = "0"
                        strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If
            ' If DS has no table or no row, strResult comes back with nothing set.
            Return strResult
        Catch
            Throw
        End Try
    End Function

#End Region

#Region "FAS "
    Private Function FnInitDSForFAS()
        Try

            ' A fresh DsFas each time keeps rows of an earlier build from being reused by index.
            DsFas = New DataSet
            DsFas.Tables.Add("TransactionDetails")
            Dim dcolFAS As DataColumnCollection = DsFas.Tables(0).Columns
            With dcolFAS
                .Add("OprtngBrID", System.Type.GetType("System.String"))
                .Add("VchType", System.Type.GetType("System.String"))
                .Add("VchNo", System.Type.GetType("System.String"))
                .Add("PrdID", System.Type.GetType("System.String"))
                .Add("GLHeadID", System.Type.GetType("System.String"))
                .Add("AcctID", System.Type.GetType("System.String"))
                .Add("AcctBrID", System.Type.GetType("System.String"))
                .Add("ValDt", System.Type.GetType("System.String"))
                .Add("AvalDt", System.Type.GetType("System.String"))
                .Add("TxnType", System.Type.GetType("System.String"))
                .Add("DrAmt", System.Type.GetType("System.String"))
                .Add("CrAmt", System.Type.GetType("System.String"))
                .Add("CyID", System.Type.GetType("System.String"))
                .Add("Narration", System.Type.GetType("System.String"))
                .Add("InitFrom", System.Type.GetType("System.String"))
                .Add("IsRvrsl", System.Type.GetType("System.String"))
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' One JV row per grid line, with both DrAmt and CrAmt copied. Currency is the branch currency
    ''' strCyId, and available date is the business date.
    ''' </summary>
    Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim drDet As DataRow
            Dim dblAmt() As Double
            Dim i, j As Integer
            For i = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drDet = DsFas.Tables("TransactionDetails").NewRow()
                DsFas.Tables("TransactionDetails").Rows.Add(drDet)
                ' Rows(i) is the row just added, which holds because DsFas starts empty.
                With DsFas.Tables(0).Rows(i)
                    .Item("OprtngBrID") = strBrId
                    .Item("VchType") = "JV"
                    .Item("VchNo") = ""
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(i)("PrdID")
                    .Item("GLHeadID") = dsTranDet.Tables(0).Rows(i)("GLHeadId")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(i)("AcctID")
                    .Item("AcctBrID") = dsTranDet.Tables(0).Rows(i)("BrID")
                    .Item("ValDt") = dsTranDet.Tables(0).Rows(i)("ValueDt")
                    .Item("AvalDt") = strBusnsDt
                    ' Example: a Debit line gives TxnType D, and both DrAmt and CrAmt are copied
                    ' as given.
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(i)("TxnType") = "Debit", "D", "C")
                    .Item("DrAmt") = dsTranDet.Tables(0).Rows(i)("DrAmt")
                    .Item("CrAmt") = dsTranDet.Tables(0).Rows(i)("CrAmt")
                    .Item("CyID") = strCyId
                    .Item("Narration") = dsTranDet.Tables(0).Rows(i)("Narration")
                    ' Each row is marked InitFrom FAS with VchType JV.
                    .Item("InitFrom") = "FAS"
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0)("IsRvrsl")
                End With
            Next
            Dim sXML As String = objTTDepr.FnXMLInAttrFrmt(DsFas)
            Return sXML
        Catch
            Throw
        End Try
    End Function

#End Region

#Region "Common Functions"

    ''' <summary>
    ''' Same as FuncGenCode: it reads the next value only, and returns Nothing on an empty result.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strBranchID As String)
        Try
            Dim dsSeq, dsVal As New DataSet
            Dim strNextVal As String
            dsSeq = objTTDepr.FnXMLToDS(objSeqGen.GetNextValue(strUniqueID, strPurpose, strBranchID))
            If dsSeq.Tables.Count > 0 Then
                If dsSeq.Tables(0).Rows.Count > 0 Then
                    strNextVal = dsSeq.Tables(0).Rows(0)("Value")
                    Return strNextVal
                End If
            End If
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns SetNextValue's value when Changed is anything but "0", otherwise the value passed
    ''' in.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBranchID As String)
        Try
            Dim dsSeq As New DataSet
            Dim dsNextVal As New DataSet
            Dim strID As String
            dsNextVal = objTTDepr.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBranchID))
            If dsNextVal.Tables(0).Rows(0)("Changed") <> "0" Then
                strID = dsNextVal.Tables(0).Rows(0)("Value")
            Else
                strID = strCurVal
            End If
            Return strID
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Draws the next number for strPurpose and branch, then calls SetNextValue with it. When that
    ''' reports Changed = "1", its returned value is used instead. If GetNextValue yields no rows,
    ''' the result is Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBranchID As String)
        Try
            Dim dsAutNo, dsSetAutoNo As New DataSet
            Dim strCurVal As String
            ' Uses the class-level strUnqID, so an entry point must have set it first.
            dsAutNo = objTTDepr.FnXMLToDS(objSeqGen.GetNextValue(strUnqID, strPurpose, strBranchID))
            If dsAutNo.Tables.Count > 0 Then
                If dsAutNo.Tables(0).Rows.Count > 0 Then
                    strCurVal = dsAutNo.Tables(0).Rows(0)("Value")
                    dsSetAutoNo = objTTDepr.FnXMLToDS(objSeqGen.SetNextValue(strUnqID, strCurVal, strPurpose, "", strBranchID))
                    ' Example: GetNextValue gives 120. Changed "0" returns 120, while Changed "1"
                    ' with Value 121 returns 121.
                    If dsSetAutoNo.Tables(0).Rows(0)("Changed") = "1" Then
                        FnSetAutoNum = dsSetAutoNo.Tables(0).Rows(0)("Value")
                        Exit Function
                    Else
                        FnSetAutoNum = strCurVal
                        Exit Function
                    End If
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds the column as a string if missing, then sets the value on every row of the first table.
    ''' An empty ItmVal writes nothing. DataColumnCollection name lookups ignore case when the name
    ''' is unique, so "LSTAPPRVDBY" set here is read back as "LstApprvdBy".
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim cntTrav As Integer
            Dim cntTrav1 As Integer
            If Not DSet.Tables(0).Columns.Contains(ItmName) Then
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If
            ' Example: three grid rows and value "U" set GrdRecStatus to "U" on all three.
            For cntTrav = 0 To DSet.Tables(0).Rows.Count - 1
                If Not ItmVal = "" Then
                    DSet.Tables(0).Rows(cntTrav)(ItmName) = ItmVal.ToString
                End If
            Next

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds a one-row approval header for the current group, with TxnSrc fixed to "MISCELLANEOUS
    ''' TRANSACTION".
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String
        Try
            Dim strResult As String
            dsApproval = New DataSet
            Dim strarr(2) As String
            Dim drdet As DataRow
            Dim dcol As DataColumnCollection
            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                dcol = .Tables(0).Columns
                .Tables(0).TableName = "HeaderDetail"
            End With

            With dcol
                .Add("ScrID", System.Type.GetType("System.String"))
                .Add("OprtnID", System.Type.GetType("System.String"))
                .Add("SetlmntID", System.Type.GetType("System.String"))
                .Add("BrID", System.Type.GetType("System.String"))
                .Add("UIMapID", System.Type.GetType("System.String"))
                .Add("InsGrpID", System.Type.GetType("System.String"))
                .Add("BusnDt", System.Type.GetType("System.String"))
                .Add("TxnSrc", System.Type.GetType("System.String"))

                .Add("CrtdDt", System.Type.GetType("System.String"))
                .Add("CrtdBy", System.Type.GetType("System.String"))

            End With
            drdet = dsApproval.Tables(0).NewRow()
            dsApproval.Tables(0).Rows.Add(drdet)
            dsApproval.DataSetName = "NewDataSet"
            With dsApproval.Tables(0).Rows(0)
                .Item("ScrID") = strMnuID
                .Item("OprtnID") = ""
                .Item("SetlmntID") = ""
                .Item("BrID") = strBrId
                .Item("UIMapID") = ""
                .Item("InsGrpID") = strIGrp
                .Item("BusnDt") = strBusnsDt
                .Item("TxnSrc") = "MISCELLANEOUS TRANSACTION"

                .Item("CrtdDt") = strLogDt
                .Item("CrtdBy") = strUsrID

            End With

            strResult = objTTDepr.FnDSToXML(dsApproval)

            Return strResult
        Catch

            Throw
        End Try
    End Function

    ''' <summary>
    ''' For N and NC, the task name is set to "HideKeyFlds", since strAtmdsc is never assigned and
    ''' adds nothing.
    ''' </summary>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        Try
            Dim strOprType As String
            Dim strAtmdsc As String
            Dim strtaskgrp As String = "INT_tMiscTxnDet"
            ' Other tags return the set unchanged and leave ColnEntVar as it is. The parameter
            ' shadows the class field, and the caller assigns the result back.
            If strOPRTN = "N" Or strOPRTN = "NC" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", strAtmdsc & "HideKeyFlds")
            End If
            Return dsOM
        Catch
            Throw
        End Try
    End Function


#End Region


End Class
