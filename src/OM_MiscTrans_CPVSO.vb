#Region "Imports"

'Component:                     BS Core
'File Name:                     OM_MiscTrans_CPVSO.vb
'Description:                   Writing all the Business Flow for Misc Trans Page


#Region "Namespaces Used"

Imports System
Imports System.Data
Imports ComnDataAccessLayer
Imports ComnDataAccessLayer.DTOSearch
Imports ComnFunctions
Imports ComnWebConfiguration
Imports WELNONO.BSComponents
Imports WELNONO.WELNONOGEN
Imports WELNONO.DAL_WELNONO
Imports WELNONO.OM_Reports
Imports WELNONO.DAL_Reports
Imports WELNONO.FAS.BL
Imports WELNONO.FAS.DAL
Imports TTDataAccess
Imports TTDataAccess.FRW
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONO.BRValidation

#End Region

#End Region

#Region "Class Class_Name"

''' <summary>
''' Runs the server side of a miscellaneous transaction screen: the main entry points parse the
''' screen XML into the shared dsOM dataset and the ColnEntVar session collection, open a connection
''' keyed by user, menu and timestamp, and dispatch on the operation tag to view, save, approve,
''' reject, delete, draft or print paths. Saving turns the header and grid into header, detail and
''' ledger XML through private builders that share class-level datasets, so each Init routine must
''' run before its Build routine. Results return as string arrays: element 0 is "-1" on success,
''' element 1 the updated screen XML with messages.
''' </summary>
Public Class OM_MiscTrans_CPVSO


#Region "Variables declaration"

    '
    'Global variables declaration
    '
    Dim objAdds As DAL_Address = New DAL_Address

    ''' <summary>
    ''' Supplies FnRtnEntColValue and FnChngEntColValues, the only way this class reads and writes
    ''' the session values (evUsrId, evOprtnTag, evTASKNAME and so on) held in ColnEntVar.
    ''' </summary>
    Dim objBSyGen As New clsWELNONOGEN
    Dim objDALBSy As New clsWELNONO

    ''' <summary>
    ''' Business-rule object used for key-field and record validation; each entry point copies
    ''' XMLCaption and XMLSchema into it before calling it, so it parses the screen XML the same way
    ''' this class does.
    ''' </summary>
    Dim objBL As New BL_MiscTrans_CPVSO
    ''' <summary>
    ''' Screen data-access object: every database read and write for this screen goes through it,
    ''' always passing strUnqID so the call runs on the connection and transaction opened for the
    ''' current request.
    ''' </summary>
    Dim objDAL As New DAL_MiscTrans_CPVSO
    ''' <summary>
    ''' Ledger posting object: receives the per-row ledger XML built by FnBuildHdrDS together with
    ''' the FAS payloads, and deletes ledger entries when an approved record is removed.
    ''' </summary>
    Dim objILP As New clsInstLdgrPosting

    ''' <summary>
    ''' Holds connections and transactions by name; strUnqID is the name, so every Begin, Commit,
    ''' Rollback and Close in this class must use the same strUnqID that FuncCreateConnection was
    ''' given.
    ''' </summary>
    Dim objTxn As New DAComCon
    Dim objXMLMsg As New clsXMLMessage
    Dim objBConfg As New CBS_Config
    ''' <summary>
    ''' Sequence generator read and advanced by FnSetAutoNum, FnGenID and FnSetID to allocate group
    ''' ids, transaction ids and BRS ids per branch.
    ''' </summary>
    Dim objSeqGen As New DAComCon_SeqCreator
    ''' <summary>
    ''' Pending-approval store: records waiting for approval are filed, fetched, updated, rejected,
    ''' approved and deleted through it, always keyed by menu id and strScrMVal.
    ''' </summary>
    Dim objUnAuth As New TTUnAuthorized
    ''' <summary>
    ''' String and dataset helper used for every conversion between XML text and DataSet objects,
    ''' for attribute-format XML of payloads and for reading localized messages by resource key.
    ''' </summary>
    Dim objTTDepr As New StrManip
    ''' <summary>
    ''' Draft store: FnSetDraft saves the whole screen here, FnFetchHDU reads it back for G, and the
    ''' GC save deletes the draft once the record itself is inserted.
    ''' </summary>
    Dim objDrafts As New DAL_Draft
    Dim objbr As New ClsBRValidation
    Dim objViewReport As New Report
    Dim objReports As New DAL_Report

    '
    ' Local variables
    '

    Dim dsOM As DataSet
    ''' <summary>
    ''' Session values parsed from the screen XML. Every FuncGetXMLString call reloads it,
    ''' FnChngEntColValues edits it, and FuncSetXMLString writes it back, so changes only reach the
    ''' client if made before the final FuncSetXMLString.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim ColnEntVar1() As Collection
    ''' <summary>
    ''' Defaults to "en-US" for message lookups; only Fnprint overwrites it from evUsrBrwLang, and
    ''' the new value then stays for later calls on the same instance.
    ''' </summary>
    Dim strLang As String = "en-US"
    ''' <summary>
    ''' FnSetMiscTran resets this to "N" and, like FnSetDraft, sets it to "Y" right after beginning
    ''' a transaction; their Catch blocks roll back only when it is "Y", so an exception before the
    ''' Begin never rolls back a transaction that does not exist.
    ''' </summary>
    Dim strTxnFlg As String
    ''' <summary>
    ''' Draft or pending-record key taken from TBLCONTROLDEF.HDU_PK_ID; the GC save uses it to
    ''' delete the draft the record was completed from.
    ''' </summary>
    Dim strKeyID As String

    Dim strConn As String
    Dim StrErrMsg As String
    Dim XMLSchema, strMsgs As String
    Dim strScrID As String
    Dim strUsrID As String
    Dim strOPRTN As String
    Dim strMnuID As String
    Dim strOptnTypeID As String
    Dim strLogDt, strLogDtTime As String
    ''' <summary>
    ''' Connection and transaction name built as user id, menu id and timestamp concatenated, for
    ''' example "U1" &amp; "M5" &amp; "T9" gives "U1M5T9". Each entry point rebuilds it except
    ''' FnCallFrmUIEvent, FnInitPage and Fnprint, which reuse whatever value is already held.
    ''' </summary>
    Dim strUnqID As String
    Dim strTNameHdr As String
    Dim strTNameDet As String
    Dim strBrId As String
    Dim strOprBrID As String
    Dim strDispFld As String
    Dim strCyId As String
    Dim DsFas As DataSet = New DataSet
    Dim strXML, XMLCaption As String
    Dim xmlDoc As New System.Xml.XmlDocument
    ''' <summary>
    ''' strIGrp is the group id written to both InsGrpID and FASTxnID of the header and ledger rows;
    ''' FnBuildMiscTxnHdrDS sets it, so it is only valid after that builder has run in the current
    ''' save.
    ''' </summary>
    Dim strTxnId, StrVchId, strIGrp As String
    Dim strBusnsDt As String
    ''' <summary>
    ''' Working datasets created by the FnInit routines and filled by the FnBuild routines; they are
    ''' class fields so the builders can share rows, for example FnBuildHdrDS reads TxnID from
    ''' dsMiscDet rows filled by FnBuildMiscTxnDetDS.
    ''' </summary>
    Dim dsOwnHdr, dsOwnDet, dsMiscHdr, dsMiscDet, dsFasDet, dsApproval As DataSet
    ''' <summary>
    ''' Highest grid serial number (TxnInsGrpSlNo) found across current and deleted rows before new
    ''' rows were numbered; FnBuildMiscTxnDetDS sets it and FnBuildHdrDS starts from it.
    ''' </summary>
    Dim intFinVal As Integer
    ''' <summary>
    ''' Composite record key "IBTNo|FASTxnID|BusnDt", for example IBTNo 0, FASTxnID 1045 and
    ''' business date D give "0|1045|D"; pending-record and draft calls use it to find the same
    ''' record again, and for U it is replaced by the pending-record key.
    ''' </summary>
    Dim strScrMVal As String = ""


#End Region

#Region "Constructor"



#End Region

#Region "Properties"

    ''' <summary>
    ''' XML schema applied whenever the screen XML is parsed, both here and, after being copied,
    ''' inside objBL.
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
    ''' Caption data copied into objBL and objILP before they are called, so their messages use the
    ''' same screen captions.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return XMLCaption
        End Get
        Set(ByVal value As String)
            XMLCaption = value
        End Set
    End Property
 

#End Region

