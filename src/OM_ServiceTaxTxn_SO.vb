' Drives a screen for a miscellaneous transaction that carries service tax and TDS. Each public
' entry point unpacks the screen XML into ColnEntVar and dsOM, reads the session values it needs
' and opens a connection keyed by user, menu and timestamp. FnFetchFrmDB prices a new entry
' (operation N) through the DAL and fills the grid, or loads an existing, draft or pending record
' for V, M, G, U and H; FnSetToDB routes confirm, approve, reject, draft and print operations;
' FnDeleteFrmDB removes a record. A save runs FnConfirm, then FnSetMiscTran, whose builders turn
' the grid into header, detail, ledger and voucher XML that is written in one transaction,
' committed only when the final status is -1. The private helpers share state through class fields
' (strOPRTN, strUnqID, strBrId, strIGrp, strScrMVal, intFinVal and the builder DataSets), so an
' entry point must set those first and the builders must run in the order FnSetMiscTran calls
' them.
Imports System.Data.SqlClient
Imports WELNONOFRW.FRW
Imports WELNONO.DAL_WELNONO
Imports System.Xml
Imports System.Text

''' <summary>
''' An instance keeps request data in the fields below. The public entry points overwrite them, and
''' the private helpers read whatever the most recent entry point left there.
''' </summary>
Public Class OM_ServiceTaxTxn_SO
    Dim objAdds As New DAL_Address
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As New clsWELNONO

    Dim objBL As New BL.BL_ServiceTaxTxn_SO
    Dim objDAL As New DAL.DAL_ServiceTaxTxn_SO

    Dim objILP As New clsInstLdgrPosting

    ''' <summary>
    ''' Connection and transaction manager addressed by a key string. The calls in this class pass
    ''' strUnqID as that key, so create, begin, commit, rollback and close all act on the connection
    ''' opened by the current entry point.
    ''' </summary>
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    ''' <summary>
    ''' The code relies on FuncGetXMLString to refill ColnEntVar and dsOM from screen XML, and on
    ''' FuncSetXMLString to pack them back together with StrErrMsg. Most methods re-parse their
    ''' input this way before they touch dsOM.
    ''' </summary>
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objBConfg As New CBS_Config.CBS_Config
    ''' <summary>
    ''' Sequence source behind FnGenID, FnSetID and FnSetAutoNum, which in turn supply the
    ''' instruction group number, the per-row TxnIDs and the BRS identifiers.
    ''' </summary>
    Dim objSeqGen As New TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' Pending-approval store. Its rows are addressed by menu ID plus the strScrMVal key, and the
    ''' save, approve, reject and delete paths read, insert, update or remove them.
    ''' </summary>
    Dim objUnAuth As New TTUnAuthorized.TTUnAuthorized
    Dim objTTDepr As New TTDeveloper.StrManip
    Dim objDrafts As New TTDraft.DAL_Draft
    Dim objbr As New BRValidation.ClsBRValidation
    Dim objViewReport As New OM_Reports.Report
    Dim objReports As New DAL_Reports.DAL_Report


    ''' <summary>
    ''' Working copy of the screen's tables, among them INT_tMiscTxnHdr, INT_tMiscTxnDet,
    ''' TBLCONTROL, TBLCONTROLDEF and TBLOMTASK. It is rebuilt on each parse, and FnChkRtnDS
    ''' replaces it wholesale with a stored copy.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' Session entity values such as evUsrId, evMnuId and evBrId, read with FnRtnEntColValue and
    ''' changed with FnChngEntColValues. They go back to the screen inside the XML that
    ''' FuncSetXMLString builds.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim ColnEntVar1() As Collection
    ''' <summary>
    ''' Language for resource messages. It stays en-US until Fnprint replaces it with evUsrBrwLang;
    ''' after that, later calls on the same instance use the replaced value.
    ''' </summary>
    Dim strLang As String = "en-US"
    ''' <summary>
    ''' Y once a transaction may be open. FnSetMiscTran and FnSetDraft set it right after
    ''' FuncBeginTransaction, and their Catch blocks roll back only when it is Y. FnSetMiscTran
    ''' resets it to N on entry, so a Y left by an earlier call does not cause a rollback before its
    ''' own transaction starts.
    ''' </summary>
    Dim strTxnFlg As String
    ''' <summary>
    ''' HDU_PK_ID of the draft or pending row the screen came from. After a GC save, the draft with
    ''' this key is deleted.
    ''' </summary>
    Dim strKeyID As String
    Dim strConn As String
    ''' <summary>
    ''' Message list built with FuncAppendMessage and sent back inside the screen XML. Several
    ''' branches replace it outright with the message text a DAL call returned in element 1.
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
    ''' Connection key made by joining user ID, menu ID and timestamp. For example, user U1, menu M5
    ''' and time T give U1M5T. The DAL and sequence calls take the same key.
    ''' </summary>
    Dim strUnqID As String
    ''' <summary>
    ''' Header table name. FnFetchFrmDB, FnSetToDB and FnDeleteFrmDB set it to INT_tMiscTxnHdr, and
    ''' the private helpers that index dsOM with it depend on one of those having run first.
    ''' </summary>
    Dim strTNameHdr As String
    Dim strTNameDet As String
    ''' <summary>
    ''' strBrId is read from evBrId and strOprBrID from evBrID. The builders, sequence numbers and
    ''' FnFetchRecStat use strBrId, while the pending-store, reject, approve and delete calls use
    ''' strOprBrID.
    ''' </summary>
    Dim strBrId As String
    Dim strOprBrID As String
    ''' <summary>
    ''' Display text for pending and draft rows. Each path that sets it before use sets an empty
    ''' string.
    ''' </summary>
    Dim strDispFld As String
    Dim strCyId As String


    Dim DsFas As New DataSet
    Dim strXML As String
    Dim XMLCaption As String
    Dim xmlDoc As New XmlDocument

    Dim strTxnId As String
    Dim StrVchId As String
    ''' <summary>
    ''' Instruction group number. FnBuildMiscTxnHdrDS sets it to a new IGRP value for NC or GC, or
    ''' to the existing FASTxnID otherwise. The ledger builders then reuse it as FASTxnID and
    ''' InsGrpID, and so do the rebuilt queue key and the P023 message.
    ''' </summary>
    Dim strIGrp As String
    Dim strBusnsDt As String

    ''' <summary>
    ''' Scratch DataSets recreated by FnInitializesDS, FnInitFASDS and FnRtnXMLForApprvl. Each
    ''' builder fills one and returns it serialized.
    ''' </summary>
    Dim dsOwnHdr As DataSet
    Dim dsOwnDet As DataSet
    Dim dsMiscHdr As DataSet
    Dim dsMiscDet As DataSet
    Dim dsFasDet As DataSet
    Dim dsApproval As DataSet

    ''' <summary>
    ''' Highest TxnInsGrpSlNo that FnBuildMiscTxnDetDS found before numbering new rows. FnBuildHdrDS
    ''' starts its own ledger serial counter from it.
    ''' </summary>
    Dim intFinVal As Integer


    ''' <summary>
    ''' Key in the form IBTNo|FASTxnID|BusnDt. For example, IBTNo 0, FASTxnID 57 and BusnDt D give
    ''' 0|57|D. For operation U, FnChkRtnDS replaces it with the HDU key.
    ''' </summary>
    Private strScrMVal As String = ""
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String

    ''' <summary>
    ''' Schema passed to every FuncGetXMLString call in this class and copied to objBL. Set it
    ''' before calling an entry point.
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
    ''' Caption copied to objBL and to objILP before each ledger posting.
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
    ''' When this is non-empty, FnSetUnAuthorize first makes sure the parent menu has a pending
    ''' entry, filed with ParentXML under the same strScrMVal key, and only then queues this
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
    ''' Screen XML for the parent menu. FnSetUnAuthorize inserts it when the parent has no pending
    ''' entry yet.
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
    ''' Loads screen data. For N it prices a new service-tax entry through the DAL and builds the
    ''' grid from the GL lines returned; for V, M, G, U and H it delegates to FnView. On success the
    ''' returned XML is parsed again so that non-new operations can attach record-status values.
    ''' AllowOverride is not read. The connection is closed in Finally even when an exception is
    ''' rethrown.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            ' New String(2) allocates indices 0 to 2. This three-slot result shape is used
            ' throughout: status code, XML, and an optional extra value.
            Dim StrReturn() As String = New String(2) {}
            Dim RtnVal() As String = New String(2) {}
            Dim RtnText() As String = New String(2) {}
            Dim RtnText1() As String = New String(2) {}
            Dim ds As New DataSet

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

            ' IBTNo is the first segment of the strScrMVal key that the save, draft and delete
            ' paths build. Without this default, a blank value would make keys that start with the
            ' separator.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0" 'IBTNo defaults to 0

            Select Case strOPRTN
                Case "N"
                    ' A new record has no number yet. On confirm, FnSetMiscTran replaces this with
                    ' a generated group number.
                    dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") = "0"
                    ' Marks the task as HideKeyFlds for a new entry. FnSetTaskGrp sets the same
                    ' value for N and NC on UI events.
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds")

                    Dim PrdID As String = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("PrdID1")
                    Dim TxnAmount As String
                    ' Amounts in this block go through Convert.ToDecimal and are passed to the
                    ' DAL as text.
                    TxnAmount = System.Convert.ToDecimal(dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("cashAmt"))
                    Dim GLHead As String = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("GlHeadID1")
                    Dim BrID As String = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("BrID1")
                    Dim AcctId As String = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("AcctID1")
                    ' FnGetSTDET looks up service-tax and TDS settings for the chosen branch,
                    ' product, account and GL head and the cash amount. Its element 1 is XML whose
                    ' Table row 0 supplies the twelve fields copied below.
                    StrReturn = objDAL.FnGetSTDET(strUnqID, strMnuID, BrID, PrdID, AcctId, GLHead, TxnAmount)
                    Dim dsSTDet As DataSet
                    dsSTDet = objTTDepr.FnXMLToDS(StrReturn(1), "")
                    ' These copies put the DAL's tax figures into the header that goes back to the
                    ' screen. On confirm, FnBuildMiscTxnHdrDS reads the same columns from the
                    ' header when it builds MiscTxnHdr.
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("STApp") = dsSTDet.Tables("Table").Rows(0)("STApp")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("STRegNo") = dsSTDet.Tables("Table").Rows(0)("STRegNo")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("STPercent") = dsSTDet.Tables("Table").Rows(0)("STPercent")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("STGrossAmt") = dsSTDet.Tables("Table").Rows(0)("STGrossAmt") ' gross tx amt = TxnAmt + ST - TDS AMt
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("STEligiblePercentage") = dsSTDet.Tables("Table").Rows(0)("STEligiblePercentage")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("STAmt") = dsSTDet.Tables("Table").Rows(0)("STAmt") 'ST AMT
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TDSApp") = dsSTDet.Tables("Table").Rows(0)("TDSApp")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TDSPANNo") = dsSTDet.Tables("Table").Rows(0)("TDSPANNo")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TDSPercent") = dsSTDet.Tables("Table").Rows(0)("TDSPercent")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TDSAmt") = dsSTDet.Tables("Table").Rows(0)("TDSAmt")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TLimit") = dsSTDet.Tables("Table").Rows(0)("TLimit")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TCumAmt") = dsSTDet.Tables("Table").Rows(0)("TCumAmt")
                    Dim TDSAmt As String
                    ' TDSAmt and STAmt are read back from the header just filled, so they hold the
                    ' DAL's figures.
                    TDSAmt = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TDSAmt")

                    Dim Narration As String
                    Narration = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("Narration1")

                    Dim ValueDt As String
                    ' ValueDt comes from the first detail row, which FnInitPage set to the
                    ' business date.
                    ValueDt = dsOM.Tables("INT_tMiscTxnDet").Rows(0)("ValueDt")
                    Dim STAmt As String
                    STAmt = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("STAmt")

                    Dim TXTLtaxGL As String
                    TXTLtaxGL = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TXTLtaxGL")
                    Dim TXTLtaxGLamt As String
                    TXTLtaxGLamt = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TXTLtaxGLamt")

                    ' STAmt is a string compared with the number 0, so VB converts it numerically,
                    ' and "0" and "0.00" both take this branch. Example: cashamt 1000 and TDSAmt
                    ' 20 give TxnAmount 980, which is passed to FnGetGLHead_BVP as text.
                    If STAmt = 0 Then
                        TxnAmount = System.Convert.ToDecimal(dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("cashamt")) - System.Convert.ToDecimal(dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TDSAmt"))
                        StrReturn = objDAL.FnGetGLHead_BVP(strUnqID, strMnuID, GLHead, TxnAmount, TDSAmt, BrID, ValueDt, AcctId, Narration, TXTLtaxGL, TXTLtaxGLamt)
                    End If
                    ' With service tax, the transaction amount grows by the tax and shrinks by
                    ' TDS, while CashAmt leaves the tax out. Example: cashamt 1000, STAmt 180 and
                    ' TDSAmt 20 give TxnAmount 1160 and CashAmt 980.
                    If STAmt <> 0 Then
                        Dim CashAmt As String
                        TxnAmount = System.Convert.ToDecimal(dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("cashamt")) + System.Convert.ToDecimal(dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("STAmt")) - System.Convert.ToDecimal(dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TDSAmt"))
                        CashAmt = System.Convert.ToDecimal(dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("cashamt")) - System.Convert.ToDecimal(dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TDSAmt"))
                        StrReturn = objDAL.FnGetGLHead_BVP_ST(strUnqID, strMnuID, GLHead, TxnAmount, TDSAmt, BrID, ValueDt, AcctId, Narration, STAmt, CashAmt, TXTLtaxGL, TXTLtaxGLamt)
                    End If
                    ' Only a -1 from the GL-head call fills the grid. Otherwise RtnVal keeps its
                    ' empty slots, the check after the Select does not match, and the caller
                    ' receives those slots.
                    If StrReturn(0) = "-1" Then

                        Dim dsGLHead As DataSet
                        dsGLHead = objTTDepr.FnXMLToDS(StrReturn(1), "")
                        ' dt is a one-row, one-column holder that stages the serialized grid
                        ' before it is copied into TBLCONTROL.
                        Dim dt As New DataTable
                        Dim TranDet As New DataTable
                        dt = New DataTable     'grd2TranDet
                        dt.Columns.Add("TranDet_GrdXml", System.Type.GetType("System.String"))
                        Dim GrdRow2 As DataRow
                        GrdRow2 = dt.NewRow()
                        dt.Rows.Add(GrdRow2)

                        TranDet = New DataTable
                        Dim TranDetDS As New DataSet

                        ' Copy detaches the table from dsGLHead, since a DataTable can belong to
                        ' only one DataSet. The ITEMDET and NewDataSet names give the grid XML the
                        ' same shape FnFetchDetls produces in view mode.
                        TranDet = dsGLHead.Tables(0).Copy()
                        TranDetDS.Tables.Add(TranDet)
                        TranDetDS.Tables(0).TableName = "ITEMDET"
                        TranDetDS.DataSetName = "NewDataSet"


                        ' Attribute format is what TranDet_GrdXml holds, and FnSetMiscTran reads
                        ' it back with FnXMLToDS on confirm.
                        dt.Rows(0)("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(TranDetDS)
                        ' The record count is set to 5. FnBuildFASRecs also treats a five-row grid
                        ' differently from other sizes when it assigns voucher types.
                        dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GridRecCnt") = 5
                        dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = dt.Rows(0)("TranDet_GrdXml")
                        RtnVal(0) = "-1"
                        RtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If


                ' View-type operations go through FnView, which parses XMLStr again and returns
                ' either the loaded record or an error message.
                Case "V", "M", "H", "G", "U"
                    RtnVal = FnView(XMLStr)
            End Select
            If RtnVal(0) = "-1" Then
                ' Parsing the returned XML again refreshes ColnEntVar and dsOM, so the
                ' record-status values below attach to the record just loaded rather than to the
                ' request.
                objXMLMsg.FuncGetXMLString(RtnVal(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                If strOPRTN <> "N" Then
                    Dim RecDS As New DataSet

                    'To fetch Record Status 
                    StrReturn = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strBrId, strBusnsDt)
                    ' FnFetchRecStat is keyed by the header's FASTxnID, strBrId and the business
                    ' date. When it does not return -1, the status entity values are left as they
                    ' were.
                    If StrReturn(0) = "-1" Then
                        RecDS = objTTDepr.FnXMLToDS(StrReturn(1), "")
                        ' SendToEdit, LstModBy and LstModDt from the first status row become
                        ' evRecModifiedStatus, evModifiedBy and evModifiedDate, and travel back to
                        ' the screen in the XML built next.
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", RecDS.Tables(0).Rows(0)("SendToEdit")) 'For Generator Mode UnAuthorize
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", RecDS.Tables(0).Rows(0)("LstModBy")) ' For Generator Mode UnAuthorize
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", RecDS.Tables(0).Rows(0)("LstModDt")) ' For Generator Mode UnAuthorize
                    End If
                End If
                ' The reply is packed again so the status values just set are included.
                RtnVal(0) = "-1"
                RtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            End If
            Return RtnVal
        Catch ex As Exception
            Throw
        Finally
            ' Finally closes the connection under strUnqID on both normal return and rethrow.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Entry point for writes. It parses the request, refreshes the session fields and opens the
    ''' connection, then routes by operation tag: NC, MC, A, GC and R to FnConfirm; NF and GF to
    ''' FnSetDraft; P to Fnprint. Other tags return the empty three-slot array. The helpers begin
    ''' and end their own transactions on this connection, and Finally closes it.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim RtnVal() As String = New String(2) {}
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

            ' The default matters here because FnSetMiscTran and FnSetDraft build strScrMVal from
            ' IBTNo.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0" 'IBTNo defaults to 0

            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    RtnVal = FnConfirm(XMLStr, AllowOverride)
                Case "NF", "GF"
                    RtnVal = FnSetDraft(XMLStr)
                Case "P"
                    RtnVal = Fnprint(XMLStr, AllowOverride)
            End Select
            Return RtnVal
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function


    ''' <summary>
    ''' Handles operation D inside one ReadCommitted transaction. An approved record loses its
    ''' pending rows, master rows and ledger entries. An unapproved record that passes the
    ''' send-to-edit check loses its pending and master rows. Otherwise message V099 is added. The
    ''' transaction commits only when the last step returns -1, and an exception rolls back before
    ''' being rethrown.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim RtnVal() As String
        Try
            RtnVal = New String(2) {}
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
            ' The transaction starts before the first check, so the pending-row, master and ledger
            ' deletes below commit or roll back as one unit.
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)

            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            ' Pending-row key in the IBTNo|FASTxnID|BusnDt form. For example, IBTNo 0, FASTxnID 57
            ' and BusnDt D give 0|57|D.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")

            strDispFld = ""

            Select Case strOPRTN
                Case "D"
                    ' A -1 from FnMiscTxnApprvdChk selects the branch that also removes ledger
                    ' entries. The string result is stored straight into RtnVal(0), so the nested
                    ' checks and the final commit decision read that same slot.
                    RtnVal(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strOprBrID, strBusnsDt)
                    If RtnVal(0) = "-1" Then
                        RtnVal = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If RtnVal(0) = "-1" Then
                            RtnVal = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                            If RtnVal(0) = "-1" Then
                                ' Only this branch removes the ledger entries for FASTxnID. If
                                ' that fails, the returned message goes into StrErrMsg and the
                                ' status becomes 0, so the whole delete rolls back.
                                RtnVal = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), "", "Y")
                                If RtnVal(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                    RtnVal(1) = StrErrMsg
                                Else
                                    StrErrMsg = RtnVal(1)
                                    RtnVal(0) = "0"
                                End If
                            End If
                        End If
                    Else
                        ' On this branch, deletion goes ahead only when FnMiscTxnSendToEditChk
                        ' returns -1, and no ledger entries are touched.
                        RtnVal(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strOprBrID, strBusnsDt)
                        If RtnVal(0) = "-1" Then
                            RtnVal = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If RtnVal(0) = "-1" Then
                                RtnVal = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                                If RtnVal(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                Else
                                    StrErrMsg = RtnVal(1)
                                    RtnVal(0) = "0"
                                End If
                            End If
                        Else
                            ' V099 is appended while RtnVal(0) keeps the check's result, which is
                            ' not -1, so the rollback below runs.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"), "")

                        End If
                    End If
                    ' One status slot decides whether every delete made under this transaction is
                    ' kept.
                    If RtnVal(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If

            End Select
            ' Whatever the outcome, element 1 is replaced with the screen XML so the appended
            ' messages reach the caller.
            RtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return RtnVal
        Catch ex As Exception
            ' An exception after FuncBeginTransaction undoes any deletes already made before it is
            ' rethrown.
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Handles a UI event by parsing the screen again and applying FnSetTaskGrp. Ctrl, EventName
    ''' and AllowOverride are not read, and no connection is opened. It returns -1 with the repacked
    ''' XML unless an exception propagates.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim RtnVal(), ValidationNo() As String

        Try
            ValidationNo = New String(2) {}
            RtnVal = New String(2) {}
            Dim ds As New DataSet

            RtnVal(0) = "-1"

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

            dsOM = FnSetTaskGrp(dsOM)
            RtnVal(0) = "-1"
            RtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return RtnVal

        Catch ex As Exception

            Throw

        Finally

        End Try
        Return RtnVal
    End Function


    ''' <summary>
    ''' Prepares a blank screen. The detail and header rows get the operating branch and business
    ''' date from the session, the currency from evBrCyId and a fixed product value. It writes
    ''' straight into Rows(0) of INT_tMiscTxnDet, INT_tMiscTxnHdr and TBLCONTROL, so the parsed XML
    ''' must hold a first row in each.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim RtnVal() As String = New String(2) {}
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("BrId1") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("PrdId1") = "1000"
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("TxnCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("ValueDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

            RtnVal(0) = "-1"
            RtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return RtnVal
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns a lookup list as XML. The purpose string and two empty collections go unchanged to
    ''' the shared list routine, because the TSKTY and CY cases add nothing to them. Only strUnqID
    ''' is rebuilt here; no connection is created.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Try
            Dim StrParam As New Collection
            Dim StrField As New Collection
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
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, StrParam, StrField)
            Return objTTDepr.FnDSToXML(dsOM)

        Catch ex As Exception

            Throw
        End Try
    End Function

#Region " CONFIRM OPERATIONS "

    ''' <summary>
    ''' Gatekeeper for saves. NC, MC and GC must first pass FnRecordValdtion, while A and R keep the
    ''' preset -1 and skip it. Any result other than 0 lets FnSetMiscTran run; a 0 is returned
    ''' exactly as the validator produced it.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim RtnVal() As String = New String(2) {}
            RtnVal(0) = "-1"

            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                RtnVal = objBL.FnRecordValdtion(strUnqID, XMLStr)
            End If


            ' Validation results are not limited to -1 here: every value except 0 proceeds to the
            ' save.
            If RtnVal(0) <> "0" Then
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                    RtnVal = FnSetMiscTran(XMLStr, AllowOverride)
                End If
            End If
            Return RtnVal

        Catch ex As Exception

            Throw

        End Try
    End Function

    ''' <summary>
    ''' Saves, modifies, approves or rejects the record in one transaction. It stamps status columns
    ''' on a header-only copy of dsOM and builds voucher XML when the record is approved at this
    ''' point. It then builds header, detail and ledger XML and writes them through the DAL and the
    ''' ledger poster. For NC, GC and MC it also queues the record for approval when the menu
    ''' requires it. StrReturn(0) after these steps decides commit or rollback, and the screen XML
    ''' with messages is returned either way.
    ''' </summary>
    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean)
        Dim dsTranMst As DataSet
        Dim dsTranDet As DataSet
        Dim StrReturn() As String
        Dim strMiscHdr As String
        Dim strMiscDet As String
        Dim Ret As String
        Dim strLdgrXML As String
        Dim strLdgrDelXML As String
        Dim strDelXML As String
        Dim RtnVal() As String
        Dim StrMapStatus() As String
        Dim msgCode As String
        Dim strFASHdr As String
        Dim strFASDet As String
        Try
            ' Starting at N keeps the Catch block from rolling back before this call has opened a
            ' transaction.
            strTxnFlg = "N"
            dsTranDet = New DataSet
            dsTranMst = New DataSet
            StrReturn = New String(2) {}
            RtnVal = New String(2) {}
            StrMapStatus = New String(2) {}
            strFASHdr = ""
            strFASDet = ""
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' HDU_PK_ID is the draft or pending row this screen came from. For GC, that draft is
            ' deleted once the record is saved.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strTxnId = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            StrVchId = ""
            ' Initial key using the screen's FASTxnID. For NC and GC it is rebuilt with the new
            ' group number after the insert.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""

            ' The copy is reduced to the header so that FnAssignToDS and every builder reading
            ' dsTranMst.Tables(0).Rows(0) see INT_tMiscTxnHdr. This relies on the header being the
            ' first table left after the four removals.
            dsTranMst = dsOM.Copy
            ' dsTranDet holds the grid rows. After a successful save, the grid with its generated
            ' numbers and TxnIDs is what goes back into TranDet_GrdXml.
            dsTranDet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml"), "")
            dsTranMst.Tables.Remove("INT_tMiscTxnDet")
            dsTranMst.Tables.Remove("TBLCONTROLDEF")
            dsTranMst.Tables.Remove("TBLCONTROL")
            dsTranMst.Tables.Remove("TBLOMTASK")

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' When FnChkApprv returns "0", the record is stamped as approved by "Auto" and the
                ' voucher XML is built now. Any other result leaves it awaiting approval with
                ' SENDTOEDIT "Y" and no voucher XML, so strFASHdr and strFASDet reach the ledger
                ' posting empty.
                StrMapStatus = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If StrMapStatus(0) = "0" Then
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)

                    FnAssignToDS(dsTranMst, "APPROVE", "Y")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")

                    ' The voucher DataSets are recreated right before each builder, because the
                    ' builders add rows to them by index.
                    FnInitDSForFAS()
                    ' These voucher builders run before FnBuildMiscTxnHdrDS generates strIGrp, so
                    ' FnBuildFASDet records the FASTxnID the screen sent.
                    strFASHdr = FnBuildFASRecs(dsTranMst, dsTranDet)
                    FnInitFASDS()
                    strFASDet = FnBuildFASDet(dsTranMst, dsTranDet)
                Else
                    ' FnAssignToDS skips empty values, so these two calls only add the LSTAPPRVDBY
                    ' and LSTAPPRVDDT columns and leave the rows DBNull. Having the columns is
                    ' what lets FnBuildMiscTxnHdrDS and FnBuildHdrDS read LstApprvdBy and
                    ' LstApprvdDt without a missing-column error.
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsTranMst, "APPROVE", "N")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")
                End If

                ' Creation stamps are added for both approval outcomes. For NC and GC,
                ' FnBuildMiscTxnHdrDS and FnBuildHdrDS copy CrtdBy and CrtdDt from here.
                FnAssignToDS(dsTranMst, "CRTDBY", strUsrID)
                FnAssignToDS(dsTranMst, "CRTDDT", strLogDtTime)

            ElseIf strOPRTN = "MC" Then

                ' A modification goes back for approval: it gets modifier stamps, APPROVE N and
                ' SENDTOEDIT Y, and no voucher XML is built, so strFASHdr and strFASDet stay
                ' empty.
                FnAssignToDS(dsTranMst, "LSTMODBY", strUsrID)
                FnAssignToDS(dsTranMst, "LSTMODDT", strLogDtTime)

                FnAssignToDS(dsTranMst, "APPROVE", "N")
                FnAssignToDS(dsTranMst, "REJECT", "N")
                FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")

            ElseIf strOPRTN = "A" Then

                ' Approval stamps the approver and builds voucher XML from the grid, so the ledger
                ' posting receives filled strFASHdr and strFASDet.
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

            ' FnInitializesDS must run before the three builders, which add rows at index 0 of
            ' fresh tables and add a BRDID column that would clash on a reused table. Order also
            ' matters: the header builder sets strIGrp, the detail builder sets intFinVal and puts
            ' TxnIDs into dsMiscDet, and the ledger builder reads all three.
            FnInitializesDS()

            strMiscHdr = FnBuildMiscTxnHdrDS(dsTranMst, dsTranDet)
            strMiscDet = FnBuildMiscTxnDetDS(dsTranMst, dsTranDet)
            strLdgrXML = FnBuildHdrDS(dsTranMst, dsTranDet)

            If strOPRTN = "NC" Or strOPRTN = "GC" Then

                ' The transaction begins only after the XML is built. strTxnFlg is set right after
                ' it so the Catch block rolls it back.
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ' FnInsertMiscTran receives the MiscTxnHdr and MiscTxnDet XML. On success, its
                ' element 1 becomes the base of StrErrMsg before P023 is appended.
                StrReturn = objDAL.FnInsertMiscTran(strUnqID, strMiscHdr, strMiscDet, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)

                If StrReturn(0) = "-1" Then
                    ' The key is rebuilt with the new strIGrp because strScrMVal still holds the
                    ' screen's FASTxnID. FnSetUnAuthorize later files the pending row under this
                    ' rebuilt key.
                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & strIGrp & "|" & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                    ' Writing strIGrp into the header shows the number on the screen and puts it
                    ' into the pending copy that is serialized from dsOM later.
                    dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") = strIGrp
                    FnAssignToDS(dsTranDet, "GrdRecStatus", "U") 'for the purpose of showing the grd fields red
                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet) 'for the purpose of showing the grd fields red
                    StrErrMsg = StrReturn(1)
                    ' P023's text gets strIGrp as its parameter, so the success message names the
                    ' new group number.
                    strMsgs = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs, "")
                    objILP.ScrXmlCaption = XMLCaption
                    ' strLdgrXML carries the ledger XML, and strFASHdr and strFASDet carry the voucher
                    ' XML. For a record left awaiting approval, the last two are empty.
                    StrReturn = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    ' A record saved from a draft (GC) deletes that draft in the same transaction.
                    ' If the ledger posting failed instead, its message replaces StrErrMsg.
                    If strOPRTN = "GC" And StrReturn(0) = "-1" Then
                        StrReturn = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        ' A 0 from FnDeleteDraft adds P027 and leaves StrReturn(0) at 0, so the
                        ' whole save rolls back. Otherwise element 1 is overwritten with the
                        ' accumulated messages.
                        If StrReturn(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                        Else
                            StrReturn(1) = StrErrMsg
                        End If
                    ElseIf StrReturn(0) <> "-1" Then
                        StrErrMsg = StrReturn(1)
                    End If


                Else
                    StrErrMsg = StrReturn(1)
                End If

            ElseIf strOPRTN = "MC" Then
                ' TranDet_DelRows carries the removed grid rows without a root element. Wrapping
                ' them in NewDataSet lets FnXMLToDS read them, and FnBuildDelXMl turns them into
                ' ledger blocks marked WH.
                If dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows") = "" Then
                    strDelXML = "" : strLdgrDelXML = ""
                Else
                    strDelXML = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows") & "</NewDataSet>"
                    ' FnBuildDelXMl reuses dsOwnHdr and dsOwnDet after FnBuildHdrDS has removed
                    ' its rows from them, so it again starts from empty tables at index 0.
                    strLdgrDelXML = FnBuildDelXMl(dsTranMst, objTTDepr.FnXMLToDS(strDelXML, ""))
                End If

                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ' FnModifyMiscTran receives the deleted rows too. The ledger posting then gets
                ' both the new ledger XML and the deletion XML.
                StrReturn = objDAL.FnModifyMiscTran(strUnqID, strMiscHdr, strMiscDet, strDelXML, strMnuID, strOPRTN, strLang, Xmlstr)
                If StrReturn(0) = "-1" Then
                    StrErrMsg = StrReturn(1)
                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet) 'for the purpose of showing the grd fields red
                    objILP.ScrXmlCaption = XMLCaption
                    StrReturn = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, strLdgrDelXML, strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    If StrReturn(0) <> "-1" Then
                        StrErrMsg = StrReturn(1)
                    End If
                Else
                    StrErrMsg = StrReturn(1)
                End If
            ElseIf strOPRTN = "R" Then

                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"

                ' Reject first updates the pending store. Only when FnReject returns -1 is the
                ' MiscTxnHdr, with Reject Y, passed to FnRejectMiscTran. If FnReject fails,
                ' StrReturn keeps its empty slots and the save rolls back.
                RtnVal = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If RtnVal(0) = "-1" Then
                    StrReturn = objDAL.FnRejectMiscTran(strUnqID, strMiscHdr, strMiscDet, "", strMnuID, strOPRTN, strLang, Xmlstr)
                    StrErrMsg = StrReturn(1)
                End If


            ElseIf strOPRTN = "A" Then
                ' strMsgs and strDelXML are cleared so text from an earlier call does not reach
                ' the approval messages or FnApproveMiscTran.
                strMsgs = ""

                strDelXML = ""
                With objUnAuth
                    objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    strTxnFlg = "Y"
                    ' FnApprove reports a code. 1 continues with the database approval and ledger
                    ' posting. 2 maps to P014 and counts as success. 3, 4 and 5 map to P007, V040
                    ' and P008 and end in rollback, because StrReturn(0) is not -1.
                    StrReturn = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)
                    If StrReturn(0) = "1" Then
                        StrReturn = objDAL.FnApproveMiscTran(strUnqID, strMiscHdr, strMiscDet, strDelXML, strMnuID, strOPRTN, strLang, Xmlstr)
                        If StrReturn(0) = "-1" Then

                            StrErrMsg = StrReturn(1)
                            objILP.ScrXmlCaption = XMLCaption
                            StrReturn = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                        End If
                        If StrReturn(0) = "-1" Then
                            strMsgs = ""

                            ' When the posting result has a non-zero third slot, that value is put
                            ' into P042, which is appended after the main message.
                            If StrReturn(2) <> "0" Then
                                strMsgs = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrReturn(2).ToString(), objTTDepr.FNReadResource("P042", strLang, "MSG"))
                            End If

                            ' Once approval is done, the pending row is removed. Its result picks
                            ' P003 for -1 or E002 otherwise, and the E002 case leaves StrReturn(0)
                            ' not -1, so the approval rolls back.
                            StrReturn = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)

                            If StrReturn(0) = "-1" Then
                                msgCode = "P003"
                            Else
                                msgCode = "E002"
                            End If

                        Else
                            StrErrMsg = StrReturn(1)
                        End If

                    ElseIf StrReturn(0) = "2" Then
                        msgCode = "P014"
                        ' Setting -1 here makes code 2 commit, although this branch made no
                        ' approval writes.
                        StrReturn(0) = "-1"

                    ElseIf StrReturn(0) = "3" Then
                        msgCode = "P007"
                    ElseIf StrReturn(0) = "4" Then
                        msgCode = "V040"
                    ElseIf StrReturn(0) = "5" Then
                        msgCode = "P008"
                    End If
                End With

                ' msgCode starts as Nothing, and VB treats Nothing as equal to an empty string, so
                ' paths that set no code add no message. That covers a failed FnApproveMiscTran or
                ' posting, whose own message is already in StrErrMsg.
                If msgCode <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, msgCode, "PROCESS", objTTDepr.FNReadResource(msgCode, strLang, "MSG"), "")
                    If strMsgs <> "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                    End If
                End If

            End If

            ' After a successful insert or modify, FnChkApprv is asked again whether this menu
            ' needs approval. A -1 queues the full screen XML through FnSetUnAuthorize. Any other
            ' result counts as success, and nothing is queued.
            If StrReturn(0) = "-1" And (strOPRTN = "NC" Or strOPRTN = "GC" Or strOPRTN = "MC") Then
                StrReturn = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If StrReturn(0) = "-1" Then
                    ' By position, ModDt receives strLogDtTime and ModBy receives strUsrID.
                    ' FnSetUnAuthorize uses them when it updates an existing pending row for MC.
                    StrReturn = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)
                    If StrReturn(0) = "0" Then
                        ' A 0 from FnSetUnAuthorize adds E002 and keeps StrReturn(0) at 0, so the
                        ' insert or modify above rolls back with it.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    StrReturn(0) = "-1"

                End If
            End If

            ' This one status slot decides the fate of every write since FuncBeginTransaction.
            ' Both branches return the screen XML so messages reach the caller.
            If StrReturn(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                RtnVal(0) = "-1"
                RtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                RtnVal(0) = "0"
                RtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return RtnVal
        Catch Ex As Exception
            ' Only a transaction that was begun is rolled back; an exception while building XML
            ' leaves nothing to undo.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw

        End Try
    End Function

    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim DrMiscHdr As DataRow
            Dim ds1 As New DataSet
            Dim dsKeyDet As New DataSet

            DrMiscHdr = dsMiscHdr.Tables("MiscTxnHdr").NewRow
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(DrMiscHdr)
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strTxnId = ""
                ' For NC and GC, a number is drawn from the IGRP sequence here, before
                ' FnSetMiscTran begins its transaction.
                strIGrp = FnSetAutoNum("IGRP", strBrId)
            ElseIf strOPRTN = "MC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                dsKeyDet = objDAL.FnFetchKeyDet(strUnqID, dsTranMst.Tables(0).Rows(0)("FASTxnID"))
                strTxnId = ""
                strIGrp = dsTranMst.Tables(0).Rows(0)("FASTxnID")
            End If
            ' Only row 0 is filled, so dsMiscHdr must be fresh from FnInitMiscHdrDS; that makes
            ' the row added above row 0.
            With dsMiscHdr.Tables(0).Rows(0)
                .Item("OprBrID") = strBrId
                .Item("IBTNo") = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")
                .Item("InsGrpID") = strIGrp
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                .Item("TXTCHQNo") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TXTCHQNo")
                .Item("TTDCHQDt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TTDCHQDt")
                .Item("TXTInFavour") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TXTInFavour")
                .Item("cashamt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("cashamt")
                .Item("BrID1") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("BrID1")
                .Item("PrdID1") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("PrdID1")
                .Item("GLHeadID1") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("GLHeadID1")
                .Item("AcctID1") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("AcctID1")
                .Item("STApp") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("STApp")
                .Item("STRegNo") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("STRegNo")
                .Item("STPercent") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("STPercent")
                .Item("STAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("STAmt")
                .Item("STEligiblePercentage") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("STEligiblePercentage")
                .Item("STGrossAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("STGrossAmt")
                .Item("TDSApp") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TDSApp")
                .Item("TDSPanNo") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TDSPanNo")
                .Item("TDSPercent") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TDSPercent")
                .Item("TDSAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TDSAmt")
                .Item("Narration1") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("Narration1")
                .Item("TLimit") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TLimit")
                .Item("TCumAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TCumAmt")
                .Item("JVNo") = ""
                .Item("FASTxnID") = strIGrp
                .Item("TxnID") = ""
                ' Which status columns are set depends on the operation. Columns that are not set
                ' stay DBNull, for example Approve for MC and the creation stamps for A.
                If strOPRTN = "NC" Or strOPRTN = "GC" Then
                    .Item("Approve") = dsTranMst.Tables(0).Rows(0)("Approve")
                    .Item("Reject") = dsTranMst.Tables(0).Rows(0)("Reject")
                    .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0)("SendToEdit")
                    .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0)("CrtdDt")
                    .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0)("CrtdBy")
                    .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0)("LstApprvdDt")
                    .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0)("LstApprvdBy")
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
                    ' Reject changes only the Reject flag. The other status columns keep their
                    ' DBNull defaults.
                    .Item("Reject") = "Y"

                End If

            End With
            dsMiscHdr.DataSetName = "NewDataSet"
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            Dim StrMiscHdr As String
            StrMiscHdr = objTTDepr.FnXMLInAttrFrmt((dsMiscHdr))
            Return StrMiscHdr

        Catch Ex As Exception
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Builds one MiscTxnDet row per grid row and returns them as attribute XML. It also fills
    ''' blank serial numbers and TxnIDs back into dsTranDet, sets intFinVal, and picks each row's
    ''' operation from BOID or the row's credit or debit side. The option type and option ID come
    ''' from FnFetchBusnsOprtnDet for the row's product, GL head, side and operation.
    ''' </summary>
    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim DrMiscDet As DataRow
            Dim dsBusnsOprtnDet As New DataSet
            Dim dsOprID As New DataSet
            Dim dsDelRows As New DataSet
            Dim i2 As Integer
            Dim i1 As Integer
            Dim IGrpMaxSlNo As Integer = 0
            Dim PrdID As String
            Dim GLHeadID As String
            Dim TxnType As String
            Dim OprID As String
            Dim PrdType As String
            ' First pass: the highest existing TxnInsGrpSlNo among grid rows that have one. Values
            ' are compared numerically through VB's late conversion.
            For i1 = 0 To dsTranDet.Tables(0).Rows.Count - 1

                If Not (Trim(dsTranDet.Tables(0).Rows(i1).Item("TxnInsGrpSlNo")) = "") Then
                    If dsTranDet.Tables(0).Rows(i1).Item("TxnInsGrpSlNo") > IGrpMaxSlNo Then
                        IGrpMaxSlNo = dsTranDet.Tables(0).Rows(i1).Item("TxnInsGrpSlNo")
                    End If
                End If
            Next
            i1 = 0
            ' Deleted rows count toward the maximum, so a new row does not reuse the number of a
            ' row removed in this edit. Example: grid numbers 1 and 2, one blank row and deleted
            ' row 3 give a maximum of 3, and the blank row gets 4.
            If Not (Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows")) = "") Then
                dsDelRows = objTTDepr.FnXMLToDS("<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows") & "</NewDataSet>", "")
                For i1 = 0 To dsDelRows.Tables(0).Rows.Count - 1
                    If dsDelRows.Tables(0).Rows(i1).Item("TxnInsGrpSlNo") > IGrpMaxSlNo Then
                        IGrpMaxSlNo = dsDelRows.Tables(0).Rows(i1).Item("TxnInsGrpSlNo")
                    End If
                Next
            End If
            ' intFinVal records the maximum before any new row is numbered; FnBuildHdrDS starts
            ' from it.
            intFinVal = IGrpMaxSlNo

            For i2 = 0 To dsTranDet.Tables(0).Rows.Count - 1
                DrMiscDet = dsMiscDet.Tables("MiscTxnDet").NewRow
                dsMiscDet.Tables("MiscTxnDet").Rows.Add(DrMiscDet)
                PrdID = dsTranDet.Tables(0).Rows(i2).Item("PrdID")
                GLHeadID = dsTranDet.Tables(0).Rows(i2).Item("GLHeadID")
                TxnType = dsTranDet.Tables(0).Rows(i2).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(i2).Item("OptnTypeID")
                ' On the first grid row, a BOID overrides the looked-up operation ID. The
                ' MISCTRANCR lookup still runs for that row, whatever its TxnType, because its
                ' second table supplies PrdType.
                If i2 = 0 Then
                    If Not (Trim(dsTranDet.Tables(0).Rows(i2).Item("BOID")) = "") Then
                        OprID = dsTranDet.Tables(0).Rows(i2).Item("BOID")
                        dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", PrdID)
                    ElseIf dsTranDet.Tables(0).Rows(i2).Item("TxnType") = "Credit" Then
                        dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", PrdID)
                        OprID = dsOprID.Tables(0).Rows(0)("OprtnId")
                    Else
                        dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", PrdID)
                        OprID = dsOprID.Tables(0).Rows(0)("OprtnId")
                    End If
                Else
                    If dsTranDet.Tables(0).Rows(i2).Item("TxnType") = "Credit" Then
                        dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", PrdID)
                        OprID = dsOprID.Tables(0).Rows(0)("OprtnId")
                    Else
                        dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", PrdID)
                        OprID = dsOprID.Tables(0).Rows(0)("OprtnId")
                    End If
                End If

                ' PrdType from the lookup's second table names the sequence for new TxnIDs below.
                PrdType = dsOprID.Tables(1).Rows(0).Item("PrdType")
                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, PrdID, GLHeadID, IIf(TxnType = "Debit", "D", "C"), OprID, strOptnTypeID)

                With dsMiscDet.Tables(0).Rows(i2)
                    ' New rows get the next serial, and the number is written back into dsTranDet.
                    ' The grid XML returned after a save and FnBuildHdrDS, which reads the same
                    ' table, both see it. Example: a maximum of 3 and two blank rows give 4 and 5.
                    If Trim(dsTranDet.Tables(0).Rows(i2).Item("TxnInsGrpSlNo")) = "" Then
                        .Item("TxnInsGrpSlNo") = IGrpMaxSlNo + 1
                        dsTranDet.Tables(0).Rows(i2).Item("TxnInsGrpSlNo") = IGrpMaxSlNo + 1
                        IGrpMaxSlNo = IGrpMaxSlNo + 1
                    Else
                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(i2).Item("TxnInsGrpSlNo")
                    End If
                    ' A row without a TxnID draws one from the sequence named by PrdType followed
                    ' by TXN; PrdType P, for example, gives PTXN. The value is written back to the
                    ' grid and copied into dsMiscDet, where FnBuildHdrDS picks it up by row index.
                    If Trim(dsTranDet.Tables(0).Rows(i2).Item("TxnIDHdr")) = "" Then
                        dsTranDet.Tables(0).Rows(i2).Item("TxnIDHdr") = FnSetAutoNum(PrdType & "TXN", strBrId)
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(i2).Item("TxnIDHdr")
                    Else
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(i2).Item("TxnIDHdr")
                    End If

                    .Item("BrId") = dsTranDet.Tables(0).Rows(i2).Item("BrID")
                    .Item("PrdId") = dsTranDet.Tables(0).Rows(i2).Item("PrdID")
                    .Item("AcctId") = dsTranDet.Tables(0).Rows(i2).Item("AcctID")
                    .Item("GlHeadId") = dsTranDet.Tables(0).Rows(i2).Item("GlHeadID")
                    ' OprType tests for Credit, while TxnType and TxnAmt test for Debit. For the
                    ' two values Credit and Debit, these tests agree.
                    If dsTranDet.Tables(0).Rows(i2).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                    Else
                        .Item("OprType") = "MISCTRANDR"
                    End If

                    .Item("OprID") = OprID
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(i2).Item("OptnTypeID")
                    .Item("OptnID") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnId")
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(i2).Item("TxnType") = "Debit", "D", "C")
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(i2).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(i2).Item("DrAmt"), dsTranDet.Tables(0).Rows(i2).Item("CrAmt"))
                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(i2).Item("TxnCyID")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(i2).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(i2).Item("Narration")
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""

                    ' New records mark every detail row NI. Other operations keep the grid's own
                    ' status, which FnBuildHdrDS uses to tell inserted rows (MI or NI) from
                    ' updated ones.
                    If strOPRTN = "NC" Then
                        .Item("GrdRecStatus") = "NI"
                    Else
                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(i2).Item("GrdRecStatus")
                    End If
                End With

            Next
            dsMiscDet.DataSetName = "NewDataSet"
            dsMiscDet.Tables(0).TableName = "MiscTxndet"
            Dim StrMiscDet As String
            StrMiscDet = objTTDepr.FnXMLInAttrFrmt((dsMiscDet))
            Return StrMiscDet
        Catch Ex As Exception
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Returns one &lt;Ledger&gt;&lt;NewDataSet&gt;header, detail&lt;/NewDataSet&gt;&lt;/Ledger&gt;
    ''' block per grid row, all concatenated. strLdgrXML starts as Nothing, which VB concatenation
    ''' treats as an empty string.
    ''' </summary>
    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim strLdgrXML As String
        Try
            Dim DrHdr As DataRow
            Dim DrDet As DataRow
            Dim dsBusnsOprtnDet As New DataSet
            Dim dsCrOprID As New DataSet
            Dim dsDrOprID As New DataSet
            Dim dsCrOprnID As New DataSet
            Dim dsDrOprnID As New DataSet
            Dim intInsGrpSlNo As Integer
            Dim i1 As Integer = 0
            Dim i2 As Integer
            Dim PrdId As String
            Dim GLHead As String
            Dim TxnType As String
            Dim PrdTy As String
            Dim HdrOprid As String

            ' Ledger serials start from intFinVal, the maximum before numbering. The counter
            ' advances only for rows whose grid serial is a single space.
            intInsGrpSlNo = intFinVal
            ' BRDID is added on each call, so dsOwnDet must come fresh from FnInitOwnDetlDS.
            ' Adding a column name the table already has raises DuplicateNameException.
            dsOwnDet.Tables("DetailLdgr").Columns.Add("BRDID", GetType(System.String))
            For i2 = 0 To dsTranDet.Tables(0).Rows.Count - 1

                ' i1 stays 0. The row added here is removed at the end of the iteration, so index
                ' 0 names the current row and each serialization holds just that one row.
                DrHdr = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(DrHdr)
                ' For each row, the generic credit and debit operation IDs for the product are
                ' fetched, and so are both operation records used for the contra IDs. PrdTy comes
                ' from the credit lookup's second table.
                dsCrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(i2).Item("PrdID"))
                dsDrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(i2).Item("PrdID"))
                dsCrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsDrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                PrdTy = dsCrOprID.Tables(1).Rows(0).Item("PrdType")

                With dsOwnHdr.Tables(0).Rows(i1)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(i2).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(i2).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(i2).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    ' TxnID comes from dsMiscDet at the same index, so FnBuildMiscTxnDetDS must
                    ' already have run and produced one detail row per grid row.
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(i2).Item("TxnID")
                    .Item("FASTxnID") = strIGrp
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""

                    ' A non-blank BOID on the row overrides the generic operation ID on either
                    ' side.
                    If dsTranDet.Tables(0).Rows(i2).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(i2).Item("BOID")) = "" Then
                            .Item("OprID") = dsCrOprID.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(i2).Item("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(i2).Item("BOID")) = "" Then
                            .Item("OprID") = dsDrOprID.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(i2).Item("BOID")
                        End If
                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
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
                        ' In a modification, rows marked MI or NI are new and are inserted as I;
                        ' the rest are updates. The creation stamps are then set to the modifier
                        ' for every row, new or not.
                        If dsTranDet.Tables(0).Rows(i2).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(i2).Item("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"
                            .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0)("LstModDt")
                            .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0)("LstModBy")
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If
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
                        .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0)("LstApprvdDt")
                        .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0)("LstApprvdBy")
                        .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0)("LstApprvdDt")
                        .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0)("LstApprvdBy")
                    End If
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(i2).Item("TxnCyID")
                    ' HdrUnqID numbers the headers 1, 2, 3 by grid position, and the detail row
                    ' gets the same value, which pairs them inside each Ledger block.
                    .Item("HdrUnqID") = i2 + 1
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("FrmIDH") = "N"

                    .Item("Ldgr") = PrdTy
                    .Item("TxnSrc") = "M"
                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"
                End With
                dsOwnHdr.DataSetName = "NewDataSet"
                ' GetTagValue keeps the inner content of the serialized NewDataSet, so the header
                ' row can share one Ledger/NewDataSet wrapper with its detail row.
                strLdgrXML = strLdgrXML & "<Ledger>" & "<NewDataSet>" & TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")

                DrDet = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(DrDet)

                PrdId = dsTranDet.Tables(0).Rows(i2).Item("PrdID")
                GLHead = dsTranDet.Tables(0).Rows(i2).Item("GLHeadID")
                TxnType = dsTranDet.Tables(0).Rows(i2).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(i2).Item("OptnTypeID")
                ' The detail's option lookup uses the OprID chosen for the header, so a BOID
                ' override also changes the option returned.
                HdrOprid = dsOwnHdr.Tables(0).Rows(i1).Item("OprID")
                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, PrdId, GLHead, IIf(TxnType = "Debit", "D", "C"), HdrOprid, strOptnTypeID)
                With dsOwnDet.Tables(0).Rows(i1)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(i2).Item("OptnTypeID")
                    .Item("OptnName") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnName")
                    ' Here OptnID is the grid's GLHeadID, whereas FnBuildDelXMl takes OptnId from
                    ' the lookup.
                    .Item("OptnID") = dsTranDet.Tables(0).Rows(i2).Item("GLHeadID")
                    .Item("SetlmntID") = dsBusnsOprtnDet.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsBusnsOprtnDet.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(i2).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(i2).Item("DrAmt"), dsTranDet.Tables(0).Rows(i2).Item("CrAmt"))
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(i2).Item("TxnID")
                    .Item("FASTxnID") = strIGrp
                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        .Item("GrdRecStatus") = "I"
                    ElseIf strOPRTN = "MC" Then
                        If dsTranDet.Tables(0).Rows(i2).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(i2).Item("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If
                    End If
                    .Item("TokenNo") = 0
                    ' For a BRS product type, new rows draw a BRDID from the sequence named BRS;
                    ' other rows leave the column DBNull.
                    If PrdTy = "BRS" Then
                        If dsTranDet.Tables(0).Rows(i2).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(i2).Item("GrdRecStatus") = "NI" Then
                            .Item("BRDID") = FnSetAutoNum(PrdTy, strBrId)
                        End If

                    End If

                    ' Contra operation: when the grid's first row has a BOID, rows after the first
                    ' use that BOID, and the first row uses the opposite generic operation.
                    ' Without a BOID, a credit row takes the debit operation ID and a debit row
                    ' takes the credit one.
                    If Not (Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) = "") Then
                        If Not (i2 = 0) Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        ElseIf TxnType = "Credit" Then
                            .Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0).Item("OprtnId")
                        End If

                    ElseIf TxnType = "Credit" Then
                        .Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0).Item("OprtnId")
                    Else
                        .Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0).Item("OprtnId")
                    End If
                    .Item("TxnBrID") = ""
                    .Item("TxnPrdID") = ""
                    .Item("TxnACNo") = ""
                    .Item("TxnJVNo") = ""
                    .Item("TXTCHQNo") = dsTranMst.Tables(0).Rows(0).Item("TXTCHQNo") 'for own ledger validation
                    .Item("TTDCHQDt") = dsTranMst.Tables(0).Rows(0).Item("TTDCHQDt")
                    .Item("TXTInFavour") = dsTranMst.Tables(0).Rows(0).Item("TXTInFavour")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(i2).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(i2).Item("Narration")

                    .Item("HdrUnqID") = i2 + 1

                    ' Only a serial that is exactly one space counts as missing here.
                    ' FnBuildMiscTxnDetDS has usually filled blank serials already, so rows
                    ' normally copy the grid value.
                    If dsTranDet.Tables(0).Rows(i2).Item("TxnInsGrpSlNo") = " " Then
                        .Item("InsGrpSlNo") = intInsGrpSlNo + 1
                        intInsGrpSlNo = intInsGrpSlNo + 1
                    Else
                        .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(i2).Item("TxnInsGrpSlNo")
                    End If

                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = PrdTy
                    .Item("TxnType") = IIf(TxnType = "Debit", "D", "C")

                End With
                dsOwnDet.DataSetName = "NewDataSet"
                strLdgrXML = strLdgrXML & TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strLdgrXML = strLdgrXML & "</NewDataSet>" & "</Ledger>"
                ' Removing the rows empties both tables for the next grid row and leaves them
                ' empty for FnBuildDelXMl.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next
            Return strLdgrXML
        Catch Ex As Exception
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Builds ledger blocks for grid rows deleted during a modification, with the same layout as
    ''' FnBuildHdrDS. Here both the header and detail rows are marked WH, FASTxnID comes from the
    ''' header copy, and each row keeps the TxnID it already had. HdrUnqID and ValueDt are left
    ''' empty.
    ''' </summary>
    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim strLdgrDelXML As String
        Try
            Dim DrHdr As DataRow
            Dim DrDet As DataRow
            Dim dsBusnsOprtnDet As New DataSet
            Dim dsCrOprID As New DataSet
            Dim dsDrOprID As New DataSet
            Dim dsCrOprnID As New DataSet
            Dim dsDrOprnID As New DataSet
            Dim i As Integer
            Dim i2 As Integer
            Dim PrdId As String
            Dim GLHead As String
            Dim TxnType As String
            Dim PrdTy As String
            Dim HdrOprid As String

            i = 0

            For i2 = 0 To dsTranDet.Tables(0).Rows.Count - 1
                DrHdr = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(DrHdr)

                dsCrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(i2).Item("PrdID"))
                dsDrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(i2).Item("PrdID"))
                dsCrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsDrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                PrdTy = dsCrOprID.Tables(1).Rows(0).Item("PrdType")
                With dsOwnHdr.Tables(0).Rows(i)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(i2).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(i2).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(i2).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    ' The deleted row's own TxnIDHdr identifies the ledger entries being
                    ' withdrawn; no new TxnID is drawn.
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(i2).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""

                    If dsTranDet.Tables(0).Rows(i2).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(i2).Item("BOID")) = "" Then
                            .Item("OprID") = dsCrOprID.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(i2).Item("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(i2).Item("BOID")) = "" Then
                            .Item("OprID") = dsDrOprID.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(i2).Item("BOID")
                        End If
                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                    .Item("GrdRecStatus") = "WH"
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(i2).Item("TxnCyID")
                    .Item("HdrUnqID") = ""
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = PrdTy
                    .Item("TxnSrc") = "M"
                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"
                End With
                dsOwnHdr.DataSetName = "NewDataSet"
                strLdgrDelXML = strLdgrDelXML & "<Ledger>" & "<NewDataSet>" & TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")

                DrDet = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(DrDet)
                PrdId = dsTranDet.Tables(0).Rows(i2).Item("PrdID")
                GLHead = dsTranDet.Tables(0).Rows(i2).Item("GLHeadID")
                TxnType = dsTranDet.Tables(0).Rows(i2).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(i2).Item("OptnTypeID")
                HdrOprid = dsOwnHdr.Tables(0).Rows(i).Item("OprID")
                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, PrdId, GLHead, IIf(TxnType = "Debit", "D", "C"), HdrOprid, strOptnTypeID)

                With dsOwnDet.Tables(0).Rows(i)

                    .Item("TxnIDSubSlNo") = 1

                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(i2).Item("OptnTypeID")
                    .Item("OptnName") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnName")
                    .Item("OptnID") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnId")
                    .Item("SetlmntID") = dsBusnsOprtnDet.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsBusnsOprtnDet.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(i2).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(i2).Item("DrAmt"), dsTranDet.Tables(0).Rows(i2).Item("CrAmt"))
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(i2).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("GrdRecStatus") = "WH"
                    .Item("TokenNo") = 0

                    If Not (Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) = "") Then
                        If Not (i2 = 0) Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        ElseIf TxnType = "Credit" Then
                            .Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0).Item("OprtnId")
                        End If

                    ElseIf TxnType = "Credit" Then
                        .Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0).Item("OprtnId")
                    Else
                        .Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0).Item("OprtnId")
                    End If
                    .Item("TxnBrID") = ""
                    .Item("TxnPrdID") = ""
                    .Item("TxnACNo") = ""
                    .Item("TxnJVNo") = ""

                    ' These three columns are read from the header copy. Indexing a DataRow by a
                    ' column name the table lacks throws ArgumentException, so the screen header
                    ' must carry them.
                    .Item("TXTtrBrID") = dsTranMst.Tables(0).Rows(0).Item("TXTtrBrID")
                    .Item("TXTTrnACNo") = dsTranMst.Tables(0).Rows(0).Item("TXTTrnACNo")
                    .Item("TXTCHQSlNo") = dsTranMst.Tables(0).Rows(0).Item("TXTCHQSlNo")

                    .Item("TXTCHQNo") = dsTranMst.Tables(0).Rows(0).Item("TXTCHQNo") 'for own ledger validation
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
                    .Item("Narration") = dsTranDet.Tables(0).Rows(i2).Item("Narration")
                    .Item("HdrUnqID") = ""
                    ' Deleted rows keep the serial they were saved with.
                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(i2).Item("TxnInsGrpSlNo")

                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = PrdTy

                End With
                dsOwnDet.DataSetName = "NewDataSet"
                strLdgrDelXML = strLdgrDelXML & TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strLdgrDelXML = strLdgrDelXML & "</NewDataSet>" & "</Ledger>"
                ' As in FnBuildHdrDS, removing the rows keeps index 0 pointing at the next row.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))

            Next
            Return strLdgrDelXML
        Catch Ex As Exception
            Throw

        End Try
    End Function


    ''' <summary>
    ''' Returns a new DataSet with the same schema as dsTranDet, holding only the rows of its first
    ''' table whose TxnType equals strFilterTyp, for example Debit.
    ''' </summary>
    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet
        Dim Strparam() As Object
        Dim dsFltrdMiscTxnDet As New DataSet
        Dim Ds As New DataSet
        Dim dtRRTxnDet As New DataTable
        Dim ArrRows() As Object
        Dim i As Integer
        Dim dr As DataRow = dtRRTxnDet.NewRow()

        ' -- Fill table with the values

        Ds = dsTranDet.Copy()

        Dim sw As Object
        ' Round-tripping the XSD gives dsFltrdMiscTxnDet the same tables and columns without
        ' copying any rows, so LoadDataRow below can take item arrays in the same column order.
        Dim xsdString As String = Ds.GetXmlSchema().ToString
        sw = New System.IO.StringReader(xsdString)
        dsFltrdMiscTxnDet.ReadXmlSchema(sw)

        If Ds.Tables(0).DefaultView.Count <> 0 Then
            dtRRTxnDet = Ds.Tables(0).Copy
        End If

        ArrRows = Ds.Tables(0).Select("TxnType = '" & strFilterTyp & "'")

        For i = 0 To ArrRows.Length - 1
            Strparam = ArrRows(i).ItemArray
            ' LoadDataRow with False adds the row, or updates it by primary key if the schema has
            ' one, and leaves it in a changed state rather than accepting it.
            dsFltrdMiscTxnDet.Tables(0).LoadDataRow(Strparam, False)

        Next
        Return dsFltrdMiscTxnDet
    End Function

    ''' <summary>
    ''' Resets the four transaction builder DataSets in one call. DsFas and dsFasDet, which the
    ''' voucher builders have already filled by then, are left as they are.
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
    ''' Creates the ledger header layout. Every column is a string, so values such as HdrUnqID and
    ''' SunRevTxnId are stored as text.
    ''' </summary>
    Private Function FnInitOwnHdrDS()
        Try
            dsOwnHdr = New DataSet
            ' The table is renamed HeaderLdgr because the ledger builders look it up by that name.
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
                .Add("TXTtrBrID", GetType(System.String))
                .Add("TXTTrnACNo", GetType(System.String))
                .Add("TXTCHQSlNo", GetType(System.String))
                .Add("TXTCHQNo", GetType(System.String))
                .Add("TTDCHQDt", GetType(System.String))
                .Add("TXTInFavour", GetType(System.String))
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
                ' IsRvrsl is part of the layout, but neither ledger builder assigns it.
                .Add("IsRvrsl", GetType(System.String))

            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Creates the ledger detail layout in table DetailLdgr. FnBuildHdrDS adds a BRDID column to it
    ''' afterwards.
    ''' </summary>
    Private Function FnInitOwnDetlDS()
        Try
            dsOwnDet = New DataSet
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
                ' TokenNo is the one integer column; both ledger builders assign 0 to it.
                .Add("TokenNo", GetType(System.Int32))
                .Add("ContraOprtnID", GetType(System.String))
                .Add("TxnBrID", GetType(System.String))
                .Add("TxnPrdID", GetType(System.String))
                .Add("TxnACNo", GetType(System.String))
                .Add("TxnJVNo", GetType(System.String))
                .Add("TxnChqNo", GetType(System.String))
                .Add("TXTtrBrID", GetType(System.String))
                .Add("TXTTrnACNo", GetType(System.String))
                .Add("TXTCHQSlNo", GetType(System.String))
                .Add("TXTCHQNo", GetType(System.String))
                .Add("TTDCHQDt", GetType(System.String))
                .Add("TXTInFavour", GetType(System.String))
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
        Catch Ex As Exception
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Creates the MiscTxnHdr layout sent to the DAL. Columns such as DBrID1, DPrdID1, ApprvdDt,
    ''' ApprvdBy and IsRvrsl are not filled by FnBuildMiscTxnHdrDS and stay DBNull.
    ''' </summary>
    Private Function FnInitMiscHdrDS()
        Try
            dsMiscHdr = New DataSet
            dsMiscHdr.Tables.Add("Table")
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            With dsMiscHdr.Tables(0).Columns
                .Add("OprBrID", GetType(System.String))
                .Add("IBTNo", GetType(System.String))
                .Add("InsGrpID", GetType(System.String))
                .Add("BusnDt", GetType(System.String))
                .Add("TXTtrBrID", GetType(System.String))
                .Add("TXTTrnACNo", GetType(System.String))
                .Add("TXTCHQSlNo", GetType(System.String))
                .Add("TXTCHQNo", GetType(System.String))
                .Add("TTDCHQDt", GetType(System.String))
                .Add("TXTInFavour", GetType(System.String))
                .Add("cashamt", GetType(System.String))
                .Add("BrID1", GetType(System.String))
                .Add("PrdID1", GetType(System.String))
                .Add("AcctID1", GetType(System.String))
                .Add("GLHeadID1", GetType(System.String))
                .Add("DBrID1", GetType(System.String))
                .Add("DPrdID1", GetType(System.String))
                .Add("DAcctID1", GetType(System.String))
                .Add("DGLHeadID1", GetType(System.String))
                .Add("STApp", GetType(System.String))
                .Add("STRegNo", GetType(System.String))
                .Add("STPercent", GetType(System.String))
                .Add("STAmt", GetType(System.String))
                .Add("STEligiblePercentage", GetType(System.String))
                .Add("STGrossAmt", GetType(System.String))
                .Add("TDSApp", GetType(System.String))
                .Add("TDSPanNo", GetType(System.String))
                .Add("TDSPercent", GetType(System.String))
                .Add("TDSAmt", GetType(System.String))
                .Add("Narration1", GetType(System.String))
                .Add("TLimit", GetType(System.String))
                .Add("TCumAmt", GetType(System.String))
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
        Catch Ex As Exception
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Creates the MiscTxnDet layout that FnBuildMiscTxnDetDS fills one row per grid row.
    ''' </summary>
    Private Function FnInitMiscDetDS()
        Try
            dsMiscDet = New DataSet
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
        Catch Ex As Exception
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Recreates the one-table FASDet layout used by FnBuildFASDet.
    ''' </summary>
    Private Function FnInitFASDS()
        Try
            dsFasDet = New DataSet
            dsFasDet.Tables.Add("Table")
            dsFasDet.Tables(0).TableName = "FASDet"
            With dsFasDet.Tables(0).Columns
                .Add("BrID", GetType(System.String))
                .Add("BusnDt", GetType(System.String))
                .Add("CrtdBy", GetType(System.String))
                .Add("CrtdDt", GetType(System.String))
                .Add("FASTxnID", GetType(System.String))

            End With
        Catch Ex As Exception
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Fills the single FASDet row with branch, business date, creator, log date and FASTxnID, and
    ''' returns it as attribute XML. dsFasDet must be fresh, because Rows(0) is taken to be the row
    ''' just added.
    ''' </summary>
    Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim DrFASDet As DataRow
            DrFASDet = dsFasDet.Tables("FASDet").NewRow
            dsFasDet.Tables("FASDet").Rows.Add(DrFASDet)
            Dim strFASDet As String
            With dsFasDet.Tables(0).Rows(0)
                .Item("BrID") = strBrId
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                .Item("CrtdBy") = strUsrID
                ' CrtdDt takes strLogDt, the log date, rather than the date-time stamp used for
                ' CRTDDT on the header.
                .Item("CrtdDt") = strLogDt
                .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")

            End With
            strFASDet = objTTDepr.FnXMLInAttrFrmt(dsFasDet)
            Return strFASDet
        Catch Ex As Exception
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Dispatches view-type fetches on strOPRTN, which the caller has already set. V and M must
    ''' pass FnKeyFiledValdtion before FnFetchDetls runs, while G, U and H go to FnFetchHDU. Any
    ''' other tag returns the empty three-slot array.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()
        Try
            Dim StrReturn() As String = New String(2) {}

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            Select Case strOPRTN

                Case "V", "M"
                    StrReturn = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If StrReturn(0) = "-1" Then
                        StrReturn = FnFetchDetls(XMLStr)
                    End If

                Case "G", "U", "H"
                    StrReturn = FnFetchHDU(XMLStr)


            End Select
            Return StrReturn
        Catch Ex As Exception

            Throw
        End Try
    End Function

    ''' <summary>
    ''' Prints the voucher list report for the saved record. It builds a two-row control table from
    ''' TBLCONTROL and runs business-rule validation unless AllowOverride is set. It then resolves
    ''' each report parameter from its ParamSection, closes the connection and asks objViewReport
    ''' for the report URL. The URL goes into TBLCONTROLDEF with a P010 message naming the FASTxnID.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
        Dim strReceiptNo As String
        Dim ds1 As DataSet
        Dim dsRptParams As DataSet
        Dim ds2 As DataSet
        Dim StrQry() As String
        Dim strRptURL As String
        Dim OprBrID As String
        Dim StrReturn2() As String
        Dim arrPrm() As String       'PARAM NAME
        Dim arrPrmFld() As String
        Dim XML As String
        Dim arrPrmTbl() As String
        Dim StrReturn() As String = New String(2) {}
        StrQry = New String(3) {}
        StrReturn2 = New String(2) {}
        strRptURL = ""
        dsRptParams = New DataSet
        ds1 = New DataSet
        ds2 = New DataSet
        Dim StrReturn3() As String = New String(2) {}
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            ' This replaces the class-wide language, so messages from later calls on this instance
            ' also use evUsrBrwLang.
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr
            ' The connection reuses the strUnqID set by FnSetToDB, since this method does not
            ' rebuild the key.
            objTxn.FuncCreateConnection(strUnqID, strConn)


            Dim strRptId As String = "VchrLst"

            'Added for Report Control Parameter Creation 
            XML = objTTDepr.FnDSToXML(dsOM)
            ' Column 1 of TBLCONTROL's first row is itself XML. It is parsed into a separate
            ' DataSet whose first table is renamed TBLCONTROL for the parameter lookup.
            Dim dsControl As New DataSet
            dsControl = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item(1), "")
            dsControl.Tables(0).TableName = "TBLCONTROL"
            dsControl.Tables(0).Columns.Add("VchrDt")
            dsControl.Tables(0).Columns.Add("VchrType")
            dsControl.Tables(0).Columns.Add("FromDate")
            dsControl.Tables(0).Columns.Add("OptionType")
            dsControl.Tables(0).Columns.Add("ToDate")
            dsControl.Tables(0).Columns.Add("FromNo")
            dsControl.Tables(0).Columns.Add("ToNo")

            ' Rows 0 and 1 receive the same values, so the control XML must hold at least two rows
            ' or the second block throws IndexOutOfRangeException.
            dsControl.Tables(0).Rows(0).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            dsControl.Tables(0).Rows(0).Item("VchrType") = "JVP" 'we should send JVP as Report Annexure Param
            dsControl.Tables(0).Rows(0).Item("FromDate") = ""
            dsControl.Tables(0).Rows(0).Item("OptionType") = "ALL"
            dsControl.Tables(0).Rows(0).Item("ToDate") = ""
            dsControl.Tables(0).Rows(0).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            dsControl.Tables(0).Rows(0).Item("ToNo") = ""

            dsControl.Tables(0).Rows(1).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            dsControl.Tables(0).Rows(1).Item("VchrType") = "JVP"
            dsControl.Tables(0).Rows(1).Item("FromDate") = ""
            dsControl.Tables(0).Rows(1).Item("OptionType") = "ALL"
            dsControl.Tables(0).Rows(1).Item("ToDate") = ""
            dsControl.Tables(0).Rows(1).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            dsControl.Tables(0).Rows(1).Item("ToNo") = ""

            Dim i, intUpper As Integer

            ' AllowOverride is a Boolean compared with the text True, which VB converts. A True
            ' flag therefore skips validation and sets -1.
            If AllowOverride <> "True" Then
                StrReturn = objbr.FnBrValidation(strMnuID, XML, strOPRTN, strUnqID, strLang, False, "", "", "", "", "")
            Else
                StrReturn(0) = "-1"
            End If

            ' A validation result of 0 returns the validator's array unchanged; any other result
            ' continues to the report.
            If StrReturn(0) = 0 Then
            Else
                StrReturn(0) = "-1"
                StrReturn = objReports.FnGetParamByOrder(strUnqID, strRptId)
                If StrReturn(0) = "-1" Then

                    dsRptParams = objTTDepr.FnXMLToDS(StrReturn(1), "")
                    ReDim arrPrm(dsRptParams.Tables(0).Rows.Count - 1)
                    ReDim arrPrmFld(dsRptParams.Tables(0).Rows.Count - 1)
                    ReDim arrPrmTbl(dsRptParams.Tables(0).Rows.Count - 1)

                    intUpper = dsRptParams.Tables(0).Rows.Count - 1
                    ' Example: a parameter row named Dt with section D, table TBLCONTROL and field
                    ' VchrDt becomes Dt= followed by the business date stored above. A section X
                    ' row becomes its name, an equals sign and the FASTxnID.
                    For i = 0 To intUpper
                        arrPrm(i) = dsRptParams.Tables(0).Rows(i).Item("ParameterName")
                        arrPrmTbl(i) = dsRptParams.Tables(0).Rows(i).Item("ParamTblName")
                        arrPrmFld(i) = dsRptParams.Tables(0).Rows(i).Item("ParameterField")
                        XML = dsRptParams.Tables(0).Rows(i).Item("ParamSection")
                        ' ParamSection picks the source of the value: D reads dsControl, H reads
                        ' ColnEntVar, X uses the voucher number, and V uses the row's fixed ParamValue.
                        If XML = "D" Then ' Details
                            arrPrm(i) = arrPrm(i) & "=" & FnGetFldValues(dsControl, arrPrmTbl(i), arrPrmFld(i))
                        ElseIf XML = "H" Then
                            arrPrm(i) = arrPrm(i) & "=" & objBSyGen.FnRtnEntColValue(ColnEntVar, arrPrmFld(i))
                        ElseIf XML = "X" Then
                            arrPrm(i) = arrPrm(i) & "=" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
                        ElseIf XML = "V" Then
                            arrPrm(i) = arrPrm(i) + "=" + dsRptParams.Tables(0).Rows(i).Item("ParamValue")
                        End If
                    Next

                    ' The connection is closed before the report call, and Finally closes it again
                    ' under the same key.
                    objTxn.FuncCloseConnection(strUnqID)
                    strRptURL = objViewReport.ViewReport(strUnqID, strRptId, strUsrID, arrPrm, Nothing, Nothing)


                    StrReturn(0) = "-1"
                    ' The report URL is returned to the screen in TBLCONTROLDEF rather than in the
                    ' result array.
                    dsOM.Tables("TBLCONTROLDEF").Rows(0)("URL") = strRptURL
                    strReceiptNo = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " & strReceiptNo, "")
                    StrReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    StrReturn(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"), "")
                    StrReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End If
            Return StrReturn

        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Returns the value of FieldName in the first row of the first table named TableName, or the
    ''' text Null when that value is blank. When no table matches, the loop ends and the function
    ''' returns Nothing, its default value.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Dim i As Integer
        Dim FldVals As Object
        Try
            With Ds
                For i = 0 To .Tables.Count - 1
                    If .Tables(i).TableName = TableName Then
                        FldVals = .Tables(i).Rows(0)(FieldName)
                        If Len(Trim(FldVals)) = 0 Then FldVals = "Null"
                        FnGetFldValues = FldVals
                        Exit Function
                    End If
                Next
            End With
        Catch Ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads a saved record for V or M. View reads the saved rows and turns them into the ITEMDET
    ''' grid. Modify takes the editable copy from the pending store, including when the select finds
    ''' nothing. The result codes are then mapped to messages, with -1 as success.
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        Dim dsDetls As DataSet
        Dim BusnDt As String
        Dim IBTNo As String
        Dim StrReturn(), RtnValue() As String
        Dim FASTxnID As String
        Dim strOpTyID As String

        Try
            StrReturn = New String(2) {}
            RtnValue = New String(2) {}
            dsDetls = New DataSet
            Dim objScrDAL As DAL.DAL_ServiceTaxTxn_SO = objDAL
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strTxnFlg = "Y"
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0" 'IBTNo defaults to 0
            IBTNo = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")
            FASTxnID = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            BusnDt = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            RtnValue = objScrDAL.FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, FASTxnID, strOpTyID, BusnDt, "0")
            If RtnValue(0) = "-1" Then
                ' View mode shows the saved rows. FASTxnID and BusnDt are dropped from the result,
                ' which must therefore contain both columns, and the rest becomes the ITEMDET
                ' grid.
                If strOPRTN = "V" Then
                    dsDetls = objTTDepr.FnXMLToDS(RtnValue(1), "")
                    dsDetls.Tables(0).TableName = "ITEMDET"
                    dsDetls.Tables(0).Columns.Remove("FASTxnID")
                    dsDetls.Tables(0).Columns.Remove("BusnDt")
                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsDetls)
                    strScrMVal = IBTNo & "|" & FASTxnID & "|" & BusnDt
                    ' The Y and N flags passed here differ from FnChkRtnDS, which passes N and N
                    ' for records loaded from the pending or draft stores.
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N") 'For Generator Mode UnAuthorize

                    RtnValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                ElseIf strOPRTN = "M" And RtnValue(0) = "-1" Then

                    ' For modify, the editable copy comes from the pending store, addressed by the
                    ' IBTNo|FASTxnID|BusnDt key.
                    strScrMVal = IBTNo & "|" & FASTxnID & "|" & BusnDt
                    RtnValue = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)

                    If RtnValue(0) = "-1" Then
                        RtnValue = FnChkRtnDS(objTTDepr.FnXMLToDS(RtnValue(1), ""), XMLstr, "")
                    End If

                Else
                    RtnValue(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", objTTDepr.FNReadResource("V038", strLang, "MSG"), "")
                    RtnValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    RtnValue(2) = "0"
                End If
            Else
                ' A modify request for a record the select did not return still tries the pending
                ' store, so a record that exists only there can be edited.
                If strOPRTN = "M" And RtnValue(0) = "0" Then
                    strScrMVal = IBTNo & "|" & FASTxnID & "|" & BusnDt
                    RtnValue = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If RtnValue(0) = "-1" Then
                        RtnValue = FnChkRtnDS(objTTDepr.FnXMLToDS(RtnValue(1), ""), XMLstr, "")
                    End If
                End If
            End If

            ' Result mapping: -1 passes the loaded XML through, 6 becomes P009, a third slot of 0
            ' passes the failure through unchanged, and anything else gets P019 for view or V017
            ' for modify. An empty pending lookup leaves FnChkRtnDS's slots as Nothing, which
            ' lands in the last case.
            If RtnValue(0) = "-1" Then
                StrReturn(0) = "-1"
                StrReturn(1) = RtnValue(1)
            ElseIf RtnValue(0) = "6" Then
                StrReturn(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                StrReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            ElseIf RtnValue(2) = "0" Then
                StrReturn(0) = "0"
                StrReturn(1) = RtnValue(1)

            Else ' "User has made changes at Home screen" and also record not exists

                StrReturn(0) = "0"
                If strOPRTN = "V" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                End If
                StrReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            Return StrReturn
        Catch Ex As Exception

            Throw

        End Try
    End Function

    ''' <summary>
    ''' Loads a record from the draft store for G or from the pending store for U, using HDU_PK_ID,
    ''' and replaces dsOM with the stored screen through FnChkRtnDS. H fetches nothing and so ends
    ''' with Err013. An empty key returns 0 with the error code for the operation.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Dim dtTxnDef, dtTxnCntrl, dt, dtFasTran As DataTable
        Dim ds, dsDraft As DataSet
        Dim RtnVal1(), RtnValue() As String

        Try
            RtnValue = New String(2) {}
            RtnVal1 = New String(2) {}
            ds = New DataSet
            dsDraft = New DataSet
            dt = New DataTable(strTNameHdr)
            dtTxnCntrl = New DataTable("TBLCONTROL")
            dtTxnDef = New DataTable("TBLCONTROLDEF")
            dtFasTran = New DataTable("FAS_tDayTrans")

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnFlg = "Y"
            ' An empty key skips both stores; the request XML is kept only until the error message
            ' replaces it below.
            If strKeyID <> "" Then
                If strOPRTN = "G" Then
                    RtnValue = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If RtnValue(0) = "-1" Then
                        RtnValue = FnChkRtnDS(objTTDepr.FnXMLToDS(RtnValue(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    RtnValue = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If RtnValue(0) = "-1" Then
                        RtnValue = FnChkRtnDS(objTTDepr.FnXMLToDS(RtnValue(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "H" Then
                End If

            Else
                RtnValue(0) = "0"
                RtnValue(1) = XMLstr

            End If

            ' A failed lookup keeps the reply in the request's shape but adds Err012 for G, Err013
            ' for H or Err011 for U.
            If RtnValue(0) <> "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error", objTTDepr.FNReadResource("Err012", strLang, "MSG"), "")
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error", objTTDepr.FNReadResource("Err013", strLang, "MSG"), "")
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error", objTTDepr.FNReadResource("Err011", strLang, "MSG"), "")
                End If
                RtnValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            Return RtnValue

        Catch Ex As Exception

            Throw

        End Try
    End Function

    ''' <summary>
    ''' Files the screen XML in the pending store under strScrMVal. For MC, an existing entry is
    ''' updated with ModBy and ModDt; otherwise a new entry is inserted. When ParentMnuId is set and
    ''' the parent has no entry yet, ParentXML is inserted under the parent menu first. Any insert
    ''' result other than -1 is turned into 0, which FnSetMiscTran makes into E002 and a rollback.
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Try
            Dim StrReturn() As String
            Dim RtnVal() As String = New String(2) {}
            StrReturn = New String(2) {}
            With objUnAuth
                .FuncInitComp()

                If Oprtn = "MC" Then
                    StrReturn = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    If StrReturn(0) = "0" Then 'Checks whether record not exists in tUnAuth for Adding Parent XML If exists first inserts the Parent XML
                        If _ParentMnuId <> "" Then
                            StrReturn = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If StrReturn(0) = "0" Then
                                StrReturn = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                                If StrReturn(0) = "-1" Then
                                    StrReturn = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                    If StrReturn(0) <> "-1" Then
                                        StrReturn(0) = "0"
                                    End If
                                Else
                                    StrReturn(0) = "0"
                                End If
                            Else
                                StrReturn = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)

                                If StrReturn(0) <> "-1" Then
                                    StrReturn(0) = "0"
                                End If
                            End If
                        Else
                            StrReturn = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)

                            If StrReturn(0) <> "-1" Then
                                StrReturn(0) = "0"
                            End If
                        End If
                    Else
                        ' An entry already exists, so the modification overwrites its XML and
                        ' records ModBy and ModDt.
                        StrReturn = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                    End If
                Else
                    ' New records follow the same parent-first order, but this branch makes no
                    ' update call, because it does not check whether the screen's own entry
                    ' exists.
                    If _ParentMnuId <> "" Then
                        StrReturn = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If StrReturn(0) = "0" Then
                            StrReturn = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                            If StrReturn(0) = "-1" Then
                                StrReturn = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If StrReturn(0) <> "-1" Then
                                    StrReturn(0) = "0"
                                End If
                            Else
                                StrReturn(0) = "0"
                            End If
                        Else
                            StrReturn = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)

                            If StrReturn(0) <> "-1" Then
                                StrReturn(0) = "0"
                            End If
                        End If
                    Else
                        StrReturn = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)

                        If StrReturn(0) <> "-1" Then
                            StrReturn(0) = "0"
                        End If
                    End If

                End If

            End With
            Return StrReturn
        Catch Ex As Exception

            Throw

        End Try
    End Function

    ''' <summary>
    ''' Saves the screen as a draft without touching the transaction tables. A blank HDU_PK_ID
    ''' inserts a new draft keyed by strScrMVal; otherwise the draft with that key is updated. The
    ''' draft write commits or rolls back in its own transaction and ends with P005 or P026.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        Dim DraftKeyID As String
        Dim StrReturn() As String
        Dim Xml As String
        Dim objDraft As TTDraft.DAL_Draft
        Try
            StrReturn = New String(2) {}
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Xml = objTTDepr.FnDSToXML(dsOM)
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"
            ' A draft reopened through G carries its key here, so saving it again updates that
            ' draft instead of creating a second one.
            DraftKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            objDraft = objDrafts
            If DraftKeyID = "" Then

                StrReturn = objDraft.FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, Xml, strUsrID, strLogDtTime)
            Else
                StrReturn = objDraft.FnUpdateDraft(strUnqID, DraftKeyID, strDispFld, Xml, strUsrID, strLogDtTime)
            End If
            objDraft = Nothing
            If StrReturn(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                StrReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                StrReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            ' The connection is closed here as well as in FnSetToDB's Finally, both times under
            ' strUnqID.
            objTxn.FuncCloseConnection(strUnqID)
            Return StrReturn
        Catch Ex As Exception
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Unpacks a stored screen: the first cell of the first row of DS holds XML, which is parsed
    ''' and copied into dsOM. The current request's HDU_PK_ID is written back, so later saves
    ''' address the same draft or pending row. An empty outer DataSet leaves all three result slots
    ''' as Nothing.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Dim ds1 As DataSet
        Try
            ds1 = New DataSet
            Dim HduKeyID As String
            Dim RtnValue() As String = New String(2) {}
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The key is read before dsOM is replaced, because the stored copy may carry a
            ' different HDU_PK_ID.
            HduKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            Dim StrDetls As String
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    StrDetls = DS.Tables(0).Rows(0).Item(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(StrDetls, "")
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy

                            dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = HduKeyID
                            RtnValue(0) = "-1"
                            ' For U, the pending row's key becomes strScrMVal, so a later
                            ' approval, rejection or deletion addresses that row.
                            If strOPRTN = "U" Then strScrMVal = HduKeyID
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N") 'For Generator Mode UnAuthorize
                            End If
                            RtnValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            RtnValue(0) = "0"

                            RtnValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        RtnValue(0) = "0"
                        RtnValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If
            Return RtnValue
        Catch Ex As Exception

            Throw

        End Try
    End Function

    ''' <summary>
    ''' Recreates the TransactionDetails voucher table. No DataSetName is set, so the DataSet keeps
    ''' the default NewDataSet.
    ''' </summary>
    Private Function FnInitDSForFAS()
        Try
            DsFas = New DataSet
            DsFas.Tables.Add("TransactionDetails")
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
        Catch Ex As Exception
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Turns each grid row into a voucher line with branch, product, GL head, account, dates, D or
    ''' C, both amounts, currency and narration, and returns the table as attribute XML. The voucher
    ''' type depends on the line's position and on the grid size.
    ''' </summary>
    Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim DrFASDet As DataRow
            Dim strFASHdr As String

            For i As Integer = 0 To dsTranDet.Tables(0).Rows.Count - 1
                DrFASDet = DsFas.Tables("TransactionDetails").NewRow
                DsFas.Tables("TransactionDetails").Rows.Add(DrFASDet)
                With DsFas.Tables(0).Rows(i)
                    .Item("OprtngBrID") = strBrId

                    If dsTranDet.Tables(0).Rows.Count = 5 Then
                        If (i = 0 Or i = 1 Or i = 2) Then
                            .Item("VchType") = "BPVSO"
                        End If
                        If (i = 3 Or i = 4) Then
                            .Item("VchType") = "JVSO"
                        End If
                    End If

                    If Not (dsTranDet.Tables(0).Rows.Count = 5) Then
                        If (i = 0 Or i = 1) Then
                            .Item("VchType") = "BPVSO"
                        End If
                        If (i = 2 Or i = 3) Then
                            .Item("VchType") = "JVSO"
                        End If
                    End If

                    .Item("VchNo") = ""

                    .Item("PrdID") = dsTranDet.Tables(0).Rows(i).Item("PrdID")
                    .Item("GLHeadID") = dsTranDet.Tables(0).Rows(i).Item("GLHeadId")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(i).Item("AcctID")
                    .Item("AcctBrID") = dsTranDet.Tables(0).Rows(i).Item("BrID")

                    .Item("ValDt") = dsTranDet.Tables(0).Rows(i).Item("ValueDt")
                    ' AvalDt is the session business date, while ValDt comes from the grid row.
                    .Item("AvalDt") = strBusnsDt
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Debit", "D", "C")

                    .Item("DrAmt") = dsTranDet.Tables(0).Rows(i).Item("DrAmt")
                    .Item("CrAmt") = dsTranDet.Tables(0).Rows(i).Item("CrAmt")
                    .Item("CyID") = strCyId

                    .Item("Narration") = dsTranDet.Tables(0).Rows(i).Item("Narration")
                    ' Every line is tagged with the fixed origin STSO, and VchNo is left empty.
                    .Item("InitFrom") = "STSO"

                End With
            Next

            strFASHdr = objTTDepr.FnXMLInAttrFrmt(DsFas)
            Return strFASHdr
        Catch Ex As Exception
            Throw

        End Try
    End Function


    ''' <summary>
    ''' Reads the next value for a purpose and branch without setting it. Returns Nothing when the
    ''' result has no rows.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strBranchID As String)
        Dim ds, dsSeq As DataSet
        Try
            ds = New DataSet
            dsSeq = New DataSet

            Dim strTempValue As String
            With objSeqGen
                ds = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBranchID), "")
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        strTempValue = ds.Tables(0).Rows(0).Item("Value")
                        FnGenID = strTempValue
                        Exit Function
                    End If
                End If
            End With
        Catch Ex As Exception

            Throw

        End Try
    End Function

    ''' <summary>
    ''' Asks the sequence to take strCurVal as the next value. When Changed is not 0, the sequence's
    ''' own value is returned instead of strCurVal.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBranchID As String)
        Try
            Dim ds As New DataSet
            Dim dsSeq As New DataSet
            Dim strTempValue As String

            dsSeq = objTTDepr.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBranchID), "")

            If dsSeq.Tables(0).Rows(0).Item("Changed") <> "0" Then
                strTempValue = dsSeq.Tables(0).Rows(0).Item("Value")
            Else
                strTempValue = strCurVal
            End If

            Return strTempValue
        Catch Ex As Exception

            Throw

        End Try
    End Function

    ''' <summary>
    ''' Draws a number by reading the next value and then setting it back through SetNextValue. When
    ''' Changed is 1, the value returned by the set call is used; otherwise the value read first is.
    ''' Example: a read of 41 followed by a set returning Changed 1 and 42 gives 42. A read with no
    ''' rows returns Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBranchID As String)
        Dim ds, dsSeq As DataSet
        Dim strTempValue As String
        Try
            ds = New DataSet
            dsSeq = New DataSet

            With objSeqGen
                ds = objTTDepr.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBranchID), "")
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        strTempValue = ds.Tables(0).Rows(0).Item("Value")
                        dsSeq = objTTDepr.FnXMLToDS(.SetNextValue(strUnqID, strTempValue, strPurpose, "", strBranchID), "")
                        If dsSeq.Tables(0).Rows(0).Item("Changed") = "1" Then
                            FnSetAutoNum = dsSeq.Tables(0).Rows(0).Item("Value")
                            Exit Function
                        End If
                        FnSetAutoNum = strTempValue
                        Exit Function
                    End If
                End If
            End With
        Catch Ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Ensures a string column exists in the first table and, when ItmVal is non-empty, writes it
    ''' into every row of that table. An empty ItmVal only adds the column, and the rows of a new
    ''' column stay DBNull.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim I As Integer
            If DSet.Tables(0).Columns.Contains(ItmName) = False Then
                DSet.Tables(0).Columns.Add(ItmName, GetType(System.String))
            End If

            For I = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(I)(ItmName) = ItmVal.ToString
                End If
            Next
        Catch Ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds a one-row HeaderDetail record with menu, branch, group number, business date, source
    ''' text, creator and log date, and returns it as XML.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String
        Dim dr As DataRow
        Dim Xml As String
        Dim StrReturn() As String
        Try
            dsApproval = New DataSet
            StrReturn = New String(2) {}

            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                .Tables(0).TableName = "HeaderDetail"
                With .Tables(0).Columns
                    .Add("ScrID", GetType(System.String))
                    .Add("OprtnID", GetType(System.String))
                    .Add("SetlmntID", GetType(System.String))
                    .Add("BrID", GetType(System.String))
                    .Add("UIMapID", GetType(System.String))
                    .Add("InsGrpID", GetType(System.String))
                    .Add("BusnDt", GetType(System.String))
                    .Add("TXTtrBrID", GetType(System.String))
                    .Add("TXTTrnACNo", GetType(System.String))
                    .Add("TXTCHQSlNo", GetType(System.String))
                    .Add("TXTCHQNo", GetType(System.String))
                    .Add("TTDCHQDt", GetType(System.String))
                    .Add("TXTInFavour", GetType(System.String))

                    .Add("TxnSrc", GetType(System.String))
                    .Add("CrtdDt", GetType(System.String))
                    .Add("CrtdBy", GetType(System.String))
                End With
            End With
            dr = dsApproval.Tables(0).NewRow
            dsApproval.Tables(0).Rows.Add(dr)
            ' This rename overrides the DETAIL name set above, so the XML root is NewDataSet.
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

            Xml = objTTDepr.FnDSToXML(dsApproval)
            Return Xml
        Catch Ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sets evTASKNAME to HideKeyFlds for N and NC, and returns the dataset it was given unchanged.
    ''' </summary>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        Dim StrTaskName As String
        Try
            Dim strTranDet As String = "INT_tMiscTxnDet"
            If strOPRTN = "N" Or strOPRTN = "NC" Then
                ' StrTaskName holds Nothing, which VB concatenation treats as empty, so the value
                ' stored is exactly HideKeyFlds.
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", StrTaskName & "HideKeyFlds")
            End If

            Return dsOM
        Catch Ex As Exception
            Throw

        End Try
    End Function

#End Region

End Class
