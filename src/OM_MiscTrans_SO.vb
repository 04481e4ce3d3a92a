Imports WELNONO.FAS.BL
Imports WELNONO.FAS.DAL
Imports TTDataAccess.FRW.TTDataAccess
Imports System.Data.SqlClient
Imports System.text
Imports System.Xml
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONO.OM_Reports
Imports WELNONO.DAL_Reports
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTSeqCreator

Partial Public Class OM_MiscTrans_SO

#Region "Enum"
#End Region

#Region "Variable Declaration"

    Private objAdds As New DAL_Address
    ''' <summary>
    ''' objBSyGen reads and rewrites the environment values held in ColnEntVar through
    ''' FnRtnEntColValue and FnChngEntColValues; every entry point uses it to pull the user, menu,
    ''' branch and date values out of the parsed request.
    ''' </summary>
    Private objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    ''' <summary>
    ''' objDALBSy supplies the rows for FnRtnListItem and, through FnReturnRecStatusEnt, writes
    ''' record-status values into the environment after a stored record is loaded.
    ''' </summary>
    Private objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' objBL runs the key-field check before a fetch and the record check before NC, MC or GC; each
    ''' entry point copies this screen's caption and schema into it before it is used.
    ''' </summary>
    Private objBL As New BL_MiscTrans_SO
    ''' <summary>
    ''' objDAL does all reads and writes on the miscellaneous-transaction tables and the operation
    ''' and option lookups used while building XML; every call takes strUnqID, so it works on the
    ''' connection and transaction that objTxn holds under that key.
    ''' </summary>
    Private objDAL As New DAL_MiscTrans_SO
    ''' <summary>
    ''' objILP posts the ledger XML built by FnBuildHdrDS and FnBuildDelXMl and deletes ledger
    ''' entries on delete; its caption is set just before each insert call.
    ''' </summary>
    Private objILP As New clsInstLdgrPosting
    '------------------------------------------
    Private objTxn As New DAComCon
    ''' <summary>
    ''' objXMLMsg converts the request XML into ColnEntVar plus dsOM and back, and appends message
    ''' entries to StrErrMsg; every FuncGetXMLString call replaces dsOM with a fresh parse, so edits
    ''' made to dsOM before a reparse are not kept.
    ''' </summary>
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' objBConfg supplies the connection string each entry point reads just before opening the
    ''' connection.
    ''' </summary>
    Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    '------------------------------------------
    Private objSeqGen As New DAComCon_SeqCreator
    ''' <summary>
    ''' objUnAuth maintains the pending-approval queue, keyed by menu id and strScrMVal: it checks
    ''' whether approval is needed, inserts, updates, fetches, approves, rejects and deletes
    ''' entries.
    ''' </summary>
    Private objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objTTDepr As New StrManip
    ''' <summary>
    ''' objDrafts stores whole-screen drafts, keyed by the HDU_PK_ID value held in TBLCONTROLDEF.
    ''' </summary>
    Private objDrafts As New DAL_Draft
    ''' <summary>
    ''' objbr validates the print request in Fnprint unless AllowOverride is True.
    ''' </summary>
    Dim objbr As New WELNONO.BRValidation.ClsBRValidation
    ''' <summary>
    ''' objViewReport renders the report and returns its address; objReports, declared next, lists
    ''' the report's parameters in order.
    ''' </summary>
    Private objViewReport As New Report
    Private objReports As New DAL_Report
    ''' <summary>
    ''' dsOM is the parsed screen with the tables INT_tMiscTxnHdr, INT_tMiscTxnDet, TBLCONTROL,
    ''' TBLCONTROLDEF and TBLOMTASK, each read through row 0; every method shares it, and it is
    ''' replaced on each reparse and by FnChkRtnDS.
    ''' </summary>
    Private dsOM As DataSet
    ''' <summary>
    ''' ColnEntVar is the environment collection filled by FuncGetXMLString; values such as evUsrId
    ''' and evOprtnTag are read from it, and any value changed in it is written back into the XML
    ''' that FuncSetXMLString returns.
    ''' </summary>
    Private ColnEntVar(), ColnEntVar1() As Collection
    ''' <summary>
    ''' strLang picks the language of resource messages; it starts as "en-US", and Fnprint
    ''' overwrites it from evUsrBrwLang, and because it is a field the new value stays for later
    ''' calls on the same instance.
    ''' </summary>
    Private strLang As String = "en-US"

    ''' <summary>
    ''' strTxnFlg becomes "Y" once a write path has begun a transaction, so the Catch blocks roll
    ''' back only in that case; StrErrMsg gathers message XML through FuncAppendMessage and is
    ''' embedded in every returned screen.
    ''' </summary>
    Private strTxnFlg, strKeyID, strConn, StrErrMsg As String
    Private XMLSchema, strMsgs As String

    ''' <summary>
    ''' strOPRTN holds evOprtnTag and drives every Select Case: "N" and the fetch tags "V", "M",
    ''' "G", "U", "H" go through FnFetchFrmDB, the tags "NC", "MC", "GC", "A", "R", "NF", "GF" and
    ''' "P" through FnSetToDB, and "D" through FnDeleteFrmDB.
    ''' </summary>
    Private strScrID, strUsrID, strOPRTN, strMnuID As String
    Private strOptnTypeID As String
    ''' <summary>
    ''' strLogDt is the plain log date used on FAS and approval rows; strLogDtTime carries the time
    ''' as well, stamps the creation, modification and approval columns and forms the end of
    ''' strUnqID.
    ''' </summary>
    Private strLogDt, strLogDtTime As String
    ''' <summary>
    ''' strUnqID is the user id, menu id and date-time run together, so "U1", "M5" and "T9" give
    ''' "U1M5T9"; it must be set before any objTxn, objDAL or objSeqGen call, because they all find
    ''' the connection through it. strTNameHdr is "INT_tMiscTxnHdr" once an entry point has run.
    ''' </summary>
    Private strUnqID, strTNameHdr, strTNameDet As String
    ''' <summary>
    ''' strBrId comes from evBrId and strOprBrID from evBrID; the queue, delete and record-status
    ''' calls pass strOprBrID, while the built rows and the sequence numbers use strBrId.
    ''' </summary>
    Private strBrId, strOprBrID, strDispFld As String
    Private strCyId As String

    ''' <summary>
    ''' DsFas holds the TransactionDetails rows built by FnBuildFASRecs; FnInitDSForFAS must run
    ''' first because it recreates this dataset and its table.
    ''' </summary>
    Private DsFas As New DataSet
    Private strXML As String
    Private XMLCaption As String

    Private xmlDoc As New XmlDocument
    ''' <summary>
    ''' strTxnId and StrVchId are cleared by FnSetMiscTran and FnBuildMiscTxnHdrDS.
    ''' </summary>
    Private strTxnId, StrVchId As String

    ''' <summary>
    ''' strIGrp is the transaction group id: a new "IGRP" sequence value for NC and GC, otherwise
    ''' the screen FASTxnID. FnBuildMiscTxnHdrDS sets it, and the ledger builders and the
    ''' post-insert screen update read it. strBusnsDt holds evBusnsDt and goes with the queue,
    ''' delete and record-status calls.
    ''' </summary>
    Private strIGrp, strBusnsDt As String

    ''' <summary>
    ''' dsOwnHdr and dsOwnDet are the ledger header and detail templates, dsMiscHdr and dsMiscDet
    ''' the miscellaneous-transaction rows, and dsFasDet the FAS detail row; each is recreated by
    ''' its FnInit routine before a build.
    ''' </summary>
    Private dsOwnHdr, dsOwnDet, dsMiscHdr, dsMiscDet, dsFasDet, dsApproval As DataSet
    ''' <summary>
    ''' intFinVal is the highest TxnInsGrpSlNo that FnBuildMiscTxnDetDS finds before it numbers
    ''' blank rows; FnBuildHdrDS starts its own numbering from it.
    ''' </summary>
    Dim intFinVal As Integer

    ''' <summary>
    ''' strScrMVal is the record key for the queue and for drafts: IBTNo, FASTxnID and BusnDt joined
    ''' by "|", so IBTNo "0", FASTxnID "125" and BusnDt "B" give "0|125|B". Every write path
    ''' rebuilds it, and after a new insert it is rebuilt with the generated strIGrp.
    ''' </summary>
    Private strScrMVal As String = ""

#End Region