#Region "Methods"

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
    ''' When non-empty, FnSetUnAuthorize also files a pending record under this parent menu, using
    ''' ParentXML, before filing this screen's own record.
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
    ''' Screen XML stored as the parent's pending record by FnSetUnAuthorize when ParentMnuId is
    ''' set.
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
    ''' Loads data for the screen: for N it prepares a blank record with a default ledger line and,
    ''' when an IBT number is given, preloads its lines; for V, M, H, G and U it goes through
    ''' FnView. On success it also copies the record's edit status, last modifier and modification
    ''' date into the session values for every operation but N.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try

            Dim strIBTNo, strBusnDt As String
            Dim ArrStrTemp(2), strRecStatArr(2), strIBTLinesArr(2), strDefLineArr(2) As String
            Dim Ds As New DataSet

            'Reading values from current XML string
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            'Reading values from the collection
            'This need to be added in all the functions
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

            'Set the transaction id, it will be used to manage the transaction
            'Getting the connection string from config file
            strUnqID = strUsrID & strMnuID & strLogDtTime
            ' The connection opened here is closed in Finally whatever happens, so every helper
            ' reached from this method shares one connection named by strUnqID.
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)

            strTNameHdr = "INT_tMiscTxnHdr"

            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            ' A blank IBTNo is normalized to "0" because the code below, and FnBuildMiscTxnHdrDS
            ' later, compare against "0" rather than against an empty string.
            Select Case Trim(dsOM.Tables.Item("TBLCONTROL").Rows(0).Item("IBTNo"))
                Case ""
                    dsOM.Tables.Item("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End Select
            Select Case (strOPRTN)
                Case "N"
                    ' A new record has no group id yet, so FASTxnID is set to "0" until a save
                    ' allocates one from the IGRP sequence.
                    dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") = "0"
                    ' Sets evTASKNAME so the client hides the key fields while a new record is
                    ' entered.
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds")
                    ' The header cash amount is copied into the control table's credit amount so
                    ' the screen opens with it filled.
                    dsOM.Tables.Item("TBLCONTROL").Rows(0).Item("CrAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("cashamt")
                    ' Asks for the default ledger line of this menu; "-1" means one was found and
                    ' its first row fills the first detail row (type, product, GL head, account
                    ' and option type), otherwise the record is returned unchanged with status
                    ' "0".
                    strDefLineArr = objDAL.FnGetGLHead_BVP(strUnqID, strMnuID)
                    If strDefLineArr(0) = "-1" Then
                        Ds = objTTDepr.FnXMLToDS(strDefLineArr(1), "")
                        Ds.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("TxnType") = Ds.Tables("ITEMDET").Rows(0)("TxnType")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("PrdID") = Ds.Tables("ITEMDET").Rows(0)("PrdID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("GlHeadID") = Ds.Tables("ITEMDET").Rows(0)("GlHeadID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("AcctID") = Ds.Tables("ITEMDET").Rows(0)("AcctID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("OptnTypeID") = Ds.Tables("ITEMDET").Rows(0)("OptiontypeId")
                        ArrStrTemp(0) = "-1"
                        ArrStrTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        ArrStrTemp(0) = "0"
                        ArrStrTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                    ' With a real IBT number the key fields are validated against the submitted
                    ' XML first; this replaces the result of the default-line step, so the IBT
                    ' outcome decides the status returned.
                    If dsOM.Tables.Item("TBLCONTROL").Rows(0).Item("IBTNo") <> "0" Then
                        ArrStrTemp = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                        If ArrStrTemp(0) = "-1" Then
                            strIBTNo = dsOM.Tables.Item("TBLCONTROL").Rows(0).Item("IBTNo")
                            strBusnDt = dsOM.Tables.Item(strTNameHdr).Rows(0).Item("BusnDt")
                            Dim objScrDAL As DAL_MiscTrans_CPVSO = objDAL
                            strIBTLinesArr = objScrDAL.FnIBTMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strIBTNo, strBusnDt)
                            If strIBTLinesArr(0) = "-1" Then
                                Ds = objTTDepr.FnXMLToDS(strIBTLinesArr(1), "")
                                Ds.Tables(0).TableName = "ITEMDET"
                                ' FASTxnID and BusnDt are dropped from each IBT line before it is
                                ' stored as grid XML, since the header already carries both
                                ' values.
                                Ds.Tables(0).Columns.Remove(("FASTxnID"))
                                Ds.Tables(0).Columns.Remove(("BusnDt"))
                                dsOM.Tables.Item("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(Ds)
                                ArrStrTemp(0) = "-1"
                                ArrStrTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Else
                                ArrStrTemp(0) = "0"
                                ArrStrTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            End If
                            objScrDAL = Nothing
                        End If
                    Else
                        ' Without an IBT number the prepared blank record is always returned as
                        ' success.
                        ArrStrTemp(0) = "-1"

                        ArrStrTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                Case "V", "M", "H", "G", "U"
                    ArrStrTemp = FnView(XMLStr)
            End Select

            ' On success the returned XML is parsed again so dsOM and ColnEntVar reflect what the
            ' helper loaded before record status is added and the XML is rebuilt.
            If ArrStrTemp(0) = "-1" Then
                objXMLMsg.FuncGetXMLString(ArrStrTemp(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                If strOPRTN <> "N" Then
                    Dim dsRecStat As New DataSet
                    ' Record status is looked up by FASTxnID, branch and business date; only when
                    ' this lookup returns "-1" are the three status values copied into the
                    ' session.
                    strRecStatArr = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables.Item(strTNameHdr).Rows(0).Item(("FASTxnID")), strBrId, strBusnsDt)
                    If strRecStatArr(0) = "-1" Then
                        dsRecStat = objTTDepr.FnXMLToDS(strRecStatArr(1), "")
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecStat.Tables(0).Rows(0).Item("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecStat.Tables(0).Rows(0).Item("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecStat.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                End If
                ArrStrTemp(0) = "-1"
                ArrStrTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            Return ArrStrTemp
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Same preparation as FnSetToDB, but for NC, MC, A, GC and R it saves nothing: element 0
    ''' receives what FnFetchASLSRefNo returns for the current FASTxnID and element 1 the FASTxnID
    ''' itself. Drafts and printing behave as in FnSetToDB; any other tag returns an array of empty
    ''' elements.
    ''' </summary>
    Public Function FnLSASMSG(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            'Declare the variables
            Dim ArrStrTemp(2) As String
            Dim strRefNo As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            'Reading values from the collection
            'This need to be added in all the functions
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

            'Set the transaction id, it will be used to manage the transaction
            'Getting the connection string from config file
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)

            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            ' Same blank-to-"0" normalization as in FnFetchFrmDB, needed because the helpers below
            ' read IBTNo straight from the control table.
            Select Case Trim(dsOM.Tables.Item("TBLCONTROL").Rows(0).Item("IBTNo"))
                Case ""
                    dsOM.Tables.Item("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End Select

            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    ArrStrTemp(0) = objDAL.FnFetchASLSRefNo(strUnqID, dsOM.Tables.Item(strTNameHdr).Rows(0).Item(("FASTxnID")).ToString, strOprBrID, strBusnsDt)
                    ArrStrTemp(1) = dsOM.Tables.Item(strTNameHdr).Rows(0).Item(("FASTxnID")).ToString
                Case "NF", "GF"
                    ArrStrTemp = FnSetDraft(XMLStr)
                Case "P"
                    ArrStrTemp = Fnprint(XMLStr, AllowOverride)
            End Select

            Return ArrStrTemp
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Save entry point: confirm-type tags NC, MC, A, GC and R go through FnConfirm, NF and GF save
    ''' a draft, P prints. The helpers begin and commit their own transactions; this method only
    ''' opens the connection and closes it in Finally.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            'Declare the variables
            Dim ArrStrTemp(2) As String
            Dim strRefNo As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            'Reading values from the collection
            'This need to be added in all the functions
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

            'Set the transaction id, it will be used to manage the transaction
            'Getting the connection string from config file
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)

            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            Select Case Trim(dsOM.Tables.Item("TBLCONTROL").Rows(0).Item("IBTNo"))
                Case ""
                    dsOM.Tables.Item("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End Select

            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    ArrStrTemp = FnConfirm(XMLStr, AllowOverride)
                Case "NF", "GF"
                    ArrStrTemp = FnSetDraft(XMLStr)
                Case "P"
                    ArrStrTemp = Fnprint(XMLStr, AllowOverride)
            End Select

            Return ArrStrTemp
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
 
    ''' <summary>
    ''' Deletes a record for tag D inside one read-committed transaction. An approved record loses
    ''' its pending entry, its master rows and its ledger entries; an unapproved one loses its
    ''' pending entry and master rows only if it is still open for editing, otherwise V099 is
    ''' reported and the transaction rolled back.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try
            Dim ArrStrTemp(2) As String
            'Reading values from current XML string
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            'Reading values from the collection
            'This need to be added in all the functions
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

            ' The transaction begins before the operation check, so every delete step below shares
            ' it; only the D branch commits or rolls it back.
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' The pending-record key must match the one used when the record was filed,
            ' "IBTNo|FASTxnID|BusnDt", or FnDelUnAuthRecs would not find it.
            strScrMVal = dsOM.Tables.Item("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""
            Select Case strOPRTN
                Case "D"

                    ' A "-1" here selects the approved-record path, which also removes ledger
                    ' entries; any other value falls to the edit-status check below.
                    ArrStrTemp(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables.Item(strTNameHdr).Rows(0).Item(("FASTxnID")), strOprBrID, strBusnsDt)
                    If ArrStrTemp(0) = "-1" Then

                        ArrStrTemp = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If ArrStrTemp(0) = "-1" Then
                            ArrStrTemp = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables.Item(strTNameHdr).Rows(0).Item(("FASTxnID")), strLang, strOprBrID, strBusnsDt)
                            If ArrStrTemp(0) = "-1" Then
                                ' The final "Y" argument is passed only on this approved-record
                                ' path; failure here turns the result into "0" with the returned
                                ' message so the whole delete rolls back.
                                ArrStrTemp = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, dsOM.Tables.Item(strTNameHdr).Rows(0).Item(("FASTxnID")), "", "Y")
                                If ArrStrTemp(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                    ArrStrTemp(1) = StrErrMsg
                                Else
                                    StrErrMsg = ArrStrTemp(1)
                                    ArrStrTemp(0) = "0"
                                End If

                            End If
                        End If

                    Else
                        ' The edit-status check result becomes element 0, so when it is not "-1"
                        ' the V099 message is added and the non "-1" value makes the block below
                        ' roll back.
                        ArrStrTemp(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, dsOM.Tables.Item(strTNameHdr).Rows(0).Item(("FASTxnID")), strOprBrID, strBusnsDt)
                        If ArrStrTemp(0) = "-1" Then

                            ArrStrTemp = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If ArrStrTemp(0) = "-1" Then
                                ArrStrTemp = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables.Item(strTNameHdr).Rows(0).Item(("FASTxnID")), strLang, strOprBrID, strBusnsDt)

                                If ArrStrTemp(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                Else
                                    StrErrMsg = ArrStrTemp(1)
                                    ArrStrTemp(0) = "0"
                                End If
                            End If
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"), "")

                        End If

                    End If
                    ' Commit happens only when every step on the chosen path returned "-1"; any
                    ' step that failed left a different value in element 0.
                    If ArrStrTemp(0) = "-1" Then
                        'Commit the transaction
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)


                    End If
            End Select
            ' The screen XML is rebuilt after commit or rollback so the client receives the P002
            ' success message or the failure message gathered above.
            ArrStrTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Return ArrStrTemp
        Catch ex As Exception
            ' Rolls back before rethrowing so a failed delete leaves no partial removal; the
            ' connection is still closed in Finally.
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Handles screen events by parsing the XML, applying FnSetTaskGrp (which only changes
    ''' evTASKNAME for N and NC) and returning the rebuilt XML with "-1"; no connection is opened
    ''' and the database is not touched.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strDet As String
        Dim strTskGrp As String
        Dim ArrStrTemp(2), strDetArr(2) As String


        Dim DsTranMst As New DataSet

        Try
            ArrStrTemp(0) = "-1"

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

            dsOM = FnSetTaskGrp(dsOM)

            ArrStrTemp(0) = "-1"
            ArrStrTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Return ArrStrTemp
        Catch
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Prepares a fresh screen without touching the database: a new dsOM is parsed from the XML and
    ''' the first detail row and the header receive branch, currency, value date, business date and
    ''' operating branch from the session values.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try
            Dim ArrStrTemp(2) As String
            'Reading values from current XML string

            dsOM = New DataSet
            ' Assumes the parsed XML already holds at least one row in INT_tMiscTxnDet,
            ' INT_tMiscTxnHdr and TBLCONTROL, since row 0 of each is written directly.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM.Tables.Item("INT_tMiscTxnDet").Rows(0).Item("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables.Item("INT_tMiscTxnHdr").Rows(0).Item("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables.Item("INT_tMiscTxnDet").Rows(0).Item("TxnCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            dsOM.Tables.Item("INT_tMiscTxnDet").Rows(0).Item("ValueDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables.Item("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

            ArrStrTemp(0) = "-1"
            ArrStrTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return ArrStrTemp
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Returns the XML of a list dataset for the given purpose. The result replaces dsOM, and the
    ''' argument and constraint collections passed are always empty, so the purpose and strUnqID are
    ''' the only inputs that vary.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Dim dsList As DataSet
        Dim ArrCons, arrList As New Collection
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
            Select Case purpose
                Case "TSKTY"

                Case "CY"

            End Select

            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, arrList, ArrCons)

            Return objTTDepr.FnDSToXML(dsOM)

        Catch
            Throw
        Finally
        End Try
    End Function

    '####################################WriteCustomFunctionsBelowThisLine####################################
    'Optionally write all RequestProcessorCustom methods here
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        'Declare the variables

        Try


            ' Validates the record for NC, MC and GC through objBL, then saves through
            ' FnSetMiscTran for those tags and for A and R. Element 0 starts as "-1", so A and R
            ' always reach the save, and only a validation result of exactly "0" stops NC, MC or
            ' GC from saving.
            Dim ArrStrTemp(2) As String
            ArrStrTemp(0) = "-1"

            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                ArrStrTemp = objBL.FnRecordValdtion(strUnqID, XMLStr)
            End If
            If ArrStrTemp(0) <> "0" Then
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                    ArrStrTemp = FnSetMiscTran(XMLStr, AllowOverride)
                End If
            End If
            Return ArrStrTemp

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves the record for NC, GC, MC, A and R. It splits the screen into a header-only dataset
    ''' and a grid dataset, stamps approval and audit columns, builds header, detail, ledger and FAS
    ''' XML, then runs one transaction: insert, modify, reject or approve, followed by ledger
    ''' posting, draft removal and pending-approval filing as the tag requires. The transaction
    ''' commits only when the final result is "-1"; element 1 of the returned array is the rebuilt
    ''' screen XML.
    ''' </summary>
    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean)
        Dim DsTranMst, DsTranDet As DataSet
        Dim strMiscHdr, strMiscDet, strLdgrXML, strDelXML, strLdgrDelXML As String
        Dim ArrStrTemp, arrChkRS, strApprvlDet As String()
        Dim ActionDescription As String
        Try
            strTxnFlg = "N"
            DsTranMst = New DataSet
            DsTranDet = New DataSet

            ArrStrTemp = New String(2) {}
            arrChkRS = New String(2) {}
            strApprvlDet = New String(2) {}
            Dim strFASRecs As String = ""
            Dim strFASDet As String = ""

            'Reading values from current XML string
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Read before any builder runs so a GC save can delete its draft by this key after the
            ' insert.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnId = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            StrVchId = ""
            ' Key for the existing record; for NC and GC it is rebuilt after the insert once the
            ' new group id exists.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""
            'Create DataSet with same structure
            DsTranMst = dsOM.Copy

            ' The grid travels as XML text in TBLCONTROL.TranDet_GrdXml; it becomes DsTranDet,
            ' whose first table every builder walks row by row.
            DsTranDet = objTTDepr.FnXMLToDS(dsOM.Tables.Item("TBLCONTROL").Rows(0).Item("TranDet_GrdXml"), "")

            ' Dropping these tables leaves the header as DsTranMst.Tables(0), which is where every
            ' builder reads BusnDt, FASTxnID, IsRvrsl and the audit columns.
            DsTranMst.Tables.Remove("INT_tMiscTxnDet")
            DsTranMst.Tables.Remove("TBLCONTROLDEF")
            DsTranMst.Tables.Remove("TBLCONTROL")
            DsTranMst.Tables.Remove("TBLOMTASK")

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' When FnChkApprv returns "0" the new record is stamped as approved by "Auto" and
                ' the FAS payloads are built at once; otherwise it is left unapproved and open for
                ' editing, and the pending-approval filing near the end takes over.
                strApprvlDet = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strApprvlDet(0) = "0" Then
                    ' Column names are upper case here while the builders read mixed case such as
                    ' LstApprvdBy; this works because DataTable column lookup ignores case.
                    Call FnAssignToDS(DsTranMst, "LSTAPPRVDBY", "Auto")
                    Call FnAssignToDS(DsTranMst, "LSTAPPRVDDT", strLogDtTime)
                    Call FnAssignToDS(DsTranMst, "APPROVE", "Y")
                    Call FnAssignToDS(DsTranMst, "REJECT", "N")
                    Call FnAssignToDS(DsTranMst, "SENDTOEDIT", "N")
                    ' FAS payloads exist only for auto-approved NC or GC saves and for A; for MC,
                    ' R and approval-pending saves strFASRecs and strFASDet stay empty strings.
                    Call FnInitDSForFAS()
                    strFASRecs = FnBuildFASRecs(DsTranMst, DsTranDet)
                    Call FnInitFASDS()
                    strFASDet = FnBuildFASDet(DsTranMst, DsTranDet)
                Else
                    ' FnAssignToDS skips empty values, so these two calls only make sure the
                    ' columns exist; their values stay whatever the header already held.
                    Call FnAssignToDS(DsTranMst, "LSTAPPRVDBY", "")
                    Call FnAssignToDS(DsTranMst, "LSTAPPRVDDT", "")
                    Call FnAssignToDS(DsTranMst, "APPROVE", "N")
                    Call FnAssignToDS(DsTranMst, "REJECT", "N")
                    Call FnAssignToDS(DsTranMst, "SENDTOEDIT", "Y")

                End If
                Call FnAssignToDS(DsTranMst, "CRTDBY", strUsrID)
                Call FnAssignToDS(DsTranMst, "CRTDDT", strLogDtTime)
            ElseIf strOPRTN = "MC" Then
                Call FnAssignToDS(DsTranMst, "LSTMODBY", strUsrID)
                Call FnAssignToDS(DsTranMst, "LSTMODDT", strLogDtTime)
                Call FnAssignToDS(DsTranMst, "APPROVE", "N")
                Call FnAssignToDS(DsTranMst, "REJECT", "N")
                Call FnAssignToDS(DsTranMst, "SENDTOEDIT", "Y")
            ElseIf strOPRTN = "A" Then
                Call FnAssignToDS(DsTranMst, "APPROVE", "Y")
                Call FnAssignToDS(DsTranMst, "REJECT", "N")
                Call FnAssignToDS(DsTranMst, "SENDTOEDIT", "N")
                Call FnAssignToDS(DsTranMst, "LSTAPPRVDBY", strUsrID)
                Call FnAssignToDS(DsTranMst, "LSTAPPRVDDT", strLogDtTime)
                Call FnInitDSForFAS()
                strFASRecs = FnBuildFASRecs(DsTranMst, DsTranDet)

                Call FnInitFASDS()
                strFASDet = FnBuildFASDet(DsTranMst, DsTranDet)
            End If


            ' Must run before the three builders below: it recreates dsMiscHdr, dsMiscDet,
            ' dsOwnHdr and dsOwnDet empty, and each builder assumes its table starts with no rows.
            Call FnInitializesDS()
            ' Order matters: this call sets strIGrp, the detail builder then assigns TxnID and
            ' serial numbers that FnBuildHdrDS reads back from dsMiscDet and DsTranDet.
            strMiscHdr = FnBuildMiscTxnHdrDS(DsTranMst, DsTranDet)

            strMiscDet = FnBuildMiscTxnDetDS(DsTranMst, DsTranDet)
         
            strLdgrXML = FnBuildHdrDS(DsTranMst, DsTranDet)


            ' For NC and GC the transaction begins only now, after all payloads are built, so
            ' lookups and sequence calls above run outside it.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                'Begin the transaction
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ArrStrTemp = objDAL.FnInsertMiscTran(strUnqID, strMiscHdr, strMiscDet, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)
                If ArrStrTemp(0) = "-1" Then
                    ' The new group id replaces the screen's placeholder in the record key and in
                    ' the header, so pending-approval filing and the returned screen both point at
                    ' the inserted record.
                    strScrMVal = dsOM.Tables.Item("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & strIGrp & "|"
                    strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = strIGrp
                    ' Every grid row is marked "U" before the grid is written back, so a later MC
                    ' save of the same screen treats these rows as existing rather than new.
                    Call FnAssignToDS(DsTranDet, "GrdRecStatus", "U")
                    dsOM.Tables.Item("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(DsTranDet)
                    StrErrMsg = ArrStrTemp(1)
                    ' The P023 message text receives the new group id as its parameter, so the
                    ' user sees the number allocated to the record.
                    strMsgs = clsXMLMessage.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs, "")
                    objILP.ScrXmlCaption = XMLCaption
                    ' Ledger entries are posted in the same transaction as the insert; a non "-1"
                    ' result carries its message into StrErrMsg below and causes rollback.
                    ArrStrTemp = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASRecs, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    If strOPRTN = "GC" And ArrStrTemp(0) = "-1" Then

                        ' A GC save completes a draft, so the draft is deleted inside the same
                        ' transaction; a "0" result adds P027 and leaves element 0 as "0", which
                        ' rolls the whole save back.
                        ArrStrTemp = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        If ArrStrTemp(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                        Else
                            ArrStrTemp(1) = StrErrMsg
                        End If

                    ElseIf ArrStrTemp(0) <> "-1" Then
                        StrErrMsg = ArrStrTemp(1)

                    End If

                Else

                    StrErrMsg = ArrStrTemp(1)

                End If

            ElseIf strOPRTN = "MC" Then

                ' Deleted grid rows arrive as row fragments in TranDet_DelRows; they are wrapped
                ' in a NewDataSet element to become parseable XML and turned into "WH" ledger
                ' blocks, or left empty when nothing was deleted.
                If dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") = "" Then
                    strDelXML = ""
                    strLdgrDelXML = ""
                Else
                    strDelXML = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") & "</NewDataSet>"
                    ' Runs after FnBuildHdrDS has removed its rows from dsOwnHdr, so that table is
                    ' empty again, which FnBuildDelXMl relies on when it writes to row 0.
                    strLdgrDelXML = FnBuildDelXMl(DsTranMst, objTTDepr.FnXMLToDS(strDelXML, ""))
                End If


                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ArrStrTemp = objDAL.FnModifyMiscTran(strUnqID, strMiscHdr, strMiscDet, strDelXML, strMnuID, strOPRTN, strLang, Xmlstr)
                If ArrStrTemp(0) = "-1" Then
                    StrErrMsg = ArrStrTemp(1)

                    dsOM.Tables.Item("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(DsTranDet)
                    objILP.ScrXmlCaption = XMLCaption
                    ' Unlike NC and A, MC passes the deleted-row ledger XML so removed lines are
                    ' handled in the same posting call.
                    ArrStrTemp = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, strLdgrDelXML, strFASRecs, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    If ArrStrTemp(0) <> "-1" Then
                        StrErrMsg = ArrStrTemp(1)

                    End If

                Else
                    StrErrMsg = ArrStrTemp(1)

                End If

            ElseIf strOPRTN = "R" Then

                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)

                strTxnFlg = "Y"
                ' The reject result goes to arrChkRS; when it is not "-1", ArrStrTemp keeps its
                ' empty elements, so the check at the end rolls back.
                arrChkRS = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If arrChkRS(0) = "-1" Then

                    ArrStrTemp = objDAL.FnRejectMiscTran(strUnqID, strMiscHdr, strMiscDet, "", strMnuID, strOPRTN, strLang, Xmlstr)
                    StrErrMsg = ArrStrTemp(1)
                End If
            ElseIf strOPRTN = "A" Then
                strMsgs = ""

                strDelXML = ""
                Dim objUnAuth_ As TTUnAuthorized = objUnAuth
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ' FnApprove answers with a status code: "1" continues with approval and ledger
                ' posting, "2" is reported with P014 and then treated as success, while "3", "4"
                ' and "5" are reported with P007, V040 or P008 and leave a non "-1" value that
                ' rolls back.
                ArrStrTemp = objUnAuth_.FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)
                If ArrStrTemp(0) = "1" Then
                    ArrStrTemp = objDAL.FnApproveMiscTran(strUnqID, strMiscHdr, strMiscDet, strDelXML, strMnuID, strOPRTN, strLang, Xmlstr)
                    If ArrStrTemp(0) = "-1" Then
                        StrErrMsg = ArrStrTemp(1)
                        objILP.ScrXmlCaption = XMLCaption
                        ArrStrTemp = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASRecs, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)

                    End If
                    If ArrStrTemp(0) = "-1" Then
                        strMsgs = ""
                        ' Element 2 of the ledger result, when not "0", becomes the parameter of a
                        ' P042 message added after the main message.
                        If ArrStrTemp(2) <> "0" Then
                            strMsgs = clsXMLMessage.FnAssgnMsgParam(ArrStrTemp(2).ToString, objTTDepr.FNReadResource("P042", strLang, "MSG"))
                        End If

                        ' Approval ends by removing the pending record; if that fails, E002 is
                        ' reported and its non "-1" result rolls back the approval.
                        ArrStrTemp = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If ArrStrTemp(0) = "-1" Then
                            ActionDescription = "P003"
                        Else
                            ActionDescription = "E002"
                        End If
                    Else
                        StrErrMsg = ArrStrTemp(1)
                    End If
                ElseIf ArrStrTemp(0) = "2" Then
                    ActionDescription = "P014"
                    ArrStrTemp(0) = "-1"
                ElseIf ArrStrTemp(0) = "3" Then
                    ActionDescription = "P007"
                ElseIf ArrStrTemp(0) = "4" Then
                    ActionDescription = "V040"
                ElseIf ArrStrTemp(0) = "5" Then
                    ActionDescription = "P008"
                End If
                objUnAuth_ = Nothing
                ' If no status branch set ActionDescription it is still Nothing, which VB compares
                ' equal to "", so no message is added.
                If ActionDescription <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, ActionDescription, "PROCESS", objTTDepr.FNReadResource(ActionDescription, strLang, "MSG"), "")
                    If strMsgs <> "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                    End If
                End If
            End If


            '...When Add, modify , confirm mode and commit is sucess, time to set unauthorized
            If ArrStrTemp(0) = "-1" And (strOPRTN = "NC" Or strOPRTN = "GC" Or strOPRTN = "MC") Then
                ' After a successful NC, GC or MC save, FnChkApprv "-1" means the record must wait
                ' for approval, so the whole current screen is filed as a pending record; any
                ' other answer is forced back to "-1" so the save still commits.
                ArrStrTemp = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If ArrStrTemp(0) = "-1" Then
                    ArrStrTemp = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)
                    If ArrStrTemp(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    ArrStrTemp(0) = "-1"
                End If
            End If
            ' The single commit or rollback point for all five tags; both paths rebuild the screen
            ' XML so the client receives the messages gathered above, with "-1" or "0" in element
            ' 0.
            If ArrStrTemp(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                arrChkRS(0) = "-1"
                arrChkRS(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                arrChkRS(0) = "0"
                arrChkRS(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            Return arrChkRS

        Catch
            ' Rolls back only if a transaction was actually begun in this call, then rethrows to
            ' the entry point, whose Finally closes the connection.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Builds the one-row MiscTxnHdr payload in attribute-format XML. It also sets strIGrp, which
    ''' all later builders use: NC and GC take a new value from the IGRP sequence for the branch,
    ''' while MC, A and R reuse the record's existing FASTxnID. Which approval and audit columns are
    ''' filled depends on the tag.
    ''' </summary>
    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim DrMiscTxnHdr As DataRow
        Dim ds As DataSet = New DataSet
        Dim dsKeyDet As DataSet = New DataSet()
        Dim X As Integer
        Dim strMiscTxnHdrDS As String

        Try
            ' dsMiscHdr must come fresh from FnInitMiscHdrDS; the code below writes to Rows(0), so
            ' a leftover row would receive the values instead of the new one.
            DrMiscTxnHdr = dsMiscHdr.Tables("MiscTxnHdr").NewRow()
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(DrMiscTxnHdr)

            If strOPRTN = "NC" Or strOPRTN = "GC" Then

                strTxnId = ""

                ' The number is reserved in the sequence here, before the transaction begins, so
                ' an insert that later rolls back still uses up the number.
                strIGrp = FnSetAutoNum("IGRP", strBrId)

            ElseIf strOPRTN = "MC" Or strOPRTN = "A" Or strOPRTN = "R" Then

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
                .Item("JVNo") = ""
                .Item("FASTxnID") = strIGrp
                .Item("TxnID") = ""
                ' NC and GC copy creation and approval stamps and mark the row "I" for insert; MC
                ' copies modification stamps and marks it "U"; A copies approval stamps; R only
                ' sets Reject to "Y".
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

            ' The dataset and table names decide the element names in the XML, so they are set
            ' again just before serializing.
            dsMiscHdr.DataSetName = "NewDataSet"
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            strMiscTxnHdrDS = objTTDepr.FnXMLInAttrFrmt(dsMiscHdr)

            Return strMiscTxnHdrDS
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the MiscTxnDet payload with one row per grid row and, in the same pass, writes new
    ''' serial numbers and transaction ids back into the grid dataset so the ledger builder and the
    ''' returned grid carry them. Serial numbers continue from the highest one in current and
    ''' deleted rows; for example existing 3 and 1 with a deleted 5 give the next blank row 6, then
    ''' 7.
    ''' </summary>
    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String

        Dim DrMiscTxnDet As DataRow
        Dim X As Integer, j As Integer
        Dim strMiscTxnDetDS, strOprtnId, strTxnType, strPrdID, strGLHead, strPrdType As String
        Dim dsOprID, dsBusnsDet, dsDelRows As DataSet


        Try
            dsBusnsDet = New DataSet
            dsOprID = New DataSet
            dsDelRows = New DataSet

            Dim intTxnSlno As Integer = 0

            ' Blank serial numbers are skipped here and numbered below, after the maximum is
            ' known.
            For X = 0 To dsTranDet.Tables(0).Rows.Count - 1
                If Trim(dsTranDet.Tables(0).Rows(X).Item("TxnInsGrpSlNo")) <> "" Then
                    If CType(dsTranDet.Tables(0).Rows(X).Item("TxnInsGrpSlNo"), Integer) > intTxnSlno Then
                        intTxnSlno = CType(dsTranDet.Tables(0).Rows(X).Item("TxnInsGrpSlNo"), Integer)
                    End If
                End If

            Next
            X = 0
            ' Deleted rows still count toward the maximum, so a new row never reuses the serial
            ' number of a row removed in the same edit.
            If Trim(dsOM.Tables.Item("TBLCONTROL").Rows(0).Item("TranDet_DelRows")) <> "" Then
                dsDelRows = objTTDepr.FnXMLToDS("<NewDataSet>" & dsOM.Tables.Item("TBLCONTROL").Rows(0).Item("TranDet_DelRows") & "</NewDataSet>", "")
                For X = 0 To dsDelRows.Tables(0).Rows.Count - 1
                    If CType(dsDelRows.Tables(0).Rows(X).Item("TxnInsGrpSlNo"), Integer) > intTxnSlno Then
                        intTxnSlno = CType(dsDelRows.Tables(0).Rows(X).Item("TxnInsGrpSlNo"), Integer)
                    End If
                Next
            End If

                ' The maximum before numbering is kept in intFinVal for FnBuildHdrDS, which uses
                ' it as its own starting point.
                intFinVal = intTxnSlno
                For X = 0 To dsTranDet.Tables(0).Rows.Count - 1

                ' dsMiscDet starts empty, so the row added here has index X and matches grid row
                ' X, which the With block below and FnBuildHdrDS both rely on.
                DrMiscTxnDet = dsMiscDet.Tables("MiscTxnDet").NewRow()
                dsMiscDet.Tables("MiscTxnDet").Rows.Add(DrMiscTxnDet)
                strGLHead = dsTranDet.Tables(0).Rows(X).Item("GLHeadID")
                strPrdID = dsTranDet.Tables(0).Rows(X).Item("PrdID")
                strTxnType = dsTranDet.Tables(0).Rows(X).Item("TxnType")

                strOptnTypeID = dsTranDet.Tables(0).Rows(X).Item("OptnTypeID")

                ' Only the first grid row may take its operation id from BOID; later rows always
                ' look it up by TxnType. When BOID is used, dsOprID is still fetched (always with
                ' MISCTRANCR) because its second table supplies PrdType below.
                If (X = 0) Then
                    If Trim(dsTranDet.Tables(0).Rows(X).Item("BOID")) <> "" Then
                        strOprtnId = dsTranDet.Tables(0).Rows(X).Item("BOID")
                        dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                    Else
                        If dsTranDet.Tables(0).Rows(X).Item("TxnType") = "Credit" Then
                            dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                            strOprtnId = dsOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
                            strOprtnId = dsOprID.Tables(0).Rows(0).Item("OprtnId")
                        End If
                    End If

                Else
                    If dsTranDet.Tables(0).Rows(X).Item("TxnType") = "Credit" Then
                        dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                        strOprtnId = dsOprID.Tables(0).Rows(0).Item("OprtnId")
                    Else
                        dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
                        strOprtnId = dsOprID.Tables(0).Rows(0).Item("OprtnId")
                    End If
                End If

                ' Product type comes from the second table of the operation lookup; it picks the
                ' sequence used for new transaction ids and, in the ledger builders, the ledger
                ' name.
                strPrdType = dsOprID.Tables(1).Rows(0).Item("PrdType")
                ' Business operation details give the option type and option id written to the
                ' detail row; the type is passed as "D" for Debit and "C" for anything else.
                dsBusnsDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGLHead, IIf(strTxnType = "Debit", "D", "C"), strOprtnId, strOptnTypeID)

                With dsMiscDet.Tables(0).Rows(X)
                    ' New rows get the next serial number in both the payload and the grid, and
                    ' the counter moves on so two new rows never share a number.
                    If Trim(dsTranDet.Tables(0).Rows(X).Item("TxnInsGrpSlNo")) = "" Then
                        .Item("TxnInsGrpSlNo") = intTxnSlno + 1
                        dsTranDet.Tables(0).Rows(X).Item("TxnInsGrpSlNo") = intTxnSlno + 1
                        intTxnSlno = intTxnSlno + 1
                    Else
                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(X).Item("TxnInsGrpSlNo")
                    End If
                    ' A row without a transaction id gets one from the sequence named after its
                    ' product type plus "TXN", for example product type X uses purpose "XTXN"; the
                    ' id is stored in the grid so later saves reuse it.
                    If Trim(dsTranDet.Tables(0).Rows(X).Item("TxnIDHdr")) = "" Then
                        dsTranDet.Tables(0).Rows(X).Item("TxnIDHdr") = FnSetAutoNum(strPrdType & "TXN", strBrId)
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(X).Item("TxnIDHdr")
                    Else
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(X).Item("TxnIDHdr")
                    End If
                    .Item("BrId") = dsTranDet.Tables(0).Rows(X).Item("BrID")
                    .Item("PrdId") = dsTranDet.Tables(0).Rows(X).Item("PrdID")
                    .Item("AcctId") = dsTranDet.Tables(0).Rows(X).Item("AcctID")
                    .Item("GlHeadId") = dsTranDet.Tables(0).Rows(X).Item("GlHeadID")
                    If dsTranDet.Tables(0).Rows(X).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                    Else
                        .Item("OprType") = "MISCTRANDR"
                    End If
                    .Item("OprID") = strOprtnId
                    .Item("OptnType") = dsBusnsDet.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(X).Item("OptnTypeID")
                    .Item("OptnID") = dsBusnsDet.Tables(0).Rows(0).Item("OptnId")
                    ' Only the text "Debit" maps to "D" and picks DrAmt; any other TxnType is
                    ' treated as credit with CrAmt.
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(X).Item("TxnType") = "Debit", "D", "C")
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(X).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(X).Item("DrAmt"), dsTranDet.Tables(0).Rows(X).Item("CrAmt"))
                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(X).Item("TxnCyID")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(X).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(X).Item("Narration")
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    ' For NC every row is marked "NI"; other tags keep the grid's own status,
                    ' which FnBuildHdrDS reads to tell new rows ("MI" or "NI") from existing ones.
                    If strOPRTN = "NC" Then
                        .Item("GrdRecStatus") = "NI"

                    Else
                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(X).Item("GrdRecStatus")
                    End If

                End With
              

            Next
            dsMiscDet.DataSetName = "NewDataSet"
            dsMiscDet.Tables(0).TableName = "MiscTxndet"
            strMiscTxnDetDS = objTTDepr.FnXMLInAttrFrmt(dsMiscDet)

            Return strMiscTxnDetDS
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the ledger posting XML as one Ledger block per grid row, each holding a single
    ''' HeaderLdgr row and a single DetailLdgr row linked by HdrUnqID, for example two grid rows
    ''' give two blocks with HdrUnqID 1 and 2. Operation ids, product type, settlement details and
    ''' contra operations come from lookups per row, and dsMiscDet must already hold the matching
    ''' TxnID for each row.
    ''' </summary>
    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String

        Dim DrLdgrHdr, DrLdgrDet As DataRow
        Dim intLstInsGrp As Integer, j As Integer
        Dim strLdgrXML, strRecomHdr, strRecomDet, strOprtnId, strTxnType, strPrdID, strGLHead, strPrdType, strDateDiff As String
        Dim oprtnlID, dsBusnsDet, dsCrOprID, dsDrOprID, dsCrOprnID, dsDrOprnID As DataSet

        Dim intJ As Integer = 0

        Try
            dsBusnsDet = New DataSet
            dsCrOprID = New DataSet
            dsDrOprID = New DataSet
            dsCrOprnID = New DataSet
            dsDrOprnID = New DataSet
            ' Starts from the serial maximum found by FnBuildMiscTxnDetDS, which must therefore
            ' have run first in the same save.
            intLstInsGrp = intFinVal
            dsOwnDet.Tables.Item("DetailLdgr").Columns.Add("BRDID", GetType(System.String))
            For j = 0 To dsTranDet.Tables(0).Rows.Count - 1

                DrLdgrHdr = dsOwnHdr.Tables("HeaderLdgr").NewRow()
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(DrLdgrHdr)

                ' All four operation lookups run for every grid row whichever side the row is on,
                ' because the contra operation below needs the opposite side's id.
                dsCrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(j).Item("PrdID"))
                dsDrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(j).Item("PrdID"))
                dsCrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsDrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                strPrdType = dsCrOprID.Tables(1).Rows(0).Item("PrdType")

                ' intJ stays 0: each pass adds one row to an empty table, serializes it and
                ' removes it at the end, so row 0 is always the row being built.
                With dsOwnHdr.Tables(0).Rows(intJ)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(j).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(j).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(j).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(j).Item("TxnID")
                    .Item("FASTxnID") = strIGrp
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    .Item("TTNDAcctlsas") = dsTranDet.Tables(0).Rows(j).Item("TTNDAcctlsas")
                    ' A row's own BOID, when present, overrides the operation id looked up for its
                    ' credit or debit side.
                    If dsTranDet.Tables(0).Rows(j).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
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
                        ' In MC, rows marked "MI" or "NI" are new lines and are posted as inserts
                        ' with the modifier as creator; all other rows are posted as updates.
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
                    ' HdrUnqID is the one-based grid position and is repeated on the detail row,
                    ' which is how the two rows of a block are tied together.
                    .Item("HdrUnqID") = j + 1
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("FrmIDH") = "N"
                    .Item("Ldgr") = strPrdType
                    .Item("TxnSrc") = "M"
                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"

                    .Item("SunReversed") = "N"


                End With

                ' The detail dataset is recreated on every pass, which drops the BRDID column, so
                ' it is added again on the next line.
                Call FnInitOwnDetlDS()
                dsOwnDet.Tables.Item("DetailLdgr").Columns.Add("BRDID", GetType(System.String))

                dsOwnHdr.DataSetName = "NewDataSet"
                ' Only the inner content of the serialized header is kept; the detail content is
                ' appended to the same NewDataSet element below and the block is closed after it.
                strLdgrXML = strLdgrXML + "<Ledger><NewDataSet>" + clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")

                DrLdgrDet = dsOwnDet.Tables("DetailLdgr").NewRow()
                dsOwnDet.Tables("DetailLdgr").Rows.Add(DrLdgrDet)
                strPrdID = dsTranDet.Tables(0).Rows(j).Item("PrdID")
                strGLHead = dsTranDet.Tables(0).Rows(j).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(j).Item("TxnType")

                strOptnTypeID = dsTranDet.Tables(0).Rows(j).Item("OptnTypeID")
                ' The operation id is read back from the header row just built, so BOID overrides
                ' also reach the business lookup for the detail row.
                strOprtnId = dsOwnHdr.Tables(0).Rows(intJ).Item("OprID")
                dsBusnsDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGLHead, IIf(strTxnType = "Debit", "D", "C"), strOprtnId, strOptnTypeID)

                With dsOwnDet.Tables(0).Rows(intJ)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsBusnsDet.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(j).Item("OptnTypeID")
                    .Item("OptnName") = dsBusnsDet.Tables(0).Rows(0).Item("OptnName")
                    ' In this builder OptnID takes the row's GL head id; FnBuildDelXMl instead
                    ' uses the id returned by the business lookup.
                    .Item("OptnID") = dsTranDet.Tables(0).Rows(j).Item("GLHeadID")
                    .Item("SetlmntID") = dsBusnsDet.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsBusnsDet.Tables(1).Rows(0).Item("SetlmntName")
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

                    ' Only BRS ledgers get a BRDID, and only for new rows, each taking a fresh
                    ' value from the BRS sequence of the branch.
                    If strPrdType = "BRS" Then
                        If dsTranDet.Tables(0).Rows(j).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(j).Item("GrdRecStatus") = "NI" Then
                            .Item("BRDID") = FnSetAutoNum(strPrdType, strBrId)
                        End If
                    End If


                    ' When the first grid row has a BOID, every later row uses that BOID as its
                    ' contra operation; the first row, and all rows when the first has no BOID,
                    ' use the operation of the opposite side, so credit rows point to the
                    ' MISCTRANDR operation and debit rows to MISCTRANCR.
                    If Not (Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) = "") Then
                        If (j <> 0) Then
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

                    ' Serial numbers are normally already set in DsTranDet by FnBuildMiscTxnDetDS,
                    ' which ran first, so rows usually take their stored number here.
                    If dsTranDet.Tables(0).Rows(j).Item("TxnInsGrpSlNo") = " " Then
                        .Item("InsGrpSlNo") = intLstInsGrp + 1
                        intLstInsGrp = intLstInsGrp + 1
                    Else
                        .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(j).Item("TxnInsGrpSlNo")
                    End If


                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType
                    .Item("TxnType") = IIf(strTxnType = "Debit", "D", "C")
                End With

                dsOwnDet.DataSetName = "NewDataSet"
                strLdgrXML = strLdgrXML + clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strLdgrXML = strLdgrXML + "</NewDataSet></Ledger>"
                ' Removing both rows leaves the tables empty for the next pass, which keeps intJ 0
                ' valid and each Ledger block limited to one header and one detail row.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next
            Return strLdgrXML

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds ledger XML for deleted grid rows in the same one-block-per-row shape as FnBuildHdrDS,
    ''' with every header and detail row marked "WH". It keeps each row's stored transaction id and
    ''' serial number, takes FASTxnID from the header, and leaves dates, HdrUnqID and the BRDID
    ''' column out. dsOwnHdr must be empty when it starts, since it writes to row 0.
    ''' </summary>
    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String

        Dim DrLdgrHdr, DrLdgrDet As DataRow
        Dim X As Integer, j As Integer
        Dim strLdgrDelXML, strRecomHdr, strRecomDet, strOprtnId, strTxnType, strPrdID, strGLHead, strPrdType, strDateDiff As String
        Dim oprtnlID, dsBusnsDet, dsCrOprID, dsDrOprID, dsCrOprnID, dsDrOprnID As DataSet

        Dim intJ As Integer = 0

        Try
            oprtnlID = New DataSet
            dsBusnsDet = New DataSet
            dsCrOprID = New DataSet
            dsDrOprID = New DataSet
            dsCrOprnID = New DataSet
            dsDrOprnID = New DataSet

            For j = 0 To dsTranDet.Tables(0).Rows.Count - 1

                DrLdgrHdr = dsOwnHdr.Tables("HeaderLdgr").NewRow()
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(DrLdgrHdr)

                dsCrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(j).Item("PrdID"))
                dsDrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(j).Item("PrdID"))
                dsCrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsDrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                strPrdType = dsCrOprID.Tables(1).Rows(0).Item("PrdType")

                With dsOwnHdr.Tables(0).Rows(intJ)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(j).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(j).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(j).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    ' Deleted rows already carry the transaction id given when they were saved, so
                    ' it is read from the row rather than from dsMiscDet.
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(j).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    If dsTranDet.Tables(0).Rows(j).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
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

                    ' Unlike FnBuildHdrDS, the status does not depend on the tag; every deleted
                    ' row is marked "WH" in both header and detail.
                    .Item("GrdRecStatus") = "WH"

                    .Item("CyFK") = dsTranDet.Tables(0).Rows(j).Item("TxnCyID")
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

                ' Recreating the detail dataset here also keeps its row 0 aligned with the header
                ' row being built.
                Call FnInitOwnDetlDS()

                dsOwnHdr.DataSetName = "NewDataSet"
                strLdgrDelXML = strLdgrDelXML + "<Ledger><NewDataSet>" + clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")

                DrLdgrDet = dsOwnDet.Tables("DetailLdgr").NewRow()
                dsOwnDet.Tables("DetailLdgr").Rows.Add(DrLdgrDet)
                strPrdID = dsTranDet.Tables(0).Rows(j).Item("PrdID")
                strGLHead = dsTranDet.Tables(0).Rows(j).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(j).Item("TxnType")

                strOptnTypeID = dsTranDet.Tables(0).Rows(j).Item("OptnTypeID")
                strOprtnId = dsOwnHdr.Tables(0).Rows(intJ).Item("OprID")
                dsBusnsDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGLHead, IIf(strTxnType = "Debit", "D", "C"), strOprtnId, strOptnTypeID)

                With dsOwnDet.Tables(0).Rows(intJ)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsBusnsDet.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(j).Item("OptnTypeID")
                    .Item("OptnName") = dsBusnsDet.Tables(0).Rows(0).Item("OptnName")
                    ' The option id here comes from the business lookup, while FnBuildHdrDS uses
                    ' the GL head id for the same column.
                    .Item("OptnID") = dsBusnsDet.Tables(0).Rows(0).Item("OptnId")
                    .Item("SetlmntID") = dsBusnsDet.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsBusnsDet.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(j).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(j).Item("DrAmt"), dsTranDet.Tables(0).Rows(j).Item("CrAmt"))
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(j).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")

                    .Item("GrdRecStatus") = "WH"

                    .Item("TokenNo") = 0
                    ' The contra rule matches FnBuildHdrDS: the first row's BOID drives every
                    ' later row, otherwise the opposite side's operation id is used.
                    If Not (Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) = "") Then
                        If (j <> 0) Then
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
                    .Item("TxnChqNo") = ""
                    .Item("TxnChqDt") = ""
                    .Item("TxnDraweeBnk") = ""
                    .Item("TxnDraweeBrn") = ""
                    .Item("TxnInFavourof") = ""
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    .Item("ValueDt") = ""
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(j).Item("Narration")
                    .Item("HdrUnqID") = ""
                    ' Serial numbers are taken as stored; deleted rows are never renumbered.
                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(j).Item("TxnInsGrpSlNo")
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType
                End With


                dsOwnDet.DataSetName = "NewDataSet"
                strLdgrDelXML = strLdgrDelXML + clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strLdgrDelXML = strLdgrDelXML + "</NewDataSet></Ledger>"
                ' Emptying both tables after each block lets the next deleted row be written to
                ' row 0 again.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next
            Return strLdgrDelXML

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns a dataset with the same schema as the grid holding only rows whose TxnType equals
    ''' the given value, for example "Debit". Matching rows are copied by value through LoadDataRow,
    ''' so the input grid is not changed.
    ''' </summary>
    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet

        Dim filetredDS, dsTranDetCopy As DataSet
        Dim rowMatch()
        Dim DtViwFlter As DataTable
        Dim currentRow As DataRow
        Dim reader
        Dim rowval() As Object, I As Integer

        filetredDS = New DataSet
        dsTranDetCopy = New DataSet
        DtViwFlter = New DataTable

        currentRow = DtViwFlter.NewRow()
        dsTranDetCopy = dsTranDet.Copy()

        ' The schema is read from a copy so the result has the same table and columns as the grid
        ' but starts with no rows.
        reader = New System.IO.StringReader(dsTranDetCopy.GetXmlSchema().ToString())
        filetredDS.ReadXmlSchema(reader)
        If (dsTranDetCopy.Tables(0).DefaultView.Count <> 0) Then
            DtViwFlter = dsTranDetCopy.Tables(0).Copy

        End If
        rowMatch = dsTranDetCopy.Tables(0).Select("TxnType = '" & strFilterTyp & "'")
        For I = 0 To rowMatch.Length - 1
            rowval = rowMatch(I).ItemArray()
            filetredDS.Tables(0).LoadDataRow(rowval, False)
        Next

        Return filetredDS
    End Function

    ''' <summary>
    ''' Recreates the four datasets used by the header, detail and ledger builders; FnSetMiscTran
    ''' calls it once per save, before any of them.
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
    ''' Creates the empty HeaderLdgr table used for one ledger header row at a time; every column is
    ''' text.
    ''' </summary>
    Private Function FnInitOwnHdrDS()
        Try

            dsOwnHdr = New DataSet()
            dsOwnHdr.Tables.Add("Table")
            dsOwnHdr.Tables(0).TableName = "HeaderLdgr"

            With dsOwnHdr.Tables(0).Columns
                .Add("BrID", GetType(System.String))
                .Add("PrdID", GetType(System.String))
                .Add("AcctID", GetType(System.String))
                .Add("OprBrID", GetType(System.String))
                .Add("TxnID", GetType(System.String))
                .Add("FASTxnID", GetType(System.String))
                .Add("GrdRecStatus", GetType(System.String))
                .Add("InsGrpID", GetType(System.String))
                .Add("JVNo", GetType(System.String))
                .Add("OprType", GetType(System.String))
                .Add("OprID", GetType(System.String))
                .Add("BusnsDt", GetType(System.String))
                .Add("CrtdDt", GetType(System.String))
                .Add("CrtdBy", GetType(System.String))

                .Add("CyFK", GetType(System.String))

                .Add("LstModDt", GetType(System.String))
                .Add("LstModBy", GetType(System.String))
                .Add("LstApprvdBy", GetType(System.String))
                .Add("LstApprvdDt", GetType(System.String))
                .Add("Approve", GetType(System.String))
                .Add("Reject", GetType(System.String))
                .Add("SendToEdit", GetType(System.String))
                .Add("HdrUnqID", GetType(System.String))
                .Add("MnLdgrInsGrpID", GetType(System.String))
                .Add("MnLdgrInsGrpSlNo", GetType(System.String))
                .Add("FrmIDH", GetType(System.String))

                .Add("Ldgr", GetType(System.String))
                .Add("TxnSrc", GetType(System.String))
                .Add("RVersion", GetType(System.String))
                .Add("SunRevBrId", GetType(System.String))
                .Add("SunRevBusnsDt", GetType(System.String))
                .Add("SunRevTxnId", GetType(System.String))
                .Add("SunReversed", GetType(System.String))

                .Add("IsRvrsl", GetType(System.String))
                .Add("TTNDAcctlsas", GetType(System.String))


            End With

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Creates the empty DetailLdgr table; only TokenNo is an integer column and the rest are text.
    ''' FnBuildHdrDS adds BRDID after each call.
    ''' </summary>
    Private Function FnInitOwnDetlDS()
        Try

            dsOwnDet = New DataSet()
            dsOwnDet.Tables.Add("DetailLdgr")

            With dsOwnDet.Tables(0).Columns
                .Add("TxnIDSubSlNo", GetType(System.String))
                .Add("OptnType", GetType(System.String))
                .Add("OptnTypeID", GetType(System.String))
                .Add("OptnName", GetType(System.String))
                .Add("OptnID", GetType(System.String))
                .Add("SetlmntID", GetType(System.String))
                .Add("SetlmntOptnName", GetType(System.String))
                .Add("Amount", GetType(System.String))
                .Add("TxnID", GetType(System.String))
                .Add("FASTxnID", GetType(System.String))

                .Add("GrdRecStatus", GetType(System.String))

                .Add("TokenNo", GetType(System.Int32))
                .Add("ContraOprtnID", GetType(System.String))
                .Add("TxnBrID", GetType(System.String))
                .Add("TxnPrdID", GetType(System.String))
                .Add("TxnACNo", GetType(System.String))
                .Add("TxnJVNo", GetType(System.String))
                .Add("TxnChqNo", GetType(System.String))
                .Add("TxnChqDt", GetType(System.String))
                .Add("TxnDraweeBnk", GetType(System.String))
                .Add("TxnDraweeBrn", GetType(System.String))
                .Add("TxnInFavourof", GetType(System.String))

                .Add("ValueDt", GetType(System.String))
                .Add("AvailDt", GetType(System.String))
                .Add("Narration", GetType(System.String))
                .Add("Realised", GetType(System.String))
                .Add("RealisedDt", GetType(System.String))
                .Add("HdrUnqID", GetType(System.String))
                .Add("InsGrpSlNo", GetType(System.String))
                .Add("MnLdgrInsGrpID", GetType(System.String))
                .Add("MnLdgrInsGrpSlNo", GetType(System.String))
                .Add("Ldgr", GetType(System.String))
                .Add("TxnType", GetType(System.String))
                

            End With

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Creates the empty MiscTxnHdr table that FnBuildMiscTxnHdrDS fills with exactly one row.
    ''' </summary>
    Private Function FnInitMiscHdrDS()
        Try

            dsMiscHdr = New DataSet()
            dsMiscHdr.Tables.Add("Table")
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"

            With dsMiscHdr.Tables(0).Columns
                .Add("OprBrID", GetType(System.String))
                .Add("IBTNo", GetType(System.String))
                .Add("InsGrpID", GetType(System.String))
                .Add("BusnDt", GetType(System.String))
                .Add("IsRvrsl", GetType(System.String))
                .Add("JVNo", GetType(System.String))
                .Add("FASTxnID", GetType(System.String))
                .Add("TxnID", GetType(System.String))
                .Add("Approve", GetType(System.String))
                .Add("Reject", GetType(System.String))
                .Add("SendToEdit", GetType(System.String))
                .Add("CrtdDt", GetType(System.String))
                .Add("CrtdBy", GetType(System.String))
                .Add("LstModDt", GetType(System.String))
                .Add("LstModBy", GetType(System.String))
                .Add("ApprvdDt", GetType(System.String))
                .Add("ApprvdBy", GetType(System.String))
                .Add("LstApprvdDt", GetType(System.String))
                .Add("LstApprvdBy", GetType(System.String))
                .Add("GrdRecStatus", GetType(System.String))

            End With

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Creates the empty MiscTxnDet table that FnBuildMiscTxnDetDS fills with one row per grid row.
    ''' </summary>
    Private Function FnInitMiscDetDS()
        Try

            dsMiscDet = New DataSet()
            dsMiscDet.Tables.Add("Table")
            dsMiscDet.Tables(0).TableName = "MiscTxnDet"

            With dsMiscDet.Tables(0).Columns
                .Add("TxnInsGrpSlNo", GetType(System.String))
                .Add("TxnID", GetType(System.String))
                .Add("BrId", GetType(System.String))
                .Add("PrdId", GetType(System.String))
                .Add("AcctId", GetType(System.String))
                .Add("GlHeadId", GetType(System.String))
                .Add("OprType", GetType(System.String))
                .Add("OprID", GetType(System.String))
                .Add("OptnType", GetType(System.String))
                .Add("OptnTypeID", GetType(System.String))
                .Add("OptnID", GetType(System.String))
                .Add("TxnType", GetType(System.String))
                .Add("TxnAmt", GetType(System.String))
                .Add("TxnCyID", GetType(System.String))
                .Add("ValueDt", GetType(System.String))
                .Add("AvailDt", GetType(System.String))
                .Add("ProcessingDt", GetType(System.String))
                .Add("Narration", GetType(System.String))
                .Add("Realised", GetType(System.String))
                .Add("RealisedDt", GetType(System.String))
                .Add("GrdRecStatus", GetType(System.String))

            End With

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Creates the empty FASDet table; FnBuildFASDet writes to its row 0, so it must run just
    ''' before that builder.
    ''' </summary>
    Private Function FnInitFASDS()
        Try

            dsFasDet = New DataSet()
            dsFasDet.Tables.Add("Table")
            dsFasDet.Tables(0).TableName = "FASDet"

            With dsFasDet.Tables(0).Columns
                .Add("BrID", GetType(System.String))
                .Add("BusnDt", GetType(System.String))
                .Add("CrtdBy", GetType(System.String))
                .Add("CrtdDt", GetType(System.String))
                .Add("FASTxnID", GetType(System.String))

            End With

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the one-row FASDet payload: branch, business date, user, log date and the FASTxnID
    ''' currently on the header. It is built before strIGrp is set, so it always carries the
    ''' header's value at that moment.
    ''' </summary>
    Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String

        Dim DrFAS As DataRow
        Dim X As Integer
        Dim arrAmount(), dblDrAMt As Double
        Dim strFASDet As String
        Try

            DrFAS = dsFasDet.Tables("FASDet").NewRow()
            dsFasDet.Tables("FASDet").Rows.Add(DrFAS)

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
    ''' Routes loading by tag: V and M validate the key fields and then load the saved record
    ''' through FnFetchDetls, while G, U and H load a draft or pending record through FnFetchHDU.
    ''' Other tags return an array of empty elements.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()
        Dim ArrStrTemp(2) As String
        Try
            'Reading values from current XML string
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case strOPRTN
                Case "V", "M"
                    ArrStrTemp = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)     '<---function for key field validation

                    If ArrStrTemp(0) = "-1" Then     '<---No Errors found
                        ArrStrTemp = FnFetchDetls(XMLStr)
                    End If
                Case "G", "U", "H"
                    ArrStrTemp = FnFetchHDU(XMLStr)
            End Select

            Return ArrStrTemp

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Produces the voucher report for the current record. Unless AllowOverride is set,
    ''' business-rule validation runs first, and only a result of 0 stops the print. Report
    ''' parameters are then built in report order from their source section, the report is rendered
    ''' and its returned file name is stored in TBLCONTROLDEF.URL with a P010 message naming the
    ''' FASTxnID.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
        Dim dsRptParams, dsRecType, dsMstViw As New DataSet
        Dim drMstViw As DataRow
        Dim strVchrID, strBodyAuth, strBrID, strFromdt, strVchrType As String
        Dim strTskID, strtOPRTN, strDateFormat As String
        Dim strPDFFileName, strReceiptNo, strVchampont1, vchnumber, strampt As String
        Dim StrFileName As String = ""
        Dim arrAmount() As Integer
        Dim ArrStrTemp(2), arrVchrNo(3), arrViewDet(2), strVal(2), strTemp, ArrParam(), ArrParamName, strReportName, ArrParamFldName(), ArrParamTblName(), strParam As String
        Try
            'Reading values from current XML string
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            'Reading values from the collection
            'This need to be added in all the functions
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")

            'Getting the connection string from config file

            strConn = objBConfg.GetCnStr
            ' strUnqID is not rebuilt here, so the connection uses the name set by the calling
            ' entry point.
            objTxn.FuncCreateConnection(strUnqID, strConn)


            strReportName = "VchrLst"
            strParam = objTTDepr.FnDSToXML(dsOM)
            Dim dsParams As New DataSet()
            ' The second column of TBLCONTROL, taken by position, holds XML that becomes the
            ' parameter dataset; it must have at least two rows, because both row 0 and row 1 are
            ' filled below.
            dsParams = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item(1), "")
            dsParams.Tables(0).TableName = "TBLCONTROL"
            dsParams.Tables(0).Columns.Add("VchrDt")
            dsParams.Tables(0).Columns.Add("VchrType")
            dsParams.Tables(0).Columns.Add("FromDate")
            dsParams.Tables(0).Columns.Add("OptionType")
            dsParams.Tables(0).Columns.Add("ToDate")
            dsParams.Tables(0).Columns.Add("FromNo")
            dsParams.Tables(0).Columns.Add("ToNo")
            dsParams.Tables(0).Rows(0).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            dsParams.Tables(0).Rows(0).Item("VchrType") = "JVP"
            dsParams.Tables(0).Rows(0).Item("FromDate") = ""
            dsParams.Tables(0).Rows(0).Item("OptionType") = "ALL"
            dsParams.Tables(0).Rows(0).Item("ToDate") = ""
            dsParams.Tables(0).Rows(0).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            dsParams.Tables(0).Rows(0).Item("ToNo") = ""
            dsParams.Tables(0).Rows(1).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            dsParams.Tables(0).Rows(1).Item("VchrType") = "JVP"
            dsParams.Tables(0).Rows(1).Item("FromDate") = ""
            dsParams.Tables(0).Rows(1).Item("OptionType") = "ALL"
            dsParams.Tables(0).Rows(1).Item("ToDate") = ""
            dsParams.Tables(0).Rows(1).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            dsParams.Tables(0).Rows(1).Item("ToNo") = ""

            ' With AllowOverride the validation is skipped and the print proceeds as if it had
            ' passed.
            If (AllowOverride <> CType("True", Boolean)) Then
                ArrStrTemp = objbr.FnBrValidation(strMnuID, strParam, strOPRTN, strUnqID, strLang, False, "", "", "", "", "")
            Else
                ArrStrTemp(0) = "-1"
            End If
            If ArrStrTemp(0) = 0 Then
            Else
                ArrStrTemp(0) = "-1"

                ' Parameter definitions are fetched in report order; if none are found, V002 is
                ' reported and no report is produced.
                ArrStrTemp = objReports.FnGetParamByOrder(strUnqID, strReportName)

                If ArrStrTemp(0) = "-1" Then
                    dsRptParams = objTTDepr.FnXMLToDS(ArrStrTemp(1), "")
                    ArrParam = New String(dsRptParams.Tables(0).Rows.Count - 1) {}
                    ArrParamFldName = New String(dsRptParams.Tables(0).Rows.Count - 1) {}
                    ArrParamTblName = New String(dsRptParams.Tables(0).Rows.Count - 1) {}
                    For i As Integer = 0 To dsRptParams.Tables(0).Rows.Count - 1
                        ArrParam(i) = dsRptParams.Tables(0).Rows(i).Item("ParameterName")
                        ArrParamTblName(i) = dsRptParams.Tables(0).Rows(i).Item("ParamTblName")
                        ArrParamFldName(i) = dsRptParams.Tables(0).Rows(i).Item("ParameterField")
                        strParam = dsRptParams.Tables(0).Rows(i).Item("ParamSection")
                        ' Each report parameter becomes "Name=Value". D takes the value from dsParams
                        ' by table and field, H from the session entity collection, and V from
                        ' ParamValue. Example: a D parameter P1 mapped to TBLCONTROL.FromNo with
                        ' FASTxnID 1045 becomes "P1=1045".
                        If strParam = "D" Then
                            ArrParam(i) = ArrParam(i) & "=" & FnGetFldValues(dsParams, ArrParamTblName(i), ArrParamFldName(i))
                        ElseIf strParam = "H" Then
                            ArrParam(i) = ArrParam(i) & "=" & objBSyGen.FnRtnEntColValue(ColnEntVar, ArrParamFldName(i))
                        ElseIf strParam = "X" Then
                            ' Parameters in section X always receive the current FASTxnID.
                            ArrParam(i) = ArrParam(i) & "=" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
                        ElseIf strParam = "V" Then
                            ArrParam(i) = ArrParam(i) + "=" + dsRptParams.Tables(0).Rows(i).Item("ParamValue")
                        End If
                    Next
                    ' The connection is closed before the report is rendered, and Finally closes
                    ' it again afterwards.
                    objTxn.FuncCloseConnection(strUnqID)
                    StrFileName = objViewReport.ViewReport(strUnqID, strReportName, strUsrID, ArrParam, Nothing, Nothing)
                    ArrStrTemp(0) = "-1"
                    dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("URL") = StrFileName
                    strReceiptNo = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " & strReceiptNo, "")
                    ArrStrTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    ArrStrTemp(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"), "")
                    ArrStrTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End If
            Return ArrStrTemp
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Returns the named field from row 0 of the first table whose name matches, turning a blank
    ''' value into the text "Null"; for example a field holding "  " returns "Null", while "1045"
    ''' returns "1045". If no table matches, the function ends without a return value, so it returns
    ''' Nothing.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Dim Cnt As Integer
        Dim row As Integer
        Dim Val As Object
        Try
            For row = 0 To Ds.Tables.Count - 1
                If Ds.Tables(row).TableName = TableName Then
                    Val = Ds.Tables(row).Rows(0).Item(FieldName)
                    If Len(Trim(Val)) = 0 Then
                        Val = "Null"
                    End If
                    Return CType(Val, String)
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Loads a saved record for V or M. V puts the saved lines into the grid and copies record
    ''' status into the session; M reads the pending-approval copy and, if one exists, replaces the
    ''' screen with it. The final block maps the result to "-1", or to "0" with a message chosen by
    ''' the status code.
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()

        Dim strFASTxnID, strBusnDt, strIBTNo As String
        Dim ArrStrTemp(2), strGrdVal(2) As String
        Dim Ds As New DataSet
        Dim dr As DataRow


        Try
            Dim objScrDAL As DAL_MiscTrans_CPVSO = objDAL

            'Reading values from current XML string
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strTxnFlg = "Y"

            ' Normalized the same way as in the entry points, because IBTNo becomes the first part
            ' of the record key below.
            Select Case Trim(dsOM.Tables.Item("TBLCONTROL").Rows(0).Item("IBTNo"))
                Case ""
                    dsOM.Tables.Item("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End Select

            strIBTNo = dsOM.Tables.Item("TBLCONTROL").Rows(0).Item("IBTNo")
            strFASTxnID = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            strBusnDt = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            ' Loads the saved lines by FASTxnID and business date; a "-1" here means the record
            ' was found in the saved tables.
            strGrdVal = objScrDAL.FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strFASTxnID, Nothing, strBusnDt, "0")
            If strGrdVal(0) = "-1" Then

                If strOPRTN = "V" Then
                    strScrMVal = strIBTNo & "|" & strFASTxnID & "|" & strBusnDt
                    Ds = objTTDepr.FnXMLToDS(strGrdVal(1), "")
                    Ds.Tables(0).TableName = "ITEMDET"
                    Ds.Tables(0).Columns.Remove(("FASTxnID"))
                    Ds.Tables(0).Columns.Remove(("BusnDt"))
                    dsOM.Tables.Item("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(Ds)
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                    strGrdVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                ElseIf strOPRTN = "M" And strGrdVal(0) = "-1" Then
                    strScrMVal = strIBTNo & "|" & strFASTxnID & "|" & strBusnDt

                    strGrdVal = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If strGrdVal(0) = "-1" Then
                        strGrdVal = FnChkRtnDS(objTTDepr.FnXMLToDS(strGrdVal(1), ""), XMLstr, "")
                    End If
                Else
                    ' Any other tag reaching this point is refused with V038, and element 2 set to
                    ' "0" passes that message straight through below.
                    strGrdVal(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", objTTDepr.FNReadResource("V038", strLang, "MSG"), "")
                    strGrdVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    strGrdVal(2) = "0"
                End If
         
            Else
                ' A record not found in the saved tables can still be opened for M when a pending
                ' copy exists under the same key.
                If (strOPRTN = "M" And strGrdVal(0) = "0") Then

                    strScrMVal = strIBTNo & "|" & strFASTxnID & "|" & strBusnDt
                    strGrdVal = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If strGrdVal(0) = "-1" Then
                        strGrdVal = FnChkRtnDS(objTTDepr.FnXMLToDS(strGrdVal(1), ""), XMLstr, "")
                    End If

                End If

            End If

            ' "-1" returns the loaded screen; "6" reports P009; an element 2 of "0" passes the
            ' message already built; any other failure reports P019 for V and V017 otherwise.
            If strGrdVal(0) = "-1" Then
                ArrStrTemp(0) = "-1"
                ArrStrTemp(1) = strGrdVal(1)
            ElseIf strGrdVal(0) = "6" Then
                ArrStrTemp(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                ArrStrTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            ElseIf strGrdVal(2) = "0" Then
                ArrStrTemp(0) = "0"
                ArrStrTemp(1) = strGrdVal(1)
            Else
                ArrStrTemp(0) = "0"
                If strOPRTN = "V" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                End If
                ArrStrTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            Return ArrStrTemp

        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Loads a draft (G) or a pending record (U) by the key in TBLCONTROLDEF.HDU_PK_ID and replaces
    ''' the screen with it through FnChkRtnDS. A blank key returns the incoming XML with "0"; when
    ''' the result is not "-1", an error message chosen by the tag is added and the screen rebuilt.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()

        Dim DTHdr, DTCtrl, DTCrtlDef, DTDayTrans, DTGLTran, Dt As DataTable
        Dim dr As DataRow
        Dim ds, DsChk As New DataSet
        Dim strKeyFld, strVchrDt, strTxnDesc As String
        Dim arrGL(), ArrStrTemp(2), arrChkRes(2) As String
        Try
            'Reading values from current XML string
            DTHdr = New DataTable(strTNameHdr)
            DTCtrl = New DataTable("TBLCONTROL")
            DTCrtlDef = New DataTable("TBLCONTROLDEF")
            DTDayTrans = New DataTable("FAS_tDayTrans")
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables.Item("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnFlg = "Y"
            ' A blank key cannot identify a stored record, so the incoming screen is returned as
            ' is with status "0".
            If strKeyID <> "" Then
                If strOPRTN = "G" Then
                    ArrStrTemp = objDrafts.FnGetDraft(strUnqID, strKeyID)  'Reading draft data
                    If ArrStrTemp(0) = "-1" Then
                        ArrStrTemp = FnChkRtnDS(objTTDepr.FnXMLToDS(ArrStrTemp(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    ArrStrTemp = objUnAuth.FnGETUnAuth(strUnqID, strKeyID) 'Reading Reject reson from unauthorize table
                    If ArrStrTemp(0) = "-1" Then
                        ArrStrTemp = FnChkRtnDS(objTTDepr.FnXMLToDS(ArrStrTemp(1), ""), XMLstr, strOPRTN)

                    End If
                ElseIf strOPRTN = "H" Then
                    'No additional action is required here
                End If
            Else
                ArrStrTemp(0) = "0"
                ArrStrTemp(1) = XMLstr
            End If

            If ArrStrTemp(0) <> "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error", objTTDepr.FNReadResource("Err012", strLang, "MSG"), "")
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error", objTTDepr.FNReadResource("Err013", strLang, "MSG"), "")
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error", objTTDepr.FNReadResource("Err011", strLang, "MSG"), "")
                End If
                ArrStrTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            End If
            Return ArrStrTemp

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Files the current screen as a pending-approval record under this menu and strScrMVal. MC
    ''' updates an existing pending record or inserts one if none exists; every other tag inserts.
    ''' When ParentMnuId is set and the parent has no pending record yet, the parent's record is
    ''' inserted first from ParentXML and a failure there stops the child insert. Any result other
    ''' than "-1" is returned as "0".
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Try
            Dim ArrStrTmp(2), ArrStrTemp(2) As String
            Dim objUnAuth_ As TTUnAuthorized = objUnAuth

            objUnAuth_.FuncInitComp()
            If Oprtn = "MC" Then
                ArrStrTemp = objUnAuth_.FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                ' "0" means no pending record exists yet for this key, so one must be inserted
                ' rather than updated.
                If ArrStrTemp(0) = "0" Then
                    ' The parent is checked first so a parent pending record is created only once,
                    ' before its first child record.
                    If _ParentMnuId <> "" Then
                        ArrStrTemp = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If ArrStrTemp(0) = "0" Then
                            ArrStrTemp = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                            If ArrStrTemp(0) = "-1" Then
                                ArrStrTemp = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If ArrStrTemp(0) <> "-1" Then
                                    ArrStrTemp(0) = "0"
                                End If
                            Else
                                ArrStrTemp(0) = "0"
                            End If
                        Else
                            ArrStrTemp = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If ArrStrTemp(0) <> "-1" Then
                                ArrStrTemp(0) = "0"
                            End If
                        End If
                    Else
                        ArrStrTemp = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If ArrStrTemp(0) <> "-1" Then
                            ArrStrTemp(0) = "0"
                        End If
                    End If
                Else
                    ' An existing pending record is updated in place with the new XML and the
                    ' modifier and date passed in by the caller.
                    ArrStrTemp = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                End If

            Else
                If _ParentMnuId <> "" Then
                    ArrStrTemp = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                    If ArrStrTemp(0) = "0" Then
                        ArrStrTemp = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                        If ArrStrTemp(0) = "-1" Then
                            ArrStrTemp = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If ArrStrTemp(0) <> "-1" Then
                                ArrStrTemp(0) = "0"
                            End If
                        Else
                            ArrStrTemp(0) = "0"
                        End If

                    Else
                        ArrStrTemp = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If ArrStrTemp(0) <> "-1" Then
                            ArrStrTemp(0) = "0"
                        End If

                    End If
                Else
                    ArrStrTemp = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                    If ArrStrTemp(0) <> "-1" Then
                        ArrStrTemp(0) = "0"
                    End If

                End If

            End If
            objUnAuth_ = Nothing
            Return ArrStrTemp
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Saves the whole screen as a draft in its own transaction: no draft key means insert,
    ''' otherwise the draft with that key is updated. It commits with P005 or rolls back with P026
    ''' and closes the connection itself; the calling entry point's Finally closes it again.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        Try
            Dim strDraftKey, strDraft As String
            Dim ArrStrTemp(2) As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The draft is the complete dsOM serialized as XML, so loading it later through
            ' FnChkRtnDS restores every table of the screen.
            strDraft = objTTDepr.FnDSToXML(dsOM)
            strScrMVal = dsOM.Tables.Item("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"
            strDraftKey = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            With objDrafts
                If strDraftKey = "" Then
                    ArrStrTemp = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, strDraft, strUsrID, strLogDtTime)
                Else
                    ArrStrTemp = .FnUpdateDraft(strUnqID, strDraftKey, strDispFld, strDraft, strUsrID, strLogDtTime)
                End If
            End With
            If ArrStrTemp(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                ArrStrTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                ArrStrTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            objTxn.FuncCloseConnection(strUnqID)
            Return ArrStrTemp
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Replaces the screen with a stored copy: the first cell of the first row of DS holds screen
    ''' XML, which becomes the new dsOM while the current HDU_PK_ID is kept. For M, U and H the
    ''' record status is copied into the session. If DS is empty the array is returned with empty
    ''' elements.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()


        Try
            Dim strRet, strKeyID, strMstAudXMl As String
            Dim ArrStrTemp(2), strIBTReqNo As String
            Dim Dsds As New DataSet
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The key is read from the current screen before dsOM is replaced, because the stored
            ' copy may carry a different or blank key.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    strRet = DS.Tables(0).Rows(0).Item(0)
                    DS = New DataSet()
                    DS = objTTDepr.FnXMLToDS(strRet, "")
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then

                            dsOM = New DataSet()
                            dsOM = DS.Copy()
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strKeyID
                            ArrStrTemp(0) = "-1"
                            ' For U the record key becomes the pending-record key itself, so the
                            ' status lookup below finds the pending entry.
                            If strOPRTN = "U" Then strScrMVal = strKeyID
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If
                            ArrStrTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            ArrStrTemp(0) = "0"
                            ArrStrTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        ArrStrTemp(0) = "0"
                        ArrStrTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                End If

            End If


            Return ArrStrTemp


        Catch
            Throw
        End Try


    End Function

    ''' <summary>
    ''' Creates the empty TransactionDetails table; FnBuildFASRecs writes to row X as it adds rows,
    ''' so the table must start empty.
    ''' </summary>
    Private Function FnInitDSForFAS()
        Try

            DsFas = New DataSet()
            DsFas.Tables.Add("TransactionDetails")

            ' 'Add all the columns in the dataset
            With DsFas.Tables(0).Columns
                .Add("OprtngBrID", GetType(System.String))
                .Add("VchType", GetType(System.String))
                .Add("VchNo", GetType(System.String))
                .Add("PrdID", GetType(System.String))
                .Add("GLHeadID", GetType(System.String))
                .Add("AcctID", GetType(System.String))
                .Add("AcctBrID", GetType(System.String))
                .Add("ValDt", GetType(System.String))
                .Add("AvalDt", GetType(System.String))
                .Add("TxnType", GetType(System.String))
                .Add("DrAmt", GetType(System.String))
                .Add("CrAmt", GetType(System.String))
                .Add("CyID", GetType(System.String))
                .Add("Narration", GetType(System.String))
                .Add("InitFrom", GetType(System.String))
                .Add("IsRvrsl", GetType(System.String))
              
            End With

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds one TransactionDetails row per grid row for FAS, marked with voucher type and origin
    ''' "CPVSO". Both DrAmt and CrAmt are copied as entered, the available date is the business date
    ''' and the currency is the branch currency from the session, not the row's own currency.
    ''' </summary>
    Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String

        Dim DrFAS As DataRow
        Dim X As Integer
        Dim arrAmount(), dblDrAMt As Double
        Dim strFASHdr As String
        Try


            For X = 0 To dsTranDet.Tables(0).Rows.Count - 1
                DrFAS = DsFas.Tables("TransactionDetails").NewRow()
                DsFas.Tables("TransactionDetails").Rows.Add(DrFAS)
                With DsFas.Tables(0).Rows(X)
                    .Item("OprtngBrID") = strBrId
                    .Item("VchType") = "CPVSO"
                    .Item("VchNo") = ""
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(X).Item("PrdID")
                    .Item("GLHeadID") = dsTranDet.Tables(0).Rows(X).Item("GLHeadId")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(X).Item("AcctID")
                    .Item("AcctBrID") = dsTranDet.Tables(0).Rows(X).Item("BrID")
                    .Item("ValDt") = dsTranDet.Tables(0).Rows(X).Item("ValueDt")
                    .Item("AvalDt") = strBusnsDt
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(X).Item("TxnType") = "Debit", "D", "C")
                    .Item("DrAmt") = dsTranDet.Tables(0).Rows(X).Item("DrAmt")
                    .Item("CrAmt") = dsTranDet.Tables(0).Rows(X).Item("CrAmt")
                    .Item("CyID") = strCyId
                    .Item("Narration") = dsTranDet.Tables(0).Rows(X).Item("Narration")
                    .Item("InitFrom") = "CPVSO"
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")




                End With
            Next

            strFASHdr = objTTDepr.FnXMLInAttrFrmt(DsFas)

            Return strFASHdr
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the next value of a sequence for a branch without advancing it; if the generator
    ''' returns no rows, the function ends without a return value, so it returns Nothing.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim DsTmp, dsGenID As DataSet
        Dim strDetails, strValue As String
        Try
            DsTmp = New DataSet
            dsGenID = New DataSet
            Dim objSeqGen_ As DAComCon_SeqCreator = objSeqGen
            DsTmp = objTTDepr.FnXMLToDS(objSeqGen_.GetNextValue(strUniqueID, strPurpose, strBrID), "")
            If (DsTmp.Tables.Count > 0) Then
                If (DsTmp.Tables(0).Rows.Count > 0) Then
                    strValue = CStr(DsTmp.Tables(0).Rows(0).Item("Value"))
                    Return strValue
                End If
            End If
            objSeqGen_ = Nothing
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Offers a value to the sequence and returns the value the generator answered with when
    ''' "Changed" is not "0", otherwise the offered value.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim DsTmp, dsSetID As New DataSet
            Dim strDetails, strValue As String
            Dim objSeqGen_ As DAComCon_SeqCreator = objSeqGen
            dsSetID = objTTDepr.FnXMLToDS(objSeqGen_.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
            If dsSetID.Tables(0).Rows(0).Item("Changed") <> "0" Then
                strValue = CStr(dsSetID.Tables(0).Rows(0).Item("Value"))
            Else
                strValue = strCurVal
            End If
            Return strValue
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads the next value of a sequence, then offers it back with SetNextValue; if the generator
    ''' reports "Changed" as "1", its returned value is used, otherwise the read value. If the first
    ''' call returns no rows, the function ends without a return value and returns Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBrID As String)

        Dim DsTmp, dsSetID As DataSet
        Dim strValue As String
        Dim ID As Object
        Try
            DsTmp = New DataSet
            dsSetID = New DataSet
            Dim objSeqGen_ As DAComCon_SeqCreator = objSeqGen
            'Get the Next sequence value    
            DsTmp = objTTDepr.FnXMLToDS(objSeqGen_.GetNextValue(strUnqID, strPurpose, strBrID), "")
            If DsTmp.Tables.Count > 0 Then
                If DsTmp.Tables(0).Rows.Count > 0 Then
                    strValue = CStr(DsTmp.Tables(0).Rows(0).Item("Value"))

                    dsSetID = objTTDepr.FnXMLToDS(objSeqGen_.SetNextValue(strUnqID, strValue, strPurpose, "", strBrID), "")

                    If dsSetID.Tables(0).Rows(0).Item("Changed") = "1" Then
                        ID = CType(dsSetID.Tables(0).Rows(0).Item("Value"), Object)
                        Return ID
                    Else
                        ID = CType(strValue, Object)
                        Return ID
                    End If
                End If
            End If
            objSeqGen_ = Nothing
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds the column as text if it is missing, then writes the value to every row of the first
    ''' table. An empty value is never written, so calling it with "" only ensures the column
    ''' exists.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            If Not DSet.Tables(0).Columns.Contains(ItmName) Then
                DSet.Tables(0).Columns.Add(ItmName, GetType(System.String))
            End If
            For intCnt As Integer = 0 To DSet.Tables(0).Rows.Count - 1

                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(intCnt).Item(ItmName) = ItmVal.ToString
                End If
            Next
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds a one-row HeaderDetail XML with menu id, branch, group id, business date, source text
    ''' and creator for an approval request; operation, settlement and UI-map ids are left empty.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String


        Dim DrApproval As DataRow
        Dim str As String
        Dim strRes, strDet(2) As String

        Try
            dsApproval = New DataSet()
            dsApproval.DataSetName = "DETAIL"
            dsApproval.Tables.Add("Table")
            dsApproval.Tables(0).TableName = "HeaderDetail"
            With dsApproval.Tables(0).Columns
                .Add("ScrID", GetType(System.String))
                .Add("OprtnID", GetType(System.String))
                .Add("SetlmntID", GetType(System.String))
                .Add("BrID", GetType(System.String))
                .Add("UIMapID", GetType(System.String))
                .Add("InsGrpID", GetType(System.String))
                .Add("BusnDt", GetType(System.String))
                .Add("TxnSrc", GetType(System.String))
                .Add("CrtdDt", GetType(System.String))
                .Add("CrtdBy", GetType(System.String))

            End With
            DrApproval = dsApproval.Tables(0).NewRow()
            dsApproval.Tables(0).Rows.Add(DrApproval)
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

            str = objTTDepr.FnDSToXML(dsApproval)

            Return str
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Sets evTASKNAME to "HideKeyFlds" for N and NC so the client keeps the key fields hidden;
    ''' HideTxt is never assigned, so the concatenation adds nothing. The dataset is returned
    ''' unchanged.
    ''' </summary>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet

        Try

            Dim strTxnDetTName, HideTxt, strName As String

            strTxnDetTName = "INT_tMiscTxnDet"


            Select Case strOPRTN
                Case "N", "NC"
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", HideTxt & "HideKeyFlds")
            End Select
            Return dsOM
        Catch
            Throw
        End Try
    End Function




#End Region

End Class
#End Region
