' Serves a miscellaneous voucher screen: each public entry point parses the screen XML into the
' shared dataset dsOM and collection ColnEntVar, opens a connection keyed by user, menu and
' timestamp, branches on the operation tag, and returns a three-slot array whose slot 0 is "-1" on
' success or "0" otherwise and whose slot 1 is the screen XML re-serialised with messages. Saves
' pass through FnConfirm into FnSetMiscTran, which builds header, detail and ledger XML with the
' FnInit and FnBuild helpers and writes them in one transaction. Helpers read class fields, so an
' entry point must set strUnqID, strOPRTN and strTNameHdr first.
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW

Partial Public Class OM_MiscTrans_BPVRO
#Region "Global Variable Declaration(s)"
    '-----------------------Declaration Section Starts-----------------------

    Dim objAdds As New DAL_Address
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Business-rule object for this screen; it receives the current XML caption and schema before
    ''' each use and performs key-field validation (FnKeyFiledValdtion) and record validation
    ''' (FnRecordValdtion), both returning the same "-1"/"0" result convention.
    ''' </summary>
    Dim objBL As New FAS.BL.BL_MiscTrans_BPV
    ''' <summary>
    ''' Data access for the transaction tables. Its methods take strUnqID so that they run on the
    ''' connection and, where one is open, the transaction that objTxn holds under that key.
    ''' </summary>
    Dim objDAL As New FAS.DAL.DAL_MiscTrans_BPVRO
    Dim objILP As New clsInstLdgrPosting
    ''' <summary>
    ''' Connection and transaction manager keyed by strUnqID. FuncCreateConnection,
    ''' FuncBeginTransaction, FuncCommitTransaction, FuncRollbackTransaction and FuncCloseConnection
    ''' all take that key, so it must be computed before the first of them and must not change until
    ''' the Finally block closes the connection.
    ''' </summary>
    Dim objTxn As New DAComCon
    ''' <summary>
    ''' FuncGetXMLString fills ColnEntVar, dsOM and StrErrMsg from screen XML, and FuncSetXMLString
    ''' turns them back into XML. A change to dsOM or ColnEntVar reaches the caller only if it is
    ''' made before the final FuncSetXMLString call of a method.
    ''' </summary>
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Sequence source for generated numbers. FnSetAutoNum reads the next value with GetNextValue
    ''' and then commits it with SetNextValue, so each generated id uses two round trips.
    ''' </summary>
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' Store for records awaiting approval, keyed by menu id plus strScrMVal. Its FnChkApprv answer
    ''' decides whether a save is stamped as auto-approved or is queued here for a later approve or
    ''' reject.
    ''' </summary>
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' Draft store keyed by the HDU_PK_ID value of TBLCONTROLDEF. The NF/GF saves write to it, the
    ''' G fetch reads it, and a successful GC confirm deletes the draft.
    ''' </summary>
    Dim objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objbr As New BRValidation.ClsBRValidation
    Dim objViewReport As New OM_Reports.Report
    Dim objReports As New DAL_Reports.DAL_Report
    ''' <summary>
    ''' Screen dataset with the tables INT_tMiscTxnHdr, INT_tMiscTxnDet, TBLCONTROL, TBLCONTROLDEF
    ''' and TBLOMTASK. Nearly every method re-parses it from its own XML argument, so it holds
    ''' whatever XML was parsed last on this instance.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' Environment values such as evScrId, evUsrId and evOprtnTag, read with FnRtnEntColValue and
    ''' changed with FnChngEntColValues. They travel back to the screen together with dsOM in
    ''' FuncSetXMLString.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim ColnEntVar1() As Collection
    ''' <summary>
    ''' Language used for every resource message lookup. It starts as "en-US", and Fnprint replaces
    ''' it with evUsrBrwLang, so calls made later on the same instance use the browser language.
    ''' </summary>
    Dim strLang As String = "en-US"
    ''' <summary>
    ''' Set to "Y" once a method has started work that its Catch block should roll back.
    ''' FnSetMiscTran resets it to "N" on entry so that a failure before its transaction opens does
    ''' not roll back.
    ''' </summary>
    Dim strTxnFlg As String
    ''' <summary>
    ''' HDU_PK_ID of TBLCONTROLDEF, which is the draft or unauthorised-entry key. FnFetchHDU uses it
    ''' to load that entry, and FnSetMiscTran uses it to delete the draft after a GC confirm.
    ''' </summary>
    Dim strKeyID As String
    Dim strConn As String
    ''' <summary>
    ''' Message XML that accumulates across a call. FuncAppendMessage returns a new string that must
    ''' be assigned back, and several branches replace it outright with slot 1 of a data-layer
    ''' result.
    ''' </summary>
    Dim StrErrMsg As String
    Dim XMLSchema As String
    Dim strMsgs As String
    Dim strScrID As String
    Dim strUsrID As String
    Dim strOPRTN As String
    Dim strMnuID As String
    Dim strOptnTypeID As String
    Dim strLogDt As String
    Dim strLogDtTime As String
    ''' <summary>
    ''' Key for the connection and transaction, built as user id + menu id + login date-time. For
    ''' example, user "U1" and menu "M9" give "U1M9" followed by the timestamp text. Every data call
    ''' passes it.
    ''' </summary>
    Dim strUnqID As String
    ''' <summary>
    ''' Name of the header table in dsOM. Only the entry points that open a connection assign it,
    ''' and the helpers index dsOM with it, so a helper cannot run before one of those entry points.
    ''' </summary>
    Dim strTNameHdr As String
    Dim strTNameDet As String
    ''' <summary>
    ''' Branch read from evBrId. It stamps built rows and is the branch passed to the sequence
    ''' generator.
    ''' </summary>
    Dim strBrId As String
    ''' <summary>
    ''' Branch read from evBrID, a key that differs from evBrId only in letter case. It is the
    ''' branch passed to approval, unauthorised-entry, delete and record-status calls.
    ''' </summary>
    Dim strOprBrID As String
    ''' <summary>
    ''' Display text sent with unauthorised-entry and draft writes. Each save path sets it to ""
    ''' before those calls.
    ''' </summary>
    Dim strDispFld As String
    Dim strCyId As String
    ''' <summary>
    ''' FAS transaction rows (table TransactionDetails), recreated by FnInitDSForFAS and filled by
    ''' FnBuildFASRecs. These rows are built only for saves that reach the approved state
    ''' (auto-approved NC/GC, or A).
    ''' </summary>
    Dim DsFas As New DataSet
    Dim strXML As String
    Dim XMLCaption As String
    Dim xmlDoc As New Xml.XmlDocument
    Dim strTxnId As String
    Dim StrVchId As String
    ''' <summary>
    ''' Transaction group id for the record. For NC/GC, FnBuildMiscTxnHdrDS takes a new "IGRP"
    ''' sequence value; otherwise it reuses the screen's FASTxnID. The ledger builders and the
    ''' post-insert update of dsOM read it.
    ''' </summary>
    Dim strIGrp As String
    Dim strBusnsDt As String
    ''' <summary>
    ''' One-row work table HeaderLdgr for ledger XML. FnBuildHdrDS and FnBuildDelXMl add a row,
    ''' serialise it and remove it on each loop pass, so row 0 is always the row being built.
    ''' </summary>
    Dim dsOwnHdr As DataSet
    ''' <summary>
    ''' One-row work table DetailLdgr, the detail partner of dsOwnHdr. It is filled and emptied in
    ''' the same loop, so each Ledger element holds exactly one header row and one detail row.
    ''' </summary>
    Dim dsOwnDet As DataSet
    Dim dsMiscHdr As DataSet
    Dim dsMiscDet As DataSet
    Dim dsFasDet As DataSet
    Dim dsApproval As DataSet
    ''' <summary>
    ''' Highest TxnInsGrpSlNo found by FnBuildMiscTxnDetDS before it numbers new rows. FnBuildHdrDS
    ''' starts its own counter from this value, so the two builders must run in that order.
    ''' </summary>
    Dim intFinVal As Integer
    ''' <summary>
    ''' Record key for the unauthorised store and drafts, in the form IBTNo|FASTxnID|BusnDt. For
    ''' example, IBT "0" and transaction 77 give "0|77|" followed by the business date. After a new
    ''' insert it is rebuilt with the generated group id.
    ''' </summary>
    Dim strScrMVal As String = ""
    '-----------------------Declaration Section Ends-------------------------

#End Region

#Region "Global Property"

    ''' <summary>
    ''' XML schema passed to every FuncGetXMLString call and copied to objBL. Both must be set
    ''' before an entry point runs.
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
    ''' XML caption copied to objBL and objILP before they are used, for the same reason as
    ''' ScrXmlSchema.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return XMLCaption
        End Get
        Set(ByVal Value As String)
            XMLCaption = Value
        End Set
    End Property
    Private _ParentScrId As String
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property
    Private _ParentMnuId As String
    ''' <summary>
    ''' Menu id of a parent screen. When it is not empty, FnSetUnAuthorize makes sure a pending
    ''' entry exists under this menu, created from ParentXML, before it adds this screen's own
    ''' entry.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property

    Private _ParentXML As String
    ''' <summary>
    ''' Screen XML stored as the parent's pending entry when FnSetUnAuthorize has to create one
    ''' under ParentMnuId.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Loads data for fetch operations. "N" prepares a new record from GL-head defaults and an
    ''' optional inter-branch transfer (IBT); "V", "M", "H", "G" and "U" go through FnView. For
    ''' other tags, record status fields are then added to the environment. The connection opened
    ''' here is always closed in Finally.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Dim strBusnDt As String
        Dim strIbtNo As String
        Dim dsTransDefault As DataSet
        Dim strRecStatRes() As String
        Dim strResult(2) As String
        Dim strGLHeadRes(2) As String
        Dim strIBTRes(2) As String
        Try
            strRecStatRes = New String(2) {}
            dsTransDefault = New DataSet
            Call objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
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
            ' The key is derived from the parsed environment, so it must follow FuncGetXMLString
            ' and come before FuncCreateConnection.
            strUnqID = strUsrID + strMnuID + strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' A blank IBT number becomes "0" so the checks against "0" below, and the strScrMVal
            ' keys built later, see a definite value instead of an empty one.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If
            Select Case strOPRTN
                Case "N"
                    ' A new record has no transaction id yet. "0" stands in until the NC save
                    ' generates the group id and writes it back.
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = "0"
                    'Need to hide key fields
                    Call objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds")
                    ' The credit amount on the control table is seeded from the header's cash
                    ' amount, so the screen opens with the two in agreement.
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("CrAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("cashamt")
                    ' Default GL head for this menu. On "-1", its XML becomes a dataset whose
                    ' first row supplies the first detail row's transaction type, product and
                    ' account.
                    strGLHeadRes = objDAL.FnGetGLHead_BVP(strUnqID, strMnuID)
                    If strGLHeadRes(0) = "-1" Then
                        dsTransDefault = objTTDepr.FnXMLToDS(strGLHeadRes(1), "")
                        dsTransDefault.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnType") = dsTransDefault.Tables("ITEMDET").Rows(0).Item("TxnType")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("PrdID") = dsTransDefault.Tables("ITEMDET").Rows(0).Item("PrdID")
                        ' The GL head of the first detail row comes from the header's TXTtrBrID,
                        ' not from the defaults, so it follows the value the header holds
                        ' (FnInitPage seeds it).
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("GlHeadID") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TXTtrBrID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("AcctID") = dsTransDefault.Tables("ITEMDET").Rows(0).Item("AcctID")
                        strResult(0) = "-1"
                        strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        ' A failed default lookup still returns the screen XML. The IBT branch
                        ' below then overwrites strResult, so the final status comes from that
                        ' branch.
                        strResult(0) = "0"
                        strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                    ' When an IBT number is given, its rows become the grid. Key fields are
                    ' validated first, and if that fails, objBL's result is returned unchanged.
                    If dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") <> "0" Then
                        strResult = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                        If strResult(0) = "-1" Then
                            strIbtNo = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                            strBusnDt = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                            strIBTRes = objDAL.FnIBTMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strIbtNo, strBusnDt)
                            If strIBTRes(0) = "-1" Then
                                dsTransDefault = objTTDepr.FnXMLToDS(strIBTRes(1), "")
                                dsTransDefault.Tables(0).TableName = "ITEMDET"
                                ' FASTxnID and BusnDt are dropped before the rows are turned into
                                ' grid XML, so the grid carries only detail columns.
                                dsTransDefault.Tables(0).Columns.Remove("FASTxnID")
                                dsTransDefault.Tables(0).Columns.Remove("BusnDt")
                                dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsTransDefault)
                                strResult(0) = "-1"
                                strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Else
                                strResult(0) = "0"
                                strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            End If
                        End If
                    Else
                        ' Without an IBT number the default-filled record is reported as a success
                        ' whatever the GL-head lookup returned.
                        strResult(0) = "-1"
                        strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                ' View, modify and grid-fill tags are handled by FnView, which routes to
                ' FnFetchDetls or FnFetchHDU.
                Case "V", "M", "H", "G", "U"
                    strResult = FnView(XMLStr)
            End Select
            If strResult(0) = "-1" Then
                ' The result XML is parsed again so that dsOM and ColnEntVar hold what FnView
                ' produced before the status fields are added.
                Call objXMLMsg.FuncGetXMLString(strResult(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                If strOPRTN <> "N" Then
                    Dim dsModStat As DataSet
                    dsModStat = New Data.DataSet()
                    ' For existing records the modified status, last modifier and date are read
                    ' using FASTxnID, the evBrId branch and the business date, and are copied into
                    ' the environment for the screen.
                    strRecStatRes = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strBrId, strBusnsDt)
                    If strRecStatRes(0) = "-1" Then
                        dsModStat = objTTDepr.FnXMLToDS(strRecStatRes(1), "")
                        Call objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsModStat.Tables(0).Rows(0).Item("SendToEdit"))
                        Call objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsModStat.Tables(0).Rows(0).Item("LstModBy"))
                        Call objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsModStat.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                End If
                strResult(0) = "-1"
                ' Serialising again is what carries the status changes made above back to the
                ' caller.
                strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strResult
        Catch ex As Exception
            ' Rethrow keeps the original exception, and the Finally block still closes the
            ' connection.
            Throw
        Finally
            Call objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Routes save-type operations. NC, MC, A, GC and R go to FnConfirm; NF and GF save a draft; P
    ''' prints. An unmatched tag returns an array whose slots are all Nothing. The connection is
    ''' closed in Finally even when a helper already closed it.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim strResult(2) As String
        Try

            Call objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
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
            strUnqID = strUsrID + strMnuID + strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If
            Select Case strOPRTN
                ' These tags stand for confirmation of a new record (NC), of a modify (MC), of a
                ' record loaded from a draft (GC), and for approve (A) and reject (R).
                Case "NC", "MC", "A", "GC", "R"
                    'Confirmation of Add & Modify
                    strResult = FnConfirm(XMLStr, AllowOverride)

                Case "NF", "GF"
                    'Set To draft
                    strResult = FnSetDraft(XMLStr)

                Case "P"

                    strResult = Fnprint(XMLStr, AllowOverride)
            End Select
            Return strResult
        Catch ex As Exception
            Throw
        Finally
            Call objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Deletes a record for tag "D" inside one read-committed transaction opened before any data
    ''' call. The transaction is committed only when every step returns "-1"; otherwise it is rolled
    ''' back, and any exception rolls back too before being rethrown.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strResult() As String
        Try
            strResult = New String(2) {}
            Call objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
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
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' Builds the same IBTNo|FASTxnID|BusnDt key that was used to store the pending entry,
            ' so FnDelUnAuthRecs can find it.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal &= dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""
            Select Case strOPRTN
                Case "D"
                    ' The first check returns a single status string. On "-1" the pending entry,
                    ' the master record and the ledger entries are removed in that order, and each
                    ' step runs only if the previous one returned "-1".
                    strResult(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
                    If strResult(0) = "-1" Then
                        strResult = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If strResult(0) = "-1" Then
                            strResult = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                            If strResult(0) = "-1" Then
                                ' The ledger entry for the transaction id is removed on this path
                                ' only. The send-to-edit path below deletes the pending entry and
                                ' the master record but makes no ledger call.
                                strResult = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), "", "Y")
                                If strResult(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                    strResult(1) = StrErrMsg
                                Else
                                    ' A ledger failure forces slot 0 to "0" so the transaction
                                    ' below is rolled back, and the ledger's message becomes the
                                    ' reply.
                                    StrErrMsg = strResult(1)
                                    strResult(0) = "0"
                                End If
                            End If
                        End If
                    Else
                        ' The second check decides whether the record may still be deleted. When
                        ' it fails, slot 0 keeps the check's own value, V099 is added, and the
                        ' rollback below runs.
                        strResult(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
                        If strResult(0) = "-1" Then
                            strResult = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If strResult(0) = "-1" Then
                                strResult = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                                If strResult(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                Else
                                    StrErrMsg = strResult(1)
                                    strResult(0) = "0"
                                End If
                            End If
                        Else
                            'Validation Message
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"), "")
                        End If
                    End If
                    ' Commit and rollback both depend on slot 0 only, so every failing step above
                    ' must leave something other than "-1" there.
                    If strResult(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
            End Select

            ' The reply is built for every tag. For a tag other than "D", slot 0 stays Nothing.
            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strResult
        Catch ex As Exception
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            Call objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Handles screen events. It only re-parses the XML, applies FnSetTaskGrp to the environment
    ''' and serialises again, and it opens no connection.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim dsDetls As DataSet
        Dim strResult() As String
        Dim strRes() As String
        Try
            strRes = New String(2) {}
            strResult = New String(2) {}
            dsDetls = New DataSet
            strResult(0) = "-1"
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            ' FnSetTaskGrp returns the same dataset it receives, so this assignment leaves dsOM
            ' unchanged and only the environment changes.
            dsOM = FnSetTaskGrp(dsOM)
            strResult(0) = "-1"
            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strResult
        Catch ex As Exception
            Throw
        Finally
        End Try

    End Function
    ''' <summary>
    ''' Fills defaults for a blank screen from the environment: branch, business date, currency and
    ''' value date. It opens no connection and touches no database.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strResult(2) As String
        Try
            ' A fresh dataset replaces any data left from an earlier call on this instance before
            ' the XML is parsed into it.
            dsOM = New Data.DataSet()
            Call objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("ValueDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TXTtrBrID") = "501023" '->Default Base Branch

            strResult(0) = "-1"
            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strResult
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns list data as plain dataset XML, not the usual result array. The lookup is delegated
    ''' to objDALBSy with the purpose and two new empty collections, and dsOM is replaced by the
    ''' list dataset.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Try
            Dim colEntVar As New Collection
            Dim colEntVar1 As Microsoft.VisualBasic.Collection
            colEntVar1 = New Collection
            dsOM = New DataSet
            Call objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' The key is built so the list lookup can pass it, but this method opens no connection
            ' itself.
            strUnqID = strUsrID + strMnuID + strLogDtTime

            Select Case purpose

                Case "TSKTY"

                Case "CY"

            End Select

            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, colEntVar1, colEntVar)

            Return objTTDepr.FnDSToXML(dsOM)

        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Validates before saving. Only NC, MC and GC run objBL.FnRecordValdtion; A and R skip it
    ''' because slot 0 starts as "-1". Only an explicit "0" stops the save; any other value lets
    ''' FnSetMiscTran run.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim strRes(2) As String
        Try
            strRes(0) = "-1"
            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                strRes = objBL.FnRecordValdtion(strUnqID, XMLStr)
            End If
            If strRes(0) <> "0" Then
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                    strRes = FnSetMiscTran(XMLStr, AllowOverride)
                End If
            End If
            Return strRes
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Works like FnSetToDB, but for confirm tags it writes nothing. Slot 0 carries the reference
    ''' number found by FnFetchASLSRefNo for the current FASTxnID, and slot 1 carries the FASTxnID
    ''' itself. Draft and print tags are handled as in FnSetToDB.
    ''' </summary>
    Public Function FnLSASMSG(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim strResult(2) As String
        Try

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
            strUnqID = strUsrID + strMnuID + strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If
            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    ' Slot 0 holds the reference value itself here, not a "-1"/"0" status, so
                    ' callers of this method read it differently.
                    strResult(0) = objDAL.FnFetchASLSRefNo(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString(), strOprBrID, strBusnsDt)
                    strResult(1) = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString()
                Case "NF", "GF"
                    'Set To draft
                    strResult = FnSetDraft(XMLStr)

                Case "P"

                    strResult = Fnprint(XMLStr, AllowOverride)
            End Select
            Return strResult
        Catch ex As Exception
            Throw
        Finally
            Call objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

#Region "Private Functions "

    ''' <summary>
    ''' Core save for NC, GC, MC, A and R. It stamps audit and approval columns on a copy of the
    ''' header, builds header, detail and ledger XML, then writes inside one transaction and, for
    ''' NC/GC/MC, records a pending entry. It returns "-1" and commits only when the last result is
    ''' "-1".
    ''' </summary>
    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean)
        Dim strRes() As String
        Dim dsTranMst As DataSet
        Dim dsTranDet As DataSet
        Dim strMiscHdr As String
        Dim strMiscDet As String
        Dim strFASHdr As String
        Dim strFASDet As String
        Dim strDelXML As String
        Dim strLdgrDelXML As String
        Dim strRetVal() As String
        Dim strResult() As String
        Dim strLdgrXML As String
        Dim strMsgCode As String
        Try
            strTxnFlg = "N"
            dsTranMst = New DataSet
            dsTranDet = New DataSet
            strRes = New String(2) {}
            strRetVal = New String(2) {}
            strResult = New String(2) {}
            strFASHdr = ""
            strFASDet = ""
            ' The XML is parsed again so this method works on exactly what FnConfirm received, not
            ' on state left by earlier validation.
            Call objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnId = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            StrVchId = ""
            ' The key uses the FASTxnID shown on screen, which is still "0" for a new record. The
            ' NC/GC branch below rebuilds it once the group id exists.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal &= dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""

            ' The copy is reduced so its first table is the header. Every builder reads
            ' dsTranMst.Tables(0).Rows(0) as that header row.
            dsTranMst = dsOM.Copy()
            ' The grid's detail rows arrive as XML in TBLCONTROL and become the detail dataset
            ' that all builders loop over.
            dsTranDet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml"), "")
            dsTranMst.Tables.Remove("INT_tMiscTxnDet")
            dsTranMst.Tables.Remove("TBLCONTROLDEF")
            dsTranMst.Tables.Remove("TBLCONTROL")
            dsTranMst.Tables.Remove("TBLOMTASK")

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strResult = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                ' With "0" the save is treated as approved at once: stamped by "Auto" with the
                ' login time, and the FAS header and detail XML are built now so the ledger
                ' posting can include them.
                If strResult(0) = "0" Then
                    Call FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "Auto")
                    Call FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                    Call FnAssignToDS(dsTranMst, "APPROVE", "Y")
                    Call FnAssignToDS(dsTranMst, "REJECT", "N")
                    Call FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")
                    ' FnInitDSForFAS must precede FnBuildFASRecs, and FnInitFASDS must precede
                    ' FnBuildFASDet, because the builders add rows to datasets that those calls
                    ' recreate empty.
                    Call FnInitDSForFAS()
                    strFASHdr = FnBuildFASRecs(dsTranMst, dsTranDet)
                    Call FnInitFASDS()
                    strFASDet = FnBuildFASDet(dsTranMst, dsTranDet)
                Else
                    ' FnAssignToDS ignores empty values, so these two lines only make sure the
                    ' columns exist. Any approver values already in the header are kept.
                    Call FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "")
                    Call FnAssignToDS(dsTranMst, "LSTAPPRVDDT", "")
                    Call FnAssignToDS(dsTranMst, "APPROVE", "N")
                    Call FnAssignToDS(dsTranMst, "REJECT", "N")
                    Call FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")
                End If

                ' Creator stamps apply to both the auto-approved and the pending NC/GC cases.
                Call FnAssignToDS(dsTranMst, "CRTDBY", strUsrID)
                Call FnAssignToDS(dsTranMst, "CRTDDT", strLogDtTime)

            ElseIf strOPRTN = "MC" Then
                ' A modify is always sent back for approval: it records the modifier and clears
                ' the approve flag.
                Call FnAssignToDS(dsTranMst, "LSTMODBY", strUsrID)
                Call FnAssignToDS(dsTranMst, "LSTMODDT", strLogDtTime)
                Call FnAssignToDS(dsTranMst, "APPROVE", "N")
                Call FnAssignToDS(dsTranMst, "REJECT", "N")
                Call FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")
            ElseIf strOPRTN = "A" Then
                ' Approval stamps the approving user and time, then builds the FAS XML that is
                ' posted with the ledger entries.
                Call FnAssignToDS(dsTranMst, "APPROVE", "Y")
                Call FnAssignToDS(dsTranMst, "REJECT", "N")
                Call FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")
                Call FnAssignToDS(dsTranMst, "LSTAPPRVDBY", strUsrID)
                Call FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                Call FnInitDSForFAS()
                strFASHdr = FnBuildFASRecs(dsTranMst, dsTranDet)
                Call FnInitFASDS()
                strFASDet = FnBuildFASDet(dsTranMst, dsTranDet)
            End If

            ' The order is required. The header builder sets strIGrp; the detail builder assigns
            ' serials and transaction ids and sets intFinVal; the ledger builder reads all three
            ' from the other two.
            Call FnInitializesDS()
            strMiscHdr = FnBuildMiscTxnHdrDS(dsTranMst, dsTranDet)
            strMiscDet = FnBuildMiscTxnDetDS(dsTranMst, dsTranDet)
            strLdgrXML = FnBuildHdrDS(dsTranMst, dsTranDet)

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' The transaction opens only now, after all lookups and sequence numbers are done,
                ' and the flag tells the Catch block to roll it back.
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                strRes = objDAL.FnInsertMiscTran(strUnqID, strMiscHdr, strMiscDet, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)
                If strRes(0) = "-1" Then
                    If strOPRTN = "NC" Then
                        Call FnInsertOffiNoteAttch(strMiscHdr, strMnuID, AllowOverride)
                    End If
                    ' The key is rebuilt with the group id just generated. For example, group 1205
                    ' on IBT "0" gives "0|1205|" plus the business date, which is the key the
                    ' pending entry is stored under below.
                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & strIGrp & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                    ' The generated id is written into dsOM so the reply and the pending-entry XML
                    ' both carry it.
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = strIGrp
                    ' Every grid row is marked "U" so that a later modify of this record treats
                    ' these rows as existing ones.
                    Call FnAssignToDS(dsTranDet, "GrdRecStatus", "U")
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    StrErrMsg = strRes(1)
                    ' Message P023 is filled with the new group id so the user sees which number
                    ' was created.
                    strMsgs = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strIGrp, _
                                objTTDepr.FNReadResource("P023", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs, "")
                    objILP.ScrXmlCaption = XMLCaption
                    ' Ledger entries for source "MT" are posted. When the record was
                    ' auto-approved, the FAS header and detail XML are posted with them; otherwise
                    ' both strings are empty.
                    strRes = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    ' After a draft-based confirm posts successfully, the draft is deleted. If the
                    ' delete returns "0", P027 is added and that "0" leads to a rollback below.
                    If strOPRTN = "GC" And strRes(0) = "-1" Then
                        strRes = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        If strRes(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, _
                                        "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                        Else
                            strRes(1) = StrErrMsg
                        End If
                    ElseIf strRes(0) <> "-1" Then
                        StrErrMsg = strRes(1)
                    End If
                Else
                    StrErrMsg = strRes(1)
                End If
            ElseIf strOPRTN = "MC" Then
                ' Rows removed in the grid arrive as a bare fragment. It is wrapped in a
                ' NewDataSet root so it parses, and it is then turned into ledger rows that undo
                ' those entries.
                If dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") = "" Then
                    strDelXML = ""
                    strLdgrDelXML = ""
                Else
                    strDelXML = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") & "</NewDataSet>"
                    strLdgrDelXML = FnBuildDelXMl(dsTranMst, objTTDepr.FnXMLToDS(strDelXML, ""))
                End If

                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ' The modify passes both the rebuilt detail XML and the deleted-row XML to the
                ' data layer in the same transaction.
                strRes = objDAL.FnModifyMiscTran(strUnqID, strMiscHdr, strMiscDet, strDelXML, strMnuID, strOPRTN, strLang, Xmlstr)
                If strRes(0) = "-1" Then
                    StrErrMsg = strRes(1)
                    If strOPRTN = "MC" Then
                        Call FnInsertOffiNoteAttch(strMiscHdr, strMnuID, AllowOverride)
                    End If
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    objILP.ScrXmlCaption = XMLCaption
                    ' The ledger call receives the delete XML too, so removed rows are reversed
                    ' while new and changed rows are posted.
                    strRes = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, strLdgrDelXML, strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    If strRes(0) <> "-1" Then
                        StrErrMsg = strRes(1)
                    End If
                Else
                    StrErrMsg = strRes(1)
                End If

            ElseIf strOPRTN = "R" Then
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ' The pending entry is marked rejected first. If that does not return "-1", strRes
                ' keeps its empty initial slots, and the check below rolls back.
                strRetVal = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)

                If strRetVal(0) = "-1" Then
                    strRes = objDAL.FnRejectMiscTran(strUnqID, strMiscHdr, strMiscDet, "", strMnuID, strOPRTN, strLang, Xmlstr)
                    StrErrMsg = strRes(1)
                End If
            ElseIf strOPRTN = "A" Then
                strMsgs = ""
                strDelXML = ""
                With objUnAuth
                    objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    strTxnFlg = "Y"
                    ' FnApprove returns "1" to continue. "2" is reported with P014 but then
                    ' treated as success; "3", "4" and "5" only pick a message, and their non "-1"
                    ' codes lead to a rollback.
                    strRes = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)
                    If strRes(0) = "1" Then
                        If strOPRTN = "A" Then
                            Call FnInsertOffiNoteAttch(strMiscHdr, strMnuID, AllowOverride)
                        End If
                        strRes = objDAL.FnApproveMiscTran(strUnqID, strMiscHdr, strMiscDet, strDelXML, strMnuID, strOPRTN, strLang, Xmlstr)
                        If strRes(0) = "-1" Then
                            StrErrMsg = strRes(1)
                            objILP.ScrXmlCaption = XMLCaption
                            strRes = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                        End If
                        ' Slot 0 here comes from the ledger post, or from FnApproveMiscTran if
                        ' that failed first. Slot 2 of the ledger result, when not "0", fills the
                        ' P042 message.
                        If strRes(0) = "-1" Then
                            strMsgs = ""
                            If strRes(2) <> "0" Then
                                strMsgs = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strRes(2).ToString, _
                                  objTTDepr.FNReadResource("P042", strLang, "MSG"))
                            End If
                            ' The pending entry is removed after posting. Its result decides
                            ' commit or rollback, and the message is P003 on success and E002
                            ' otherwise.
                            strRes = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                            If strRes(0) = "-1" Then
                                strMsgCode = "P003"
                            Else
                                strMsgCode = "E002"
                            End If
                        Else
                            StrErrMsg = strRes(1)
                        End If
                    ElseIf strRes(0) = "2" Then
                        strMsgCode = "P014"
                        strRes(0) = "-1"
                    ElseIf strRes(0) = "3" Then
                        strMsgCode = "P007"
                    ElseIf strRes(0) = "4" Then
                        strMsgCode = "V040"
                    ElseIf strRes(0) = "5" Then
                        strMsgCode = "P008"
                    End If
                End With
                ' If FnApprove returned a code not handled above, strMsgCode stays Nothing. VB
                ' compares Nothing equal to "", so no message is added.
                If strMsgCode <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgCode, "PROCESS", objTTDepr.FNReadResource(strMsgCode, strLang, "MSG"), "")
                    If strMsgs <> "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                    End If
                End If
            End If

            ' After a successful insert or modify, FnChkApprv is asked again. On "-1" the whole
            ' current dsOM, with the new id, is stored as a pending entry; any other answer counts
            ' as success with nothing queued.
            If strRes(0) = "-1" And (strOPRTN = "NC" Or strOPRTN = "GC" Or strOPRTN = "MC") Then
                strRes = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strRes(0) = "-1" Then
                    strRes = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)
                    If strRes(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, _
                         "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    strRes(0) = "-1"
                End If
            End If

            ' A single outcome in slot 0 decides commit or rollback, so a failure in any step
            ' above, including the pending-entry write, undoes all writes of this save.
            If strRes(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                strRetVal(0) = "-1"
                strRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                strRetVal(0) = "0"
                strRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strRetVal
        Catch ex As Exception
            ' Rollback runs only if a transaction was begun; before that point the flag is still
            ' "N" from the start of this method.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Builds the one-row MiscTxnHdr XML for the data layer. For NC/GC it also generates the group
    ''' id into strIGrp, and the FnBuild methods called after it read strIGrp.
    ''' </summary>
    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim strMiscHdr As String
        Dim drNewRow As DataRow
        Dim dsTxnID As DataSet
        Dim dsFetchKeys As DataSet
        Try

            dsTxnID = New DataSet
            dsFetchKeys = New DataSet

            ' dsMiscHdr was just recreated by FnInitializesDS, so the row added here is row 0,
            ' which the With block fills.
            drNewRow = dsMiscHdr.Tables("MiscTxnHdr").NewRow()
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(drNewRow)

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strTxnId = ""
                ' A new or draft record takes the next "IGRP" number for this branch; modify,
                ' approve and reject reuse the id already on the header.
                strIGrp = FnSetAutoNum("IGRP", strBrId)
            ElseIf strOPRTN = "MC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                dsFetchKeys = objDAL.FnFetchKeyDet(strUnqID, dsTranMst.Tables(0).Rows(0).Item("FASTxnID"))
                strTxnId = ""
                strIGrp = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
            End If

            With dsMiscHdr.Tables(0).Rows(0)
                .Item("OprBrID") = strBrId
                .Item("IBTNo") = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                .Item("InsGrpID") = strIGrp
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                .Item("TXTtrBrID") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TXTtrBrID")
                .Item("TXTTrnACNo") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TXTTrnACNo")
                .Item("TXTCHQSlNo") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TXTCHQSlNo")
                .Item("TXTCHQNo") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TXTCHQNo")
                .Item("TTDCHQDt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TTDCHQDt")
                .Item("TXTInFavour") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TXTInFavour")
                .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")
                .Item("JVNo") = ""
                ' FASTxnID and InsGrpID both carry the group id, so the same number identifies the
                ' voucher and its group.
                .Item("FASTxnID") = strIGrp
                .Item("TxnID") = ""
                .Item("Attach") = dsTranMst.Tables(0).Rows(0).Item("Attach")

                ' Each tag copies only the audit columns it stamped on the header copy; columns
                ' left unset go out as DBNull.
                If strOPRTN = "NC" Or strOPRTN = "GC" Then
                    .Item("Approve") = dsTranMst.Tables(0).Rows(0).Item("Approve")
                    .Item("Reject") = dsTranMst.Tables(0).Rows(0).Item("Reject")
                    .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0).Item("SendToEdit")
                    .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0).Item("CrtdDt")
                    .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0).Item("CrtdBy")
                    .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdDt")
                    .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdBy")
                    ' "I" marks the header as an insert and "U" as an update. Approve and reject
                    ' set no status here.
                    .Item("GrdRecStatus") = "I"
                ElseIf strOPRTN = "MC" Then
                    .Item("LstModDt") = dsTranMst.Tables(0).Rows(0).Item("LstModDt")
                    .Item("LstModBy") = dsTranMst.Tables(0).Rows(0).Item("LstModBy")
                    .Item("Reject") = dsTranMst.Tables(0).Rows(0).Item("Reject")
                    .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0).Item("SendToEdit")
                    .Item("GrdRecStatus") = "U"
                ElseIf strOPRTN = "A" Then
                    .Item("Approve") = dsTranMst.Tables(0).Rows(0).Item("Approve")
                    .Item("Reject") = dsTranMst.Tables(0).Rows(0).Item("Reject")
                    .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0).Item("SendToEdit")
                    .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdDt")
                    .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdBy")
                ElseIf strOPRTN = "R" Then
                    .Item("Reject") = "Y"
                End If

            End With
            dsMiscHdr.DataSetName = "NewDataSet"
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"

            strMiscHdr = objTTDepr.FnXMLInAttrFrmt(dsMiscHdr)
            Return strMiscHdr
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds MiscTxnDet XML with one row per grid row. It numbers new rows after the highest
    ''' existing or deleted serial, generates a transaction id for rows without one, and writes both
    ''' back into dsTranDet so later builders and the returned grid see the same values.
    ''' </summary>
    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim drNewRow As DataRow
        Dim strOprID As String
        Dim strMiscDet As String
        Dim strPrdID As String
        Dim strGLHeadID As String
        Dim strTxnType As String
        Dim strPrdType As String
        Dim dsOprnId As DataSet
        Dim dsBusnsOprtnDet As DataSet
        Dim dsDelRows As DataSet
        Dim intCount, intRow As Integer
        Dim intMaxInsGRPSlNo As Integer
        Try
            dsBusnsOprtnDet = New DataSet
            dsOprnId = New DataSet
            dsDelRows = New DataSet
            intMaxInsGRPSlNo = 0
            ' Rows with a blank serial are skipped here; they are the new rows numbered below.
            For intRow = 0 To dsTranDet.Tables(0).Rows.Count - 1
                If Trim(dsTranDet.Tables(0).Rows(intRow).Item("TxnInsGrpSlNo")) <> "" Then
                    If CInt(dsTranDet.Tables(0).Rows(intRow).Item("TxnInsGrpSlNo")) > intMaxInsGRPSlNo Then
                        intMaxInsGRPSlNo = CInt(dsTranDet.Tables(0).Rows(intRow).Item("TxnInsGrpSlNo"))
                    End If
                End If
            Next
            intRow = 0
            ' Deleted rows count too, so a new row never reuses the serial of a row removed in
            ' this edit. For example, grid serials 1 and 3 plus deleted 4 give a maximum of 4, and
            ' two new rows get 5 and 6.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows")) <> "" Then
                ' here get entire delete xml and get max instlmntslno for adding new rows.
                dsDelRows = objTTDepr.FnXMLToDS("<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") & "</NewDataSet>", "")
                For intRow = 0 To dsDelRows.Tables(0).Rows.Count - 1
                    ' Deleted rows are expected to carry a numeric serial; CInt raises an error on
                    ' a blank one.
                    If CInt(dsDelRows.Tables(0).Rows(intRow).Item("TxnInsGrpSlNo")) > intMaxInsGRPSlNo Then
                        intMaxInsGRPSlNo = CInt(dsDelRows.Tables(0).Rows(intRow).Item("TxnInsGrpSlNo"))
                    End If
                Next
            End If
            ' The maximum is kept before any new number is assigned, and FnBuildHdrDS continues
            ' from it.
            intFinVal = intMaxInsGRPSlNo
            For intCount = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drNewRow = dsMiscDet.Tables("MiscTxnDet").NewRow()
                dsMiscDet.Tables("MiscTxnDet").Rows.Add(drNewRow)

                strPrdID = dsTranDet.Tables(0).Rows(intCount).Item("PrdID")
                strGLHeadID = dsTranDet.Tables(0).Rows(intCount).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(intCount).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intCount).Item("OptnTypeID")
                ' On the first row a non-blank BOID becomes the operation id directly. The credit
                ' lookup still runs because its second table supplies the product type read below.
                If intCount = 0 Then
                    If Trim(dsTranDet.Tables(0).Rows(intCount).Item("BOID")) <> "" Then
                        strOprID = dsTranDet.Tables(0).Rows(intCount).Item("BOID")
                        dsOprnId = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                    ElseIf dsTranDet.Tables(0).Rows(intCount).Item("TxnType") = "Credit" Then
                        dsOprnId = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                        strOprID = dsOprnId.Tables(0).Rows(0).Item("OprtnId")
                    Else
                        dsOprnId = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
                        strOprID = dsOprnId.Tables(0).Rows(0).Item("OprtnId")
                    End If
                Else
                    If dsTranDet.Tables(0).Rows(intCount).Item("TxnType") = "Credit" Then
                        dsOprnId = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                        strOprID = dsOprnId.Tables(0).Rows(0).Item("OprtnId")
                    Else
                        dsOprnId = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
                        strOprID = dsOprnId.Tables(0).Rows(0).Item("OprtnId")
                    End If
                End If
                ' The product type picks the sequence used for new transaction ids: a type "X"
                ' draws from purpose "XTXN".
                strPrdType = dsOprnId.Tables(1).Rows(0).Item("PrdType")
                ' Operation details come from the product, GL head, side ("Debit" becomes "D", any
                ' other value "C"), operation id and option type id; table 0 row 0 supplies
                ' OptnType and OptnId.
                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGLHeadID, IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)
                With dsMiscDet.Tables(0).Rows(intCount)
                    'Authorised when such record be added then get max+1 else retain
                    If Trim(dsTranDet.Tables(0).Rows(intCount).Item("TxnInsGrpSlNo")) = "" Then
                        ' The new serial is stored both in the output row and back in dsTranDet,
                        ' and the running maximum moves up by one for the next new row.
                        .Item("TxnInsGrpSlNo") = intMaxInsGRPSlNo + 1
                        dsTranDet.Tables(0).Rows(intCount).Item("TxnInsGrpSlNo") = intMaxInsGRPSlNo + 1
                        intMaxInsGRPSlNo = intMaxInsGRPSlNo + 1
                    Else
                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(intCount).Item("TxnInsGrpSlNo")
                    End If
                    If Trim(dsTranDet.Tables(0).Rows(intCount).Item("TxnIDHdr")) = "" Then
                        ' A row without a transaction id gets a fresh sequence value, written back
                        ' as TxnIDHdr so the ledger and delete builders reuse the same id.
                        dsTranDet.Tables(0).Rows(intCount).Item("TxnIDHdr") = FnSetAutoNum(strPrdType & "TXN", strBrId)
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(intCount).Item("TxnIDHdr")
                    Else
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(intCount).Item("TxnIDHdr")
                    End If
                    .Item("BrId") = dsTranDet.Tables(0).Rows(intCount).Item("BrID")
                    .Item("PrdId") = dsTranDet.Tables(0).Rows(intCount).Item("PrdID")
                    .Item("AcctId") = dsTranDet.Tables(0).Rows(intCount).Item("AcctID")
                    .Item("GlHeadId") = dsTranDet.Tables(0).Rows(intCount).Item("GlHeadID")
                    ' Only the exact text "Credit" gives the credit operation type; any other
                    ' value gives the debit one.
                    If dsTranDet.Tables(0).Rows(intCount).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                    Else
                        .Item("OprType") = "MISCTRANDR"
                    End If
                    .Item("OprID") = strOprID
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intCount).Item("OptnTypeID")
                    .Item("OptnID") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnId")
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(intCount).Item("TxnType") = "Debit", "D", "C")
                    ' The amount column follows the side: "Debit" takes DrAmt, and any other value
                    ' takes CrAmt.
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(intCount).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intCount).Item("DrAmt"), dsTranDet.Tables(0).Rows(intCount).Item("CrAmt"))
                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(intCount).Item("TxnCyID")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(intCount).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intCount).Item("Narration")
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    ' On a new confirm every row is an insert ("NI"). Other tags pass the grid's
                    ' own status through, and FnBuildHdrDS treats "MI" and "NI" as inserts.
                    If strOPRTN = "NC" Then
                        .Item("GrdRecStatus") = "NI"
                    Else
                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(intCount).Item("GrdRecStatus")
                    End If
                End With
            Next

            dsMiscDet.DataSetName = "NewDataSet"
            ' The table name becomes the element name in the attribute-format XML, so it is set
            ' just before serialising.
            dsMiscDet.Tables(0).TableName = "MiscTxndet"

            strMiscDet = objTTDepr.FnXMLInAttrFrmt(dsMiscDet)
            Return strMiscDet
        Catch ex As Exception
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Builds the ledger posting XML as one Ledger element per grid row, each holding a HeaderLdgr
    ''' row and a DetailLdgr row linked by HdrUnqID. It depends on strIGrp, intFinVal and the TxnIDs
    ''' in dsMiscDet, so it must run after both MiscTxn builders.
    ''' </summary>
    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim strLdgrXML As String
        Dim drNewRow As DataRow
        Dim intCount As Integer = 0
        Dim strOprID As String
        Dim strTxnType As String
        Dim strLdgr As String
        Dim strPrdID As String
        Dim strGlId As String
        Dim dsCrOprnID, dsCrOprID, dsDrOprID, dsSubLdgr, dsDrOprnID As DataSet
        Dim intSetNo As Integer
        Dim intMaxNo As Integer
        Try
            intSetNo = 0
            dsSubLdgr = New DataSet
            dsCrOprID = New DataSet
            dsDrOprID = New DataSet
            dsCrOprnID = New DataSet
            dsDrOprnID = New DataSet
            ' The ledger serial counter continues from the highest serial found before new rows
            ' were numbered.
            intMaxNo = intFinVal
            ' Created col
            dsOwnDet.Tables("DetailLdgr").Columns.Add("BRDID", Type.GetType("System.String"))
            For intCount = 0 To dsTranDet.Tables(0).Rows.Count - 1
                'Parent A/c Hdr DS
                drNewRow = dsOwnHdr.Tables("HeaderLdgr").NewRow()
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drNewRow)

                ' Both operation lookups run for every row because the credit and debit branches
                ' below choose between them. dsCrOprID holds the MISCTRANCR lookup and dsDrOprID the
                ' MISCTRANDR one.
                dsCrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(intCount).Item("PrdID"))
                dsDrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(intCount).Item("PrdID"))
                ' dsCrOprnID holds the MISCTRANCR operation and dsDrOprnID the MISCTRANDR operation.
                ' They supply the contra operation on the detail row.
                dsCrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsDrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")

                ' The ledger name comes from the product type in the credit lookup's second table,
                ' and the same value fills Ldgr on both rows.
                strLdgr = dsCrOprID.Tables(1).Rows(0).Item("PrdType")
                With dsOwnHdr.Tables(0).Rows(intSetNo)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(intCount).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intCount).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intCount).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    ' The transaction id is taken from the MiscTxnDet row at the same index, so
                    ' both outputs name the same transaction.
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(intCount).Item("TxnID")
                    .Item("FASTxnID") = strIGrp
                    .Item("InsGrpID") = strIGrp
                    .Item("TTNDAcctlsas") = dsTranDet.Tables(0).Rows(intCount).Item("TTNDAcctlsas")
                    .Item("JVNo") = ""
                    If dsTranDet.Tables(0).Rows(intCount).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        ' A blank BOID means the looked-up operation for that side is used;
                        ' otherwise the BOID on the row wins.
                        If Trim(dsTranDet.Tables(0).Rows(intCount).Item("BOID")) = "" Then
                            .Item("OprID") = dsCrOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intCount).Item("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(intCount).Item("BOID")) = "" Then
                            .Item("OprID") = dsDrOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intCount).Item("BOID")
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

                        ' In a modify, rows added on screen are inserts stamped with the modifier
                        ' as creator; other rows are updates.
                        If dsTranDet.Tables(0).Rows(intCount).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intCount).Item("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"
                            .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0).Item("LstModDt")
                            .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0).Item("LstModBy")
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If

                        ' For MC the creator columns end up holding the modifier and modify time
                        ' in both branches above.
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
                        ' On approval the ledger rows record the approver as creator.
                        .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdDt")
                        .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdBy")
                        .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdDt")
                        .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdBy")
                    End If
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intCount).Item("TxnCyID")
                    ' HdrUnqID is the 1-based row position, and the detail row sets the same
                    ' value, which pairs header and detail inside each Ledger element.
                    .Item("HdrUnqID") = intCount + 1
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
                'Main tbl
                dsOwnHdr.DataSetName = "NewDataSet"
                ' Only the inner rows of the serialised NewDataSet are kept, so header and detail
                ' can share one wrapping NewDataSet in the Ledger element. Appending to the
                ' unassigned string starts from empty.
                strLdgrXML = strLdgrXML & "<Ledger><NewDataSet>" & WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")
                'Sub A/c DS
                drNewRow = dsOwnDet.Tables("DetailLdgr").NewRow()
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drNewRow)
                strPrdID = dsTranDet.Tables(0).Rows(intCount).Item("PrdID")
                strGlId = dsTranDet.Tables(0).Rows(intCount).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(intCount).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intCount).Item("OptnTypeID")
                strOprID = dsOwnHdr.Tables(0).Rows(intSetNo).Item("OprID")
                ' The option lookup uses the operation id just stored on the header row, so a BOID
                ' override also selects its options. Table 1 supplies the settlement id and name.
                dsSubLdgr = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGlId, IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)
                With dsOwnDet.Tables(0).Rows(intSetNo)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsSubLdgr.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intCount).Item("OptnTypeID")
                    .Item("OptnName") = dsSubLdgr.Tables(0).Rows(0).Item("OptnName")
                    .Item("OptnID") = dsTranDet.Tables(0).Rows(intCount).Item("GLHeadID")
                    .Item("SetlmntID") = dsSubLdgr.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsSubLdgr.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intCount).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intCount).Item("DrAmt"), dsTranDet.Tables(0).Rows(intCount).Item("CrAmt"))
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(intCount).Item("TxnID")
                    .Item("FASTxnID") = strIGrp
                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        .Item("GrdRecStatus") = "I"
                    ElseIf strOPRTN = "MC" Then
                        If dsTranDet.Tables(0).Rows(intCount).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intCount).Item("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If
                    End If
                    .Item("TokenNo") = 0

                    ' For a "BRS" ledger, rows being inserted get a new BRDID from that ledger's
                    ' sequence; other rows leave it empty.
                    If strLdgr = "BRS" Then
                        If dsTranDet.Tables(0).Rows(intCount).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intCount).Item("GrdRecStatus") = "NI" Then
                            .Item("BRDID") = FnSetAutoNum(strLdgr, strBrId)
                        End If
                    End If

                    ' When the first grid row has a BOID, every later row uses that BOID as its
                    ' contra operation, and the first row takes the opposite side's operation.
                    ' Otherwise each row takes the opposite side: a credit row gets the debit
                    ' operation's id.
                    If Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "" Then
                        If intCount <> 0 Then
                            ' Credit then set debit (if other then first set contra else give to later)
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        Else
                            If strTxnType = "Credit" Then
                                .Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0).Item("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0).Item("OprtnId")
                            End If
                        End If
                    Else
                        If strTxnType = "Credit" Then
                            .Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0).Item("OprtnId")
                        End If
                    End If
                    .Item("TxnBrID") = ""
                    .Item("TxnPrdID") = ""
                    .Item("TxnACNo") = ""
                    .Item("TxnJVNo") = ""
                    .Item("TXTtrBrID") = dsTranMst.Tables(0).Rows(0).Item("TXTtrBrID")
                    .Item("TXTTrnACNo") = dsTranMst.Tables(0).Rows(0).Item("TXTTrnACNo")
                    .Item("TXTCHQSlNo") = dsTranMst.Tables(0).Rows(0).Item("TXTCHQSlNo")
                    .Item("TXTCHQNo") = dsTranMst.Tables(0).Rows(0).Item("TXTCHQNo")
                    .Item("TTDCHQDt") = dsTranMst.Tables(0).Rows(0).Item("TTDCHQDt")
                    .Item("TXTInFavour") = dsTranMst.Tables(0).Rows(0).Item("TXTInFavour")
                    .Item("TxnChqNo") = ""
                    .Item("TxnChqDt") = ""
                    .Item("TxnDraweeBnk") = ""
                    .Item("TxnDraweeBrn") = ""
                    .Item("TxnInFavourof") = ""
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(intCount).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intCount).Item("Narration")
                    .Item("HdrUnqID") = intCount + 1

                    ' InsGrpSlNo reuses the serial that FnBuildMiscTxnDetDS already wrote into
                    ' dsTranDet, keeping ledger rows aligned with MiscTxnDet rows.
                    If dsTranDet.Tables(0).Rows(intCount).Item("TxnInsGrpSlNo") = " " Then
                        .Item("InsGrpSlNo") = intMaxNo + 1
                        intMaxNo = intMaxNo + 1
                    Else
                        .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intCount).Item("TxnInsGrpSlNo")
                    End If
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strLdgr
                    .Item("TxnType") = IIf(strTxnType = "Debit", "D", "C")
                End With
                dsOwnDet.DataSetName = "NewDataSet"
                strLdgrXML = strLdgrXML & WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                ' Each row's XML is closed before the work rows are removed, so the next pass
                ' again builds row 0 in empty tables.
                strLdgrXML = strLdgrXML & "</NewDataSet></Ledger>"
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next
            Return strLdgrXML
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds ledger XML that reverses rows deleted during a modify. It has the same Ledger shape
    ''' as FnBuildHdrDS, but both rows are marked "WH", ids come from the deleted row and the
    ''' header, and value date and HdrUnqID are blank.
    ''' </summary>
    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim strLdgrDelXML As String
        Dim drNewRow As DataRow
        Dim intCount As Integer = 0
        Dim strOprID As String
        Dim strTxnType As String
        Dim strLdgr As String
        Dim strPrdID As String
        Dim strGlId As String
        Dim dsCrOprnID, dsCrOprID, dsDrOprID, dsSubLdgr, dsDrOprnID As DataSet
        Dim intSetNo As Integer
        Try
            intSetNo = 0
            dsSubLdgr = New DataSet
            dsCrOprID = New DataSet
            dsDrOprID = New DataSet
            dsCrOprnID = New DataSet
            dsDrOprnID = New DataSet
            ' The deleted rows here come from TranDet_DelRows, so their columns must match the
            ' grid's: PrdID, BOID, TxnIDHdr, TxnInsGrpSlNo and the amount columns.
            For intCount = 0 To dsTranDet.Tables(0).Rows.Count - 1
                'Parent A/c Hdr DS
                drNewRow = dsOwnHdr.Tables("HeaderLdgr").NewRow()
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drNewRow)

                dsCrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(intCount).Item("PrdID"))
                dsDrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(intCount).Item("PrdID"))
                dsCrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsDrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")

                strLdgr = dsCrOprID.Tables(1).Rows(0).Item("PrdType")
                With dsOwnHdr.Tables(0).Rows(intSetNo)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(intCount).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intCount).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intCount).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    ' The deleted row keeps its original transaction id so the ledger can find the
                    ' entries to reverse.
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intCount).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    If dsTranDet.Tables(0).Rows(intCount).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(intCount).Item("BOID")) = "" Then
                            .Item("OprID") = dsCrOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intCount).Item("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(intCount).Item("BOID")) = "" Then
                            .Item("OprID") = dsDrOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intCount).Item("BOID")
                        End If
                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                    ' "WH" is the status both rows of a deleted entry carry for the ledger poster.
                    .Item("GrdRecStatus") = "WH"
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intCount).Item("TxnCyID")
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
                'Main tbl
                dsOwnHdr.DataSetName = "NewDataSet"
                strLdgrDelXML = strLdgrDelXML & "<Ledger><NewDataSet>" & WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")
                'Sub A/c DS
                drNewRow = dsOwnDet.Tables("DetailLdgr").NewRow()
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drNewRow)
                strPrdID = dsTranDet.Tables(0).Rows(intCount).Item("PrdID")
                strGlId = dsTranDet.Tables(0).Rows(intCount).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(intCount).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intCount).Item("OptnTypeID")
                strOprID = dsOwnHdr.Tables(0).Rows(intSetNo).Item("OprID")
                dsSubLdgr = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGlId, IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)
                With dsOwnDet.Tables(0).Rows(intSetNo)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsSubLdgr.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intCount).Item("OptnTypeID")
                    .Item("OptnName") = dsSubLdgr.Tables(0).Rows(0).Item("OptnName")
                    .Item("OptnID") = dsSubLdgr.Tables(0).Rows(0).Item("OptnId")
                    .Item("SetlmntID") = dsSubLdgr.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsSubLdgr.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intCount).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intCount).Item("DrAmt"), dsTranDet.Tables(0).Rows(intCount).Item("CrAmt"))
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intCount).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("GrdRecStatus") = "WH"
                    .Item("TokenNo") = 0
                    If Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "" Then
                        If intCount <> 0 Then
                            ' Credit then set debit (if other then first set contra else give to later)
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        Else
                            If strTxnType = "Credit" Then
                                .Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0).Item("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0).Item("OprtnId")
                            End If
                        End If
                    Else
                        If strTxnType = "Credit" Then
                            .Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0).Item("OprtnId")
                        End If
                    End If
                    .Item("TxnBrID") = ""
                    .Item("TxnPrdID") = ""
                    .Item("TxnACNo") = ""
                    .Item("TxnJVNo") = ""
                    .Item("TXTtrBrID") = dsTranMst.Tables(0).Rows(0).Item("TXTtrBrID")
                    .Item("TXTTrnACNo") = dsTranMst.Tables(0).Rows(0).Item("TXTTrnACNo")
                    .Item("TXTCHQSlNo") = dsTranMst.Tables(0).Rows(0).Item("TXTCHQSlNo")
                    .Item("TXTCHQNo") = dsTranMst.Tables(0).Rows(0).Item("TXTCHQNo")
                    .Item("TTDCHQDt") = dsTranMst.Tables(0).Rows(0).Item("TTDCHQDt")
                    .Item("TXTInFavour") = dsTranMst.Tables(0).Rows(0).Item("TXTInFavour")
                    .Item("TxnChqNo") = ""
                    .Item("TxnChqDt") = ""
                    .Item("TxnDraweeBnk") = ""
                    .Item("TxnDraweeBrn") = ""
                    .Item("TxnInFavourof") = ""
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    .Item("ValueDt") = ""
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intCount).Item("Narration")
                    .Item("HdrUnqID") = ""
                    ' The original serial is reused so the reversal targets the same group line.
                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intCount).Item("TxnInsGrpSlNo")
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strLdgr
                End With
                dsOwnDet.DataSetName = "NewDataSet"
                strLdgrDelXML = strLdgrDelXML & WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strLdgrDelXML = strLdgrDelXML & "</NewDataSet></Ledger>"
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next
            Return strLdgrDelXML
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns a dataset with the same schema as the input that holds only rows whose TxnType
    ''' equals the filter. The schema is copied through its XML text, and each matching row is
    ''' loaded from its item array.
    ''' </summary>
    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet
        Dim drCollc() As Object
        Dim dsTemp As New DataSet
        Dim dsStruct As New DataSet
        Dim dt As New DataTable
        Dim drDetailNew() As Object
        Dim intCount As Integer
        Dim drSelDet As DataRow = dt.NewRow()
        dsStruct = dsTranDet.Copy()
        Dim tsr As Object = New IO.StringReader(dsStruct.GetXmlSchema.ToString)
        dsTemp.ReadXmlSchema(tsr)
        If dsStruct.Tables(0).DefaultView.Count <> 0 Then
            dt = dsStruct.Tables(0).Copy
        End If
        drCollc = dsStruct.Tables(0).Select("TxnType = '" & strFilterTyp & "'")
        For intCount = 0 To drCollc.Length - 1
            drDetailNew = drCollc(intCount).ItemArray
            dsTemp.Tables(0).LoadDataRow(drDetailNew, False)
        Next
        Return dsTemp
    End Function

    ''' <summary>
    ''' Recreates the four builder datasets empty, so rows from an earlier save on this instance
    ''' never leak into the next build.
    ''' </summary>
    Private Function FnInitializesDS()
        Try
            Call FnInitMiscHdrDS()
            Call FnInitMiscDetDS()
            Call FnInitOwnHdrDS()
            Call FnInitOwnDetlDS()
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Defines the HeaderLdgr work table. Every column is a string, so values such as serials and
    ''' ids are written as text.
    ''' </summary>
    Private Function FnInitOwnHdrDS()
        Try
            dsOwnHdr = New DataSet
            dsOwnHdr.Tables.Add("Table")
            dsOwnHdr.Tables(0).TableName = "HeaderLdgr"
            Dim dcColls As DataColumnCollection = dsOwnHdr.Tables(0).Columns
            With dcColls
                .Add("BrID", Type.GetType("System.String"))
                .Add("PrdID", Type.GetType("System.String"))
                .Add("AcctID", Type.GetType("System.String"))
                .Add("OprBrID", Type.GetType("System.String"))
                .Add("TxnID", Type.GetType("System.String"))
                .Add("FASTxnID", Type.GetType("System.String"))
                .Add("GrdRecStatus", Type.GetType("System.String"))
                .Add("InsGrpID", Type.GetType("System.String"))
                .Add("JVNo", Type.GetType("System.String"))
                .Add("TXTtrBrID", Type.GetType("System.String"))
                .Add("TXTTrnACNo", Type.GetType("System.String"))
                .Add("TXTCHQSlNo", Type.GetType("System.String"))
                .Add("TXTCHQNo", Type.GetType("System.String"))
                .Add("TTDCHQDt", Type.GetType("System.String"))
                .Add("TXTInFavour", Type.GetType("System.String"))
                .Add("OprType", Type.GetType("System.String"))
                .Add("OprID", Type.GetType("System.String"))
                .Add("BusnsDt", Type.GetType("System.String"))
                .Add("CrtdDt", Type.GetType("System.String"))
                .Add("CrtdBy", Type.GetType("System.String"))
                .Add("CyFK", Type.GetType("System.String"))
                .Add("LstModDt", Type.GetType("System.String"))
                .Add("LstModBy", Type.GetType("System.String"))
                .Add("LstApprvdBy", Type.GetType("System.String"))
                .Add("LstApprvdDt", Type.GetType("System.String"))
                .Add("Approve", Type.GetType("System.String"))
                .Add("Reject", Type.GetType("System.String"))
                .Add("SendToEdit", Type.GetType("System.String"))
                .Add("HdrUnqID", Type.GetType("System.String"))
                .Add("MnLdgrInsGrpID", Type.GetType("System.String"))
                .Add("MnLdgrInsGrpSlNo", Type.GetType("System.String"))
                .Add("FrmIDH", Type.GetType("System.String"))
                .Add("Ldgr", Type.GetType("System.String"))
                .Add("TxnSrc", Type.GetType("System.String"))
                .Add("RVersion", Type.GetType("System.String"))
                .Add("SunRevBrId", Type.GetType("System.String"))
                .Add("SunRevBusnsDt", Type.GetType("System.String"))
                .Add("SunRevTxnId", Type.GetType("System.String"))
                .Add("SunReversed", Type.GetType("System.String"))
                .Add("IsRvrsl", Type.GetType("System.String"))
                .Add("TTNDAcctlsas", Type.GetType("System.String"))
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Defines DetailLdgr. TokenNo is the only Int32 column; BRDID is added later by FnBuildHdrDS.
    ''' </summary>
    Private Function FnInitOwnDetlDS()
        Try
            dsOwnDet = New DataSet
            dsOwnDet.Tables.Add("DetailLdgr")
            Dim dcColld As DataColumnCollection = dsOwnDet.Tables(0).Columns
            With dcColld
                .Add("TxnIDSubSlNo", Type.GetType("System.String"))
                .Add("OptnType", Type.GetType("System.String"))
                .Add("OptnTypeID", Type.GetType("System.String"))
                .Add("OptnName", Type.GetType("System.String"))
                .Add("OptnID", Type.GetType("System.String"))
                .Add("SetlmntID", Type.GetType("System.String"))
                .Add("SetlmntOptnName", Type.GetType("System.String"))
                .Add("Amount", Type.GetType("System.String"))
                .Add("TxnID", Type.GetType("System.String"))
                .Add("FASTxnID", Type.GetType("System.String"))
                .Add("GrdRecStatus", Type.GetType("System.String"))
                .Add("TokenNo", Type.GetType("System.Int32"))
                .Add("ContraOprtnID", Type.GetType("System.String"))
                .Add("TxnBrID", Type.GetType("System.String"))
                .Add("TxnPrdID", Type.GetType("System.String"))
                .Add("TxnACNo", Type.GetType("System.String"))
                .Add("TxnJVNo", Type.GetType("System.String"))
                .Add("TxnChqNo", Type.GetType("System.String"))
                .Add("TXTtrBrID", Type.GetType("System.String"))
                .Add("TXTTrnACNo", Type.GetType("System.String"))
                .Add("TXTCHQSlNo", Type.GetType("System.String"))
                .Add("TXTCHQNo", Type.GetType("System.String"))
                .Add("TTDCHQDt", Type.GetType("System.String"))
                .Add("TXTInFavour", Type.GetType("System.String"))
                .Add("TxnChqDt", Type.GetType("System.String"))
                .Add("TxnDraweeBnk", Type.GetType("System.String"))
                .Add("TxnDraweeBrn", Type.GetType("System.String"))
                .Add("TxnInFavourof", Type.GetType("System.String"))
                .Add("ValueDt", Type.GetType("System.String"))
                .Add("AvailDt", Type.GetType("System.String"))
                .Add("Narration", Type.GetType("System.String"))
                .Add("Realised", Type.GetType("System.String"))
                .Add("RealisedDt", Type.GetType("System.String"))
                .Add("HdrUnqID", Type.GetType("System.String"))
                .Add("InsGrpSlNo", Type.GetType("System.String"))
                .Add("MnLdgrInsGrpID", Type.GetType("System.String"))
                .Add("MnLdgrInsGrpSlNo", Type.GetType("System.String"))
                .Add("Ldgr", Type.GetType("System.String"))
                .Add("TxnType", Type.GetType("System.String"))
            End With
        Catch ex As Exception
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Defines the MiscTxnHdr table that FnBuildMiscTxnHdrDS fills with a single row.
    ''' </summary>
    Private Function FnInitMiscHdrDS()
        Try
            dsMiscHdr = New DataSet
            dsMiscHdr.Tables.Add("Table")
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            Dim dcMiscHdr As DataColumnCollection = dsMiscHdr.Tables(0).Columns
            With dcMiscHdr
                .Add("OprBrID", Type.GetType("System.String"))
                .Add("IBTNo", Type.GetType("System.String"))
                .Add("InsGrpID", Type.GetType("System.String"))
                .Add("BusnDt", Type.GetType("System.String"))
                .Add("TXTtrBrID", Type.GetType("System.String"))
                .Add("TXTTrnACNo", Type.GetType("System.String"))
                .Add("TXTCHQSlNo", Type.GetType("System.String"))
                .Add("TXTCHQNo", Type.GetType("System.String"))
                .Add("TTDCHQDt", Type.GetType("System.String"))
                .Add("TXTInFavour", Type.GetType("System.String"))
                .Add("IsRvrsl", Type.GetType("System.String"))
                .Add("JVNo", Type.GetType("System.String"))
                .Add("FASTxnID", Type.GetType("System.String"))
                .Add("TxnID", Type.GetType("System.String"))
                .Add("Approve", Type.GetType("System.String"))
                .Add("Reject", Type.GetType("System.String"))
                .Add("SendToEdit", Type.GetType("System.String"))
                .Add("CrtdDt", Type.GetType("System.String"))
                .Add("CrtdBy", Type.GetType("System.String"))
                .Add("LstModDt", Type.GetType("System.String"))
                .Add("LstModBy", Type.GetType("System.String"))
                .Add("ApprvdDt", Type.GetType("System.String"))
                .Add("ApprvdBy", Type.GetType("System.String"))
                .Add("LstApprvdDt", Type.GetType("System.String"))
                .Add("LstApprvdBy", Type.GetType("System.String"))
                .Add("GrdRecStatus", Type.GetType("System.String"))
                .Add("Attach", Type.GetType("System.String"))
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Defines the MiscTxnDet table that FnBuildMiscTxnDetDS fills with one row per grid row.
    ''' </summary>
    Private Function FnInitMiscDetDS()
        Try
            dsMiscDet = New DataSet
            dsMiscDet.Tables.Add("Table")
            dsMiscDet.Tables(0).TableName = "MiscTxnDet"
            Dim dcMiscDet As DataColumnCollection = dsMiscDet.Tables(0).Columns
            With dcMiscDet


                .Add("TxnInsGrpSlNo", Type.GetType("System.String"))
                .Add("TxnID", Type.GetType("System.String"))
                .Add("BrId", Type.GetType("System.String"))
                .Add("PrdId", Type.GetType("System.String"))
                .Add("AcctId", Type.GetType("System.String"))
                .Add("GlHeadId", Type.GetType("System.String"))
                .Add("OprType", Type.GetType("System.String"))
                .Add("OprID", Type.GetType("System.String"))
                .Add("OptnType", Type.GetType("System.String"))
                .Add("OptnTypeID", Type.GetType("System.String"))
                .Add("OptnID", Type.GetType("System.String"))
                .Add("TxnType", Type.GetType("System.String"))
                .Add("TxnAmt", Type.GetType("System.String"))
                .Add("TxnCyID", Type.GetType("System.String"))
                .Add("ValueDt", Type.GetType("System.String"))
                .Add("AvailDt", Type.GetType("System.String"))
                .Add("ProcessingDt", Type.GetType("System.String"))
                .Add("Narration", Type.GetType("System.String"))
                .Add("Realised", Type.GetType("System.String"))
                .Add("RealisedDt", Type.GetType("System.String"))
                .Add("GrdRecStatus", Type.GetType("System.String"))

            End With
        Catch ex As Exception
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Defines the single-row FASDet table that FnBuildFASDet fills.
    ''' </summary>
    Private Function FnInitFASDS()
        Try
            dsFasDet = New DataSet
            dsFasDet.Tables.Add("Table")
            dsFasDet.Tables(0).TableName = "FASDet"
            Dim dcFas As DataColumnCollection = dsFasDet.Tables(0).Columns
            With dcFas
                .Add("BrID", Type.GetType("System.String"))
                .Add("BusnDt", Type.GetType("System.String"))
                .Add("CrtdBy", Type.GetType("System.String"))
                .Add("CrtdDt", Type.GetType("System.String"))
                .Add("FASTxnID", Type.GetType("System.String"))
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the one-row FAS detail XML with the branch, business date, user, login date and the
    ''' header's FASTxnID. For a new record that id is still the screen's value, because the group
    ''' id is generated later.
    ''' </summary>
    Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim drNewRow As DataRow
        Dim strFASDet As String
        Try
            drNewRow = dsFasDet.Tables("FASDet").NewRow()
            dsFasDet.Tables("FASDet").Rows.Add(drNewRow)
            With dsFasDet.Tables(0).Rows(0)
                .Item("BrID") = strBrId
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                .Item("CrtdBy") = strUsrID
                .Item("CrtdDt") = strLogDt
                .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
            End With
            strFASDet = objTTDepr.FnXMLInAttrFrmt(dsFasDet)
            Return strFASDet
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Routes fetches. V and M validate key fields before loading the record; G, U and H load a
    ''' draft, pending entry or held record through FnFetchHDU. Any other tag returns empty slots.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()
        Try
            Dim strResult(2) As String
            Call objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case strOPRTN
                Case "V", "M"
                    'Fetching the Record for View & Modify
                    strResult = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If strResult(0) = "-1" Then
                        strResult = FnFetchDetls(XMLStr)
                    End If
                Case "G", "U", "H" 'For Grid Fill
                    strResult = FnFetchHDU(XMLStr)
            End Select
            Return strResult
        Catch ex As Exception
            Throw
        End Try
    End Function

    'to display the report
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
        Dim strReceiptNo As String
        Dim strScrXML As String
        Dim dsparamOrder As DataSet
        Dim strParamname() As String
        Dim ParamFieldName() As String
        Dim ParamTblName() As String
        Dim strParamMapp As String
        Dim strReportId As String
        Dim strPrintBrId As String
        Dim strURL As String = ""
        Dim strResult(2) As String
        dsparamOrder = New DataSet
        Try
            Call objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strPrintBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strReportId = "VchrLst"

            strScrXML = objTTDepr.FnDSToXML(dsOM)
            Dim ds As New DataSet
            ' The second column of TBLCONTROL holds XML that becomes the report's data table. Both
            ' row 0 and row 1 are filled below, so that XML must hold at least two rows.
            ds = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item(1), "")
            ds.Tables(0).TableName = "TBLCONTROL"
            ds.Tables(0).Columns.Add("VchrDt")
            ds.Tables(0).Columns.Add("VchrType")
            ds.Tables(0).Columns.Add("FromDate")
            ds.Tables(0).Columns.Add("OptionType")
            ds.Tables(0).Columns.Add("ToDate")
            ds.Tables(0).Columns.Add("FromNo")
            ds.Tables(0).Columns.Add("ToNo")
            ds.Tables(0).Rows(0).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            ds.Tables(0).Rows(0).Item("VchrType") = "JVP"
            ds.Tables(0).Rows(0).Item("FromDate") = ""
            ds.Tables(0).Rows(0).Item("OptionType") = "ALL"
            ds.Tables(0).Rows(0).Item("ToDate") = ""
            ds.Tables(0).Rows(0).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            ds.Tables(0).Rows(0).Item("ToNo") = ""
            ds.Tables(0).Rows(1).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            ds.Tables(0).Rows(1).Item("VchrType") = "JVP"
            ds.Tables(0).Rows(1).Item("FromDate") = ""
            ds.Tables(0).Rows(1).Item("OptionType") = "ALL"
            ds.Tables(0).Rows(1).Item("ToDate") = ""
            ds.Tables(0).Rows(1).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            ds.Tables(0).Rows(1).Item("ToNo") = ""

            ' With AllowOverride set, the rule check is skipped and printing proceeds.
            If AllowOverride <> "True" Then
                strResult = objbr.FnBrValidation(strMnuID, strScrXML, strOPRTN, strUnqID, strLang, False, "", "", "", "", "")
            Else
                strResult(0) = "-1"
            End If
            ' When the rule check reports 0, its result array is returned unchanged and nothing is
            ' printed.
            If strResult(0) = 0 Then

            Else
                strResult(0) = "-1"
                strResult = objReports.FnGetParamByOrder(strUnqID, strReportId)
                If strResult(0) = "-1" Then
                    dsparamOrder = objTTDepr.FnXMLToDS(strResult(1), "")
                    ReDim strParamname(dsparamOrder.Tables(0).Rows.Count - 1)
                    ReDim ParamFieldName(dsparamOrder.Tables(0).Rows.Count - 1)
                    ReDim ParamTblName(dsparamOrder.Tables(0).Rows.Count - 1)
                    Dim intFind As Integer

                    For intFind = 0 To dsparamOrder.Tables(0).Rows.Count - 1
                        strParamname(intFind) = dsparamOrder.Tables(0).Rows(intFind).Item("ParameterName")
                        ParamTblName(intFind) = dsparamOrder.Tables(0).Rows(intFind).Item("ParamTblName")
                        ParamFieldName(intFind) = dsparamOrder.Tables(0).Rows(intFind).Item("ParameterField")
                        strParamMapp = dsparamOrder.Tables(0).Rows(intFind).Item("ParamSection")

                        ' Each parameter value is chosen by section: "D" from the report data
                        ' table, "H" from the environment, "X" the transaction id, "V" the fixed
                        ' value in the row. For example, section X with FASTxnID 77 gives
                        ' "Name=77".
                        If strParamMapp = "D" Then
                            strParamname(intFind) = strParamname(intFind) & "=" & FnGetFldValues(ds, ParamTblName(intFind), ParamFieldName(intFind))
                        ElseIf strParamMapp = "H" Then
                            strParamname(intFind) = strParamname(intFind) & "=" & objBSyGen.FnRtnEntColValue(ColnEntVar, ParamFieldName(intFind))
                        ElseIf strParamMapp = "X" Then
                            strParamname(intFind) = strParamname(intFind) & "=" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
                        ElseIf strParamMapp = "V" Then
                            strParamname(intFind) = strParamname(intFind) + "=" + dsparamOrder.Tables(0).Rows(intFind).Item("ParamValue")
                        End If
                    Next
                    ' The connection is closed before the report is rendered, and the Finally
                    ' block closes the same key again.
                    objTxn.FuncCloseConnection(strUnqID)
                    strURL = objViewReport.ViewReport(strUnqID, strReportId, strUsrID, strParamname, Nothing, Nothing)
                    strResult(0) = "-1"
                    dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("URL") = strURL
                    strReceiptNo = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString
                    ' The receipt number shown to the user is the FASTxnID.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " & strReceiptNo, "")
                    strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    strResult(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"), "")
                    strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End If
            Return strResult
        Finally
            Call objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Returns the row-0 value of a column in the first table with the given name. A blank value
    ''' becomes the literal "Null" (so "  " gives "Null"), and when no table matches, the result is
    ''' Nothing.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Dim i As Integer
        Dim val As String
        Dim Result As Object
        Try
            For i = 0 To Ds.Tables.Count - 1
                If Ds.Tables(i).TableName = TableName Then
                    Result = Ds.Tables(i).Rows(0).Item(FieldName)
                    If Len(Trim(CStr(Result))) = 0 Then Result = "Null"
                    val = CStr(Result)
                    Exit For
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
        Return val
    End Function

    ''' <summary>
    ''' Loads a saved record for V or M. V fills the grid and record status from the saved data. M
    ''' loads the pending copy from the unauthorised store, even when the saved record was not
    ''' found. The result is then mapped to messages P009, P019 or V017.
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        Dim strRes() As String
        Dim strResult() As String
        Dim dsDet As DataSet
        Dim strIbtNo As String
        Dim strFASTxnID As String
        Dim strBusnDt As String
        Dim strXacTyp As String
        Try
            strRes = New String(2) {}
            strResult = New String(2) {}
            dsDet = New DataSet
            With objDAL
                Call objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strTxnFlg = "Y"
                If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
                End If
                strIbtNo = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                strFASTxnID = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
                strBusnDt = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                ' The selection uses FASTxnID and business date. Its slot 0 decides between the
                ' found and not-found paths below.
                strResult = .FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strFASTxnID, strXacTyp, strBusnDt, "0")
                If strResult(0) = "-1" Then
                    If strOPRTN = "V" Then
                        dsDet = objTTDepr.FnXMLToDS(strResult(1), "")
                        dsDet.Tables(0).TableName = "ITEMDET"
                        ' The key columns are removed so the grid XML carries only detail columns,
                        ' as in the IBT fetch.
                        dsDet.Tables(0).Columns.Remove("FASTxnID")
                        dsDet.Tables(0).Columns.Remove("BusnDt")
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsDet)
                        strScrMVal = strIbtNo & "|" & strFASTxnID & "|" & strBusnDt
                        ' The record status is written into ColnEntVar before serialising, so the
                        ' screen receives it.
                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                        strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    ElseIf strOPRTN = "M" And strResult(0) = "-1" Then
                        strScrMVal = strIbtNo & "|" & strFASTxnID & "|" & strBusnDt
                        ' For modify, the pending copy under the same key replaces the screen data
                        ' when it exists, so edits start from the latest unapproved version.
                        strResult = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If strResult(0) = "-1" Then
                            strResult = FnChkRtnDS(objTTDepr.FnXMLToDS(strResult(1), ""), XMLstr)
                        End If
                    Else
                        strResult(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", objTTDepr.FNReadResource("V038", strLang, "MSG"), "")
                        strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        ' Slot 2 "0" tells the mapping below to return this reply as it stands.
                        strResult(2) = "0"
                    End If
                Else
                    If strOPRTN = "M" And strResult(0) = "0" Then
                        strScrMVal = strIbtNo & "|" & strFASTxnID & "|" & strBusnDt
                        strResult = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If strResult(0) = "-1" Then
                            strResult = FnChkRtnDS(objTTDepr.FnXMLToDS(strResult(1), ""), XMLstr)
                        End If
                    End If
                End If
            End With
            If strResult(0) = "-1" Then
                strRes(0) = "-1"
                strRes(1) = strResult(1)
            ElseIf strResult(0) = "6" Then
                strRes(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            ElseIf strResult(2) = "0" Then
                strRes(0) = "0"
                strRes(1) = strResult(1)
            Else
                strRes(0) = "0"
                If strOPRTN = "V" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                End If
                strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strRes    'ds contains grid column mapping and data
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Loads a stored screen by HDU_PK_ID: G from drafts, U from the unauthorised store, and both
    ''' restore through FnChkRtnDS. H loads nothing. A blank key, or any non "-1" result, returns
    ''' "0" with Err012, Err013 or Err011 for G, H or U.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Dim dtMaster As DataTable
        Dim dtDefVal As DataTable
        Dim dtDayTrans As DataTable
        Dim dsTemp As DataSet
        Dim strResult() As String
        Dim strRes() As String
        Dim carryDs As DataSet
        Dim dt As DataTable
        Try
            strResult = New String(2) {}
            strRes = New String(2) {}
            dsTemp = New DataSet
            carryDs = New DataSet

            dtMaster = New DataTable(strTNameHdr)
            dt = New DataTable("TBLCONTROL")
            dtDefVal = New DataTable("TBLCONTROLDEF")
            dtDayTrans = New DataTable("FAS_tDayTrans")
            Call objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnFlg = "Y"
            If strKeyID <> "" Then
                If strOPRTN = "G" Then
                    strRes = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If strRes(0) = "-1" Then
                        strRes = FnChkRtnDS(objTTDepr.FnXMLToDS(strRes(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    strRes = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If strRes(0) = "-1" Then
                        strRes = FnChkRtnDS(objTTDepr.FnXMLToDS(strRes(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "H" Then

                End If
            Else
                strRes(0) = "0"
                strRes(1) = XMLstr
            End If
            If strRes(0) <> "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error", objTTDepr.FNReadResource("Err012", strLang, "MSG"), "")
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error", objTTDepr.FNReadResource("Err013", strLang, "MSG"), "")
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error", objTTDepr.FNReadResource("Err011", strLang, "MSG"), "")
                End If
                strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strRes
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Stores the screen XML as a pending entry under strScrMVal. For MC an existing entry for this
    ''' menu is updated in place; otherwise a new one is inserted, and when ParentMnuId is set and
    ''' the parent has no entry yet, the parent's entry is inserted first from ParentXML.
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Dim strRes() As String
        Dim strResult() As String
        Try

            strResult = New String(2) {}
            strRes = New String(2) {}
            With objUnAuth
                .FuncInitComp()
                If Oprtn = "MC" Then
                    strRes = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    ' "0" from the fetch means no pending entry exists yet, so one has to be
                    ' inserted instead of updated.
                    If strRes(0) = "0" Then
                        If _ParentMnuId <> "" Then
                            strRes = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If strRes(0) = "0" Then
                                strRes = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                                If strRes(0) = "-1" Then
                                    strRes = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                    ' Any insert failure is reduced to "0", which the caller turns
                                    ' into an E002 message and a rollback.
                                    If strRes(0) <> "-1" Then
                                        strRes(0) = "0"
                                    End If
                                Else
                                    strRes(0) = "0"
                                End If
                            Else
                                strRes = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If strRes(0) <> "-1" Then
                                    strRes(0) = "0"
                                End If
                            End If
                        Else
                            strRes = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If strRes(0) <> "-1" Then
                                strRes(0) = "0"
                            End If
                        End If
                    Else
                        ' An existing pending entry is overwritten with the new XML and the
                        ' modifier's name and time.
                        strRes = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                    End If
                Else
                    If _ParentMnuId <> "" Then
                        strRes = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If strRes(0) = "0" Then
                            strRes = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                            If strRes(0) = "-1" Then
                                strRes = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If strRes(0) <> "-1" Then
                                    strRes(0) = "0"
                                End If
                            Else
                                strRes(0) = "0"
                            End If
                        Else
                            strRes = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If strRes(0) <> "-1" Then
                                strRes(0) = "0"
                            End If
                        End If
                    Else
                        strRes = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If strRes(0) <> "-1" Then
                            strRes(0) = "0"
                        End If
                    End If
                End If
            End With
            Return strRes
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Saves the screen as a draft in its own transaction: insert when HDU_PK_ID is blank, update
    ''' otherwise. It commits with P005 or rolls back with P026, and closes the connection before
    ''' returning.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        Dim strRes() As String
        Dim strDrftId As String
        Dim strDSXML As String
        Try
            strRes = New String(2) {}
            Call objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The draft stores the whole parsed screen dataset as XML, which FnChkRtnDS later
            ' restores.
            strDSXML = objTTDepr.FnDSToXML(dsOM)
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal &= dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"
            strDrftId = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            With objDrafts
                If strDrftId = "" Then
                    strRes = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, strDSXML, strUsrID, strLogDtTime)
                Else
                    strRes = .FnUpdateDraft(strUnqID, strDrftId, strDispFld, strDSXML, strUsrID, strLogDtTime)
                End If
            End With
            If strRes(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, _
                            "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, _
                             "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            objTxn.FuncCloseConnection(strUnqID)
            Return strRes
        Catch ex As Exception
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw

        End Try
    End Function
    ''' <summary>
    ''' Restores a stored screen. The first cell of DS holds the saved screen XML; it is parsed into
    ''' dsOM, and HDU_PK_ID is put back so the current key survives. An empty DS returns empty
    ''' slots.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Dim strDrftId As String
        Dim strDSXml As String
        Dim strResult(2) As String
        Dim dsTest As DataSet
        Try
            dsTest = New DataSet
            Call objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strDrftId = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    strDSXml = DS.Tables(0).Rows(0).Item(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(strDSXml, "")
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy
                            ' The stored XML carries the key from when it was saved, so the key of
                            ' this request overwrites it.
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strDrftId
                            strResult(0) = "-1"
                            ' For U the key becomes the pending-entry id, so the record status
                            ' lookup below uses that id.
                            If strOPRTN = "U" Then strScrMVal = strDrftId
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                '  ds mean check for unauth rec if exists fetch and freeze the record
                                Call objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If
                            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            strResult(0) = "0"
                            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        strResult(0) = "0"
                        strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If
            Return strResult
        Catch ex As Exception
            Throw

        End Try
    End Function
    ''' <summary>
    ''' Defines the TransactionDetails table that FnBuildFASRecs fills with one row per grid row.
    ''' </summary>
    Private Function FnInitDSForFAS()
        Try
            DsFas = New DataSet
            DsFas.Tables.Add("TransactionDetails")
            Dim dcFas As DataColumnCollection = DsFas.Tables(0).Columns
            With dcFas
                .Add("OprtngBrID", Type.GetType("System.String"))
                .Add("VchType", Type.GetType("System.String"))
                .Add("VchNo", Type.GetType("System.String"))
                .Add("PrdID", Type.GetType("System.String"))
                .Add("GLHeadID", Type.GetType("System.String"))
                .Add("AcctID", Type.GetType("System.String"))
                .Add("AcctBrID", Type.GetType("System.String"))
                .Add("ValDt", Type.GetType("System.String"))
                .Add("AvalDt", Type.GetType("System.String"))
                .Add("TxnType", Type.GetType("System.String"))
                .Add("DrAmt", Type.GetType("System.String"))
                .Add("CrAmt", Type.GetType("System.String"))
                .Add("CyID", Type.GetType("System.String"))
                .Add("Narration", Type.GetType("System.String"))
                .Add("InitFrom", Type.GetType("System.String"))
                .Add("IsRvrsl", Type.GetType("System.String"))
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds FAS rows of voucher type "BPV", one per grid row, with both DrAmt and CrAmt copied
    ''' and the side set to "D" for "Debit" and "C" for anything else. The available date is the
    ''' business date and the currency is the branch currency.
    ''' </summary>
    Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim drNewRow As DataRow
        Dim intCount As Integer
        Dim strFAS As String
        Try
            For intCount = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drNewRow = DsFas.Tables("TransactionDetails").NewRow()
                DsFas.Tables("TransactionDetails").Rows.Add(drNewRow)
                With DsFas.Tables(0).Rows(intCount)
                    .Item("OprtngBrID") = strBrId
                    .Item("VchType") = "BPV"
                    .Item("VchNo") = ""
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intCount).Item("PrdID")
                    .Item("GLHeadID") = dsTranDet.Tables(0).Rows(intCount).Item("GLHeadId")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intCount).Item("AcctID")
                    .Item("AcctBrID") = dsTranDet.Tables(0).Rows(intCount).Item("BrID")
                    .Item("ValDt") = dsTranDet.Tables(0).Rows(intCount).Item("ValueDt")
                    .Item("AvalDt") = strBusnsDt
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(intCount).Item("TxnType") = "Debit", "D", "C")
                    .Item("DrAmt") = dsTranDet.Tables(0).Rows(intCount).Item("DrAmt")
                    .Item("CrAmt") = dsTranDet.Tables(0).Rows(intCount).Item("CrAmt")
                    .Item("CyID") = strCyId
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intCount).Item("Narration")
                    .Item("InitFrom") = "FAS"
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")
                End With
            Next
            strFAS = objTTDepr.FnXMLInAttrFrmt(DsFas)
            Return strFAS
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns the next sequence value as text without committing it. It returns Nothing when the
    ''' response holds no rows.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim ds As DataSet
        Dim dsTemp As DataSet
        Dim Result As Object
        Try
            ds = New DataSet
            dsTemp = New DataSet
            With objSeqGen
                ds = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID), "")
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        Result = CStr(ds.Tables(0).Rows(0).Item("Value"))
                        Return Result
                    End If
                End If
            End With
        Catch ex As Exception
            Throw

        End Try
    End Function
    ''' <summary>
    ''' Commits a sequence value. When the response reports Changed other than "0", the returned
    ''' value replaces the one passed in; otherwise the passed value is kept.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsResponse As New DataSet
            Dim dsTemp As New DataSet
            Dim strSeq As String
            With objSeqGen
                dsTemp = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
                If dsTemp.Tables(0).Rows(0).Item("Changed") <> "0" Then
                    strSeq = dsTemp.Tables(0).Rows(0).Item("Value")
                Else
                    strSeq = strCurVal
                End If
            End With
            Return strSeq
        Catch ex As Exception
            Throw

        End Try
    End Function
    ''' <summary>
    ''' Draws the next number for a purpose and branch. GetNextValue reads it and SetNextValue
    ''' commits it, and when the commit reports Changed "1" its value replaces the one read. It
    ''' returns Nothing if the first response has no rows.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBrID As String)
        Dim ds As DataSet
        Dim dsTemp As DataSet
        Dim Result As String
        Try
            ds = New DataSet
            dsTemp = New DataSet
            With objSeqGen
                ds = objTTDepr.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        Result = ds.Tables(0).Rows(0).Item("Value")
                        dsTemp = objTTDepr.FnXMLToDS(.SetNextValue(strUnqID, Result, strPurpose, "", strBrID), "")
                        If dsTemp.Tables(0).Rows(0).Item("Changed") = "1" Then
                            Return dsTemp.Tables(0).Rows(0).Item("Value")
                        Else
                            Return Result
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds the column as a string if it is missing, then writes the value to every row of the
    ''' first table. An empty value writes nothing, so that case only makes sure the column exists.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Dim intModCols As Integer
        Try
            If Not DSet.Tables(0).Columns.Contains(ItmName) Then DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            For intModCols = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then DSet.Tables(0).Rows(intModCols).Item(ItmName) = ItmVal.ToString
            Next
        Catch ex As Exception
            Throw

        End Try
    End Function
    ''' <summary>
    ''' Builds a one-row header XML for approval with menu, branch, group id, business date, source
    ''' text and creator; the fields set to empty stay empty.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String
        Dim DrowRaiseNotify As DataRow
        Dim dcColls As DataColumnCollection
        Dim strResults() As String
        Dim strResult As String
        Try
            dsApproval = New DataSet
            strResults = New String(2) {}
            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                dcColls = .Tables(0).Columns
                .Tables(0).TableName = "HeaderDetail"
            End With
            With dcColls
                .Add("ScrID", Type.GetType("System.String"))
                .Add("OprtnID", Type.GetType("System.String"))
                .Add("SetlmntID", Type.GetType("System.String"))
                .Add("BrID", Type.GetType("System.String"))
                .Add("UIMapID", Type.GetType("System.String"))
                .Add("InsGrpID", Type.GetType("System.String"))
                .Add("BusnDt", Type.GetType("System.String"))
                .Add("TXTtrBrID", Type.GetType("System.String"))
                .Add("TXTTrnACNo", Type.GetType("System.String"))
                .Add("TXTCHQSlNo", Type.GetType("System.String"))
                .Add("TXTCHQNo", Type.GetType("System.String"))
                .Add("TTDCHQDt", Type.GetType("System.String"))
                .Add("TXTInFavour", Type.GetType("System.String"))
                .Add("TxnSrc", Type.GetType("System.String"))
                .Add("CrtdDt", Type.GetType("System.String"))
                .Add("CrtdBy", Type.GetType("System.String"))
            End With
            DrowRaiseNotify = dsApproval.Tables(0).NewRow()
            dsApproval.Tables(0).Rows.Add(DrowRaiseNotify)
            ' The final name set here overrides "DETAIL" from above and becomes the root element
            ' of the returned XML.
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
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' For N and NC it sets evTASKNAME to the key-field-hiding task; strTran holds nothing, so the
    ''' text is "HideKeyFlds", the same value FnFetchFrmDB sets for new records. The dataset is
    ''' returned unchanged.
    ''' </summary>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        Dim strTran As String
        Try
            Dim strPurpose As String = "INT_tMiscTxnDet"
            If strOPRTN = "N" Or strOPRTN = "NC" Then
                Call objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", strTran & "HideKeyFlds")
            End If
            Return dsOM
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

End Class