#Region "Properties"

    ''' <summary>
    ''' When _ParentMnuId is set, FnSetUnAuthorize also creates a queue entry under that menu
    ''' holding _ParentXML, ahead of the entry for this screen.
    ''' </summary>
    Private _ParentMnuId, _ParentScrId, _ParentXML As String
    ''' <summary>
    ''' Every parse of request XML in this class uses this schema, and it is copied to objBL before
    ''' validation.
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
    ''' Copied to objBL and objILP before they are used, so both work with the same caption as this
    ''' screen.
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
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property

    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property

#End Region

#Region "Public Function Region"
    ''' <summary>
    ''' Loads a screen for display. It parses the request, reads the environment into fields and
    ''' opens the connection; "N" prepares a blank record with default values and, when an IBTNo is
    ''' given, loads that IBTNo's rows into the grid, while the fetch tags are passed to FnView. On
    ''' success it reparses the result and, except for "N", copies the stored record status into the
    ''' environment.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strIBTNo, strBusnessDt As String
            Dim dsDtls As New DataSet
            ' Each result array has three slots: slot 0 is "-1" for success and "0" or another
            ' code otherwise, slot 1 is the response XML and slot 2 carries extra data.
            Dim strArrOutPut(2), strArrTemp(2), strArrMst(2), strArrChk(2) As String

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
            ' The same user, menu and date-time formula is used by every entry point, so a
            ' connection opened here and the calls that follow share one key.
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            Dim strTransType As String
            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' A blank IBTNo becomes "0", so the later test against "0" decides whether IBT rows
            ' are fetched, and strScrMVal keys always carry a value in the first part.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If

            Select Case strOPRTN
                Case "N" '--New
                    ' A new record starts with FASTxnID "0"; the real id is generated at confirm
                    ' time by FnBuildMiscTxnHdrDS.
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = "0"
                    ' evTASKNAME goes back to the screen with the value "HideKeyFlds".
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds")
                    ' FnGetGLHead_BVP gives the default TxnType, PrdID and GlHeadID for this menu;
                    ' on "-1" the first row of its result fills the first detail row, otherwise
                    ' the screen is returned unchanged with status "0".
                    strArrChk = objDAL.FnGetGLHead_BVP(strUnqID, strMnuID)
                    If strArrChk(0) = "-1" Then
                        dsDtls = objTTDepr.FnXMLToDS(strArrChk(1), "")
                        dsDtls.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnType") = dsDtls.Tables("ITEMDET").Rows(0).Item("TxnType")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("PrdID") = dsDtls.Tables("ITEMDET").Rows(0).Item("PrdID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("GlHeadID") = dsDtls.Tables("ITEMDET").Rows(0).Item("GlHeadID")
                        strArrOutPut(0) = "-1"
                        strArrOutPut(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        strArrOutPut(0) = "0"
                        strArrOutPut(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                    ' With a non-zero IBTNo the status is replaced by the key-field check on the
                    ' original request; the defaults set above stay in dsOM and are part of the
                    ' XML serialized below.
                    If dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") <> "0" Then
                        strArrOutPut = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                        If strArrOutPut(0) = "-1" Then
                            strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                            strBusnessDt = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                            With objDAL
                                strArrTemp = .FnIBTMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strIBTNo, strBusnessDt) '-Get Transaction Slave
                            End With
                            If strArrTemp(0) = "-1" Then
                                dsDtls = objTTDepr.FnXMLToDS(strArrTemp(1), "")
                                dsDtls.Tables(0).TableName = "ITEMDET"
                                ' FASTxnID and BusnDt are dropped from the grid because the header
                                ' table carries them; the grid XML is stored in
                                ' TBLCONTROL.TranDet_GrdXml.
                                dsDtls.Tables(0).Columns.Remove("FASTxnID")
                                dsDtls.Tables(0).Columns.Remove("BusnDt")
                                dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsDtls)
                                strArrOutPut(0) = "-1"
                                strArrOutPut(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Else
                                strArrOutPut(0) = "0"
                                strArrOutPut(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            End If
                        End If
                    Else
                        ' With no IBTNo the status ends as "-1" even when the default lookup above
                        ' returned "0", so a missing default does not stop a new record from
                        ' opening.
                        strArrOutPut(0) = "-1"
                        strArrOutPut(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                ' The fetch tags go to FnView, which may replace dsOM with a stored draft or a
                ' queued record.
                Case "V", "M", "G", "U", "H"
                    strArrOutPut = FnView(XMLStr)

            End Select


            ' On success the output XML is parsed again, so dsOM and ColnEntVar match what the
            ' branch produced before the record status is read from them.
            If strArrOutPut(0) = "-1" Then
                '--Converting the Messages to XML
                objXMLMsg.FuncGetXMLString(strArrOutPut(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)


                If strOPRTN <> "N" Then
                    Dim dsRecStat As New DataSet
                    ' Record status is read by FASTxnID and copied into evRecModifiedStatus,
                    ' evModifiedBy and evModifiedDate from SendToEdit, LstModBy and LstModDt; when
                    ' the lookup does not return "-1" these values stay as they were.
                    strArrMst = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strBrId, strBusnsDt)
                    If strArrMst(0) = "-1" Then
                        dsRecStat = objTTDepr.FnXMLToDS(strArrMst(1), "")
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecStat.Tables(0).Rows(0).Item("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecStat.Tables(0).Rows(0).Item("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecStat.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                End If
                strArrOutPut(0) = "-1"
                strArrOutPut(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            End If
            ' For a tag outside the listed cases, every slot of the returned array is Nothing.
            Return strArrOutPut
        Catch
            Throw
        Finally
            ' Runs on success and on exception, closing the connection opened for strUnqID.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' For the confirm, approve and reject tags this writes nothing: slot 0 holds the value
    ''' returned by FnFetchASLSRefNo rather than a status code, and slot 1 holds the FASTxnID. Draft
    ''' and print tags are handled as in FnSetToDB. Any other tag returns all slots as Nothing.
    ''' </summary>
    Public Function FnLSASMSG(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim strArrOutPut(2) As String
        Try
            '--Load the XML to Variables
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
            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            Dim strTransType As String
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If

            strTransType = strOPRTN
            Select Case strTransType
                Case "NC", "MC", "A", "GC", "R"
                    ' ToString turns a DBNull FASTxnID into an empty string before it is passed to
                    ' the lookup and returned in slot 1.
                    strArrOutPut(0) = objDAL.FnFetchASLSRefNo(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString, strOprBrID, strBusnsDt)
                    strArrOutPut(1) = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString
                Case "NF", "GF"
                    strArrOutPut = FnSetDraft(XMLStr)
                Case "P"
                    strArrOutPut = Fnprint(XMLStr, AllowOverride)
            End Select

            Return strArrOutPut
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Save entry point: it parses the request, loads the environment into fields, opens the
    ''' connection and dispatches by tag; the routine it calls begins, commits or rolls back its own
    ''' transaction, and Finally closes the connection. Confirm, approve and reject go through
    ''' FnConfirm, draft tags through FnSetDraft, and "P" through Fnprint.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim strArrOutPut(2) As String
        Try
            '--Load the XML to Variables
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
            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            Dim strTransType As String
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If

            strTransType = strOPRTN
            Select Case strTransType
                ' FnConfirm applies record validation only to NC, MC and GC; A and the separate R
                ' case go straight on to FnSetMiscTran.
                Case "NC", "MC", "A", "GC"
                    strArrOutPut = FnConfirm(XMLStr, AllowOverride)
                Case "R"
                    strArrOutPut = FnConfirm(XMLStr, AllowOverride)
                Case "NF", "GF"
                    strArrOutPut = FnSetDraft(XMLStr)
                Case "P"
                    strArrOutPut = Fnprint(XMLStr, AllowOverride)
            End Select

            Return strArrOutPut
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Deletes a record for tag "D" inside one RepeatableRead transaction that is opened before any
    ''' check runs. Commit happens only when every step returns "-1", otherwise the transaction is
    ''' rolled back; an exception also rolls back and is then rethrown, and Finally closes the
    ''' connection.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strArrOutPut(2) As String

            '--Load the XML to Variables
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
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' The key must match the one used when the record was queued, so that FnDelUnAuthRecs
            ' finds the same entries.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & _
                dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"

            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""
            Select Case strOPRTN
                Case "D"
                    ' If FnMiscTxnApprvdChk returns "-1", the path removes the queue entries, the
                    ' master record and the ledger entry. Otherwise FnMiscTxnSendToEditChk must
                    ' return "-1", and then only the queue entries and the master record are
                    ' removed, with no ledger deletion.
                    strArrOutPut(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
                    If strArrOutPut(0) = "-1" Then
                        strArrOutPut = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If strArrOutPut(0) = "-1" Then
                            strArrOutPut = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                            If strArrOutPut(0) = "-1" Then
                                strArrOutPut = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), "", "Y")
                                If strArrOutPut(0) = "-1" Then
                                    ' P002 reports the deletion; slot 1 is replaced by the final
                                    ' screen XML further down in any case.
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                    strArrOutPut(1) = StrErrMsg
                                Else
                                    StrErrMsg = strArrOutPut(1)
                                    ' A failed ledger deletion keeps its message and forces "0",
                                    ' so the whole delete is rolled back.
                                    strArrOutPut(0) = "0"
                                End If
                            End If
                        End If
                    Else
                        strArrOutPut(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
                        If strArrOutPut(0) = "-1" Then
                            strArrOutPut = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If strArrOutPut(0) = "-1" Then
                                strArrOutPut = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                                If strArrOutPut(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                Else
                                    StrErrMsg = strArrOutPut(1)
                                    strArrOutPut(0) = "0"
                                End If
                            End If
                        Else
                            ' When neither check returns "-1", nothing is deleted; V099 is
                            ' appended, and slot 0 keeps the check's own value, so the transaction
                            ' is rolled back below.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"), "")
                        End If
                    End If

                    ' This commit or rollback is inside the "D" case; for any other tag the
                    ' transaction opened above is not ended by this method.
                    If strArrOutPut(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If

            End Select

            ' Slot 1 is always the re-serialized screen with the gathered messages, whatever the
            ' delete result.
            strArrOutPut(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strArrOutPut


        Catch ex As Exception
            ' Ends the open transaction before rethrowing; the connection is then closed in
            ' Finally.
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)

        End Try
    End Function

    ''' <summary>
    ''' Handles a screen event by parsing the request, reading the tag, applying FnSetTaskGrp and
    ''' returning the screen with status "-1"; no connection is opened here.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, _
       Optional ByVal AllowOverride As Boolean = False) As String()

        Dim strRefNo, temp As String
        Dim dsScrData As DataSet
        Dim strTaskGrp As String
        Dim strArrOutPut(), strArrTemp() As String
        Try
            strArrTemp = New String(2) {}
            strArrOutPut = New String(2) {}
            dsScrData = New DataSet
            strArrOutPut(0) = "-1"
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            ' For "N" and "NC" this sets evTASKNAME to "HideKeyFlds"; the dataset comes back as
            ' the same object, unchanged.
            dsOM = FnSetTaskGrp(dsOM)

            strArrOutPut(0) = "-1"
            strArrOutPut(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strArrOutPut
        Catch
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Prefills a fresh screen from the environment: detail BrId, TxnCyID and ValueDt and header
    ''' BusnDt come from evBrId, evBrCyId and evBusnsDt, and TBLCONTROL.OprBrID from evBrID. The
    ''' request must already hold row 0 in each of these tables. No database work is done.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strOutput(2) As String
            ' This empty DataSet is replaced by the one that FuncGetXMLString parses.
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("ValueDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

            strOutput(0) = "-1"
            strOutput(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Return strOutput
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns plain dataset XML, not a status array, for the given purpose; the purpose is passed
    ''' straight to objDALBSy.FnRtnListItem, which supplies the rows.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Dim colMsg As New Collection
        Dim colAttr As New Collection
        Try
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strUnqID = strUsrID & strMnuID & strLogDtTime

            ' Neither listed purpose adds any step here, so every purpose is handled the same way
            ' by the call below.
            Select Case purpose
                Case "TSKTY"
                Case "CY"
            End Select
            ' dsOM is replaced by the list rows, so after this call it no longer holds the screen.
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, colAttr, colMsg)

            Return objTTDepr.FnDSToXML(dsOM)

        Catch
            Throw
        End Try
    End Function
#End Region

#Region "Private functions"

    ''' <summary>
    ''' Runs record validation for NC, MC and GC, then saves through FnSetMiscTran unless validation
    ''' returned exactly "0". For A and R slot 0 stays "-1", so they always proceed. A tag outside
    ''' these lists returns "-1" with an empty slot 1.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strOutput(2), strBusnsDt As String

            strOutput(0) = "-1"
            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                strOutput = objBL.FnRecordValdtion(strUnqID, XMLStr)
            End If
            If strOutput(0) <> "0" Then
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                    strOutput = FnSetMiscTran(XMLStr, AllowOverride)
                End If
            End If
            Return strOutput
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes a confirm, modify, approve or reject. It splits the screen into a header copy and the
    ''' grid rows, stamps the status columns for the tag, and builds header, detail and ledger XML,
    ''' plus FAS XML when the record is approved now. Then, in one transaction, it writes the
    ''' tables, posts the ledger and updates the queue or the draft. It commits only when the last
    ''' step's slot 0 is "-1".
    ''' </summary>
    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean)

        Dim dsTranMst, dsTranDet As DataSet
        Dim strArrOutPut(), strArrResult(), strFASHdr, strFASDet As String
        Dim StrMsgCode As String
        Dim strArrApprv() As String
        Dim strFASRefNo, strDelXML, strLdgrDelXML As String

        Try
            strTxnFlg = "N"
            dsTranMst = New DataSet
            dsTranDet = New DataSet

            strArrOutPut = New String(2) {}
            strArrResult = New String(2) {}
            strArrApprv = New String(2) {}
            strFASHdr = ""
            strFASDet = ""

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' HDU_PK_ID identifies the draft or queue entry the screen was opened from; for GC
            ' that draft is deleted after a successful insert.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnId = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            StrVchId = ""

            ' This key uses the screen FASTxnID; for NC and GC it is rebuilt with the generated id
            ' after the insert.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & _
                dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"

            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""


            ' Copy gives a separate header set, so removing tables from it leaves dsOM whole for
            ' the response; after the four removals the header is Tables(0), which every builder
            ' reads through Tables(0).Rows(0).
            dsTranMst = dsOM.Copy
            ' The builders read and write the grid rows in dsTranDet in place, and the updated
            ' grid is written back to TranDet_GrdXml after an insert or modify.
            dsTranDet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml"), "")
            dsTranMst.Tables.Remove("INT_tMiscTxnDet")
            dsTranMst.Tables.Remove("TBLCONTROLDEF")
            dsTranMst.Tables.Remove("TBLCONTROL")
            dsTranMst.Tables.Remove("TBLOMTASK")

            If strOPRTN = "NC" Or strOPRTN = "GC" Then '- New, '--Redoing
                ' FnChkApprv returning "0" means no approval is needed: the record is stamped
                ' approved by "Auto" now, and FAS header and detail XML are built for posting. Any
                ' other value leaves it pending, with SendToEdit "Y" and no FAS XML.
                strArrApprv = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strArrApprv(0) = "0" Then
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                    FnAssignToDS(dsTranMst, "APPROVE", "Y")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")
                    FnInitDSForFAS()
                    strFASHdr = FnBuildFASRecs(dsTranMst, dsTranDet)
                    FnInitFASDS()
                    strFASDet = FnBuildFASDet(dsTranMst, dsTranDet)
                Else
                    ' FnAssignToDS skips empty values, so these two calls only make sure the
                    ' columns exist, and any values already in them stay.
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsTranMst, "APPROVE", "N")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")
                End If
                FnAssignToDS(dsTranMst, "CRTDBY", strUsrID)
                FnAssignToDS(dsTranMst, "CRTDDT", strLogDtTime)
            ElseIf strOPRTN = "MC" Then
                ' Modify stamps the modifier and returns the record to pending; no FAS XML is
                ' built, so strFASHdr and strFASDet stay empty.
                FnAssignToDS(dsTranMst, "LSTMODBY", strUsrID)
                FnAssignToDS(dsTranMst, "LSTMODDT", strLogDtTime)
                FnAssignToDS(dsTranMst, "APPROVE", "N")
                FnAssignToDS(dsTranMst, "REJECT", "N")
                FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")
            ElseIf strOPRTN = "A" Then
                ' Approve stamps the approver and builds the FAS XML; FnInitDSForFAS and
                ' FnInitFASDS must run before their builders, because they create the tables the
                ' builders fill.
                FnAssignToDS(dsTranMst, "APPROVE", "Y")
                FnAssignToDS(dsTranMst, "REJECT", "N")
                FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")
                FnAssignToDS(dsTranMst, "LSTAPPRVDBY", strUsrID)
                FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                FnInitDSForFAS()
                strFASHdr = FnBuildFASRecs(dsTranMst, dsTranDet)
                FnInitFASDS()
                strFASDet = FnBuildFASDet(dsTranMst, dsTranDet)
            End If

            ' Fresh templates on every call keep rows left from an earlier call on the same
            ' instance out of the XML.
            FnInitializesDS()
            ' The order matters. The header builder sets strIGrp. The detail builder fills blank
            ' TxnInsGrpSlNo and TxnIDHdr cells in dsTranDet, sets intFinVal and fills dsMiscDet.
            ' FnBuildHdrDS reads all of these.
            Dim strMiscHdr As String = FnBuildMiscTxnHdrDS(dsTranMst, dsTranDet)
            Dim strMiscDet As String = FnBuildMiscTxnDetDS(dsTranMst, dsTranDet)
            Dim strLdgrXML As String = FnBuildHdrDS(dsTranMst, dsTranDet)

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' The transaction begins only after all the XML is built, so the sequence values
                ' taken while building are requested before it starts.
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
                strTxnFlg = "Y"


                ' Inserts the header and detail rows; on "-1", NC also records attachments through
                ' FnInsertOffiNoteAttch.
                strArrOutPut = objDAL.FnInsertMiscTran(strUnqID, strMiscHdr, strMiscDet, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)

                If strArrOutPut(0) = "-1" Then
                    If strOPRTN = "NC" Then
                        FnInsertOffiNoteAttch(strMiscHdr, strMnuID, AllowOverride)
                    End If

                    ' The key and the screen move to the generated group id; grid rows are marked
                    ' "U" so the returned screen treats them as saved, and the grid XML now
                    ' carries the serial numbers and TxnIDs assigned during the build.
                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & _
                                strIGrp & "|" & _
                                dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")

                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = strIGrp
                    FnAssignToDS(dsTranDet, "GrdRecStatus", "U")
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)

                    StrErrMsg = strArrOutPut(1)
                    ' The P023 message takes the new group id as its parameter.
                    strMsgs = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs, "")
                    objILP.ScrXmlCaption = XMLCaption
                    ' Posts the ledger entries with source "MT" and the FAS XML, which is empty
                    ' when approval is pending; this result decides the rest of the save.
                    strArrOutPut = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride)
                    ' For GC the source draft is removed; if that returns "0", P027 is appended
                    ' and slot 0 stays "0", so the whole save is rolled back.
                    If strOPRTN = "GC" And strArrOutPut(0) = "-1" Then
                        strArrOutPut = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        If strArrOutPut(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                        Else
                            strArrOutPut(1) = StrErrMsg
                        End If
                    ElseIf strArrOutPut(0) <> "-1" Then
                        StrErrMsg = strArrOutPut(1)
                    End If

                Else
                    StrErrMsg = strArrOutPut(1)
                End If

            ElseIf strOPRTN = "MC" Then

                ' TranDet_DelRows holds the deleted grid rows as bare row elements; wrapping them
                ' in NewDataSet gives a single root so they parse, and FnBuildDelXMl turns them
                ' into ledger rows marked "WH" for objILP.
                If dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") = "" Then
                    strDelXML = ""
                    strLdgrDelXML = ""
                Else
                    strDelXML = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") & "</NewDataSet>"
                    '---------------------For the Ownership preparation
                    strLdgrDelXML = FnBuildDelXMl(dsTranMst, objTTDepr.FnXMLToDS(strDelXML, ""))


                End If


                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
                strTxnFlg = "Y"

                ' Modify writes the header, the detail rows and the deleted rows, then returns the
                ' updated grid and posts the ledger with both the current and the deleted rows.
                strArrOutPut = objDAL.FnModifyMiscTran(strUnqID, strMiscHdr, strMiscDet, strDelXML, strMnuID, strOPRTN, strLang, Xmlstr)
                If strArrOutPut(0) = "-1" Then
                    StrErrMsg = strArrOutPut(1)
                    If strOPRTN = "MC" Then
                        FnInsertOffiNoteAttch(strMiscHdr, strMnuID, AllowOverride)
                    End If


                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)



                    objILP.ScrXmlCaption = XMLCaption
                    strArrOutPut = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, strLdgrDelXML, strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride)
                    If strArrOutPut(0) <> "-1" Then
                        StrErrMsg = strArrOutPut(1)
                    End If
                Else
                    StrErrMsg = strArrOutPut(1)
                End If


            ElseIf strOPRTN = "R" Then '--Reject
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
                strTxnFlg = "Y"
                ' FnReject must succeed first; if it does not, strArrOutPut stays a fresh array
                ' with Nothing in slot 0, which fails the "-1" test below and leads to rollback.
                strArrResult = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If strArrResult(0) = "-1" Then
                    ' FnRejectMiscTran receives the header with Reject "Y" from
                    ' FnBuildMiscTxnHdrDS; its result decides commit or rollback below.
                    strArrOutPut = objDAL.FnRejectMiscTran(strUnqID, strMiscHdr, strMiscDet, "", strMnuID, strOPRTN, strLang, Xmlstr)
                    StrErrMsg = strArrOutPut(1)
                End If

            ElseIf strOPRTN = "A" Then '--Approve
                strMsgs = ""
                strDelXML = ""
                With objUnAuth

                    objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
                    strTxnFlg = "Y"
                    ' FnApprove returns a code. "1" continues with the approve writes. "2" is the
                    ' pull-back case, which ends as success with P014. "3", "4" and "5" end with
                    ' their message and a rollback, because slot 0 is not "-1".
                    strArrOutPut = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)

                    If strArrOutPut(0) = "1" Then
                        If strOPRTN = "A" Then
                            FnInsertOffiNoteAttch(strMiscHdr, strMnuID, AllowOverride)
                        End If

                        ' The approve write, and after it the ledger posting, run only while each
                        ' step before returns "-1".
                        strArrOutPut = objDAL.FnApproveMiscTran(strUnqID, strMiscHdr, strMiscDet, strDelXML, strMnuID, strOPRTN, strLang, Xmlstr)
                        If strArrOutPut(0) = "-1" Then
                            StrErrMsg = strArrOutPut(1)
                            objILP.ScrXmlCaption = XMLCaption
                            strArrOutPut = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride)
                        End If

                        If strArrOutPut(0) = "-1" Then
                            strMsgs = ""

                            ' When slot 2 of the posting result is not "0", it becomes the
                            ' parameter of an extra P042 message appended after the main one.
                            If strArrOutPut(2) <> "0" Then
                                strMsgs = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strArrOutPut(2).ToString, objTTDepr.FNReadResource("P042", strLang, "MSG"))
                            End If
                            ' The queue entry is removed after a successful approve; its result
                            ' chooses P003 or E002 and also decides commit or rollback.
                            strArrOutPut = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)

                            If strArrOutPut(0) = "-1" Then
                                StrMsgCode = "P003"
                            Else
                                StrMsgCode = "E002"
                            End If

                        Else
                            StrErrMsg = strArrOutPut(1)
                        End If
                    ElseIf strArrOutPut(0) = "2" Then '--PullBack Case
                        StrMsgCode = "P014"
                        strArrOutPut(0) = "-1"
                    ElseIf strArrOutPut(0) = "3" Then '--Record has been modified
                        StrMsgCode = "P007"
                    ElseIf strArrOutPut(0) = "4" Then
                        StrMsgCode = "V040" '--Login User and Record Submitted User must
                    ElseIf strArrOutPut(0) = "5" Then
                        StrMsgCode = "P008" '--Pull Back not allowed as the appropriate vouchers have already been authorised
                    End If
                End With
                ' StrMsgCode starts as Nothing, which VB compares as equal to "", so no message is
                ' added when FnApprove returned a code not handled above.
                If StrMsgCode <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrMsgCode, "PROCESS", objTTDepr.FNReadResource(StrMsgCode, strLang, "MSG"), "")
                    If strMsgs <> "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                    End If
                End If

            End If


            ' After NC, GC or MC succeeds, the approval check runs again: "-1" means approval is
            ' needed and the whole screen is queued by FnSetUnAuthorize; any other value means no
            ' queue entry and counts as success, which is the path taken by auto-approved records.
            If strArrOutPut(0) = "-1" And (strOPRTN = "NC" Or strOPRTN = "GC" Or strOPRTN = "MC") Then
                strArrOutPut = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strArrOutPut(0) = "-1" Then
                    ' strLogDtTime and strUsrID arrive as ModDt and ModBy, which are used only
                    ' when MC updates an existing queue entry.
                    strArrOutPut = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)
                    If strArrOutPut(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    strArrOutPut(0) = "-1"
                End If
            End If

            ' One commit or rollback ends the transaction for every tag; R with a failed FnReject
            ' and A with codes "3" to "5" end here in rollback. Slot 2 of the result is never set.
            If strArrOutPut(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                strArrResult(0) = "-1"
                strArrResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                strArrResult(0) = "0"
                strArrResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If


            Return strArrResult

        Catch
            ' Rolls back only when a transaction was begun; failures while building the XML are
            ' simply rethrown.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the single header row. For NC and GC it takes a new group id from the "IGRP"
    ''' sequence, otherwise it reuses the screen FASTxnID. Status columns are then copied from
    ''' dsTranMst by tag, with GrdRecStatus "I" for new and "U" for modify, while R sets only Reject
    ''' "Y". The row is serialized in attribute form.
    ''' </summary>
    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim dsTemp1, dsKeyDet As DataSet
        Dim strMiscHdr As String
        Dim drMiscHdr As DataRow

        Try
            dsTemp1 = New DataSet
            dsKeyDet = New DataSet

            drMiscHdr = dsMiscHdr.Tables("MiscTxnHdr").NewRow
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(drMiscHdr)

            If strOPRTN = "NC" Or strOPRTN = "GC" Then '--New, '--Redoing
                strTxnId = ""
                strIGrp = FnSetAutoNum("IGRP", strBrId)
            ElseIf strOPRTN = "MC" Or strOPRTN = "A" Or strOPRTN = "R" Then '--Modify '--Approval
                ' For MC, A and R the group id is the FASTxnID already on the screen, so no
                ' sequence value is used.
                dsKeyDet = objDAL.FnFetchKeyDet(strUnqID, dsTranMst.Tables(0).Rows(0).Item("FASTxnID"))
                strTxnId = ""
                strIGrp = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
            End If

            With dsMiscHdr.Tables(0).Rows(0)
                .Item("OprBrID") = strBrId
                .Item("IBTNo") = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                .Item("InsGrpID") = strIGrp

                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")
                ' JVNo and TxnID are left empty, and both FASTxnID and InsGrpID carry strIGrp.
                .Item("JVNo") = ""
                '----MiscTxnHdr Table
                .Item("FASTxnID") = strIGrp
                .Item("TxnID") = ""
                .Item("Attach") = dsTranMst.Tables(0).Rows(0).Item("Attach")

                'Record Keyed Status '--New,Redoing,Modify
                If strOPRTN = "NC" Or strOPRTN = "GC" Then
                    .Item("Approve") = dsTranMst.Tables(0).Rows(0).Item("Approve")
                    .Item("Reject") = dsTranMst.Tables(0).Rows(0).Item("Reject")
                    .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0).Item("SendToEdit")
                    .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0).Item("CrtdDt")
                    .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0).Item("CrtdBy")
                    .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdDt")
                    .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdBy")
                    .Item("GrdRecStatus") = "I"
                ElseIf strOPRTN = "MC" Then
                    .Item("LstModDt") = dsTranMst.Tables(0).Rows(0).Item("LstModDt")
                    .Item("LstModBy") = dsTranMst.Tables(0).Rows(0).Item("LstModBy")
                    .Item("Reject") = dsTranMst.Tables(0).Rows(0).Item("Reject")
                    .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0).Item("SendToEdit")
                    .Item("GrdRecStatus") = "U"

                ElseIf strOPRTN = "A" Then '--Approval
                    .Item("Approve") = dsTranMst.Tables(0).Rows(0).Item("Approve")
                    .Item("Reject") = dsTranMst.Tables(0).Rows(0).Item("Reject")
                    .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0).Item("SendToEdit")
                    .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdDt")
                    .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdBy")


                ElseIf strOPRTN = "R" Then
                    .Item("Reject") = "Y"
                End If

            End With
            ' The dataset and table names set the root and row element names of the XML passed to
            ' the DAL.
            dsMiscHdr.DataSetName = "NewDataSet"
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"


            strMiscHdr = objTTDepr.FnXMLInAttrFrmt(dsMiscHdr)
            Return strMiscHdr

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds one detail row per grid row. It first finds the highest existing serial among the
    ''' grid and deleted rows, then for each row looks up the operation and option ids and numbers
    ''' blank serials and TxnIDs from sequences. It writes those numbers back into dsTranDet, so the
    ''' ledger builder and the returned grid use the same values.
    ''' </summary>
    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim drMiscDet As DataRow
        Dim strMiscDet As String
        Dim dsOprID, dsBusnsOprtnDet As DataSet
        Dim dsDelRows As DataSet
        Dim i, intMax, k As Integer
        Dim strGLHead, strPrdId, strOprtnID, strTxnTyp, strTType, strPrdType As String

        Try
            dsOprID = New DataSet
            dsBusnsOprtnDet = New DataSet
            dsDelRows = New DataSet
            intMax = 0

            ' Worked example: grid serials "1", "3" and blank plus a deleted row with "4" give
            ' intMax 4; the blank row then gets 5, while intFinVal keeps 4.
            For i = 0 To dsTranDet.Tables(0).Rows.Count - 1
                If Trim(dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")) <> "" Then
                    If dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo") > intMax Then
                        intMax = dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")
                    End If
                End If
            Next

            i = 0
            '-Taking the Latest Value In Insg 'G' for Deleting Records.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows")) <> "" Then
                ' Deleted rows are counted too, so a new row does not reuse a deleted row's
                ' serial.
                dsDelRows = objTTDepr.FnXMLToDS("<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") & "</NewDataSet>", "")
                For i = 0 To dsDelRows.Tables(0).Rows.Count - 1
                    If dsDelRows.Tables(0).Rows(i).Item("TxnInsGrpSlNo") > intMax Then
                        intMax = dsDelRows.Tables(0).Rows(i).Item("TxnInsGrpSlNo")
                    End If
                Next
            End If
            ' intFinVal is saved before any numbering, for FnBuildHdrDS to start from.
            intFinVal = intMax
            For i = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drMiscDet = dsMiscDet.Tables("MiscTxnDet").NewRow
                dsMiscDet.Tables("MiscTxnDet").Rows.Add(drMiscDet)

                strPrdId = dsTranDet.Tables(0).Rows(i).Item("PrdID")
                strGLHead = dsTranDet.Tables(0).Rows(i).Item("GLHeadID")
                strTxnTyp = dsTranDet.Tables(0).Rows(i).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(i).Item("OptnTypeID")

                If i = 0 Then
                    ' Only the first row can use its BOID as the operation id; later rows use the
                    ' looked-up id. The MISCTRANCR lookup still runs here because its second table
                    ' supplies PrdType.
                    If Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "" Then   '--For CompundEntry
                        strOprtnID = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)

                    Else
                        If dsTranDet.Tables(0).Rows(0).Item("TxnType") = "Credit" Then
                            dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                            '----------------------------------------
                            strOprtnID = dsOprID.Tables(0).Rows(0).Item("OprtnId")

                        Else
                            dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdId)
                            '----------------------------------------
                            strOprtnID = dsOprID.Tables(0).Rows(0).Item("OprtnId")
                        End If
                    End If

                Else
                    If dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Credit" Then
                        dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                        '----------------------------------------
                        strOprtnID = dsOprID.Tables(0).Rows(0).Item("OprtnId")

                    Else
                        dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdId)
                        '----------------------------------------
                        strOprtnID = dsOprID.Tables(0).Rows(0).Item("OprtnId")

                    End If
                End If


                ' PrdType from the second table of the operation lookup names the TxnID sequence,
                ' PrdType followed by "TXN".
                strPrdType = dsOprID.Tables(1).Rows(0).Item("PrdType")

                ' The option lookup is keyed by product, GL head, side "D" or "C", operation id
                ' and option type; its first row supplies OptnType and OptnId.
                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdId, strGLHead, _
                    IIf(strTxnTyp = "Debit", "D", "C"), strOprtnID, strOptnTypeID)
                '-------------------------------------
                With dsMiscDet.Tables(0).Rows(i)
                    ' A blank serial takes the next number after intMax and is written to both the
                    ' detail row and dsTranDet, and intMax then moves up by one.
                    If Trim(dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")) = "" Then
                        .Item("TxnInsGrpSlNo") = intMax + 1
                        dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo") = intMax + 1
                        intMax = intMax + 1
                    Else
                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")
                    End If
                    ' A blank TxnIDHdr takes a new id from the PrdType-plus-"TXN" sequence for
                    ' this branch and is written back into dsTranDet for the ledger builder and
                    ' the returned grid.
                    If Trim(dsTranDet.Tables(0).Rows(i).Item("TxnIDHdr")) = "" Then
                        dsTranDet.Tables(0).Rows(i).Item("TxnIDHdr") = FnSetAutoNum(strPrdType & "TXN", strBrId)
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(i).Item("TxnIDHdr")
                    Else
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(i).Item("TxnIDHdr")
                    End If
                    .Item("BrId") = dsTranDet.Tables(0).Rows(i).Item("BrID")
                    .Item("PrdId") = dsTranDet.Tables(0).Rows(i).Item("PrdID")
                    .Item("AcctId") = dsTranDet.Tables(0).Rows(i).Item("AcctID")
                    .Item("GlHeadId") = dsTranDet.Tables(0).Rows(i).Item("GlHeadID")
                    If dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                    Else
                        .Item("OprType") = "MISCTRANDR"
                    End If
                    .Item("OprID") = strOprtnID
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(i).Item("OptnTypeID")
                    .Item("OptnID") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnId")
                    ' "Debit" maps to "D" and anything else to "C"; the amount is DrAmt for debits
                    ' and CrAmt otherwise.
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Debit", "D", "C")
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(i).Item("DrAmt"), dsTranDet.Tables(0).Rows(i).Item("CrAmt"))
                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(i).Item("TxnCyID")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(i).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(i).Item("Narration")
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""

                    'Record Keyed Status '--New,Redoing,Modify
                    If strOPRTN = "NC" Then
                        ' NC rows are marked "NI"; other tags keep the grid's own status, which
                        ' FnBuildHdrDS later reads to choose between insert and update.
                        .Item("GrdRecStatus") = "NI"
                    Else
                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(i).Item("GrdRecStatus")
                    End If
                End With
            Next

            dsMiscDet.DataSetName = "NewDataSet"
            dsMiscDet.Tables(0).TableName = "MiscTxndet"

            strMiscDet = objTTDepr.FnXMLInAttrFrmt(dsMiscDet)

            Return strMiscDet

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the ledger XML. For each grid row it fills one header and one detail row, serializes
    ''' them together into one Ledger element, then removes both, so row 0 is always the row being
    ''' filled. Two grid rows give two
    ''' "&lt;Ledger&gt;&lt;NewDataSet&gt;…&lt;/NewDataSet&gt;&lt;/Ledger&gt;" elements joined with
    ''' no outer root.
    ''' </summary>
    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim drLdgrHdr As DataRow
        Dim drLdgrDet As DataRow
        Dim strLdgrXML As String
        Dim dsDrOprnID, dsCrOprnID, dsDrOprID As DataSet
        Dim i, intRow, FinInsGrpSlNo As Integer
        Dim strResult, strGLHead, strPrdId, strTxnTyp, strOprID, strprdtype As String
        Dim dsCrOprID, dsBusnsOprtnDet As DataSet

        Try
            intRow = 0
            dsDrOprID = New DataSet
            dsCrOprID = New DataSet
            dsCrOprnID = New DataSet
            dsDrOprnID = New DataSet
            dsBusnsOprtnDet = New DataSet

            FinInsGrpSlNo = intFinVal
            ' BRDID is added here, so this may run only once after FnInitOwnDetlDS; a second call
            ' on the same template would add a duplicate column name and throw.
            dsOwnDet.Tables("DetailLdgr").Columns.Add("BRDID", System.Type.GetType("System.String"))

            For j As Integer = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drLdgrHdr = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drLdgrHdr)

                ' Both sides' operation ids for the product and both sides' contra ids are fetched
                ' for every row; the PrdType from the credit lookup becomes the ledger type.
                dsCrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(j).Item("PrdID"))
                dsDrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(j).Item("PrdID"))

                dsCrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsDrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")

                strprdtype = dsCrOprID.Tables(1).Rows(0).Item("PrdType")

                With dsOwnHdr.Tables(0).Rows(intRow)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(j).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(j).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(j).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    ' TxnID comes from the dsMiscDet row at the same index, so both builders must
                    ' walk the grid in the same order.
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(j).Item("TxnID")
                    .Item("FASTxnID") = strIGrp
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    .Item("TTNDAcctlsas") = dsTranDet.Tables(0).Rows(j).Item("TTNDAcctlsas")

                    If dsTranDet.Tables(0).Rows(j).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        ' A non-blank BOID on a row overrides the looked-up operation id, on any
                        ' row.
                        If Trim(dsTranDet.Tables(0).Rows(j).Item("BOID")) = "" Then
                            .Item("OprID") = dsCrOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(j).Item("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(j).Item("BOID")) = "" Then
                            .Item("OprID") = dsDrOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(j).Item("BOID")

                        End If
                    End If

                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")

                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        .Item("GrdRecStatus") = "I"
                        .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0).Item("CrtdDt")
                        .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0).Item("CrtdBy")
                        .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdBy")
                        .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdDt")
                        .Item("Approve") = dsTranMst.Tables(0).Rows(0).Item("Approve")
                        .Item("Reject") = dsTranMst.Tables(0).Rows(0).Item("Reject")
                        .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0).Item("SendToEdit")
                    ElseIf strOPRTN = "MC" Then
                        ' On modify, rows flagged "MI" or "NI" are inserts and the rest are
                        ' updates; after this branch, CrtdDt and CrtdBy are set from the modify
                        ' stamps for every row.
                        If dsTranDet.Tables(0).Rows(j).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(j).Item("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"
                            .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0).Item("LstModDt")
                            .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0).Item("LstModBy")
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If
                        .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0).Item("LstModDt")
                        .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0).Item("LstModBy")
                        .Item("LstModDt") = dsTranMst.Tables(0).Rows(0).Item("LstModDt")
                        .Item("LstModBy") = dsTranMst.Tables(0).Rows(0).Item("LstModBy")
                        .Item("Approve") = dsTranMst.Tables(0).Rows(0).Item("Approve")
                        .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0).Item("SendToEdit")

                    ElseIf strOPRTN = "A" Then
                        .Item("Approve") = dsTranMst.Tables(0).Rows(0).Item("Approve")
                        .Item("Reject") = dsTranMst.Tables(0).Rows(0).Item("Reject")
                        .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0).Item("SendToEdit")
                        .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdDt")
                        .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdBy")
                        .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdDt")
                        .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdBy")
                    End If


                    .Item("CyFK") = dsTranDet.Tables(0).Rows(j).Item("TxnCyID")

                    ' HdrUnqID j+1 ties the header to its detail row inside the same fragment.
                    .Item("HdrUnqID") = j + 1
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("FrmIDH") = "N"
                    .Item("Ldgr") = strprdtype
                    .Item("TxnSrc") = "M"
                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"
                End With

                dsOwnHdr.DataSetName = "NewDataSet"
                ' GetTagValue takes the content inside NewDataSet, so the header and detail rows
                ' share one wrapper in the fragment.
                strLdgrXML = strLdgrXML & "<Ledger>" & "<NewDataSet>" & _
                    WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")
                '-----------------------------------------------------
                drLdgrDet = dsOwnDet.Tables("DetailLdgr").NewRow
                ' The detail row is added only after the header fragment has been serialized, so
                ' it never appears in the header's XML.
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drLdgrDet)

                strPrdId = dsTranDet.Tables(0).Rows(j).Item("PrdID")
                strGLHead = dsTranDet.Tables(0).Rows(j).Item("GLHeadID")
                strTxnTyp = dsTranDet.Tables(0).Rows(j).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(j).Item("OptnTypeID")
                strOprID = dsOwnHdr.Tables(0).Rows(intRow).Item("OprID")
                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdId, strGLHead, _
                            IIf(strTxnTyp = "Debit", "D", "C"), strOprID, strOptnTypeID)

                With dsOwnDet.Tables(0).Rows(intRow)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(j).Item("OptnTypeID")
                    .Item("OptnName") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnName")
                    ' Unlike the miscellaneous detail row, OptnID here is the row's GL head id;
                    ' the settlement id and name come from the second table of the option lookup.
                    .Item("OptnID") = dsTranDet.Tables(0).Rows(j).Item("GLHeadID")
                    .Item("SetlmntID") = dsBusnsOprtnDet.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsBusnsOprtnDet.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(j).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(j).Item("DrAmt"), dsTranDet.Tables(0).Rows(j).Item("CrAmt"))
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(j).Item("TxnID")
                    .Item("FASTxnID") = strIGrp

                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        .Item("GrdRecStatus") = "I"
                    ElseIf strOPRTN = "MC" Then
                        If dsTranDet.Tables(0).Rows(j).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(j).Item("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If
                    End If
                    .Item("TokenNo") = 0
                    ' For ledger type "BRS", rows whose grid status is "MI" or "NI" get a BRDID
                    ' from the "BRS" sequence.
                    If strprdtype = "BRS" Then
                        If dsTranDet.Tables(0).Rows(j).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(j).Item("GrdRecStatus") = "NI" Then
                            .Item("BRDID") = FnSetAutoNum(strprdtype, strBrId)
                        End If
                    End If
                    ' A compound entry is one whose first grid row has a BOID: every later row
                    ' takes that BOID as its contra id, and the first row takes the opposite
                    ' side's id. Without it, each credit row takes the debit-side id and each
                    ' debit row the credit-side id.
                    If Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "" Then   '--For CompundEntry
                        If (j <> 0) Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        Else
                            If strTxnTyp = "Credit" Then
                                .Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0).Item("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0).Item("OprtnId")
                            End If
                        End If
                    Else
                        If strTxnTyp = "Credit" Then
                            .Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0).Item("OprtnId")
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

                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(j).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(j).Item("Narration")
                    .Item("HdrUnqID") = j + 1

                    ' Numbering from FinInsGrpSlNo applies only to a cell holding a single space;
                    ' blank cells were already numbered by FnBuildMiscTxnDetDS, so rows normally
                    ' take the stored serial and match their detail row.
                    If dsTranDet.Tables(0).Rows(j).Item("TxnInsGrpSlNo") = " " Then
                        .Item("InsGrpSlNo") = FinInsGrpSlNo + 1
                        FinInsGrpSlNo = FinInsGrpSlNo + 1
                    Else
                        .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(j).Item("TxnInsGrpSlNo")
                    End If
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""

                    .Item("Ldgr") = strprdtype

                    .Item("TxnType") = IIf(strTxnTyp = "Debit", "D", "C")
                End With
                dsOwnDet.DataSetName = "NewDataSet"
                strLdgrXML = strLdgrXML & WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strLdgrXML = strLdgrXML & "</NewDataSet></Ledger>"

                ' Removing the filled rows empties both templates for the next pass and for
                ' FnBuildDelXMl.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next

            strResult = strLdgrXML
            Return strResult

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds ledger fragments for deleted grid rows on modify, in the same Ledger form as
    ''' FnBuildHdrDS. Rows carry GrdRecStatus "WH", the deleted row's TxnIDHdr and the header
    ''' FASTxnID, a blank HdrUnqID and ValueDt, and the stored serial. It reuses dsOwnHdr and
    ''' dsOwnDet, so it must run after FnBuildHdrDS has emptied them.
    ''' </summary>
    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String

        Dim drLdgrHdr As DataRow
        Dim drLdgrDet As DataRow
        Dim dsTempOwnHdr As DataSet
        Dim strLdgrDelXML As String
        Dim dsDrOprnID, dsCrOprnID, dsDrOprID As DataSet
        Dim i, intRow, FinInsGrpSlNo As Integer
        Dim strResult, strGLHead, strPrdId, strTxnTyp, strOprID, strPrdType As String
        Dim dsCrOprID, dsBusnsOprtnDet As DataSet

        Try
            intRow = 0
            dsTempOwnHdr = New DataSet
            dsDrOprID = New DataSet
            dsCrOprID = New DataSet
            dsCrOprnID = New DataSet
            dsDrOprnID = New DataSet
            dsBusnsOprtnDet = New DataSet

            For i = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drLdgrHdr = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drLdgrHdr)

                dsCrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(i).Item("PrdID"))
                dsDrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(i).Item("PrdID"))
                dsCrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsDrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                strPrdType = dsCrOprID.Tables(1).Rows(0).Item("PrdType")

                With dsOwnHdr.Tables(0).Rows(intRow)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(i).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(i).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(i).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(i).Item("TxnIDHdr")
                    ' FASTxnID comes from the header copy, while InsGrpID comes from strIGrp as
                    ' set by the header builder.
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    If dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(i).Item("BOID")) = "" Then
                            .Item("OprID") = dsCrOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(i).Item("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(i).Item("BOID")) = "" Then
                            .Item("OprID") = dsDrOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(i).Item("BOID")
                        End If
                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")

                    .Item("GrdRecStatus") = "WH"
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(i).Item("TxnCyID")

                    .Item("HdrUnqID") = ""
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType
                    .Item("TxnSrc") = "M"
                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"
                End With

                dsOwnHdr.DataSetName = "NewDataSet"
                strLdgrDelXML = strLdgrDelXML & "<Ledger>" & "<NewDataSet>" & _
                    WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")
                '-----------------------------------------------------
                drLdgrDet = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drLdgrDet)

                strPrdId = dsTranDet.Tables(0).Rows(i).Item("PrdID")
                strGLHead = dsTranDet.Tables(0).Rows(i).Item("GLHeadID")
                strTxnTyp = dsTranDet.Tables(0).Rows(i).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(i).Item("OptnTypeID")
                strOprID = dsOwnHdr.Tables(0).Rows(intRow).Item("OprID")
                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdId, strGLHead, _
                            IIf(strTxnTyp = "Debit", "D", "C"), strOprID, strOptnTypeID)

                With dsOwnDet.Tables(0).Rows(intRow)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(i).Item("OptnTypeID")
                    .Item("OptnName") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnName")
                    ' OptnID here comes from the option lookup rather than the GL head.
                    .Item("OptnID") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnId")
                    .Item("SetlmntID") = dsBusnsOprtnDet.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsBusnsOprtnDet.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(i).Item("DrAmt"), dsTranDet.Tables(0).Rows(i).Item("CrAmt"))
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(i).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("GrdRecStatus") = "WH"
                    .Item("TokenNo") = 0
                    ' The contra id follows the same rule as FnBuildHdrDS, but it is keyed on the
                    ' BOID of the first deleted row.
                    If Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "" Then   '--For CompundEntry
                        If (i <> 0) Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        Else
                            If strTxnTyp = "Credit" Then
                                .Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0).Item("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0).Item("OprtnId")
                            End If
                        End If
                    Else
                        If strTxnTyp = "Credit" Then

                            .Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0).Item("OprtnId")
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

                    .Item("ValueDt") = ""
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(i).Item("Narration")
                    .Item("HdrUnqID") = ""
                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""

                    .Item("Ldgr") = strPrdType

                End With
                dsOwnDet.DataSetName = "NewDataSet"
                strLdgrDelXML = strLdgrDelXML & WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strLdgrDelXML = strLdgrDelXML & "</NewDataSet></Ledger>"

                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next

            strResult = strLdgrDelXML
            Return strResult

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns a new DataSet with dsTranDet's schema, holding only the rows of its first table
    ''' whose TxnType equals strFilterTyp; for "Credit" the filter is "TxnType = 'Credit'". Rows are
    ''' copied by value with LoadDataRow and left in the Added state.
    ''' </summary>
    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet
        Dim drResults() As Object
        Dim dsData As New DataSet
        Dim dsTemp As New DataSet
        Dim dtFinal As New DataTable
        Dim drItem As DataRow
        Dim objTxtRdr
        Dim drTemp() As Object
        Dim i As Integer

        drItem = dtFinal.NewRow
        dsTemp = dsTranDet.Copy
        Dim strFileSchema As String
        strFileSchema = dsTemp.GetXmlSchema.ToString
        objTxtRdr = New System.IO.StringReader(strFileSchema)

        ' Reading the copy's schema text gives empty tables with the same columns and types for
        ' the matching rows to load into.
        dsData.ReadXmlSchema(objTxtRdr)
        If dsTemp.Tables(0).DefaultView.Count <> 0 Then
            dtFinal = dsTemp.Tables(0).Copy
        End If

        ' Select returns the matching rows in table order, and they are loaded in that order.
        drTemp = dsTemp.Tables(0).Select("TxnType = '" & strFilterTyp & "'")
        For i = 0 To drTemp.Length - 1
            drResults = drTemp(i).ItemArray()
            dsData.Tables(0).LoadDataRow(drResults, False)
        Next

        Return dsData
    End Function

    ''' <summary>
    ''' Recreates the four templates used by the header, detail and ledger builders; FnSetMiscTran
    ''' calls it before any of them.
    ''' </summary>
    Private Function FnInitializesDS()
        Try
            FnInitMiscHdrDS()
            FnInitMiscDetDS()
            FnInitOwnHdrDS()
            FnInitOwnDetlDS()
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Ledger header template with string columns only; the table is renamed HeaderLdgr, the name
    ''' the builders look up.
    ''' </summary>
    Private Function FnInitOwnHdrDS()
        Try
            dsOwnHdr = New DataSet
            dsOwnHdr.Tables.Add("Table")
            dsOwnHdr.Tables(0).TableName = "HeaderLdgr"
            With dsOwnHdr.Tables(0).Columns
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
                .Add("TTNDAcctlsas", System.Type.GetType("System.String"))
            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Ledger detail template; TokenNo is its only Int32 column, and FnBuildHdrDS adds BRDID later.
    ''' </summary>
    Private Function FnInitOwnDetlDS()
        Try
            dsOwnDet = New DataSet
            dsOwnDet.Tables.Add("DetailLdgr")
            With dsOwnDet.Tables(0).Columns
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
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' MiscTxnHdr template; any column that FnBuildMiscTxnHdrDS does not set for a tag is left
    ''' unset in the row.
    ''' </summary>
    Private Function FnInitMiscHdrDS()
        Try
            dsMiscHdr = New Dataset
            dsMiscHdr.Tables.Add("Table")
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            With dsMiscHdr.Tables(0).Columns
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
                .Add("ApprvdDt", System.Type.GetType("System.String"))
                .Add("ApprvdBy", System.Type.GetType("System.String"))
                .Add("LstApprvdDt", System.Type.GetType("System.String"))
                .Add("LstApprvdBy", System.Type.GetType("System.String"))
                .Add("GrdRecStatus", System.Type.GetType("System.String"))
                .Add("Attach", System.Type.GetType("System.String"))
            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' MiscTxnDet template, filled one row per grid row by FnBuildMiscTxnDetDS.
    ''' </summary>
    Private Function FnInitMiscDetDS()
        Try
            dsMiscDet = New Dataset
            dsMiscDet.Tables.Add("Table")
            dsMiscDet.Tables(0).TableName = "MiscTxnDet"
            With dsMiscDet.Tables(0).Columns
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
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' FAS detail template, filled with a single row by FnBuildFASDet.
    ''' </summary>
    Private Function FnInitFASDS()
        Try
            dsFasDet = New DataSet
            dsFasDet.Tables.Add("Table")
            dsFasDet.Tables(0).TableName = "FASDet"
            With dsFasDet.Tables(0).Columns
                .Add("BrID", System.Type.GetType("System.String"))
                .Add("BusnDt", System.Type.GetType("System.String"))
                .Add("CrtdBy", System.Type.GetType("System.String"))
                .Add("CrtdDt", System.Type.GetType("System.String"))
                .Add("FASTxnID", System.Type.GetType("System.String"))
            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the single FAS detail row: branch, creator and log date come from fields, BusnDt and
    ''' FASTxnID from the header copy. It is called before the header builder, so it carries the
    ''' screen FASTxnID, which is "0" for a new record.
    ''' </summary>
    Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim tempdr As DataRow
        Dim strStr As String
        Try
            tempdr = dsFasDet.Tables("FASDet").NewRow
            dsFasDet.Tables("FASDet").Rows.Add(tempdr)
            With dsFasDet.Tables(0).Rows(0)
                .Item("BrID") = strBrId
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                .Item("CrtdBy") = strUsrID
                .Item("CrtdDt") = strLogDt
                .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
            End With
            strStr = objTTDepr.FnXMLInAttrFrmt(dsFasDet)
            Return strStr
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' "V" and "M" must pass the key-field check before FnFetchDetls; "G", "U" and "H" go to
    ''' FnFetchHDU. Other tags return slots that are all Nothing. strUnqID and strOPRTN must already
    ''' be set by the caller.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()
        Try
            Dim strArrOutPut(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            Select Case strOPRTN
                Case "V", "M"
                    strArrOutPut = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If strArrOutPut(0) = "-1" Then
                        strArrOutPut = FnFetchDetls(XMLStr)
                    End If
                Case "G", "U", "H"
                    strArrOutPut = FnFetchHDU(XMLStr)
            End Select
            Return strArrOutPut
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Produces the voucher list report. It reloads the environment, including strLang from the
    ''' browser language, opens the connection under the strUnqID its caller built, and builds a
    ''' parameter table from TBLCONTROL XML. It validates unless overridden, fills each report
    ''' parameter and stores the report URL in TBLCONTROLDEF. Exceptions propagate after Finally
    ''' closes the connection.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
        Dim strOutput(2), strArr(3), strReceiptNo As String
        Dim arrRet3(2) As String
        Dim strRptUrl1 As String
        Dim orgid As String = ""
        Dim dsEnt As New DataSet
        ' This local strBrId hides the field, so the branch read here leaves the field unchanged.
        Dim strBrId As String
        Dim dsRptParams As New DataSet
        Dim dsRes As New DataSet
        Dim strArrParam() As String
        Dim strArrParamFld() As String
        Dim strArrParamTbl() As String
        Dim RprtParam As String
        Dim strArrOutPutTemp(2) As String

        Try


            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strRptUrl1 = "VchrLst" ' Report Name of the Screen
            strReceiptNo = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString

            RprtParam = objTTDepr.FnDSToXML(dsOM)

            Dim dsPrint2 As New DataSet
            ' Column 1 of TBLCONTROL holds XML that is parsed into dsPrint2; it must give at least
            ' two rows, because rows 0 and 1 are both filled with the same voucher values.
            dsPrint2 = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item(1), _
                    "")
            dsPrint2.Tables(0).TableName = "TBLCONTROL"
            dsPrint2.Tables(0).Columns.Add("VchrDt")
            dsPrint2.Tables(0).Columns.Add("VchrType")
            dsPrint2.Tables(0).Columns.Add("FromDate")
            dsPrint2.Tables(0).Columns.Add("OptionType")
            dsPrint2.Tables(0).Columns.Add("ToDate")
            dsPrint2.Tables(0).Columns.Add("FromNo")
            dsPrint2.Tables(0).Columns.Add("ToNo")
            dsPrint2.Tables(0).Rows(0).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            dsPrint2.Tables(0).Rows(0).Item("VchrType") = "JVP"
            dsPrint2.Tables(0).Rows(0).Item("FromDate") = ""
            dsPrint2.Tables(0).Rows(0).Item("OptionType") = "ALL"
            dsPrint2.Tables(0).Rows(0).Item("ToDate") = ""
            dsPrint2.Tables(0).Rows(0).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            dsPrint2.Tables(0).Rows(0).Item("ToNo") = ""

            dsPrint2.Tables(0).Rows(1).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            dsPrint2.Tables(0).Rows(1).Item("VchrType") = "JVP"
            dsPrint2.Tables(0).Rows(1).Item("FromDate") = ""
            dsPrint2.Tables(0).Rows(1).Item("OptionType") = "ALL"
            dsPrint2.Tables(0).Rows(1).Item("ToDate") = ""
            dsPrint2.Tables(0).Rows(1).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            dsPrint2.Tables(0).Rows(1).Item("ToNo") = ""

            ' AllowOverride True skips validation and counts as passed; otherwise FnBrValidation
            ' checks the serialized screen.
            If AllowOverride <> "True" Then
                strArrOutPutTemp = objbr.FnBrValidation(strMnuID, RprtParam, strOPRTN, strUnqID, strLang, _
                                                    False, "", "", "", "", "")
            Else
                strArrOutPutTemp(0) = "-1"
            End If
            ' A slot 0 equal to 0 stops here and returns the validation result unchanged; any
            ' other value goes on to the report.
            If strArrOutPutTemp(0) = 0 Then
            Else
                strArrOutPutTemp(0) = "-1"

                '--Getting of Parameters For Reports
                strArrOutPutTemp = objReports.FnGetParamByOrder(strUnqID, strRptUrl1)

                '-- Parsing of parameters
                If strArrOutPutTemp(0) = "-1" Then
                    dsRptParams = objTTDepr.FnXMLToDS(strArrOutPutTemp(1), "")


                    ReDim strArrParam(dsRptParams.Tables(0).Rows.Count - 1)
                    ReDim strArrParamFld(dsRptParams.Tables(0).Rows.Count - 1)
                    ReDim strArrParamTbl(dsRptParams.Tables(0).Rows.Count - 1)

                    ' Each parameter becomes "Name=Value". Section "D" reads from dsPrint2, "H"
                    ' from the environment, "X" uses the receipt number and "V" the stored value;
                    ' name "p" with section "X" and FASTxnID "125" gives "p=125". Other sections
                    ' leave the bare name.
                    For i As Integer = 0 To dsRptParams.Tables(0).Rows.Count - 1

                        strArrParam(i) = dsRptParams.Tables(0).Rows(i).Item("ParameterName")
                        strArrParamTbl(i) = dsRptParams.Tables(0).Rows(i).Item("ParamTblName")
                        strArrParamFld(i) = dsRptParams.Tables(0).Rows(i).Item("ParameterField")

                        ' RprtParam is reused here to hold the section code, replacing the screen
                        ' XML it held before.
                        RprtParam = dsRptParams.Tables(0).Rows(i).Item("ParamSection")

                        If RprtParam = "D" Then
                            strArrParam(i) = strArrParam(i) & "=" & FnGetFldValues(dsPrint2, strArrParamTbl(i), strArrParamFld(i))
                        ElseIf RprtParam = "H" Then
                            strArrParam(i) = strArrParam(i) & "=" & objBSyGen.FnRtnEntColValue(ColnEntVar, strArrParamFld(i))
                        ElseIf RprtParam = "X" Then
                            strArrParam(i) = strArrParam(i) & "=" & strReceiptNo
                        ElseIf RprtParam = "V" Then


                            strArrParam(i) = strArrParam(i) & "=" & dsRptParams.Tables(0).Rows(i).Item("ParamValue")
                        End If
                    Next

                    ' The connection is closed before rendering, and Finally closes it again.
                    objTxn.FuncCloseConnection(strUnqID)
                    strRptUrl1 = objViewReport.ViewReport(strUnqID, strRptUrl1, strUsrID, strArrParam)
                    strArrOutPutTemp(0) = "-1"
                    dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("URL") = strRptUrl1
                    ' P010 carries the text "Receipt Number " followed by the FASTxnID.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " & strReceiptNo, "")
                    strArrOutPutTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    ' When the parameter lookup fails, the method appends V002 and returns status
                    ' "0".
                    strArrOutPutTemp(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"), "")
                    strArrOutPutTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End If
            Return strArrOutPutTemp

        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Returns FieldName from the first row of the table named TableName, and turns blank or
    ''' whitespace values into the text "Null", so "  " gives "Null". If no table has that name, the
    ''' function returns Nothing.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Try
            Dim strValue As Object
            Dim i As Integer
            For i = 0 To Ds.Tables.Count - 1
                If Ds.Tables(i).TableName = TableName Then
                    strValue = Ds.Tables(i).Rows(0).Item(FieldName)
                    If Len(Trim(strValue)) = 0 Then
                        strValue = "Null"
                    End If
                    Return strValue
                End If
            Next
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads a saved record for "V" or "M". The selection by FASTxnID and BusnDt decides the path:
    ''' "V" shows the stored rows and record status, and "M" reads the queued copy. For "M" a failed
    ''' selection still tries the queue, so records not yet in the main tables can open for modify.
    ''' Result codes are then mapped to messages.
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        Dim drTemp As DataRow
        Dim dsItemDet As DataSet
        Dim strIBTNo, strFASTxnID, strBusnDt As String

        Dim StrArrOpt(), strArr(), strTransID As String

        Try
            StrArrOpt = New String(2) {}
            strArr = New String(2) {}
            dsItemDet = New DataSet

            With objDAL
                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strTxnFlg = "Y"

                If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
                End If

                strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                strFASTxnID = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
                strBusnDt = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                ' The trailing "0" goes to FnMiscTran_Sel; slot 2 of its result is read in the
                ' mapping below.
                strArr = .FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strFASTxnID, strTransID, strBusnDt, "0")
            End With


            If strArr(0) = "-1" Then
                If strOPRTN = "V" Then
                    dsItemDet = objTTDepr.FnXMLToDS(strArr(1), "")
                    dsItemDet.Tables(0).TableName = "ITEMDET"
                    dsItemDet.Tables(0).Columns.Remove("FASTxnID")
                    dsItemDet.Tables(0).Columns.Remove("BusnDt")

                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsItemDet)
                    strScrMVal = strIBTNo & "|" & strFASTxnID & "|" & strBusnDt
                    ' Record-status values for this key are written into ColnEntVar with the flags
                    ' "Y" and "N"; FnChkRtnDS uses "N" and "N".
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                    strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                ElseIf (strOPRTN = "M" And strArr(0) = "-1") Then
                    strScrMVal = strIBTNo & "|" & strFASTxnID & "|" & strBusnDt
                    strArr = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If strArr(0) = "-1" Then
                        ' The queued screen XML replaces dsOM through FnChkRtnDS.
                        strArr = FnChkRtnDS(objTTDepr.FnXMLToDS(strArr(1), ""), XMLstr)
                    End If
                Else
                    ' Any tag other than "V" or "M" that reaches here gets V038 and slot 2 "0",
                    ' which the mapping below passes through unchanged.
                    strArr(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", objTTDepr.FNReadResource("V038", strLang, "MSG"), "")
                    strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    strArr(2) = "0"
                End If

            Else
                If (strOPRTN = "M" And strArr(0) = "0") Then
                    strScrMVal = strIBTNo & "|" & strFASTxnID & "|" & strBusnDt
                    strArr = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If strArr(0) = "-1" Then
                        strArr = FnChkRtnDS(objTTDepr.FnXMLToDS(strArr(1), ""), XMLstr)
                    End If
                End If
            End If


            If strArr(0) = "-1" Then
                StrArrOpt(0) = "-1"
                StrArrOpt(1) = strArr(1)
            Else
                ' "6" from the queue lookup is answered with P009.
                If strArr(0) = "6" Then 'Modify vr Approval pending
                    StrArrOpt(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                    StrArrOpt(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    ' Slot 2 "0" means slot 1 already holds a complete response and is passed
                    ' through; otherwise P019 is appended for view or V017 for modify.
                    If strArr(2) = "0" Then
                        StrArrOpt(0) = "0"
                        StrArrOpt(1) = strArr(1)
                    Else
                        StrArrOpt(0) = "0"
                        If strOPRTN = "V" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                        End If
                        StrArrOpt(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If
            Return StrArrOpt
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reopens a saved draft for "G" or a queued record for "U" by HDU_PK_ID and loads it into dsOM
    ''' through FnChkRtnDS. "H" runs no lookup, so slot 0 stays Nothing and Err013 is returned. An
    ''' empty key returns status "0" with Err012, Err011 or Err013 by tag.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Dim drTemp As DataRow
        Dim dsTemp, dsTemp1 As DataSet
        Dim StrArrOpt(), strArr() As String
        Dim dt As DataTable
        Dim BizzDt As String
        Dim dtList As DataTable
        Dim dtDef As DataTable
        Dim dtDayTrans As DataTable

        Try
            StrArrOpt = New String(2) {}
            strArr = New String(2) {}
            dsTemp = New DataSet
            dsTemp1 = New DataSet
            dt = New DataTable(strTNameHdr)
            dtList = New DataTable("TBLCONTROL")
            dtDef = New DataTable("TBLCONTROLDEF")
            dtDayTrans = New DataTable("FAS_tDayTrans")


            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnFlg = "Y"
            If strKeyID <> "" Then
                If strOPRTN = "G" Then
                    StrArrOpt = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If StrArrOpt(0) = "-1" Then
                        StrArrOpt = FnChkRtnDS(objTTDepr.FnXMLToDS(StrArrOpt(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    StrArrOpt = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)

                    If StrArrOpt(0) = "-1" Then
                        StrArrOpt = FnChkRtnDS(objTTDepr.FnXMLToDS(StrArrOpt(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "H" Then
                End If
            Else

                StrArrOpt(0) = "0"
                ' This slot 1 is then replaced below by the serialized screen with the error
                ' message.
                StrArrOpt(1) = XMLstr
            End If
            If StrArrOpt(0) <> "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error", objTTDepr.FNReadResource("Err012", strLang, "MSG"), "")
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error", objTTDepr.FNReadResource("Err013", strLang, "MSG"), "")
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error", objTTDepr.FNReadResource("Err011", strLang, "MSG"), "")
                End If
                StrArrOpt(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return StrArrOpt
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Queues the record for approval under strMnuID and strScrMVal, storing Xmlstr. For MC an
    ''' existing entry is updated with ModBy and ModDt; otherwise a new one is inserted. When a
    ''' parent menu is set and has no entry, the parent entry with _ParentXML is inserted first, and
    ''' this screen's insert runs only if that succeeds. Insert failures return "0".
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, _
       Optional ByVal ModDt As String = "", _
       Optional ByVal ModBy As String = "") As String()

        Dim strTempArr(2), strArr(2) As String

        Try

            With objUnAuth
                ' FuncInitComp runs before any queue operation in this method.
                .FuncInitComp()

                If Oprtn = "MC" Then '-Modify
                    strArr = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)

                    ' "0" from the fetch means no entry exists yet for this key, so one is
                    ' inserted rather than updated.
                    If strArr(0) = "0" Then
                        If _ParentMnuId <> "" Then
                            strArr = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)

                            If strArr(0) = "0" Then
                                strArr = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                                If strArr(0) = "-1" Then
                                    strArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)

                                    If strArr(0) <> "-1" Then
                                        strArr(0) = "0"
                                    End If
                                Else
                                    strArr(0) = "0"
                                End If
                            Else
                                strArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)

                                If strArr(0) <> "-1" Then
                                    strArr(0) = "0"
                                End If
                            End If

                        Else
                            strArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)

                            If strArr(0) <> "-1" Then
                                strArr(0) = "0"
                            End If
                        End If
                    Else
                        ' The update result is returned as it comes, without turning failure into
                        ' "0".
                        strArr = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                    End If
                Else
                    If _ParentMnuId <> "" Then
                        strArr = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)

                        ' When the parent entry already exists, only this screen's entry is
                        ' inserted.
                        If strArr(0) = "0" Then
                            strArr = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)

                            If strArr(0) = "-1" Then
                                strArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)

                                If strArr(0) <> "-1" Then
                                    strArr(0) = "0"
                                End If
                            Else
                                strArr(0) = "0"
                            End If
                        Else
                            strArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)

                            If strArr(0) <> "-1" Then
                                strArr(0) = "0"
                            End If
                        End If
                    Else
                        'Transctions,Supervision,Job History Related
                        strArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)

                        If strArr(0) <> "-1" Then
                            strArr(0) = "0"
                        End If
                    End If
                End If
            End With
            Return strArr
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves the whole screen as a draft in its own transaction: a blank HDU_PK_ID inserts a new
    ''' draft under the record key, and a set one updates that draft. Commit appends P005; otherwise
    ''' the transaction is rolled back and P026 appended. The connection is closed here as well as
    ''' in the caller's Finally.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        Dim strOprtn, strKeyID, strDraftXML As String


        Dim strArrOutPut(2) As String
        Try

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The draft is serialized before any change, so it holds the screen exactly as
            ' received.
            strDraftXML = objTTDepr.FnDSToXML(dsOM)
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & _
                dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
            strTxnFlg = "Y"
            ' This strKeyID is the local one, so the field used by FnSetMiscTran and FnFetchHDU
            ' keeps its value.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            With objDrafts
                If strKeyID = "" Then
                    strArrOutPut = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, _
                        strDraftXML, strUsrID, strLogDtTime)
                Else
                    strArrOutPut = .FnUpdateDraft(strUnqID, strKeyID, strDispFld, strDraftXML, _
                                                strUsrID, strLogDtTime)
                End If
            End With
            If strArrOutPut(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                strArrOutPut(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                strArrOutPut(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            objTxn.FuncCloseConnection(strUnqID)
            Return strArrOutPut
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Replaces the screen with a stored copy: the first cell of DS holds screen XML, which is
    ''' parsed and copied into dsOM with the request's HDU_PK_ID restored, so a later save still
    ''' refers to the draft or queue entry it came from. If DS has no table or row, all slots come
    ''' back Nothing.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Dim dst As DataSet
        Dim strHDUKeyID, strNullArr, strScrXML As String
        Dim strArr(2) As String

        Try
            dst = New DataSet

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strHDUKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    strScrXML = DS.Tables(0).Rows(0).Item(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(strScrXML, "")
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strHDUKeyID
                            strArr(0) = "-1"
                            ' The test reads the field strOPRTN, not the Oprtn argument; for "U"
                            ' the queue key becomes the record key used for status lookup.
                            If strOPRTN = "U" Then strScrMVal = strHDUKeyID
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If
                            strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            ' When the stored XML parses to no rows, the result is status "0" with
                            ' the current screen.
                            strArr(0) = "0"
                            strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        strArr(0) = "0"
                        strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If
            Return strArr
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Recreates DsFas with the single string-typed table TransactionDetails; it must run before
    ''' FnBuildFASRecs, which fills rows by index from zero.
    ''' </summary>
    Private Function FnInitDSForFAS()
        Dim ColFAS As DataColumnCollection
        Try
            DsFas = New DataSet
            DsFas.Tables.Add("TransactionDetails")
            ColFAS = DsFas.Tables(0).Columns
            With ColFAS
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
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds one TransactionDetails row per grid row, with voucher type and InitFrom "JVSO", side
    ''' "D" or "C", both amounts as given, AvalDt the business date, CyID the branch currency and
    ''' IsRvrsl from the header copy. Row i matches grid row i only because the table starts empty.
    ''' </summary>
    Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim tempdr As DataRow
        Dim strXML As String
        Dim i As Integer
        Try
            For i = 0 To dsTranDet.Tables(0).Rows.Count - 1
                tempdr = DsFas.Tables("TransactionDetails").NewRow
                DsFas.Tables("TransactionDetails").Rows.Add(tempdr)
                With DsFas.Tables(0).Rows(i)
                    .Item("OprtngBrID") = strBrId
                    .Item("VchType") = "JVSO"
                    .Item("VchNo") = ""
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(i).Item("PrdID")

                    .Item("GLHeadID") = dsTranDet.Tables(0).Rows(i).Item("GLHeadId")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(i).Item("AcctID")
                    .Item("AcctBrID") = dsTranDet.Tables(0).Rows(i).Item("BrID")
                    .Item("ValDt") = dsTranDet.Tables(0).Rows(i).Item("ValueDt")
                    .Item("AvalDt") = strBusnsDt
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Debit", "D", "C")
                    .Item("DrAmt") = dsTranDet.Tables(0).Rows(i).Item("DrAmt")
                    .Item("CrAmt") = dsTranDet.Tables(0).Rows(i).Item("CrAmt")
                    .Item("CyID") = strCyId
                    .Item("Narration") = dsTranDet.Tables(0).Rows(i).Item("Narration")
                    .Item("InitFrom") = "JVSO"
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")

                End With
            Next
            strXML = objTTDepr.FnXMLInAttrFrmt(DsFas)
            Return strXML
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads the next sequence value for the purpose and branch from the "Value" of the first
    ''' result row; if the result has no table or no row, the function returns Nothing.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim strID As String
        Dim dsSeq, dsNextVal As DataSet
        Try
            dsSeq = New DataSet
            dsNextVal = New DataSet
            With objSeqGen
                dsSeq = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID), "")
                If dsSeq.Tables.Count > 0 Then
                    If dsSeq.Tables(0).Rows.Count > 0 Then
                        strID = dsSeq.Tables(0).Rows(0).Item("Value")
                        Return strID
                    End If
                End If
            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Submits strCurVal to the sequence; when "Changed" is not "0" the value returned by the
    ''' sequence is used, otherwise strCurVal is kept.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim strID As String

        Try
            Dim dsSeq, dsNextVal As DataSet
            dsSeq = New DataSet
            dsNextVal = New DataSet
            With objSeqGen
                dsNextVal = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")

                If dsNextVal.Tables(0).Rows(0).Item("Changed") <> "0" Then
                    strID = dsNextVal.Tables(0).Rows(0).Item("Value")
                Else
                    strID = strCurVal
                End If
                Return strID
            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Takes a number in two steps: GetNextValue proposes a value and SetNextValue records it. With
    ''' "Changed" equal to "1" the returned value wins: a proposal of "41" answered with "42" gives
    ''' "42", and with "Changed" "0" gives "41". An empty proposal returns Nothing. It uses the
    ''' field strUnqID, so the connection must already be open.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBrID As String)

        Dim dsSeq, dsNextVal As DataSet
        Dim strCurVal As String
        Try
            dsSeq = New DataSet
            dsNextVal = New DataSet

            With objSeqGen
                dsSeq = objTTDepr.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")

                If dsSeq.Tables.Count > 0 Then
                    If dsSeq.Tables(0).Rows.Count > 0 Then
                        strCurVal = dsSeq.Tables(0).Rows(0).Item("Value")
                        dsNextVal = objTTDepr.FnXMLToDS(.SetNextValue(strUnqID, strCurVal, strPurpose, "", strBrID), "")
                        ' Only the exact text "1" selects the returned value here, whereas FnSetID
                        ' accepts any value other than "0".
                        If dsNextVal.Tables(0).Rows(0).Item("Changed") = "1" Then
                            Return dsNextVal.Tables(0).Rows(0).Item("Value")
                        Else : Return strCurVal
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds ItmName as a string column when missing, then writes ItmVal into every row of the first
    ''' table; an empty ItmVal only ensures the column, so ("APPROVE", "") on a row holding "Y"
    ''' keeps "Y". The dataset is changed in place.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String,
        ByVal ItmVal As String)
        Try
            Dim i1, j1 As Integer
            If (DSet.Tables(0).Columns.Contains(ItmName) <> True) Then
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If

            For j1 = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(j1).Item(ItmName) = ItmVal.ToString
                End If
            Next j1
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds one-row HeaderDetail approval XML from strMnuID, the branch, strIGrp, the business
    ''' date, a fixed source text, the log date and the user; it needs strIGrp set first. The
    ''' dataset is renamed NewDataSet before serializing, so that is the root element name.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String
        Dim ColFAS As DataColumnCollection
        Dim tempdr As DataRow
        Dim strXML As String
        Dim strArr(2) As String

        Try
            dsApproval = New DataSet

            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                ColFAS = .Tables(0).Columns
                .Tables(0).TableName = "HeaderDetail" 'Change the table name with Our Screen specific table name here
            End With

            With ColFAS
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


            tempdr = dsApproval.Tables(0).NewRow
            dsApproval.Tables(0).Rows.Add(tempdr)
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
            strXML = objTTDepr.FnDSToXML(dsApproval)
            Return strXML
        Catch
            Throw
        End Try
    End Function
    '------------------
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        Dim strXmlStr, strTskGrp As String
        Try
            Dim IstrTable As String = "INT_tMiscTxnDet"
            If strOPRTN = "N" Or strOPRTN = "NC" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", strTskGrp & "HideKeyFlds")
            End If
            Return dsOM
        Catch
            Throw
        End Try
    End Function

#End Region


End Class
