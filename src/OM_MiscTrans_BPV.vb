' Handles a voucher screen for miscellaneous transactions. The public entry points (FnInitPage,
' FnFetchFrmDB, FnSetToDB, FnLSASMSG, FnDeleteFrmDB) parse an XML message into dsOM and the
' entity-variable collection, open a connection keyed by strUnqID, and branch on the operation
' tag. On confirm, FnConfirm hands off to FnSetMiscTran. It stamps approval fields, resets the
' builder datasets, and runs three builders in a fixed order to produce header, detail and ledger
' XML, then writes them through the data layer and ledger posting inside one transaction. Most
' request data lives in class fields that the entry points fill and the private methods read, so a
' private method is only valid after an entry point has run on the same instance. Drafts and the
' unauthorized queue are keyed by strScrMVal or the HDU_PK_ID control value. Results come back as
' string arrays whose first element is "-1" on the success paths and "0" on failure.
#Region "Imports"
Imports System.IO
Imports System.Xml
Imports TTDataAccess.FRW.TTDataAccess.DAComCon
Imports System.Xml.XPath
Imports System.Collections.ObjectModel
Imports WELNONO.DAL_FAS.FAS
Imports System.Math

Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONO.WELNONOGEN
Imports WELNONO.DAL_WELNONO
Imports WELNONO.FAS.DAL
Imports WELNONO.FAS.BL
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.CmnFunctions
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTMCUser
Imports WELNONO

Imports WELNONO.BRValidation
Imports WELNONO.DAL_Reports
Imports WELNONO.OM_Reports

#End Region

Public Class OM_MiscTrans_BPV

#Region "Class Level Declarations"
    Dim objAdds As New DAL_Address
    Dim objBSyGen As New clsWELNONOGEN
    Dim objDALBSy As New clsWELNONO
    ''' <summary>
    ''' Business-rule validator. Every entry point copies XMLCaption and XMLSchema into it before it
    ''' is used.
    ''' </summary>
    Dim objBL As New BL_MiscTrans_BPV
    Dim objDAL As New DAL_MiscTrans_BPV
    Dim objILP As New clsInstLdgrPosting
    ''' <summary>
    ''' Connection and transaction helper. Every call is keyed by strUnqID, so one request's create,
    ''' begin, commit, rollback and close must all use the same value.
    ''' </summary>
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objXMLMsg As New clsXMLMessage
    Dim objBConfg As New CBS_Config
    ''' <summary>
    ''' Sequence source used by FnSetAutoNum, FnGenID and FnSetID to draw new voucher and
    ''' transaction numbers.
    ''' </summary>
    Dim objSeqGen As New DAComCon_SeqCreator
    ''' <summary>
    ''' Unauthorized-queue helper, used for approve, reject, fetch, insert, update and delete of
    ''' pending records keyed by strScrMVal.
    ''' </summary>
    Dim objUnAuth As New TTUnAuthorized
    Dim objTTDepr As New StrManip
    Dim objDrafts As New DAL_Draft
    Dim objbr As New ClsBRValidation
    Dim objViewReport As New Report
    Dim objReports As New DAL_Report
    ''' <summary>
    ''' One-row FAS detail dataset. FnInitFASDS recreates it and FnBuildFASDet fills it.
    ''' </summary>
    Dim dsFasDet As DataSet
    ''' <summary>
    ''' Set to "Y" once a transaction has been begun. The catch blocks of FnSetMiscTran and
    ''' FnSetDraft roll back only when it is "Y", so a failure before the transaction starts does
    ''' not roll back.
    ''' </summary>
    Dim strTxnFlg As String
#End Region

#Region "New Struct and Class for Misc Transactions"

    ''' <summary>
    ''' Screen dataset parsed from the incoming message. Most methods re-parse into it, and
    ''' FnChkRtnDS replaces it wholesale, so it always reflects the most recently loaded XML rather
    ''' than the caller's original.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' Entity variables of the message. They are read with FnRtnEntColValue, changed with
    ''' FnChngEntColValues, and serialized back together with dsOM on every reply.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim ColnEntVar1() As Collection
    ''' <summary>
    ''' Defaults to "en-US" for resource messages. Fnprint overwrites it from evUsrBrwLang, and
    ''' because it is a field, later calls on the same instance keep that value.
    ''' </summary>
    Dim strLang As String = "en-US"

    Dim strKeyID As String
    Dim strConn As String
    Dim StrErrMsg As String
    Dim XMLSchema As String
    Dim XMLCaption As String

    Dim strMsgs As String
    Dim strScrID As String
    Dim strUsrID As String
    Dim strOPRTN As String
    Dim strMnuID As String
    Dim strOptnTypeID As String
    Dim strLogDt As String
    Dim strLogDtTime As String
    ''' <summary>
    ''' Per-request key formed from user, menu and date-time. It identifies the connection and
    ''' transaction for every objTxn, DAL, queue and sequence call.
    ''' </summary>
    Dim strUnqID As String
    ''' <summary>
    ''' Header table name in dsOM. The entry points set it, and the private methods index dsOM with
    ''' it, so they depend on an entry point running first.
    ''' </summary>
    Dim strTNameHdr As String
    Dim strTNameDet As String
    Dim strBrId As String
    Dim strOprBrID As String
    Dim strDispFld As String
    Dim strCyId As String

    ''' <summary>
    ''' FAS transaction rows built by FnBuildFASRecs after FnInitDSForFAS has reset the table.
    ''' </summary>
    Dim DsFas As New DataSet
    Dim strXML As String
    Dim xmlDoc As New XmlDocument
    Dim strTxnId As String
    Dim StrVchId As String

    ''' <summary>
    ''' Voucher group number. FnBuildMiscTxnHdrDS sets it, either newly drawn for NC/GC or taken
    ''' from FASTxnID otherwise. The ledger builders then copy it into FASTxnID and InsGrpID, and
    ''' FnSetMiscTran returns it to the screen.
    ''' </summary>
    Dim strIGrp As String

    Dim strBusnsDt As String
    ''' <summary>
    ''' Working datasets for ledger header, ledger detail, and the misc header and detail rows.
    ''' FnInitializesDS recreates all four before each build.
    ''' </summary>
    Dim dsOwnHdr As DataSet
    Dim dsOwnDet As DataSet
    Dim dsMiscHdr As DataSet
    Dim dsMiscDet As DataSet
    Dim dsApproval As DataSet

    ''' <summary>
    ''' Highest TxnInsGrpSlNo found before new rows are numbered. FnBuildMiscTxnDetDS writes it and
    ''' FnBuildHdrDS starts its own counter from it.
    ''' </summary>
    Private intFinVal As Integer
    ''' <summary>
    ''' Record key for the unauthorized queue and drafts, built as IBTNo, FASTxnID and business date
    ''' joined by "|". For IBTNo "0" and FASTxnID "57" it reads "0|57|" followed by the business
    ''' date. For a "U" load, FnChkRtnDS replaces it with the HDU key.
    ''' </summary>
    Dim strScrMVal As String = ""
    ''' <summary>
    ''' When not empty, FnSetUnAuthorize also places a queue entry under this menu, with _ParentXML
    ''' as its payload, before the screen's own entry.
    ''' </summary>
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String

#End Region

#Region "Properties"
    ''' <summary>
    ''' Schema passed to every FuncGetXMLString call and copied into objBL. It must be set before
    ''' any entry point is called.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal value As String)
            XMLSchema = value
        End Set
    End Property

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
    ''' Menu id for the parent queue entry. An empty value makes FnSetUnAuthorize insert only the
    ''' screen's own entry.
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
    ''' XML stored with the parent queue entry when FnSetUnAuthorize inserts one.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property
#End Region

#Region "Common to All Pages"
    ''' <summary>
    ''' Loads data for the screen. For "N" it prepares a new voucher, with default GL details and,
    ''' when an IBT number is given, the IBT transaction lines. The view-type operations are
    ''' delegated to FnView. On success it re-parses the result and, for existing records, copies
    ''' modification status into the entity variables before returning "-1" and the screen XML.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strIBTNo As String
            Dim strBusnDt As String
            Dim ArrStr(2) As String
            Dim RtnArrStr(2) As String
            Dim ArrStr1(2) As String
            Dim dsTransDefault As New DataSet
            ' Parses the message into ColnEntVar, dsOM and StrErrMsg. All later reads of the
            ' fields below depend on this call.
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
            ' The connection key concatenates without separators. User "U1", menu "M5" and
            ' date-time "T9" give "U1M5T9".
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            ' Opens the connection used by every DAL call in this request. The Finally block
            ' closes it even when an exception is rethrown.
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' A blank IBT number is normalized to "0", so the later "<> "0"" test treats it as "no
            ' IBT reference".
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If
            Select Case strOPRTN
                Case "N"
                    ' A new voucher starts with FASTxnID "0" and has its key fields hidden. The
                    ' control credit amount is seeded from the header's cashamt.
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = "0"
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds")
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("CrAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("cashamt")
                    ' Fetches the default detail line for this menu. On "-1" its transaction type,
                    ' product, GL head, option type and account are copied into the first detail
                    ' row; otherwise the screen is returned unchanged with status "0".
                    ArrStr1 = objDAL.FnGetGLHead_BVP(strUnqID, strMnuID)
                    If ArrStr1(0) = "-1" Then
                        dsTransDefault = objTTDepr.FnXMLToDS(ArrStr1(1))
                        dsTransDefault.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnType") = dsTransDefault.Tables("ITEMDET").Rows(0).Item("TxnType")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("PrdID") = dsTransDefault.Tables("ITEMDET").Rows(0).Item("PrdID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("GlHeadID") = dsTransDefault.Tables("ITEMDET").Rows(0).Item("GlHeadID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("OptnTypeID") = dsTransDefault.Tables("ITEMDET").Rows(0).Item("OptiontypeId")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("AcctID") = dsTransDefault.Tables("ITEMDET").Rows(0).Item("AcctID")
                        ArrStr(0) = "-1"
                        ArrStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        ArrStr(0) = "0"
                        ArrStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                    ' With an IBT number, the key fields are validated first, and only then are
                    ' the IBT lines fetched. Their FASTxnID and BusnDt columns are dropped before
                    ' the lines are stored as the grid XML. If validation fails, its own result is
                    ' returned.
                    If dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") <> "0" Then
                        ArrStr = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                        If ArrStr(0) = "-1" Then
                            strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                            strBusnDt = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                            RtnArrStr = objDAL.FnIBTMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strIBTNo, strBusnDt)
                            If RtnArrStr(0) = "-1" Then
                                dsTransDefault = objTTDepr.FnXMLToDS(RtnArrStr(1), "")
                                dsTransDefault.Tables(0).TableName = "ITEMDET"
                                dsTransDefault.Tables(0).Columns.Remove("FASTxnID")
                                dsTransDefault.Tables(0).Columns.Remove("BusnDt")
                                dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsTransDefault)
                                ArrStr(0) = "-1"
                                ArrStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Else
                                ArrStr(0) = "0"
                                ArrStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            End If
                        End If
                    Else
                        ' Without an IBT number the status is forced to "-1", which replaces a "0"
                        ' left by a failed default lookup above.
                        ArrStr(0) = "-1"
                        ArrStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                Case "V", "M", "H", "G", "U"
                    ArrStr = FnView(XMLStr)
            End Select
            ' On success, the reply XML is parsed back into dsOM so that the status lookup below
            ' uses the fetched FASTxnID rather than the request's.
            If ArrStr(0) = "-1" Then
                objXMLMsg.FuncGetXMLString(ArrStr(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                If strOPRTN <> "N" Then
                    Dim dsModStat As New DataSet
                    ' Reads SendToEdit, LstModBy and LstModDt for the record and exposes them as
                    ' evRecModifiedStatus, evModifiedBy and evModifiedDate. If the lookup fails,
                    ' the reply is still "-1", without those values.
                    RtnArrStr = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strBrId, strBusnsDt)
                    If RtnArrStr(0) = "-1" Then
                        dsModStat = objTTDepr.FnXMLToDS(RtnArrStr(1))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsModStat.Tables(0).Rows(0).Item("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsModStat.Tables(0).Rows(0).Item("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsModStat.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                End If
                ArrStr(0) = "-1"
                ArrStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return ArrStr
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Returns message data after a save. For confirm-type operations, element 0 holds the
    ''' reference number from FnFetchASLSRefNo and element 1 the FASTxnID, so element 0 is not a
    ''' status code on that path. Draft and print operations reuse FnSetDraft and Fnprint.
    ''' </summary>
    Public Function FnLSASMSG(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim ArrStr(2) As String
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
            ' Must be rebuilt exactly as in the other entry points, so the connection opened here
            ' matches the key the helpers use.
            strUnqID = strUsrID & strMnuID & strLogDtTime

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
                    ArrStr(0) = objDAL.FnFetchASLSRefNo(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString, strOprBrID, strBusnsDt)
                    ArrStr(1) = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString
                Case "NF", "GF"
                    ArrStr = FnSetDraft(XMLStr)
                Case "P"
                    ArrStr = Fnprint(XMLStr, AllowOverride)
            End Select
            Return ArrStr
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Saves the screen. Confirm, approve and reject tags go through FnConfirm, draft tags through
    ''' FnSetDraft, and "P" prints. Any other tag returns an array whose elements are all Nothing.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim ArrStr(2) As String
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

            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If
            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    ArrStr = FnConfirm(XMLStr, AllowOverride)
                Case "NF", "GF"
                    ArrStr = FnSetDraft(XMLStr)
                Case "P"
                    ArrStr = Fnprint(XMLStr, AllowOverride)
            End Select
            Return ArrStr

        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Deletes a voucher inside one read-committed transaction that is begun before any check. The
    ''' transaction is committed only when the whole "D" chain ends with "-1"; every other outcome
    ''' of that chain rolls it back.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim ArrStr(2) As String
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
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)

            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            ' Queue key in the same "IBTNo|FASTxnID|BusnDt" form that FnSetMiscTran used when it
            ' queued the record, so FnDelUnAuthRecs finds the same entry.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""

            Select Case strOPRTN
                Case "D"
                    ' An approved record loses its queue entry, its master rows and its ledger
                    ' entries. An unapproved one loses only the queue entry and master rows, and
                    ' only if the send-to-edit check returns "-1"; otherwise message V099 is added
                    ' and the status from that check leads to rollback.
                    ArrStr(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)

                    If ArrStr(0) = "-1" Then
                        ArrStr = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If ArrStr(0) = "-1" Then
                            ArrStr = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                            If ArrStr(0) = "-1" Then
                                ArrStr = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), "", "Y")
                                If ArrStr(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"))
                                    ArrStr(1) = StrErrMsg
                                Else
                                    ' A failed ledger deletion keeps its message text and forces
                                    ' status "0", which rolls back the queue and master deletions
                                    ' made earlier in this transaction.
                                    StrErrMsg = ArrStr(1)
                                    ArrStr(0) = "0"
                                End If
                            End If
                        End If
                    Else
                        ArrStr(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
                        If ArrStr(0) = "-1" Then
                            ArrStr = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If ArrStr(0) = "-1" Then
                                ArrStr = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                                If ArrStr(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"))
                                Else
                                    StrErrMsg = ArrStr(1)
                                    ArrStr(0) = "0"
                                End If
                            End If
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"))
                        End If
                    End If

                    If ArrStr(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
            End Select
            ' Element 1 is always replaced with the screen XML plus accumulated messages, so any
            ' message-only value set above is folded into the reply.
            ArrStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return ArrStr
        Catch ex As Exception
            ' Rolls back before rethrowing. The Finally block still closes the connection
            ' afterwards.
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

#End Region

#Region "Private Function"

    ''' <summary>
    ''' Handles a UI event by re-parsing the screen, reading the operation tag and letting
    ''' FnSetTaskGrp adjust entity variables. It returns "-1" with the updated XML unless an
    ''' exception is thrown.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, _
    ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim returnval As String
            Dim arrStr(2) As String
            Dim ArrStr1(2) As String
            Dim dsTemp As New DataSet

            arrStr(0) = "-1"

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            dsOM = FnSetTaskGrp(dsOM)
            arrStr(0) = "-1"
            arrStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return arrStr
        Catch
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Builds a blank screen. It starts from a fresh dataset and seeds branch, business date,
    ''' branch currency, value date and operating branch from the entity variables. The three tables
    ''' must each arrive with one row.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim ArrStr(2) As String
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("ValueDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            ArrStr(0) = "-1"
            ArrStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return ArrStr
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns list items as XML. Both collections passed to FnRtnListItem start empty and stay
    ''' empty, since the purpose cases add nothing. The list chosen depends only on purpose and the
    ''' request key.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Try
            Dim ColnEntVar1Lcl As Collection
            Dim ColnEntVarLcl As Collection = New Collection
            ColnEntVar1Lcl = New Collection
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

            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, ColnEntVar1Lcl, ColnEntVarLcl)

            Return objTTDepr.FnDSToXML(dsOM)

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Validates before saving. NC, MC and GC run FnRecordValdtion; A and R skip it, starting from
    ''' "-1". Any result other than "0" proceeds to FnSetMiscTran, so a non-"0" warning code also
    ''' leads to a save.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim ArrStr(2) As String
            ArrStr(0) = "-1"
            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                ArrStr = objBL.FnRecordValdtion(strUnqID, XMLStr)
            End If
            If Not ArrStr(0) = "0" Then
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                    ArrStr = FnSetMiscTran(XMLStr, AllowOverride)
                End If
            End If
            Return ArrStr


        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Performs the save, approve or reject for the current tag and returns "-1" or "0" with the
    ''' screen XML. It stamps audit fields, builds all outgoing XML, then runs the data-layer call,
    ''' ledger posting, draft deletion and queue entry in one transaction. That transaction is
    ''' committed or rolled back in a single place at the end.
    ''' </summary>
    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean)
        Try
            strTxnFlg = "N"
            Dim strLdgrDelXML As String
            Dim strDelXML As String
            Dim strMiscHdr As String
            Dim strMiscDet As String
            Dim strLdgrXML As String
            Dim dsTranMst As DataSet = New DataSet
            Dim dsTranDet As New DataSet
            Dim ArrStr(2) As String
            Dim ArrStrRetVal(2) As String
            Dim ArrStrChk(2) As String
            Dim strFASHdr As String = ""
            Dim strFASDet As String = ""

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The draft key is kept so a GC save can delete the draft it came from.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnId = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            StrVchId = ""
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""
            ' After these removals dsTranMst is read by the builders as Tables(0).Rows(0) for the
            ' header. dsOM must therefore hold no tables other than these four and the header, or
            ' that index would point elsewhere.
            dsTranMst = dsOM.Copy
            ' Grid lines arrive as XML in TBLCONTROL.TranDet_GrdXml. Every builder reads dsTranDet
            ' by row index, so the row order here fixes the order of detail, ledger and FAS
            ' records.
            dsTranDet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml"))
            dsTranMst.Tables.Remove("INT_tMiscTxnDet")
            dsTranMst.Tables.Remove("TBLCONTROLDEF")
            dsTranMst.Tables.Remove("TBLCONTROL")
            dsTranMst.Tables.Remove("TBLOMTASK")

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' For a new voucher, a "0" from FnChkApprv stamps it as approved by "Auto" and
                ' builds the FAS records now. Any other result leaves it pending with SendToEdit
                ' "Y". The column names are matched without regard to case, so "APPROVE" written
                ' here is later read as "Approve".
                ArrStrChk = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If ArrStrChk(0) = "0" Then
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                    FnAssignToDS(dsTranMst, "APPROVE", "Y")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")
                    ' Each reset must precede its builder. FnBuildFASRecs writes rows by index
                    ' into DsFas, and FnBuildFASDet writes row 0 of dsFasDet, so stale rows would
                    ' shift or be overwritten.
                    FnInitDSForFAS()
                    strFASHdr = FnBuildFASRecs(dsTranMst, dsTranDet)
                    FnInitFASDS()
                    strFASDet = FnBuildFASDet(dsTranMst, dsTranDet)
                Else
                    ' FnAssignToDS skips empty values. Passing "" therefore only ensures the
                    ' column exists and leaves the approver fields null.
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsTranMst, "APPROVE", "N")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")
                End If
                FnAssignToDS(dsTranMst, "CRTDBY", strUsrID)
                FnAssignToDS(dsTranMst, "CRTDDT", strLogDtTime)
            ElseIf strOPRTN = "MC" Then
                FnAssignToDS(dsTranMst, "LSTMODBY", strUsrID)
                FnAssignToDS(dsTranMst, "LSTMODDT", strLogDtTime)
                FnAssignToDS(dsTranMst, "APPROVE", "N")
                FnAssignToDS(dsTranMst, "REJECT", "N")
                FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")
            ElseIf strOPRTN = "A" Then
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

            ' Recreates dsMiscHdr, dsMiscDet, dsOwnHdr and dsOwnDet. Each builder appends rows by
            ' index, and FnBuildHdrDS adds a BRDID column, which would fail as a duplicate without
            ' a fresh dataset.
            FnInitializesDS()

            ' The order of these three calls matters. The header builder sets strIGrp. The detail
            ' builder numbers lines, assigns TxnIDs, sets intFinVal and fills dsMiscDet, and the
            ' ledger builder reads all of these.
            strMiscHdr = FnBuildMiscTxnHdrDS(dsTranMst, dsTranDet)
            strMiscDet = FnBuildMiscTxnDetDS(dsTranMst, dsTranDet)
            strLdgrXML = FnBuildHdrDS(dsTranMst, dsTranDet)

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ArrStr = objDAL.FnInsertMiscTran(strUnqID, strMiscHdr, strMiscDet, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)
                If ArrStr(0) = "-1" Then
                    ' After a successful insert, the key and the screen's FASTxnID switch to the
                    ' new group number, so the queue entry added below and the returned screen
                    ' both use it.
                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & strIGrp & "|"
                    strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = strIGrp

                    'Do Grid Status Update and populate grid
                    FnAssignToDS(dsTranDet, "GrdRecStatus", "U")
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)

                    StrErrMsg = ArrStr(1)
                    ' Message P023 is filled with the new group number as its parameter.
                    strMsgs = clsXMLMessage.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs)
                    objILP.ScrXmlCaption = XMLCaption
                    ' Posts to the branch ledgers inside the same transaction. strFASHdr and
                    ' strFASDet are still "" here unless the voucher was auto-approved above.
                    ArrStr = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    ' A GC save also deletes its draft. If the deletion returns "0", message P027
                    ' is added and the status stays "0", so the insert and ledger posting are
                    ' rolled back as well.
                    If strOPRTN = "GC" And ArrStr(0) = "-1" Then
                        ArrStr = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        If ArrStr(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", _
                                                                        objTTDepr.FNReadResource("P027", strLang, "MSG"))
                        Else
                            ArrStr(1) = StrErrMsg
                        End If
                    ElseIf Not ArrStr(0) = "-1" Then
                        StrErrMsg = ArrStr(1)
                    End If
                Else
                    StrErrMsg = ArrStr(1)
                End If
            ElseIf strOPRTN = "MC" Then
                ' Lines removed on the screen arrive as bare row XML. They are wrapped in
                ' NewDataSet so they parse as one table, then turned into ledger rows with status
                ' "WH" for the posting call.
                If dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") = "" Then
                    strDelXML = ""
                    strLdgrDelXML = ""
                Else
                    strDelXML = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") & "</NewDataSet>"
                    strLdgrDelXML = FnBuildDelXMl(dsTranMst, objTTDepr.FnXMLToDS(strDelXML))
                End If
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ArrStr = objDAL.FnModifyMiscTran(strUnqID, strMiscHdr, strMiscDet, strDelXML, strMnuID, strOPRTN, strLang, Xmlstr)
                If ArrStr(0) = "-1" Then
                    StrErrMsg = ArrStr(1)

                    'Populate Grid with DB Values
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)

                    objILP.ScrXmlCaption = XMLCaption
                    ArrStr = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, strLdgrDelXML, strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    If Not ArrStr(0) = "-1" Then

                        StrErrMsg = ArrStr(1)
                    End If
                Else
                    StrErrMsg = ArrStr(1)
                End If
            ElseIf strOPRTN = "R" Then
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ' When FnReject does not return "-1", ArrStr keeps elements of Nothing. VB
                ' compares Nothing as an empty string, so the final test below fails and the
                ' transaction is rolled back.
                ArrStrRetVal = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If ArrStrRetVal(0) = "-1" Then
                    ArrStr = objDAL.FnRejectMiscTran(strUnqID, strMiscHdr, strMiscDet, "", strMnuID, strOPRTN, strLang, Xmlstr)
                    StrErrMsg = ArrStr(1)
                End If
            ElseIf strOPRTN = "A" Then
                strMsgs = ""
                ' Declared without a value, strMsgCode is Nothing. That compares equal to ""
                ' below, so outcomes that set no code add no message.
                Dim strMsgCode As String
                strLdgrDelXML = ""
                With objUnAuth
                    objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    strTxnFlg = "Y"
                    ' The approval result is a code. "1" continues to the data-layer approval and
                    ' ledger posting. "2" adds P014 and is treated as success. "3", "4" and "5"
                    ' only add P007, V040 or P008 and keep a non-"-1" status, so they roll back.
                    ArrStr = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)
                    If ArrStr(0) = "1" Then
                        ArrStr = objDAL.FnApproveMiscTran(strUnqID, strMiscHdr, strMiscDet, strLdgrDelXML, strMnuID, strOPRTN, strLang, Xmlstr)
                        If ArrStr(0) = "-1" Then
                            StrErrMsg = ArrStr(1)
                            objILP.ScrXmlCaption = XMLCaption
                            ArrStr = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                        End If
                        If ArrStr(0) = "-1" Then
                            strMsgs = ""
                            ' Element 2 of the ledger result, when not "0", becomes the parameter
                            ' of message P042, appended after the main code.
                            If Not ArrStr(2) = "0" Then
                                strMsgs = clsXMLMessage.FnAssgnMsgParam(ArrStr(2).ToString(), objTTDepr.FNReadResource("P042", strLang, "MSG"))
                            End If
                            ' After approval, the queue entry is removed. Failure to remove it
                            ' selects E002 and leaves a non-"-1" status, so the approval is rolled
                            ' back.
                            ArrStr = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                            If ArrStr(0) = "-1" Then
                                strMsgCode = "P003"
                            Else
                                strMsgCode = "E002"
                            End If
                        Else
                            StrErrMsg = ArrStr(1)
                        End If
                    ElseIf ArrStr(0) = "2" Then
                        strMsgCode = "P014"
                        ArrStr(0) = "-1"
                    ElseIf ArrStr(0) = "3" Then
                        strMsgCode = "P007"
                    ElseIf ArrStr(0) = "4" Then
                        strMsgCode = "V040"
                    ElseIf ArrStr(0) = "5" Then
                        strMsgCode = "P008"
                    End If
                End With
                If Not strMsgCode = "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgCode, "PROCESS", objTTDepr.FNReadResource(strMsgCode, strLang, "MSG"))
                    If Not strMsgs = "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs)
                    End If
                End If
            End If
            ' For NC, GC and MC, a "-1" from FnChkApprv queues the whole screen for approval. Any
            ' other result forces "-1", so a record that needs no approval still commits.
            If ArrStr(0) = "-1" And (strOPRTN = "NC" Or strOPRTN = "GC" Or strOPRTN = "MC") Then
                ArrStr = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If ArrStr(0) = "-1" Then
                    ArrStr = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)
                    If ArrStr(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", _
                                                                        objTTDepr.FNReadResource("E002", strLang, "MSG"))
                    End If
                Else
                    ArrStr(0) = "-1"
                End If
            End If
            ' This is the single commit or rollback point for every path of this method. The reply
            ' always carries the screen XML and the accumulated messages.
            If ArrStr(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                ArrStrRetVal(0) = "-1"
                ArrStrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                ArrStrRetVal(0) = "0"
                ArrStrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return ArrStrRetVal
        Catch ex As Exception
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Builds the one-row MiscTxnHdr XML. It takes the group number, cheque and transfer fields
    ''' from the screen header, and the approval or modification fields for the current tag. Reject
    ''' writes only Reject "Y", and A and R leave GrdRecStatus unset.
    ''' </summary>
    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim strMiscHdr As String
            Dim drMiscHdr As DataRow
            Dim ds As DataSet
            Dim dsKeyDet As DataSet

            ds = New DataSet
            dsKeyDet = New DataSet

            drMiscHdr = dsMiscHdr.Tables("MiscTxnHdr").NewRow
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(drMiscHdr)
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strTxnId = ""
                ' New vouchers draw a fresh group number from sequence purpose "IGRP" for the
                ' branch. Other tags reuse the existing FASTxnID as the group number.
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
                .Item("TXTtrBrID") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TXTtrBrID")
                .Item("TXTTrnACNo") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TXTTrnACNo")
                .Item("TXTCHQSlNo") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TXTCHQSlNo")
                .Item("TXTCHQNo") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TXTCHQNo")
                .Item("TTDCHQDt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TTDCHQDt")
                .Item("TXTInFavour") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TXTInFavour")
                .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")
                .Item("JVNo") = ""
                .Item("FASTxnID") = strIGrp
                .Item("TxnID") = ""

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
            dsMiscHdr.DataSetName = "NewDataSet"
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            strMiscHdr = objTTDepr.FnXMLInAttrFrmt(dsMiscHdr)
            Return strMiscHdr
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Builds the MiscTxnDet XML, one row per grid line, and also writes new serial numbers and
    ''' transaction ids back into dsTranDet for the later builders and the grid.
    ''' </summary>
    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim drMiscDet As DataRow

            Dim strMiscDet As String
            Dim strOprID As String
            Dim strPrdType As String

            Dim ds As DataSet
            Dim dsDelRows As DataSet
            Dim dsBOID As DataSet
            Dim intGrp As Integer
            Dim intOpr As Integer
            Dim intMaxSlNo As Integer
            Dim strGLHead As String
            Dim strPrd As String
            Dim strTxnType As String

            ds = New DataSet
            dsBOID = New DataSet
            dsDelRows = New DataSet

            intMaxSlNo = 0

            ' Finds the highest serial among grid lines and deleted lines, so new numbers never
            ' reuse either. With grid serials 1, blank and 2 and a deleted serial 3, the maximum
            ' is 3 and the blank line gets 4.
            For intGrp = 0 To dsTranDet.Tables(0).Rows.Count - 1
                If Not Trim(dsTranDet.Tables(0).Rows(intGrp).Item("TxnInsGrpSlNo")) = "" Then
                    If CInt(dsTranDet.Tables(0).Rows(intGrp).Item("TxnInsGrpSlNo")) > intMaxSlNo Then
                        intMaxSlNo = dsTranDet.Tables(0).Rows(intGrp).Item("TxnInsGrpSlNo")

                    End If
                End If
            Next

            intGrp = 0

            If Not Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows")) = "" Then
                dsDelRows = objTTDepr.FnXMLToDS("<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") & "</NewDataSet>")
                ' Deleted rows are converted with CInt without a blank check, so each deleted row
                ' must carry a numeric serial.
                For intGrp = 0 To dsDelRows.Tables(0).Rows.Count - 1
                    If CInt(dsDelRows.Tables(0).Rows(intGrp).Item("TxnInsGrpSlNo")) > intMaxSlNo Then
                        intMaxSlNo = dsDelRows.Tables(0).Rows(intGrp).Item("TxnInsGrpSlNo")
                    End If
                Next
            End If

            ' Records the maximum before any new numbers are handed out. In the example above,
            ' intFinVal is 3.
            intFinVal = intMaxSlNo

            For intOpr = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drMiscDet = dsMiscDet.Tables("MiscTxnDet").NewRow
                dsMiscDet.Tables("MiscTxnDet").Rows.Add(drMiscDet)
                strPrd = dsTranDet.Tables(0).Rows(intOpr).Item("PrdID")
                strGLHead = dsTranDet.Tables(0).Rows(intOpr).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(intOpr).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intOpr).Item("OptnTypeID")
                ' Only the first line honours a BOID. Its operation id is the BOID, and the credit
                ' lookup then serves only to supply the product type. Later lines always take the
                ' operation id from the credit or debit lookup by their transaction type.
                If intOpr = 0 Then
                    If Not Trim(dsTranDet.Tables(0).Rows(intOpr).Item("BOID")) = "" Then
                        strOprID = dsTranDet.Tables(0).Rows(intOpr).Item("BOID")
                        dsBOID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrd)
                    Else
                        If dsTranDet.Tables(0).Rows(intOpr).Item("TxnType") = "Credit" Then
                            dsBOID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrd)
                            strOprID = dsBOID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            dsBOID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrd)
                            strOprID = dsBOID.Tables(0).Rows(0).Item("OprtnId")
                        End If
                    End If
                Else
                    If dsTranDet.Tables(0).Rows(intOpr).Item("TxnType") = "Credit" Then
                        dsBOID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrd)
                        strOprID = dsBOID.Tables(0).Rows(0).Item("OprtnId")
                    Else
                        dsBOID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrd)
                        strOprID = dsBOID.Tables(0).Rows(0).Item("OprtnId")
                    End If
                End If


                ' The product type comes from the second table of the lookup. It prefixes the
                ' transaction-id sequence purpose, so type "BRS" draws from "BRSTXN".
                strPrdType = dsBOID.Tables(1).Rows(0).Item("PrdType")

                ' Fetches option type and option id for this product, GL head, direction ("Debit"
                ' maps to "D", anything else to "C"), operation and option type. Row 0 of the
                ' first table is required.
                ds = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrd, strGLHead, IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)

                With dsMiscDet.Tables(0).Rows(intOpr)
                    ' A blank serial takes the next number after the running maximum and is
                    ' written to both the outgoing row and dsTranDet, so the ledger builder and
                    ' the refreshed grid see the same value.
                    If Trim(dsTranDet.Tables(0).Rows(intOpr).Item("TxnInsGrpSlNo")) = "" Then
                        .Item("TxnInsGrpSlNo") = intMaxSlNo + 1
                        dsTranDet.Tables(0).Rows(intOpr).Item("TxnInsGrpSlNo") = intMaxSlNo + 1
                        intMaxSlNo = intMaxSlNo + 1
                    Else
                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(intOpr).Item("TxnInsGrpSlNo")
                    End If

                    ' A blank transaction id is drawn from the sequence. Existing ids are kept, so
                    ' modifying a voucher keeps its line ids.
                    If Trim(dsTranDet.Tables(0).Rows(intOpr).Item("TxnIDHdr")) = "" Then
                        dsTranDet.Tables(0).Rows(intOpr).Item("TxnIDHdr") = FnSetAutoNum(strPrdType & "TXN", strBrId)
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(intOpr).Item("TxnIDHdr")
                    Else
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(intOpr).Item("TxnIDHdr")
                    End If
                    .Item("BrId") = dsTranDet.Tables(0).Rows(intOpr).Item("BrID")
                    .Item("PrdId") = dsTranDet.Tables(0).Rows(intOpr).Item("PrdID")
                    .Item("AcctId") = dsTranDet.Tables(0).Rows(intOpr).Item("AcctID")
                    .Item("GlHeadId") = dsTranDet.Tables(0).Rows(intOpr).Item("GlHeadID")
                    If dsTranDet.Tables(0).Rows(intOpr).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                    Else
                        .Item("OprType") = "MISCTRANDR"
                    End If
                    .Item("OprID") = strOprID
                    .Item("OptnType") = ds.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intOpr).Item("OptnTypeID")
                    .Item("OptnID") = ds.Tables(0).Rows(0).Item("OptnId")
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(intOpr).Item("TxnType") = "Debit", "D", "C")
                    ' Amount is DrAmt for "Debit" lines and CrAmt for every other type, matching
                    ' the D/C mapping on the line above.
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(intOpr).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intOpr).Item("DrAmt"), dsTranDet.Tables(0).Rows(intOpr).Item("CrAmt"))
                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(intOpr).Item("TxnCyID")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(intOpr).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intOpr).Item("Narration")
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""


                    ' Only NC forces line status "NI". Every other tag, including GC, passes the
                    ' grid's own status through.
                    If strOPRTN = "NC" Then
                        .Item("GrdRecStatus") = "NI"
                    Else
                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(intOpr).Item("GrdRecStatus")
                    End If

                End With
            Next


            dsMiscDet.DataSetName = "NewDataSet"
            ' Renamed to "MiscTxndet" only after all lookups by name, and later code reaches this
            ' table by index 0, so the rename affects only the serialized name.
            dsMiscDet.Tables(0).TableName = "MiscTxndet"
            strMiscDet = objTTDepr.FnXMLInAttrFrmt(dsMiscDet)
            Return strMiscDet
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the ledger posting XML, one
    ''' &lt;Ledger&gt;&lt;NewDataSet&gt;…&lt;/NewDataSet&gt;&lt;/Ledger&gt; fragment per grid line,
    ''' each holding one header row and one detail row. Two grid lines give two fragments joined end
    ''' to end. With no grid lines the result is Nothing.
    ''' </summary>
    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
                Dim intMnLdgr As Integer = 0
                Dim strLdgrXML As String
                Dim drLdgrHdr As DataRow
                Dim drLdgrDet As DataRow

                Dim OwnDet As Integer
                Dim intRow As Integer

                Dim intMiscLdgr As Integer
                Dim strPrd As String
                Dim strGL As String
                Dim strTxnType As String
                Dim strOprID As String
                Dim strPrdType As String
                Dim dsDrOprID As New DataSet
                Dim dsCrOprID As New DataSet
                Dim dsCrOprnID As New DataSet
                Dim dsDrOprnID As New DataSet
                Dim ds As New DataSet


            intMiscLdgr = intFinVal
            ' BRDID is added here rather than in FnInitOwnDetlDS. A second call without
            ' FnInitializesDS in between would throw on the duplicate column.
            dsOwnDet.Tables("DetailLdgr").Columns.Add("BRDID", Type.GetType("System.String"))

            For intRow = 0 To dsTranDet.Tables(0).Rows.Count - 1


                    drLdgrHdr = dsOwnHdr.Tables("HeaderLdgr").NewRow
                    dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drLdgrHdr)

                    ' Credit and debit operation lookups, by product and by generic operation, run
                    ' for every line. The product type again comes from the credit lookup's second
                    ' table.
                    dsCrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(intRow).Item("PrdID"))
                    dsDrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(intRow).Item("PrdID"))
                    dsCrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                    dsDrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")

                    strPrdType = dsCrOprID.Tables(1).Rows(0).Item("PrdType")

                    ' intMnLdgr stays 0 because each pass removes its row at the end, so the table
                    ' never holds more than one row when serialized.
                    With dsOwnHdr.Tables(0).Rows(intMnLdgr)
                        .Item("BrID") = dsTranDet.Tables(0).Rows(intRow).Item("BrID")
                        .Item("PrdID") = dsTranDet.Tables(0).Rows(intRow).Item("PrdID")
                        .Item("AcctID") = dsTranDet.Tables(0).Rows(intRow).Item("AcctID")
                        .Item("OprBrID") = strBrId
                        ' TxnID is read from dsMiscDet at the same index. This relies on
                        ' FnBuildMiscTxnDetDS having run first over the same dsTranDet rows in the
                        ' same order.
                        .Item("TxnID") = dsMiscDet.Tables(0).Rows(intRow).Item("TxnID")
                        .Item("FASTxnID") = strIGrp
                        .Item("InsGrpID") = strIGrp

                        .Item("JVNo") = ""

                        .Item("TTNDAcctlsas") = dsTranDet.Tables(0).Rows(intRow).Item("TTNDAcctlsas")

                        ' Unlike the detail builder, any line with a BOID uses it as its operation
                        ' id, not just the first line.
                        If dsTranDet.Tables(0).Rows(intRow).Item("TxnType") = "Credit" Then
                            .Item("OprType") = "MISCTRANCR"
                            If Trim(dsTranDet.Tables(0).Rows(intRow).Item("BOID")) = "" Then
                                .Item("OprID") = dsCrOprID.Tables(0).Rows(0).Item("OprtnId")
                            Else
                                .Item("OprID") = dsTranDet.Tables(0).Rows(intRow).Item("BOID")
                            End If
                        Else
                            .Item("OprType") = "MISCTRANDR"
                            If Trim(dsTranDet.Tables(0).Rows(intRow).Item("BOID")) = "" Then
                                .Item("OprID") = dsDrOprID.Tables(0).Rows(0).Item("OprtnId")
                            Else
                                .Item("OprID") = dsTranDet.Tables(0).Rows(intRow).Item("BOID")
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
                            ' For MC, lines with status "MI" or "NI" are posted as inserts ("I")
                            ' and all others as updates ("U"). The creation fields are overwritten
                            ' just below for every MC line, so all of them end up with the
                            ' modifier's date and user.
                            If dsTranDet.Tables(0).Rows(intRow).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intRow).Item("GrdRecStatus") = "NI" Then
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
                            ' On approval, the creation fields of the ledger rows take the
                            ' approver's date and user.
                            .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdDt")
                            .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdBy")
                            .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdDt")
                            .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdBy")
                        End If
                        .Item("CyFK") = dsTranDet.Tables(0).Rows(intRow).Item("TxnCyID")
                        .Item("HdrUnqID") = intRow + 1
                        .Item("MnLdgrInsGrpID") = ""
                        .Item("MnLdgrInsGrpSlNo") = ""
                        .Item("FrmIDH") = "N"
                        .Item("Ldgr") = strPrdType
                        .Item("TxnSrc") = "M"
                        .Item("RVersion") = ""               'NEW CW Ledger Fields
                        .Item("SunRevBrId") = ""
                        .Item("SunRevBusnsDt") = ""
                        .Item("SunRevTxnId") = "0"
                        .Item("SunReversed") = "N"
                    End With

                    dsOwnHdr.DataSetName = "NewDataSet"
                    ' GetTagValue keeps only the inner rows of the serialized NewDataSet, which
                    ' lets the header row and then the detail row be placed under one shared
                    ' NewDataSet element. Concatenating onto Nothing on the first pass yields just
                    ' the new text.
                    strLdgrXML = strLdgrXML & "<Ledger>" & "<NewDataSet>" & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")

                    drLdgrDet = dsOwnDet.Tables("DetailLdgr").NewRow
                    dsOwnDet.Tables("DetailLdgr").Rows.Add(drLdgrDet)

                    strPrd = dsTranDet.Tables(0).Rows(intRow).Item("PrdID")
                    strGL = dsTranDet.Tables(0).Rows(intRow).Item("GLHeadID")
                    strTxnType = dsTranDet.Tables(0).Rows(intRow).Item("TxnType")
                    strOptnTypeID = dsTranDet.Tables(0).Rows(intRow).Item("OptnTypeID")
                    ' Pricing uses the operation id chosen for the header row, so BOID-based lines
                    ' are priced under the BOID.
                    strOprID = dsOwnHdr.Tables(0).Rows(intMnLdgr).Item("OprID")
                    ds = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrd, strGL, IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)

                    With dsOwnDet.Tables(0).Rows(intMnLdgr)
                        .Item("TxnIDSubSlNo") = 1
                        .Item("OptnType") = ds.Tables(0).Rows(0).Item("OptnType")
                        .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intRow).Item("OptnTypeID")
                        .Item("OptnName") = ds.Tables(0).Rows(0).Item("OptnName")
                        ' In this builder OptnID is the grid's GL head. FnBuildDelXMl uses the
                        ' looked-up option id instead.
                        .Item("OptnID") = dsTranDet.Tables(0).Rows(intRow).Item("GLHeadID")
                        .Item("SetlmntID") = ds.Tables(1).Rows(0).Item("SetlmntId")
                        .Item("SetlmntOptnName") = ds.Tables(1).Rows(0).Item("SetlmntName")
                        .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intRow).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intRow).Item("DrAmt"), dsTranDet.Tables(0).Rows(intRow).Item("CrAmt"))
                        .Item("TxnID") = dsMiscDet.Tables(0).Rows(intRow).Item("TxnID")
                        .Item("FASTxnID") = strIGrp
                        If strOPRTN = "NC" Or strOPRTN = "GC" Then
                            .Item("GrdRecStatus") = "I"
                        ElseIf strOPRTN = "MC" Then
                            If dsTranDet.Tables(0).Rows(intRow).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intRow).Item("GrdRecStatus") = "NI" Then
                                .Item("GrdRecStatus") = "I"
                            Else
                                .Item("GrdRecStatus") = "U"
                            End If

                        End If
                        .Item("TokenNo") = 0
                        ' BRS ledgers give new lines ("MI" or "NI") a BRDID drawn from sequence
                        ' purpose "BRS". Existing lines leave it null.
                        If strPrdType = "BRS" Then
                            If dsTranDet.Tables(0).Rows(intRow).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intRow).Item("GrdRecStatus") = "NI" Then
                                .Item("BRDID") = FnSetAutoNum(strPrdType, strBrId)
                            End If
                        End If
                        ' The contra operation depends on the first grid line. If that line has a
                        ' BOID, every later line gets that BOID as its contra. The first line, and
                        ' every line when there is no BOID, gets the opposite-direction operation,
                        ' debit for a credit line.
                        If Not Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) = "" Then
                            If Not intRow = 0 Then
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
                        .Item("ValueDt") = dsTranDet.Tables(0).Rows(intRow).Item("ValueDt")
                        .Item("AvailDt") = ""
                        .Item("Narration") = dsTranDet.Tables(0).Rows(intRow).Item("Narration")

                        .Item("HdrUnqID") = intRow + 1
                        ' The serial normally comes from dsTranDet, where FnBuildMiscTxnDetDS has
                        ' already numbered blank lines. The intMiscLdgr counter, started at
                        ' intFinVal, is used only when the value is exactly one space.
                        If dsTranDet.Tables(0).Rows(intRow).Item("TxnInsGrpSlNo") = " " Then
                            .Item("InsGrpSlNo") = intMiscLdgr + 1
                            intMiscLdgr = intMiscLdgr + 1
                        Else
                            .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intRow).Item("TxnInsGrpSlNo")
                        End If
                        .Item("MnLdgrInsGrpID") = ""
                        .Item("MnLdgrInsGrpSlNo") = ""
                        .Item("Ldgr") = strPrdType
                        .Item("TxnType") = IIf(strTxnType = "Debit", "D", "C")
                    End With

                    dsOwnDet.DataSetName = "NewDataSet"
                    strLdgrXML = strLdgrXML & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                    strLdgrXML = strLdgrXML & "</NewDataSet></Ledger>"

                    ' Removing both rows resets the tables, so the next pass again writes row 0
                    ' and FnBuildDelXMl later starts from empty tables.
                    dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                    dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))

            Next


            Dim StrReturn As String
            StrReturn = strLdgrXML

            Return StrReturn
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Builds ledger XML in the same fragment shape for lines deleted during a modify. Every row
    ''' carries status "WH", the deleted line's own TxnIDHdr and serial, and blank HdrUnqID and
    ''' ValueDt. It writes row 0 each pass, so dsOwnHdr and dsOwnDet must start empty, as
    ''' FnBuildHdrDS leaves them.
    ''' </summary>
    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim strLdgrDelXML As String
            Dim drDelLdgr As DataRow
            Dim intRow As Integer
            Dim BscsDet As Integer
            Dim dsMiscDel As DataSet
            Dim intMiscLdgr As Integer
            Dim strPrd As String
            Dim strGL As String
            Dim strTxnType As String
            Dim strOprID As String
            Dim strPrdType As String
            Dim ds As DataSet
            Dim dsCrOprID As DataSet
            Dim dsDrOprID As DataSet
            Dim dsCrOprnID As DataSet
            Dim dsDrOprnID As DataSet
            intMiscLdgr = 0
            dsMiscDel = New DataSet
            dsDrOprID = New DataSet
            dsCrOprID = New DataSet
            dsCrOprnID = New DataSet
            dsDrOprnID = New DataSet
            ds = New DataSet

            For intRow = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drDelLdgr = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drDelLdgr)
                dsCrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(intRow).Item("PrdID"))
                dsDrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(intRow).Item("PrdID"))
                dsCrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsDrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                strPrdType = dsCrOprID.Tables(1).Rows(0).Item("PrdType")
                ' intMiscLdgr stays 0 throughout, because each pass removes the rows it added.
                With dsOwnHdr.Tables(0).Rows(intMiscLdgr)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(intRow).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intRow).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intRow).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intRow).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    If dsTranDet.Tables(0).Rows(intRow).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(intRow).Item("BOID")) = "" Then
                            .Item("OprID") = dsCrOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intRow).Item("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(intRow).Item("BOID")) = "" Then
                            .Item("OprID") = dsDrOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intRow).Item("BOID")
                        End If
                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                    .Item("GrdRecStatus") = "WH"


                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intRow).Item("TxnCyID")
                    .Item("HdrUnqID") = ""

                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType
                    .Item("TxnSrc") = "M"
                    .Item("RVersion") = ""                       'NEW CW Ledger Fields
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"

                End With

                dsOwnHdr.DataSetName = "NewDataSet"
                strLdgrDelXML = strLdgrDelXML & "<Ledger>" & "<NewDataSet>" & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")


                drDelLdgr = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drDelLdgr)
                strPrd = dsTranDet.Tables(0).Rows(intRow).Item("PrdID")
                strGL = dsTranDet.Tables(0).Rows(intRow).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(intRow).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intRow).Item("OptnTypeID")
                strOprID = dsOwnHdr.Tables(0).Rows(intMiscLdgr).Item("OprID")
                ds = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrd, strGL, IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)
                With dsOwnDet.Tables(0).Rows(intMiscLdgr)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = ds.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intRow).Item("OptnTypeID")
                    .Item("OptnName") = ds.Tables(0).Rows(0).Item("OptnName")
                    ' Here OptnID comes from the operation lookup, not from the GL head as in
                    ' FnBuildHdrDS.
                    .Item("OptnID") = ds.Tables(0).Rows(0).Item("OptnId")
                    .Item("SetlmntID") = ds.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = ds.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intRow).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intRow).Item("DrAmt"), dsTranDet.Tables(0).Rows(intRow).Item("CrAmt"))
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intRow).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("GrdRecStatus") = "WH"
                    .Item("TokenNo") = 0
                    If Not Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) = "" Then
                        If Not intRow = 0 Then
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
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intRow).Item("Narration")

                    .Item("HdrUnqID") = ""
                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intRow).Item("TxnInsGrpSlNo")
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType
                End With
                dsOwnDet.DataSetName = "NewDataSet"
                strLdgrDelXML = strLdgrDelXML & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strLdgrDelXML = strLdgrDelXML & "</NewDataSet></Ledger>"
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next
            Dim StrReturn As String
            StrReturn = strLdgrDelXML
            Return StrReturn
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns a dataset with the same schema holding only the rows whose TxnType equals
    ''' strFilterTyp, so "Debit" keeps only debit lines. The schema is copied through its XML form,
    ''' and matching rows are appended with LoadDataRow.
    ''' </summary>
    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet
        Dim dsNew As New DataSet
        Dim dsTotal As New DataSet
        Dim temp As DataTable = New DataTable
        Dim rowsFound() As Object
        Dim intCount As Integer
        Dim drTemp As DataRow = temp.NewRow
        dsTotal = dsTranDet.Copy

        'COPY SCHEMA 
        Dim dsReader As Object = New IO.StringReader(dsTotal.GetXmlSchema.ToString)
        dsNew.ReadXmlSchema(dsReader)

        If dsTotal.Tables(0).DefaultView.Count Then
            temp = dsTotal.Tables(0).Copy
        End If

        rowsFound = dsTotal.Tables(0).Select("TxnType = '" & strFilterTyp & "'")

        For intCount = 0 To rowsFound.Length - 1
            Dim DelrowArray As Object()
            DelrowArray = rowsFound(intCount).ItemArray
            dsNew.Tables(0).LoadDataRow(DelrowArray, False)
        Next

        Return dsNew

    End Function

    ''' <summary>
    ''' Recreates the four builder datasets. The FAS datasets are reset separately by FnInitDSForFAS
    ''' and FnInitFASDS.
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
    ''' Ledger header schema. Every column the builders assign must exist here, because assigning an
    ''' unknown column name throws. All columns are strings.
    ''' </summary>
    Private Function FnInitOwnHdrDS()
        Try
            dsOwnHdr = New DataSet
            dsOwnHdr.Tables.Add("Table")
            dsOwnHdr.Tables(0).TableName = "HeaderLdgr"
            With dsOwnHdr.Tables(0).Columns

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
                .Add("RVersion", Type.GetType("System.String"))               'NEW CW Ledger Fields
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
    ''' Ledger detail schema. TokenNo is its only integer column, and the builders set it to 0.
    ''' BRDID is added later by FnBuildHdrDS.
    ''' </summary>
    Private Function FnInitOwnDetlDS()
        Try
            dsOwnDet = New DataSet
            dsOwnDet.Tables.Add("DetailLdgr")
            With dsOwnDet.Tables(0).Columns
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
    ''' Misc header schema. ApprvdDt and ApprvdBy are not assigned by FnBuildMiscTxnHdrDS and stay
    ''' null in its output.
    ''' </summary>
    Private Function FnInitMiscHdrDS()
        Try
            dsMiscHdr = New DataSet
            dsMiscHdr.Tables.Add("Table")
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            With dsMiscHdr.Tables(0).Columns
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
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Function FnInitMiscDetDS()
        Try
            dsMiscDet = New DataSet
            dsMiscDet.Tables.Add("Table")
            dsMiscDet.Tables(0).TableName = "MiscTxnDet"
            With dsMiscDet.Tables(0).Columns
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
    ''' One-row FAS detail schema used by FnBuildFASDet.
    ''' </summary>
    Private Function FnInitFASDS()
        Try
            dsFasDet = New DataSet
            dsFasDet.Tables.Add("Table")
            dsFasDet.Tables(0).TableName = "FASDet"
            With dsFasDet.Tables(0).Columns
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
    ''' Fills row 0 of dsFasDet with branch, business date, user, log date (not log date-time) and
    ''' the header's FASTxnID. It expects FnInitFASDS to have just emptied the table.
    ''' </summary>
    Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim drFASDet As DataRow
            Dim strFASDet As String
            drFASDet = dsFasDet.Tables("FASDet").NewRow
            dsFasDet.Tables("FASDet").Rows.Add(drFASDet)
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
    ''' Routes view operations. "V" and "M" validate the key fields and then load the record. "G",
    ''' "U" and "H" load from drafts or the queue by HDU key. It relies on strOPRTN and strUnqID
    ''' already set by FnFetchFrmDB.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()
        Try
            Dim ArrStr(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case strOPRTN

                Case "V", "M"
                    ArrStr = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If ArrStr(0) = "-1" Then
                        ArrStr = FnFetchDetls(XMLStr)
                    End If
                Case "G", "U", "H"
                    ArrStr = FnFetchHDU(XMLStr)
            End Select
            Return ArrStr
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Prints the voucher list report for the current voucher. It adds voucher criteria to the
    ''' control XML, runs business-rule validation unless overridden, maps each report parameter to
    ''' a value, and stores the report URL in TBLCONTROLDEF. There is no Catch, so errors propagate
    ''' after the Finally block closes the connection.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
        Dim strReceiptNo As String
        Dim Xml As String
        Dim strBrId As String
        Dim ArrStr1(2) As String
        Dim strURL As String = ""
        Dim dsRptParams As New DataSet
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)


            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            ' Overwrites the language field from the user's browser setting. That value then
            ' applies to every later message on this instance.
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr
            ' Uses strUnqID as left by the entry point; it is not rebuilt here.
            objTxn.FuncCreateConnection(strUnqID, strConn)

            Dim strRpt As String = "VchrLst"
            strReceiptNo = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            Xml = objTTDepr.FnDSToXML(dsOM)

            Dim tempds As DataSet = New DataSet
            ' The second column of TBLCONTROL row 0 holds nested XML that becomes the criteria
            ' table. Rows 0 and 1 are both written, so that XML must parse to at least two rows.
            tempds = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item(1))
            tempds.Tables(0).TableName = "TBLCONTROL"
            tempds.Tables(0).Columns.Add("VchrDt")
            tempds.Tables(0).Columns.Add("VchrType")
            tempds.Tables(0).Columns.Add("FromDate")
            tempds.Tables(0).Columns.Add("OptionType")
            tempds.Tables(0).Columns.Add("ToDate")
            tempds.Tables(0).Columns.Add("FromNo")
            tempds.Tables(0).Columns.Add("ToNo")
            tempds.Tables(0).Rows(0).Item("VchrDt") = (dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt"))
            tempds.Tables(0).Rows(0).Item("VchrType") = "JVP"
            tempds.Tables(0).Rows(0).Item("FromDate") = ""
            tempds.Tables(0).Rows(0).Item("OptionType") = "ALL"
            tempds.Tables(0).Rows(0).Item("ToDate") = ""
            tempds.Tables(0).Rows(0).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            tempds.Tables(0).Rows(0).Item("ToNo") = ""

            tempds.Tables(0).Rows(1).Item("VchrDt") = (dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt"))
            tempds.Tables(0).Rows(1).Item("VchrType") = "JVP"
            tempds.Tables(0).Rows(1).Item("FromDate") = ""
            tempds.Tables(0).Rows(1).Item("OptionType") = "ALL"
            tempds.Tables(0).Rows(1).Item("ToDate") = ""
            tempds.Tables(0).Rows(1).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            tempds.Tables(0).Rows(1).Item("ToNo") = ""


            ' The Boolean is compared with the string "True", which VB converts, so only an
            ' AllowOverride of True skips validation.
            If AllowOverride <> "True" Then
                ArrStr1 = objbr.FnBrValidation(strMnuID, Xml, strOPRTN, strUnqID, strLang, False, "", "", "", "", "")
            Else
                ArrStr1(0) = "-1"
            End If

            ' A validation result of "0" matches the numeric 0, and the validator's array is
            ' returned unchanged with no report run.
            If ArrStr1(0) = 0 Then
            Else
                ArrStr1(0) = "-1"
                ArrStr1 = objReports.FnGetParamByOrder(strUnqID, strRpt)
                If ArrStr1(0) = "-1" Then
                    dsRptParams = objTTDepr.FnXMLToDS(ArrStr1(1))
                    Dim ParamName(dsRptParams.Tables(0).Rows.Count - 1) As String
                    Dim fielName(dsRptParams.Tables(0).Rows.Count - 1) As String
                    Dim TableName(dsRptParams.Tables(0).Rows.Count - 1) As String

                    For i As Integer = 0 To dsRptParams.Tables(0).Rows.Count - 1
                        ParamName(i) = dsRptParams.Tables(0).Rows(i).Item("ParameterName")
                        TableName(i) = dsRptParams.Tables(0).Rows(i).Item("ParamTblName")
                        fielName(i) = dsRptParams.Tables(0).Rows(i).Item("ParameterField")
                        Xml = dsRptParams.Tables(0).Rows(i).Item("ParamSection")
                        ' ParamSection picks where each value comes from. "D" reads a field of the
                        ' criteria table, "H" an entity variable, "X" the voucher number and "V" the
                        ' fixed ParamValue.
                        ' Any other section leaves only the bare parameter name; the others
                        ' produce "Name=value".
                        If Xml = "D" Then
                            ParamName(i) = ParamName(i) & "=" & (FnGetFldValues(tempds, TableName(i), fielName(i)))
                        ElseIf Xml = "H" Then
                            ParamName(i) = ParamName(i) & "=" & (objBSyGen.FnRtnEntColValue(ColnEntVar, fielName(i)))
                        ElseIf Xml = "X" Then
                            ParamName(i) = ParamName(i) & "=" & strReceiptNo
                        ElseIf Xml = "V" Then
                            ParamName(i) = ParamName(i) + "=" + dsRptParams.Tables(0).Rows(i).Item("ParamValue")
                        End If
                    Next
                    ' The connection is closed before ViewReport. The Finally block closes it
                    ' again.
                    objTxn.FuncCloseConnection(strUnqID)
                    strURL = objViewReport.ViewReport(strUnqID, strRpt, strUsrID, ParamName, Nothing, Nothing)
                    ArrStr1(0) = "-1"
                    dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("URL") = strURL
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " & strReceiptNo)
                    ArrStr1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    ArrStr1(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", _
                                                        objTTDepr.FNReadResource("V002", strLang, "MSG"))
                    ArrStr1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End If
            Return ArrStr1
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Returns row 0 of the named field from the first table called TableName, turning a blank
    ''' value into the literal "Null". Blank or spaces give "Null", a value like "A1" is returned as
    ''' is, and no matching table gives Nothing.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Dim ObjVl As Object
        Dim k As Integer
        Try
            For k = 0 To Ds.Tables.Count - 1
                If Ds.Tables(k).TableName = TableName Then
                    ObjVl = Ds.Tables(k).Rows(0).Item(FieldName)
                    If Len(Trim(ObjVl)) = 0 Then ObjVl = "Null"
                    Return ObjVl
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads an existing voucher for "V" or "M". "V" reads the saved lines into the grid and sets
    ''' record status. "M" loads the pending copy from the unauthorized queue, including when the
    ''' main-table lookup returns "0". The results are then mapped to messages.
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        Try
            Dim strIBTNo As String
            Dim strFASTxnID As String
            Dim strBusnDt As String
            Dim strVoucherId As String
            Dim ArrStr(2) As String
            Dim ArrStr1(2) As String

            Dim dsTransDefault As New DataSet
            Dim objScrDAL As DAL.DAL_MiscTrans_BPV = objDAL

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strTxnFlg = "Y"
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If
            strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
            strFASTxnID = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            strBusnDt = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            ' Selects by FASTxnID and business date. strVoucherId is passed without being
            ' assigned.
            ArrStr1 = objScrDAL.FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strFASTxnID, strVoucherId, strBusnDt, "0")
            If ArrStr1(0) = "-1" Then
                If strOPRTN = "V" Then
                    dsTransDefault = objTTDepr.FnXMLToDS(ArrStr1(1))
                    dsTransDefault.Tables(0).TableName = "ITEMDET"
                    dsTransDefault.Tables(0).Columns.Remove("FASTxnID")
                    dsTransDefault.Tables(0).Columns.Remove("BusnDt")
                    ' Drops FASTxnID and BusnDt from the lines before storing them as grid XML, in
                    ' the same way the IBT path in FnFetchFrmDB does.
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsTransDefault)
                    strScrMVal = strIBTNo & "|" & strFASTxnID & "|" & strBusnDt
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                    ArrStr1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                ElseIf strOPRTN = "M" And ArrStr1(0) = "-1" Then
                    strScrMVal = strIBTNo & "|" & strFASTxnID & "|" & strBusnDt
                    ' For "M", the screen is rebuilt from the queued XML rather than the main
                    ' tables, so edits resume from the pending version.
                    ArrStr1 = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If ArrStr1(0) = "-1" Then
                        ArrStr1 = FnChkRtnDS(objTTDepr.FnXMLToDS(ArrStr1(1)), XMLstr)
                    End If
                Else
                    ArrStr1(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", _
                                                                objTTDepr.FNReadResource("V038", strLang, "MSG"))
                    ArrStr1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    ArrStr1(2) = "0"
                End If
            ElseIf strOPRTN = "M" And ArrStr1(0) = "0" Then
                strScrMVal = strIBTNo & "|" & strFASTxnID & "|" & strBusnDt
                ArrStr1 = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If ArrStr1(0) = "-1" Then
                    ArrStr1 = FnChkRtnDS(objTTDepr.FnXMLToDS(ArrStr1(1)), XMLstr)
                End If
            End If


            If ArrStr1(0) = "-1" Then
                ArrStr(0) = "-1"
                ArrStr(1) = ArrStr1(1)
            ElseIf ArrStr1(0) = "6" Then
                ArrStr(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", _
                                                        objTTDepr.FNReadResource("P009", strLang, "MSG"))
                ArrStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                If ArrStr1(2) = "0" Then
                    ArrStr(0) = "0"                         ' It will be equal to "0" if validation fails othwerwise "-1"
                    ArrStr(1) = ArrStr1(1)
                Else
                    ArrStr(0) = "0"
                    If strOPRTN = "V" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", _
                                                            objTTDepr.FNReadResource("P019", strLang, "MSG"))
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", _
                                                           objTTDepr.FNReadResource("V017", strLang, "MSG"))
                    End If
                    ArrStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If

            End If

            Return ArrStr
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads a draft ("G") or a queue entry ("U") by the HDU key and rebuilds the screen from it.
    ''' "H" performs no load, so it always ends in message Err013. An empty key returns "0" with an
    ''' Err message chosen by tag.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Try
            Dim ArrStr(2) As String
            Dim ArrStr1(2) As String
            Dim dsBankDefault As New DataSet
            Dim dsTransVoucheCr As New DataSet
            Dim tblHeader As New DataTable(strTNameHdr)
            Dim tblControl As New DataTable("TBLCONTROL")
            Dim tblControlDef As New DataTable("TBLCONTROLDEF")
            Dim tblDayTrans As New DataTable("FAS_tDayTrans")


            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnFlg = "Y"

            If Not strKeyID = "" Then
                If strOPRTN = "G" Then
                    ArrStr = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If ArrStr(0) = "-1" Then
                        ArrStr = FnChkRtnDS(objTTDepr.FnXMLToDS(ArrStr(1)), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    ArrStr = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If ArrStr(0) = "-1" Then
                        ArrStr = FnChkRtnDS(objTTDepr.FnXMLToDS(ArrStr(1)), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "H" Then
                End If
            Else
                ArrStr(0) = "0"
                ArrStr(1) = XMLstr
            End If
            If Not ArrStr(0) = "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error", _
                                                                objTTDepr.FNReadResource("Err012", strLang, "MSG"))
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error", _
                                                                objTTDepr.FNReadResource("Err013", strLang, "MSG"))
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error", _
                                                            objTTDepr.FNReadResource("Err011", strLang, "MSG"))
                End If
                ArrStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return ArrStr
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Creates or refreshes the approval-queue entry. For MC, an existing entry is updated with
    ''' ModBy and ModDt; otherwise a new entry is inserted. When a parent menu is set and has no
    ''' entry yet, the parent entry with _ParentXML is inserted first and the screen's entry only if
    ''' that succeeds. Insert failures are reported as "0".
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, _
                        ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", _
                        Optional ByVal ModBy As String = "") As String()
        Try
            Dim ArrStrReturn(2) As String
            Dim ArrStr(2) As String
            With objUnAuth
                .FuncInitComp()
                If Oprtn = "MC" Then
                    ' A "0" from the fetch means no entry exists under the screen's menu for this
                    ' key, which is what triggers an insert rather than an update.
                    ArrStr = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    If ArrStr(0) = "0" Then
                        If Not _ParentMnuId = "" Then       ' Parent menu insertion in UnAuth
                            ArrStr = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If ArrStr(0) = "0" Then
                                ArrStr = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, _
                                                      strDispFld, strUsrID, strLogDtTime, _ParentXML)
                                If ArrStr(0) = "-1" Then
                                    ArrStr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, _
                                                          strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                    If Not ArrStr(0) = "-1" Then
                                        ArrStr(0) = "0"
                                    End If
                                Else
                                    ArrStr(0) = "0"
                                End If
                            Else
                                ArrStr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, _
                                                       strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If Not ArrStr(0) = "-1" Then
                                    ArrStr(0) = "0"
                                End If
                            End If
                        Else
                            ArrStr = .FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, _
                                                       strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If Not ArrStr(0) = "-1" Then
                                ArrStr(0) = "0"
                            End If
                        End If
                    Else
                        ' FnSetMiscTran passes the log date-time and user positionally as ModDt
                        ' and ModBy, so the update records who modified the entry and when.
                        ArrStr = .FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, _
                                                   strDispFld, Xmlstr, ModBy, ModDt)
                    End If
                Else            ' Parent menu insertion in UnAuth
                    If Not _ParentMnuId = "" Then
                        ArrStr = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If ArrStr(0) = "0" Then
                            ArrStr = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, _
                                                  strDispFld, strUsrID, strLogDtTime, _ParentXML)
                            If ArrStr(0) = "-1" Then
                                ArrStr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, _
                                                      strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If Not ArrStr(0) = "-1" Then
                                    ArrStr(0) = "0"
                                End If
                            Else
                                ArrStr(0) = "0"
                            End If
                        Else
                            ArrStr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, _
                                                   strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If Not ArrStr(0) = "-1" Then
                                ArrStr(0) = "0"
                            End If
                        End If
                    Else
                        ArrStr = .FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, _
                                                   strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If Not ArrStr(0) = "-1" Then
                            ArrStr(0) = "0"
                        End If
                    End If
                End If
            End With
            Return ArrStr
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves the whole screen as a draft in its own transaction. It inserts when HDU_PK_ID is empty
    ''' and updates that draft otherwise, then commits with P005 or rolls back with P026. It closes
    ''' the connection itself, and the caller's Finally block closes it again.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        Dim strkeyID As String
        Dim ArrStr(2) As String
        Dim strDraftXML As String
        Try
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strDraftXML = objTTDepr.FnDSToXML(dsOM)

            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"
            strkeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            With objDrafts

                If strkeyID = "" Then
                    ArrStr = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, _
                                                  strDraftXML, strUsrID, strLogDtTime)
                Else
                    ArrStr = .FnUpdateDraft(strUnqID, strkeyID, strDispFld, _
                                                 strDraftXML, strUsrID, strLogDtTime)
                End If
            End With
            If ArrStr(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"))
                ArrStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"))
                ArrStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            objTxn.FuncCloseConnection(strUnqID)
            Return ArrStr
        Catch ex As Exception
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Rebuilds the screen from stored XML. The first cell of DS holds the saved XML, which
    ''' replaces dsOM entirely, but the caller's HDU_PK_ID is written back so a later save targets
    ''' the same draft or queue entry. The status entity variables are refreshed for "M", "U" and
    ''' "H". An empty DS returns elements of Nothing.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Try
            Dim dsFilter As New DataSet
            Dim ArrStr(2) As String
            Dim strKeyID As String
            Dim intFor As Integer
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    Dim strXML As String
                    strXML = DS.Tables(0).Rows(0).Item(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(strXML)
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strKeyID
                            ArrStr(0) = "-1"
                            ' For "U", the queue key itself becomes the record key passed to
                            ' FnReturnRecStatusEnt.
                            If strOPRTN = "U" Then strScrMVal = strKeyID
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If
                            ArrStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            ArrStr(0) = "0"
                            ArrStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        ArrStr(0) = "0"
                        ArrStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If
            Return ArrStr
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' FAS transaction schema that FnBuildFASRecs fills, one row per grid line.
    ''' </summary>
    Private Function FnInitDSForFAS()
        Try
            DsFas = New DataSet
            DsFas.Tables.Add("TransactionDetails")
            With DsFas.Tables(0).Columns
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
    ''' Builds one FAS row per grid line with voucher type "BPV", the line's own debit and credit
    ''' amounts, the business date as available date, the branch currency and the header's reversal
    ''' flag. Rows are addressed by loop index, so DsFas must be freshly reset.
    ''' </summary>
    Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim drFASRec As DataRow
            Dim strFASHdr As String
            For i As Integer = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drFASRec = DsFas.Tables("TransactionDetails").NewRow
                DsFas.Tables("TransactionDetails").Rows.Add(drFASRec)

                With DsFas.Tables(0).Rows(i)
                    .Item("OprtngBrID") = strBrId
                    .Item("VchType") = "BPV"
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
                    .Item("InitFrom") = "FAS"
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
    ''' Returns the next sequence value for the purpose and branch, or Nothing when the sequencer
    ''' returns no row.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim ds As New DataSet
            Dim dsid As New DataSet
            Dim strNewId As String
            With objSeqGen
                ds = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID))
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        strNewId = ds.Tables(0).Rows(0).Item("Value")
                        Return strNewId
                    End If
                End If
            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Offers strCurVal to the sequencer. When "Changed" is anything but "0", the sequencer's Value
    ''' is returned; otherwise strCurVal is kept.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim DSSeqDet As New DataSet
            Dim strSeq As String
            Dim dsid As New DataSet
            With objSeqGen
                dsid = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID))
                If dsid.Tables(0).Rows(0).Item("Changed") <> "0" Then
                    strSeq = dsid.Tables(0).Rows(0).Item("Value")
                Else
                    strSeq = strCurVal
                End If
                Return strSeq
            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Draws the next value and confirms it with SetNextValue. A "Changed" of "1" returns the
    ''' sequencer's replacement Value, anything else the drawn value. A drawn "105" returns "105"
    ''' unless the confirmation reports Changed "1" with another value. It uses the field strUnqID,
    ''' and returns Nothing if no value is drawn.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim ds As New DataSet
            Dim dsid As New DataSet
            Dim strSeq As String

            With objSeqGen
                ds = objTTDepr.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        strSeq = ds.Tables(0).Rows(0).Item("Value")
                        dsid = objTTDepr.FnXMLToDS(.SetNextValue(strUnqID, strSeq, strPurpose, "", strBrID))
                        If dsid.Tables(0).Rows(0).Item("Changed") = "1" Then
                            FnSetAutoNum = dsid.Tables(0).Rows(0).Item("Value")
                        Else
                            FnSetAutoNum = strSeq
                        End If
                        Exit Function
                    End If
                End If
            End With
            Exit Function
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Ensures the column exists on the first table and writes the value to every row. An empty
    ''' value adds the column but writes nothing, so existing values or nulls remain.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim i As Integer
            If Not DSet.Tables(0).Columns.Contains(ItmName) Then DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            For i = 0 To DSet.Tables(0).Rows.Count - 1
                If Not ItmVal = "" Then DSet.Tables(0).Rows(i).Item(ItmName) = ItmVal.ToString
            Next
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds a one-row HeaderDetail XML for approval from the menu, branch, group number, business
    ''' date, log date and user. The cheque and transfer columns stay null.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String
        Dim dr As DataRow
        Dim strXML As String
        Try
            dsApproval = New DataSet
            Dim arrStr(2) As String
            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")

                With .Tables(0).Columns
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
                    .Add("TxnSrc", Type.GetType("System.String"))                     'TXNSRC
                    .Add("CrtdDt", Type.GetType("System.String"))
                    .Add("CrtdBy", Type.GetType("System.String"))
                End With
                .Tables(0).TableName = "HeaderDetail"

            End With
            dr = dsApproval.Tables(0).NewRow
            dsApproval.Tables(0).Rows.Add(dr)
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
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' For "N" and "NC" it sets evTASKNAME. Taskname is never assigned, so the value is just
    ''' "HideKeyFlds". The dataset passed in is returned unchanged.
    ''' </summary>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        Dim Taskname As String
        Try

            Dim strTable As String = "INT_tMiscTxnDet"

            If strOPRTN = "N" Or strOPRTN = "NC" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", Taskname & "HideKeyFlds")
            End If
            Return dsOM
        Catch
            Throw
        End Try
    End Function

#End Region

End Class
