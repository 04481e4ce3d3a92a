' Handles a payment screen that carries service-tax and TDS amounts as a miscellaneous
' transaction. Each request and reply is an XML message that objXMLMsg parses into the shared dsOM
' dataset and the ColnEntVar entity values. Public entry points read the operation tag and
' dispatch. Fetch and init fill the screen; set-to-DB confirms, approves, rejects, saves drafts or
' prints; delete removes a record. Confirmation builds header, detail, ledger and FAS XML in a
' fixed order through class-level datasets, then writes them in one transaction keyed by strUnqID.
' Results are string arrays whose first element "-1" marks success.
Imports System.Xml
Imports System.Data
Imports System.IO
Imports System.Data.SqlClient
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage

Public Class OM_ServiceTaxTxnCPV
    ''' <summary>
    ''' These collaborators are created once per instance and reused by every entry point. Together
    ''' with the fields below, the instance keeps request state between calls, so one instance
    ''' should serve one request at a time.
    ''' </summary>
    Dim objAdds As New DAL_Address
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objBL As New WELNONO.FAS.BL.BL_ServiceTaxTxnCPV
    Dim objDAL As New WELNONO.FAS.DAL.DAL_ServiceTaxTxnCPV
    Dim objILP As New clsInstLdgrPosting
    Dim objTxn As New DAComCon
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objbr As New WELNONO.BRValidation.ClsBRValidation
    Dim objViewReport As New WELNONO.OM_Reports.Report
    Dim objReports As New WELNONO.DAL_Reports.DAL_Report

    ''' <summary>
    ''' dsOM holds the screen data of the current request. Most methods re-parse the incoming XML
    ''' into it with FuncGetXMLString, and FnChkRtnDS can replace it with a stored snapshot. Its
    ''' contents are therefore whatever was parsed or loaded last, and every reply is serialised
    ''' back from it with FuncSetXMLString.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' ColnEntVar carries the entity values of the message: user, menu, operation tag, branch and
    ''' dates. They are read with FnRtnEntColValue, changed with FnChngEntColValues, and written
    ''' back into the reply XML together with dsOM.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim ColnEntVar1() As Collection
    Dim strLang As String = "en-US"
    ''' <summary>
    ''' strTxnFlg becomes "Y" right after FuncBeginTransaction in FnSetMiscTran and FnSetDraft.
    ''' Their Catch blocks roll back only when it is "Y", so an exception raised before the
    ''' transaction starts does not trigger a rollback.
    ''' </summary>
    Dim strTxnFlg As String
    Dim strKeyID As String
    Dim strConn As String
    Dim StrErrMsg As String
    Dim XMLSchema As String
    Dim strMsgs As String
    Dim strScrID, strUsrID, strOPRTN, strMnuID, strOptnTypeID As String
    ''' <summary>
    ''' strUnqID joins user id, menu id and request date-time. With "U1", "M2" and "T3" it is
    ''' "U1M2T3". It is passed first to every connection, transaction, sequence and data call of the
    ''' request. strTNameHdr ("INT_tMiscTxnHdr") is set only by FnFetchFrmDB, FnSetToDB and
    ''' FnDeleteFrmDB, so the private helpers depend on one of those having run first.
    ''' </summary>
    Dim strLogDt, strLogDtTime, strUnqID, strTNameHdr, strTNameDet, strBrId, strOprBrID, strDispFld As String
    Dim strCyId As String
    Dim DsFas As New DataSet

    Dim strXML As String
    Dim XMLCaption As String
    Dim xmlDoc As New XmlDocument
    ''' <summary>
    ''' strIGrp is the group id shared by the builders. FnBuildMiscTxnHdrDS sets it: a new sequence
    ''' value for NC and GC, or the existing FASTxnID for MC, A and R. The detail, ledger and delete
    ''' builders then copy it into FASTxnID and InsGrpID, so the header builder must run first.
    ''' </summary>
    Dim strTxnId, StrVchId, strIGrp, strBusnsDt As String
    ''' <summary>
    ''' dsOwnHdr and dsOwnDet are scratch tables for the ledger builders. Each loop pass adds one
    ''' row, serialises it into the ledger XML and removes it again, so index 0 always addresses the
    ''' row being built.
    ''' </summary>
    Dim dsOwnHdr As DataSet
    Dim dsOwnDet As DataSet
    Dim dsMiscHdr As DataSet
    Dim dsMiscDet As DataSet
    ''' <summary>
    ''' dsFasDet is rebuilt by FnInitFASDS and filled by FnBuildFASDet with a single row. That row
    ''' forms the FAS detail XML passed to ledger posting.
    ''' </summary>
    Dim dsFasDet As DataSet

    Dim dsApproval As DataSet
    ''' <summary>
    ''' intFinVal records the highest TxnInsGrpSlNo that FnBuildMiscTxnDetDS found among grid rows
    ''' and deleted rows. FnBuildHdrDS continues numbering from this value for rows whose serial is
    ''' a single space.
    ''' </summary>
    Dim intFinVal As Integer
    ''' <summary>
    ''' strScrMVal keys pending-approval and draft records as IBTNo|FASTxnID|BusnDt. With IBTNo "0"
    ''' and FASTxnID "57" it begins "0|57|" followed by the business date. In FnChkRtnDS it is
    ''' replaced by the HDU key for the U tag.
    ''' </summary>
    Dim strScrMVal As String = ""

    ''' <summary>
    ''' When _ParentMnuId is not empty, FnSetUnAuthorize first creates a pending record under that
    ''' parent menu using _ParentXML. It then creates the record for this screen's menu.
    ''' </summary>
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String

    ''' <summary>
    ''' The schema string is handed to every FuncGetXMLString parse in this class and copied onto
    ''' objBL by the entry points. It needs to be set before the first call.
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
    ''' The caption is copied onto objBL before validation and onto objILP before each ledger
    ''' posting in FnSetMiscTran.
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

    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property
    ''' <summary>
    ''' Fills the screen for the request's operation tag. For "N" it fetches tax details and builds
    ''' the GL grid; for V, M, H, G and U it delegates to FnView. On success it re-parses the
    ''' produced XML into dsOM, adds record-status entity values for tags other than N, and returns
    ''' {"-1", reply XML}. Otherwise it returns the branch's array unchanged. The connection opened
    ''' here is closed in Finally even when an exception propagates.
    ''' </summary>
    Public Overloads Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strErr(), strFetchRes(), strOutputs(), straryVal() As String
            straryVal = New String(2) {}
            strFetchRes = New String(2) {}
            strOutputs = New String(2) {}
            strErr = New String(2) {}
            Dim dsDetls As New DataSet

            ' Entity values are copied into class fields here. The private helpers called later
            ' read these fields rather than the message itself.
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
            strConn = objBConfg.GetCnStr()
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' A blank IBTNo becomes "0" in dsOM so keys built from it in this call start with a
            ' digit. FnFetchDetls repeats this after its own re-parse.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If
            Select Case strOPRTN
                Case "N"
                    ' A new entry starts with FASTxnID "0". The HideKeyFlds task name is set in
                    ' the entity values so the reply tells the screen to hide its key fields.
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = "0"
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds")

                    Dim strPrdID, strGLHeadId, strAcctId, strBrID1, strAmt, strTDSAmt, strNarration, strValueDt, STAmt As String
                    Dim TDSValAmt As String
                    Dim GST As String
                    Dim dsGLHead As DataSet
                    strPrdID = dsOM.Tables(strTNameHdr).Rows(0).Item("PrdID1")
                    ' strAmt is declared as String, so the Decimal from the conversion is stored
                    ' as its string form. It is then passed to the data call as text.
                    strAmt = CType(dsOM.Tables(strTNameHdr).Rows(0).Item("cashAmt"), Decimal)
                    strGLHeadId = dsOM.Tables(strTNameHdr).Rows(0).Item("GlHeadID1")
                    strBrID1 = dsOM.Tables(strTNameHdr).Rows(0).Item("BrID1")
                    strAcctId = dsOM.Tables(strTNameHdr).Rows(0).Item("AcctID1")
                    GST = dsOM.Tables(strTNameHdr).Rows(0).Item("GST")
                    ' FnGetSTDET receives branch, product, account, GL head, cash amount and GST.
                    ' Element 1 of its result is XML, and the first row of its "Table" is copied
                    ' field by field into the header row. This includes GST, which replaces the
                    ' value sent in the request.
                    strErr = objDAL.FnGetSTDET(strUnqID, strMnuID, strBrID1, strPrdID, strAcctId, strGLHeadId, strAmt, GST)
                    dsDetls = objTTDepr.FnXMLToDS(strErr(1), "")
                    dsOM.Tables(strTNameHdr).Rows(0).Item("STApp") = dsDetls.Tables("Table").Rows(0).Item("STApp")
                    dsOM.Tables(strTNameHdr).Rows(0).Item("STRegNo") = dsDetls.Tables("Table").Rows(0).Item("STRegNo")
                    dsOM.Tables(strTNameHdr).Rows(0).Item("STPercent") = dsDetls.Tables("Table").Rows(0).Item("STPercent")
                    dsOM.Tables(strTNameHdr).Rows(0).Item("STGrossAmt") = dsDetls.Tables("Table").Rows(0).Item("STGrossAmt")
                    dsOM.Tables(strTNameHdr).Rows(0).Item("STEligiblePercentage") = dsDetls.Tables("Table").Rows(0).Item("STEligiblePercentage")
                    dsOM.Tables(strTNameHdr).Rows(0).Item("STAmt") = dsDetls.Tables("Table").Rows(0).Item("STAmt")
                    dsOM.Tables(strTNameHdr).Rows(0).Item("TDSApp") = dsDetls.Tables("Table").Rows(0).Item("TDSApp")
                    dsOM.Tables(strTNameHdr).Rows(0).Item("TDSPANNo") = dsDetls.Tables("Table").Rows(0).Item("TDSPANNo")
                    dsOM.Tables(strTNameHdr).Rows(0).Item("TDSPercent") = dsDetls.Tables("Table").Rows(0).Item("TDSPercent")
                    dsOM.Tables(strTNameHdr).Rows(0).Item("TDSAmt") = dsDetls.Tables("Table").Rows(0).Item("TDSAmt")
                    dsOM.Tables(strTNameHdr).Rows(0).Item("TLimit") = dsDetls.Tables("Table").Rows(0).Item("TLimit")
                    dsOM.Tables(strTNameHdr).Rows(0).Item("TCumAmt") = dsDetls.Tables("Table").Rows(0).Item("TCumAmt")
                    dsOM.Tables(strTNameHdr).Rows(0).Item("GST") = dsDetls.Tables("Table").Rows(0).Item("GST")
                    TDSValAmt = dsOM.Tables(strTNameHdr).Rows(0).Item("TDSAmt")
                    strNarration = dsOM.Tables(strTNameHdr).Rows(0).Item("Narration1")
                    strValueDt = dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("ValueDt")
                    STAmt = dsOM.Tables(strTNameHdr).Rows(0).Item("STAmt")
                    Dim strPrdIDT = ""
                    Dim strGLHeadIDT = ""

                    ' Both branches pass the same derived amounts: strAmt = cashamt + STAmt −
                    ' TDSAmt and strTDSAmt = cashamt − TDSAmt. With cashamt 1000, STAmt 180 and
                    ' TDSAmt 100 this gives 1080 and 900. The zero branch also re-reads GST from
                    ' the header, which already holds the fetched value. STAmt is a string
                    ' compared with a number through late binding.
                    If STAmt = 0 Then
                        strAmt = CType(dsOM.Tables(strTNameHdr).Rows(0).Item("cashamt"), Decimal) + _
                        CType(dsOM.Tables(strTNameHdr).Rows(0).Item("STAmt"), Decimal) - CType(dsOM.Tables(strTNameHdr).Rows(0).Item("TDSAmt"), Decimal)
                        strTDSAmt = CType(dsOM.Tables(strTNameHdr).Rows(0).Item("cashamt"), Decimal) - CType(dsOM.Tables(strTNameHdr).Rows(0).Item("TDSAmt"), Decimal)
                        GST = dsOM.Tables(strTNameHdr).Rows(0).Item("GST")
                        strErr = objDAL.FnGetGLHead_BVP_ST(strUnqID, strMnuID, strGLHeadId, strAmt, TDSValAmt, strBrID1, strValueDt, strAcctId, strNarration, STAmt, strTDSAmt, strPrdIDT, strGLHeadIDT, GST)
                    End If
                    If STAmt <> 0 Then
                        strAmt = CType(dsOM.Tables(strTNameHdr).Rows(0).Item("cashamt"), Decimal) + CType(dsOM.Tables(strTNameHdr).Rows(0).Item("STAmt"), Decimal) - CType(dsOM.Tables(strTNameHdr).Rows(0).Item("TDSAmt"), Decimal)
                        strTDSAmt = CType(dsOM.Tables(strTNameHdr).Rows(0).Item("cashamt"), Decimal) - CType(dsOM.Tables(strTNameHdr).Rows(0).Item("TDSAmt"), Decimal)
                        strErr = objDAL.FnGetGLHead_BVP_ST(strUnqID, strMnuID, strGLHeadId, strAmt, TDSValAmt, strBrID1, strValueDt, strAcctId, strNarration, STAmt, strTDSAmt, strPrdIDT, strGLHeadIDT, GST)
                    End If
                    ' On success the GL rows become a table named ITEMDET inside a "NewDataSet".
                    ' That table is serialised in attribute format into TBLCONTROL.TranDet_GrdXml,
                    ' which the screen shows as its grid. The temporary one-row table only carries
                    ' the string between serialisation and assignment. TranDet_GridRecCnt is set
                    ' to the fixed count 5.
                    If strErr(0) = "-1" Then
                        Dim drNew As DataRow
                        Dim dtMiscTranTemp As New DataTable
                        dsGLHead = objTTDepr.FnXMLToDS(strErr(1), "")
                        dtMiscTranTemp = New DataTable
                        dtMiscTranTemp.Columns.Add("TranDet_GrdXml", Type.GetType("System.String"))
                        drNew = dtMiscTranTemp.NewRow()
                        dtMiscTranTemp.Rows.Add(drNew)
                        Dim dt As New DataTable
                        Dim dsTemp As New DataSet
                        dt = dsGLHead.Tables(0).Copy
                        dsTemp.Tables.Add(dt)
                        dsTemp.Tables(0).TableName = "ITEMDET"
                        dsTemp.DataSetName = "NewDataSet"
                        dtMiscTranTemp.Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsTemp)
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GridRecCnt") = 5
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = dtMiscTranTemp.Rows(0).Item("TranDet_GrdXml")

                        straryVal(0) = "-1"
                        straryVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                    End If

                ' View, modify, history, draft and pending tags all go through FnView. FnView
                ' validates key fields or loads a stored snapshot, depending on the tag.
                Case "V", "M", "H", "G", "U"
                    straryVal = FnView(XMLStr)
            End Select
            ' The branch's reply XML is parsed back into dsOM and ColnEntVar so the record-status
            ' values can be added before re-serialising. FnFetchRecStat supplies SendToEdit,
            ' LstModBy and LstModDt. These become evRecModifiedStatus, evModifiedBy and
            ' evModifiedDate.
            If straryVal(0) = "-1" Then
                objXMLMsg.FuncGetXMLString(straryVal(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                If strOPRTN <> "N" Then
                    Dim dsRecStat As New DataSet
                    strFetchRes = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strBrId, strBusnsDt)
                    If strFetchRes(0) = "-1" Then
                        dsRecStat = objTTDepr.FnXMLToDS(strFetchRes(1), "")
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecStat.Tables(0).Rows(0).Item("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecStat.Tables(0).Rows(0).Item("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecStat.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                End If
                straryVal(0) = "-1"
                straryVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return straryVal
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Dispatches a save by operation tag. NC, MC, A, GC and R go to FnConfirm; NF and GF save a
    ''' draft; P prints. Any other tag returns three empty elements. Helpers begin and end their own
    ''' transactions, and the connection is closed in Finally.
    ''' </summary>
    Public Overloads Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strErr() As String
            strErr = New String(2) {}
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
            strConn = objBConfg.GetCnStr()
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If
            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    strErr = FnConfirm(XMLStr, AllowOverride)
                Case "NF", "GF"
                    strErr = FnSetDraft(XMLStr)
                Case "P"
                    strErr = Fnprint(XMLStr, AllowOverride)

            End Select
            Return strErr
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Deletes a transaction for tag "D" inside one transaction begun before any checks. The inner
    ''' Catch rolls back and rethrows, and the outer Finally closes the connection. For other tags
    ''' nothing is written and only the reply is rebuilt.
    ''' </summary>
    Public Overloads Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strErr() As String
            Try
                strErr = New String(2) {}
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
                strConn = objBConfg.GetCnStr()
                objTxn.FuncCreateConnection(strUnqID, strConn)
                objTxn.FuncBeginTransaction(strUnqID, 4096)
                objBL.ScrXmlCaption = XMLCaption
                objBL.ScrXmlSchema = XMLSchema
                ' The pending-record key is built before the branch because FnDelUnAuthRecs needs
                ' it in both paths.
                strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
                strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                strDispFld = ""
                Select Case strOPRTN

                    Case "D"

                        ' If the approved check returns "-1", the pending entries, the master
                        ' record and the ledger entries for the FASTxnID are all deleted in turn.
                        ' Each step runs only if the previous one returned "-1".
                        strErr(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
                        If strErr(0) = "-1" Then
                            strErr = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If strErr(0) = "-1" Then
                                strErr = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                                If strErr(0) = "-1" Then
                                    ' A ledger-deletion failure puts the callee's message into
                                    ' StrErrMsg and forces "0", so the transaction is rolled back
                                    ' below. Success appends message P002.
                                    strErr = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), "", "Y")

                                    If strErr(0) = "-1" Then
                                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                        strErr(1) = StrErrMsg
                                    Else
                                        StrErrMsg = strErr(1)
                                        strErr(0) = "0"
                                    End If
                                End If
                            End If
                        Else
                            ' If the record is not approved, deletion is allowed only when the
                            ' send-to-edit check returns "-1". That path removes pending entries
                            ' and the master record but no ledger entries. Otherwise V099 is
                            ' appended and strErr(0) keeps the check's non-"-1" result, so the
                            ' work is rolled back.
                            strErr(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)

                            If strErr(0) = "-1" Then
                                strErr = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                                If strErr(0) = "-1" Then
                                    strErr = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                                    If strErr(0) = "-1" Then
                                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                    Else
                                        StrErrMsg = strErr(1)
                                        strErr(0) = "0"
                                    End If
                                End If

                            Else
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"), "")
                            End If
                        End If
                        ' Commit and rollback depend only on strErr(0) after whichever chain ran.
                        ' A failure at any step leaves a value other than "-1" there.
                        If strErr(0) = "-1" Then
                            objTxn.FuncCommitTransaction(strUnqID)
                        Else
                            objTxn.FuncRollbackTransaction(strUnqID)
                        End If

                End Select
                ' Element 1 is replaced with the reply XML, whatever the branch stored there
                ' earlier.
                strErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Return strErr
            Catch ex As Exception
                objTxn.FuncRollbackTransaction(strUnqID)
                Throw
            End Try
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    ''' <summary>
    ''' Handles a screen event by re-parsing the request and letting FnSetTaskGrp set the
    ''' HideKeyFlds task for N and NC. It then returns {"-1", reply XML}. It opens no connection and
    ''' reads no data.
    ''' </summary>
    Public Overloads Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strErr(), strInputs() As String
        Try

            strErr = New String(2) {}
            strInputs = New String(2) {}
            Dim dsDetls As New DataSet
            strErr(0) = "-1"
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            dsOM = FnSetTaskGrp(dsOM)
            strErr(0) = "-1"
            strErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strErr
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Seeds a fresh screen. The branch id goes into the detail and header rows, business date into
    ''' BusnDt and ValueDt, and branch currency into TxnCyID. The operating branch goes into
    ''' TBLCONTROL and the product id is set to the fixed value given here. It returns {"-1", reply
    ''' XML}.
    ''' </summary>
    Public Overloads Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strRes(2) As String
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("BrId1") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("PrdId1") = "1000"
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("ValueDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strRes(0) = "-1"
            strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strRes
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns list data as XML instead of an array. The Select cases are empty, so Filters and
    ''' PrintCriteria always reach objDALBSy empty. dsOM is overwritten with the list result, so
    ''' screen data is not preserved after this call.
    ''' </summary>
    Public Overloads Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Try
            Dim Filters As New Collection
            Dim PrintCriteria As New Collection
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

            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, Filters, PrintCriteria)

            Return objTTDepr.FnDSToXML(dsOM)
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Validates, then saves. NC, MC and GC are checked by objBL.FnRecordValdtion. A and R skip
    ''' validation because strErr(0) stays "-1".
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim strErr() As String
        Try
            strErr = New String(2) {}
            strErr(0) = "-1"
            If strOPRTN = "NC" Or _
               strOPRTN = "MC" Or _
               strOPRTN = "GC" Then
                strErr = objBL.FnRecordValdtion(strUnqID, XMLStr)
            End If
            ' Only an explicit "0" from validation stops the save. Any other value lets
            ' FnSetMiscTran run.
            If strErr(0) <> "0" Then
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                    strErr = FnSetMiscTran(XMLStr, AllowOverride)
                End If
            End If
            Return strErr
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Performs confirm, modify, approve and reject. It builds the approval flags on a copy of the
    ''' header, builds FAS, header, detail and ledger XML, writes them through objDAL and objILP
    ''' inside one transaction, and records a pending-approval entry when required. It returns {"-1"
    ''' or "0", reply XML} after commit or rollback.
    ''' </summary>
    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean)
        Try
            strTxnFlg = "N"
            Dim dsTranMst As DataSet
            Dim dsTranDet As DataSet
            Dim strInputs() As String
            Dim strLdgrXML As String
            Dim strMiscDet As String
            Dim strFASHdr As String
            Dim strFASDet As String
            Dim strMiscHdr As String
            Dim strChkDtls() As String
            Dim strDelXML As String
            Dim strMiscresults() As String
            Dim strLdgrDelXML As String
            Dim strUserMsgID As String
            dsTranMst = New DataSet
            dsTranDet = New DataSet
            ReDim strInputs(2)
            ReDim strMiscresults(2)
            ReDim strChkDtls(2)
            strFASHdr = ""
            strFASDet = ""
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The HDU key is captured before dsOM changes. The GC path uses it to delete the draft
            ' this confirmation came from.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnId = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            StrVchId = ""
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""

            ' The header copy drops the detail and control tables. Later builders read its
            ' Tables(0).Rows(0) as the header row. The grid rows come separately from the
            ' TranDet_GrdXml string.
            dsTranMst = dsOM.Copy
            dsTranDet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml"), "")
            dsTranMst.Tables.Remove("INT_tMiscTxnDet")
            dsTranMst.Tables.Remove("TBLCONTROLDEF")
            dsTranMst.Tables.Remove("TBLCONTROL")
            dsTranMst.Tables.Remove("TBLOMTASK")
            If strOPRTN = "NC" Or strOPRTN = "GC" Then

                ' FnChkApprv returning "0" is treated as "no approval needed". The record is then
                ' marked approved by "Auto" and FAS records are built so it posts at once. Any
                ' other result marks it SendToEdit "Y" and leaves FAS XML empty.
                strChkDtls = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strChkDtls(0) = "0" Then
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                    FnAssignToDS(dsTranMst, "APPROVE", "Y")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")


                    ' Each FAS dataset must be rebuilt before its builder runs: FnInitDSForFAS
                    ' before FnBuildFASRecs, and FnInitFASDS before FnBuildFASDet. Building
                    ' without a reset would add rows to an earlier table.
                    FnInitDSForFAS()
                    strFASHdr = FnBuildFASRecs(dsTranMst, dsTranDet)
                    FnInitFASDS()
                    strFASDet = FnBuildFASDet(dsTranMst, dsTranDet)
                Else
                    ' FnAssignToDS skips empty values, so these "" assignments only make sure the
                    ' columns exist. They do not clear any value already present.
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsTranMst, "APPROVE", "N")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")

                End If
                FnAssignToDS(dsTranMst, "CRTDBY", strUsrID)
                FnAssignToDS(dsTranMst, "CRTDDT", strLogDtTime)
            ElseIf strOPRTN = "MC" Then
                ' A modification resets approval to "N" with SendToEdit "Y", so the changed record
                ' needs approval again. No FAS XML is built for MC.
                FnAssignToDS(dsTranMst, "LSTMODBY", strUsrID)
                FnAssignToDS(dsTranMst, "LSTMODDT", strLogDtTime)
                FnAssignToDS(dsTranMst, "APPROVE", "N")
                FnAssignToDS(dsTranMst, "REJECT", "N")
                FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")

            ElseIf strOPRTN = "A" Then
                ' Approval stamps the approving user and time and builds the FAS XML. These
                ' records are posted with the ledger entries further down.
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
            ' All four builder datasets are reset before building, and the order below matters.
            ' The header builder sets strIGrp; the detail builder assigns TxnIDs, serials and
            ' intFinVal; the ledger builder reads all of these.
            FnInitializesDS()

            strMiscHdr = FnBuildMiscTxnHdrDS(dsTranMst, dsTranDet)
            strMiscDet = FnBuildMiscTxnDetDS(dsTranMst, dsTranDet)
            strLdgrXML = FnBuildHdrDS(dsTranMst, dsTranDet)
            ' New and from-draft confirmations begin the transaction only after all XML is built.
            ' A failure while building therefore needs no rollback.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then

                objTxn.FuncBeginTransaction(strUnqID, 4096)
                strTxnFlg = "Y"
                strInputs = objDAL.FnInsertMiscTran(strUnqID, strMiscHdr, strMiscDet, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)

                If strInputs(0) = "-1" Then
                    ' After a successful insert the key is rebuilt with the new group id, and
                    ' FASTxnID in dsOM is set to it. Grid rows are marked "U" so a later modify
                    ' treats them as saved. Message P023 is filled with the group id.
                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & strIGrp & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = strIGrp
                    FnAssignToDS(dsTranDet, "GrdRecStatus", "U")
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    StrErrMsg = strInputs(1)
                    strMsgs = clsXMLMessage.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs, "")
                    objILP.ScrXmlCaption = XMLCaption
                    ' Ledger posting uses the "MT" source code and no delete XML. For pending
                    ' records strFASHdr and strFASDet are still "", so only ledger entries are
                    ' passed.
                    strInputs = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASHdr, strFASDet, "MT", _
                                                             strLang, StrErrMsg, AllowOverride, "", Nothing)
                    ' A from-draft confirmation deletes its draft in the same transaction. If the
                    ' delete returns "0", P027 is appended and the whole confirmation rolls back
                    ' below.
                    If strOPRTN = "GC" And strInputs(0) = "-1" Then
                        strInputs = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        If strInputs(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                        Else
                            strInputs(1) = StrErrMsg
                        End If
                    ElseIf strInputs(0) <> "-1" Then
                        StrErrMsg = strInputs(1)
                    End If
                Else
                    StrErrMsg = strInputs(1)
                End If
            ElseIf strOPRTN = "MC" Then
                ' TranDet_DelRows holds row fragments without a root element, so they are wrapped
                ' in NewDataSet before parsing. FnBuildDelXMl then turns them into ledger rows
                ' marked "WH".
                If dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") = "" Then
                    strDelXML = ""
                    strLdgrDelXML = ""
                Else

                    strDelXML = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") & "</NewDataSet>"

                    strLdgrDelXML = FnBuildDelXMl(dsTranMst, objTTDepr.FnXMLToDS(strDelXML, ""))

                End If

                objTxn.FuncBeginTransaction(strUnqID, 4096)
                strTxnFlg = "Y"
                ' The modify call gets the header, detail and delete XML. Ledger posting then
                ' receives both the new entries and the delete entries.
                strInputs = objDAL.FnModifyMiscTran(strUnqID, strMiscHdr, strMiscDet, strDelXML, strMnuID, strOPRTN, strLang, Xmlstr)
                If strInputs(0) = "-1" Then
                    StrErrMsg = strInputs(1)
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    objILP.ScrXmlCaption = XMLCaption
                    strInputs = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, strLdgrDelXML, strFASHdr, strFASDet, "MT", _
                                                             strLang, StrErrMsg, AllowOverride, "", Nothing)
                    If strInputs(0) <> "-1" Then
                        StrErrMsg = strInputs(1)
                    End If

                Else
                    StrErrMsg = strInputs(1)

                End If
            ElseIf strOPRTN = "R" Then
                ' A rejection first updates the pending store through FnReject. If that does not
                ' return "-1", strInputs keeps its empty elements and the final check rolls back.
                objTxn.FuncBeginTransaction(strUnqID, 4096)
                strTxnFlg = "Y"

                strMiscresults = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If strMiscresults(0) = "-1" Then
                    strInputs = objDAL.FnRejectMiscTran(strUnqID, strMiscHdr, strMiscDet, "", strMnuID, strOPRTN, strLang, Xmlstr)
                    StrErrMsg = strInputs(1)
                End If
            ElseIf strOPRTN = "A" Then
                ' FnApprove's result codes decide the outcome. "1" continues with the approval.
                ' "2" is reported as P014 but then forced to "-1", so it commits. "3", "4" and "5"
                ' map to P007, V040 and P008 and roll back.
                strMsgs = ""
                strDelXML = ""
                With objUnAuth
                    objTxn.FuncBeginTransaction(strUnqID, 4096)
                    strTxnFlg = "Y"
                    strInputs = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)
                    If strInputs(0) = "1" Then
                        strInputs = objDAL.FnApproveMiscTran(strUnqID, strMiscHdr, strMiscDet, strDelXML, strMnuID, strOPRTN, strLang, Xmlstr)
                        If strInputs(0) = "-1" Then
                            StrErrMsg = strInputs(1)
                            objILP.ScrXmlCaption = XMLCaption
                            strInputs = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASHdr, strFASDet, "MT", _
                                                                 strLang, StrErrMsg, AllowOverride, "", Nothing)

                        End If
                        If strInputs(0) = "-1" Then
                            strMsgs = ""
                            ' After approval and posting, a value other than "0" in element 2 of
                            ' the posting result is inserted into message P042. The pending entry
                            ' is then removed: success gives P003, failure gives E002 with a
                            ' rollback.
                            If strInputs(2) <> "0" Then
                                strMsgs = clsXMLMessage.FnAssgnMsgParam(strInputs(2).ToString(), objTTDepr.FNReadResource("P042", strLang, "MSG"))
                            End If
                            strInputs = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                            If strInputs(0) = "-1" Then
                                strUserMsgID = "P003"
                            Else
                                strUserMsgID = "E002"
                            End If
                        Else
                            StrErrMsg = strInputs(1)
                        End If
                    ElseIf strInputs(0) = "2" Then
                        strUserMsgID = "P014"
                        strInputs(0) = "-1"
                    ElseIf strInputs(0) = "3" Then
                        strUserMsgID = "P007"
                    ElseIf strInputs(0) = "4" Then
                        strUserMsgID = "V040"
                    ElseIf strInputs(0) = "5" Then
                        strUserMsgID = "P008"
                    End If
                End With
                ' strUserMsgID starts as Nothing, which VB treats as equal to "" here. When no
                ' code was matched, no message is appended.
                If strUserMsgID <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strUserMsgID, "PROCESS", objTTDepr.FNReadResource(strUserMsgID, strLang, "MSG"), "")
                    If strMsgs <> "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                    End If
                End If
            End If
            ' After a successful NC, GC or MC write, FnChkApprv decides again whether a
            ' pending-approval entry is needed ("-1"). The full dsOM XML is stored through
            ' FnSetUnAuthorize. When no approval is needed, the result is forced to "-1".
            If strInputs(0) = "-1" And (strOPRTN = "NC" Or strOPRTN = "GC" Or strOPRTN = "MC") Then
                strInputs = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strInputs(0) = "-1" Then
                    strInputs = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)
                    If strInputs(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    strInputs(0) = "-1"
                End If

            End If

            ' The reply is built in both outcomes. Element 0 is "-1" after commit and "0" after
            ' rollback.
            If strInputs(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                strMiscresults(0) = "-1"
                strMiscresults(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                strMiscresults(0) = "0"
                strMiscresults(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strMiscresults

        Catch ex As Exception
            ' Rolls back only if this method had begun a transaction, then rethrows to the entry
            ' point.
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Builds the single-row MiscTxnHdr XML from dsOM's header and the flag-bearing copy. It also
    ''' sets strIGrp, which every later builder uses as the group id.
    ''' </summary>
    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim drHdrRow As DataRow
        Dim dsOprID As DataSet
        Dim dsTxnID As DataSet
        Dim strMiscHdr As String
        Try
            dsTxnID = New DataSet
            dsOprID = New DataSet
            drHdrRow = dsMiscHdr.Tables("MiscTxnHdr").NewRow
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(drHdrRow)
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strTxnId = ""
                ' New records draw the group id from the "IGRP" sequence for the branch through
                ' FnSetAutoNum. Other tags reuse the FASTxnID already on the record.
                strIGrp = FnSetAutoNum("IGRP", strBrId)
            ElseIf strOPRTN = "MC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                dsTxnID = objDAL.FnFetchKeyDet(strUnqID, dsTranMst.Tables(0).Rows(0).Item("FASTxnID"))
                strTxnId = ""
                strIGrp = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
            End If
            With dsMiscHdr.Tables(0).Rows(0)
                .Item("OprBrID") = strBrId
                .Item("IBTNo") = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                .Item("InsGrpID") = strIGrp
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                .Item("TXTCHQNo") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TXTCHQNo")
                .Item("TTDCHQDt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TTDCHQDt")
                .Item("TXTInFavour") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TXTInFavour")
                .Item("cashamt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("cashamt")
                .Item("BrID1") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("BrID1")
                .Item("PrdID1") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("PrdID1")
                .Item("GLHeadID1") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("GLHeadID1")
                .Item("AcctID1") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("AcctID1")
                .Item("STApp") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STApp")
                .Item("STRegNo") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STRegNo")
                .Item("STPercent") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STPercent")
                .Item("STAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STAmt")
                .Item("STEligiblePercentage") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STEligiblePercentage")
                .Item("STGrossAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STGrossAmt")
                .Item("TDSApp") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TDSApp")
                .Item("TDSPanNo") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TDSPanNo")
                .Item("TDSPercent") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TDSPercent")
                .Item("TDSAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TDSAmt")
                .Item("Narration1") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("Narration1")
                .Item("TLimit") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TLimit")
                .Item("TCumAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TCumAmt")
                ' JVNo and TxnID are always sent empty from here. FASTxnID and InsGrpID both carry
                ' strIGrp.
                .Item("JVNo") = ""
                .Item("FASTxnID") = strIGrp
                .Item("TxnID") = ""

                ' Audit fields depend on the tag. New records get GrdRecStatus "I" and
                ' modifications "U". Approval copies the approval stamps, and rejection only sets
                ' Reject "Y". For A and R, GrdRecStatus stays empty.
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
    ''' Builds MiscTxnDet XML, one row per grid row, with rows at the same index as dsTranDet. It
    ''' assigns missing serial numbers and transaction ids and writes them back into dsTranDet. It
    ''' also leaves the highest serial in intFinVal.
    ''' </summary>
    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim drDetRow As DataRow
        Dim strFieldName As String
        Dim dsOprID As DataSet
        Dim dsBusnsOprtnDet As DataSet
        Dim dsTxnID As DataSet
        Dim strPrdType As String
        Dim strOprID As String
        Dim strGLHeadID As String
        Dim strPrdID As String
        Dim strTxnTyp As String
        Dim intRow As Int32
        Dim dsDelRows As DataSet
        Dim inCnt As Integer
        Dim intSLNO As Int32
        Dim strAcctOprnID As String
        Dim strMiscDet As String
        Try
            dsTxnID = New DataSet
            dsOprID = New DataSet
            dsDelRows = New DataSet
            intSLNO = 0
            ' Finds the highest existing serial among grid rows, skipping blank ones.
            For inCnt = 0 To dsTranDet.Tables(0).Rows.Count - 1
                If Trim(dsTranDet.Tables(0).Rows(inCnt).Item("TxnInsGrpSlNo")) <> "" Then
                    If CType(dsTranDet.Tables(0).Rows(inCnt).Item("TxnInsGrpSlNo"), Integer) > intSLNO Then
                        intSLNO = CType(dsTranDet.Tables(0).Rows(inCnt).Item("TxnInsGrpSlNo"), Integer)
                    End If

                End If
            Next
            inCnt = 0
            ' Deleted rows count too, so their numbers are not handed out again. With grid serials
            ' 1 and 2, a deleted row 3 and two new rows, the new rows get 4 and 5.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows")) <> "" Then
                dsDelRows = objTTDepr.FnXMLToDS("<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") & "</NewDataSet>", "")
                For inCnt = 0 To dsDelRows.Tables(0).Rows.Count - 1
                    If CType(dsDelRows.Tables(0).Rows(inCnt).Item("TxnInsGrpSlNo"), Integer) > intSLNO Then
                        intSLNO = CType(dsDelRows.Tables(0).Rows(inCnt).Item("TxnInsGrpSlNo"), Integer)
                    End If
                Next
            End If
            intFinVal = intSLNO
            For intRow = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drDetRow = dsMiscDet.Tables("MiscTxnDet").NewRow
                dsMiscDet.Tables("MiscTxnDet").Rows.Add(drDetRow)
                strPrdID = dsTranDet.Tables(0).Rows(intRow).Item("PrdID")
                strGLHeadID = dsTranDet.Tables(0).Rows(intRow).Item("GLHeadID")
                strTxnTyp = dsTranDet.Tables(0).Rows(intRow).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intRow).Item("OptnTypeID")
                ' The operation id depends on the row. A first row with BOID uses that BOID but
                ' still fetches the MISCTRANCR lookup for its product type. Other rows use the
                ' credit or debit lookup's OprtnId according to TxnType.
                If intRow = 0 Then
                    If Not Trim(dsTranDet.Tables(0).Rows(intRow).Item("BOID")) = "" Then
                        strOprID = dsTranDet.Tables(0).Rows(intRow).Item("BOID")
                        dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                    ElseIf dsTranDet.Tables(0).Rows(intRow).Item("TxnType") = "Credit" Then
                        dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                        strOprID = dsOprID.Tables(0).Rows(0).Item("OprtnId")

                    Else

                        dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
                        strOprID = dsOprID.Tables(0).Rows(0).Item("OprtnId")
                    End If
                Else
                    If dsTranDet.Tables(0).Rows(intRow).Item("TxnType") = "Credit" Then
                        dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                        strOprID = dsOprID.Tables(0).Rows(0).Item("OprtnId")

                    Else

                        dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
                        strOprID = dsOprID.Tables(0).Rows(0).Item("OprtnId")
                    End If
                End If
                ' The product type comes from the second table of the operation lookup. It picks
                ' the sequence for new transaction ids.
                strPrdType = dsOprID.Tables(1).Rows(0).Item("PrdType")

                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGLHeadID, IIf(strTxnTyp = "Debit", "D", "C"), strOprID, strOptnTypeID)
                With dsMiscDet.Tables(0).Rows(intRow)
                    ' New serials are written into both the output row and dsTranDet. This lets
                    ' the grid XML saved later, and FnBuildHdrDS, see the assigned number.
                    If Trim(dsTranDet.Tables(0).Rows(intRow).Item("TxnInsGrpSlNo")) = "" Then
                        .Item("TxnInsGrpSlNo") = intSLNO + 1
                        dsTranDet.Tables(0).Rows(intRow).Item("TxnInsGrpSlNo") = intSLNO + 1
                        intSLNO = intSLNO + 1
                    Else
                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(intRow).Item("TxnInsGrpSlNo")
                    End If


                    ' A blank TxnIDHdr gets a number from the sequence named by product type plus
                    ' "TXN"; product type "BRS" uses "BRSTXN". Storing it back in dsTranDet means
                    ' a later modify reuses the same id.
                    If Trim(dsTranDet.Tables(0).Rows(intRow).Item("TxnIDHdr")) = "" Then

                        dsTranDet.Tables(0).Rows(intRow).Item("TxnIDHdr") = FnSetAutoNum(strPrdType & "TXN", strBrId)
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(intRow).Item("TxnIDHdr")

                    Else
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(intRow).Item("TxnIDHdr")
                    End If
                    .Item("BrId") = dsTranDet.Tables(0).Rows(intRow).Item("BrID")
                    .Item("PrdId") = dsTranDet.Tables(0).Rows(intRow).Item("PrdID")
                    .Item("AcctId") = dsTranDet.Tables(0).Rows(intRow).Item("AcctID")
                    .Item("GlHeadId") = dsTranDet.Tables(0).Rows(intRow).Item("GlHeadID")
                    If dsTranDet.Tables(0).Rows(intRow).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                    Else
                        .Item("OprType") = "MISCTRANDR"
                    End If
                    .Item("OprID") = strOprID
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intRow).Item("OptnTypeID")
                    .Item("OptnID") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnId")
                    ' "Debit" becomes "D" with DrAmt as the amount. Any other type becomes "C"
                    ' with CrAmt.
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(intRow).Item("TxnType") = "Debit", "D", "C")
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(intRow).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intRow).Item("DrAmt"), dsTranDet.Tables(0).Rows(intRow).Item("CrAmt"))
                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(intRow).Item("TxnCyID")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(intRow).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intRow).Item("Narration")
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    ' For NC every row is sent as "NI". Other tags pass the grid's own status
                    ' through.
                    If strOPRTN = "NC" Then
                        .Item("GrdRecStatus") = "NI"
                    Else
                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(intRow).Item("GrdRecStatus")
                    End If
                End With
            Next intRow
            dsMiscDet.DataSetName = "NewDataSet"
            dsMiscDet.Tables(0).TableName = "MiscTxndet"
            strMiscDet = objTTDepr.FnXMLInAttrFrmt(dsMiscDet)
            Return strMiscDet
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Builds the ledger posting XML as one Ledger block per grid row, each holding a header and a
    ''' detail row. It reads TxnIDs from dsMiscDet and serials from intFinVal, so
    ''' FnBuildMiscTxnDetDS must run first.
    ''' </summary>
    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim drHdrRow As DataRow
        Dim drDetlRow As DataRow
        Dim dsCrOprID As DataSet
        Dim dsDrOprID As DataSet
        Dim dsBusnsOprtnDet As DataSet
        Dim dsCrOprnID As DataSet
        Dim dsDrOprnID As DataSet
        Dim strPrdType As String
        Dim intCtr As Int32
        Dim intInsGrpSlNo As Int32
        Dim intTranDetCnt As Int32
        Dim strFldNm As String
        Dim strOprID As String
        Dim strGLHeadID As String
        Dim strPrdID As String
        Dim strTxnTyp As String
        Dim inCtr As Integer
        Dim strLdgrXML As String
        Try
            inCtr = 0
            dsDrOprnID = New DataSet
            dsCrOprID = New DataSet
            dsCrOprnID = New DataSet
            dsDrOprID = New DataSet
            dsBusnsOprtnDet = New DataSet
            intInsGrpSlNo = intFinVal
            ' BRDID is added to the freshly built detail table. A second call without
            ' FnInitOwnDetlDS in between would add the column twice, which DataColumnCollection
            ' rejects.
            dsOwnDet.Tables("DetailLdgr").Columns.Add("BRDID", Type.GetType("System.String"))
            For intTranDetCnt = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drHdrRow = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drHdrRow)
                ' Both sides' operation ids and operation-name ids are fetched for each row. The
                ' header uses the row's own side, and the contra id uses the opposite side.
                dsCrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(intTranDetCnt).Item("PrdID"))
                dsDrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(intTranDetCnt).Item("PrdID"))
                dsCrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsDrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                strPrdType = dsCrOprID.Tables(1).Rows(0).Item("PrdType")
                ' inCtr stays 0 because each pass removes its row at the end, leaving one row in
                ' each table.
                With dsOwnHdr.Tables(0).Rows(inCtr)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(intTranDetCnt).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intTranDetCnt).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intTranDetCnt).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    ' TxnID comes from the detail row with the same index built by
                    ' FnBuildMiscTxnDetDS.
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(intTranDetCnt).Item("TxnID")
                    .Item("FASTxnID") = strIGrp
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""

                    If dsTranDet.Tables(0).Rows(intTranDetCnt).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        ' A non-blank BOID on the row overrides the looked-up operation id.
                        If Trim(dsTranDet.Tables(0).Rows(intTranDetCnt).Item("BOID")) = "" Then
                            .Item("OprID") = dsCrOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intTranDetCnt).Item("BOID")
                        End If

                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(intTranDetCnt).Item("BOID")) = "" Then
                            .Item("OprID") = dsDrOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intTranDetCnt).Item("BOID")
                        End If

                    End If


                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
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
                        ' During modify, rows marked "MI" or "NI" are treated as inserts ("I") and
                        ' others as updates ("U"). In both cases CrtdDt and CrtdBy end up holding
                        ' the modification stamp and user.
                        If dsTranDet.Tables(0).Rows(intTranDetCnt).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intTranDetCnt).Item("GrdRecStatus") = "NI" Then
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

                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intTranDetCnt).Item("TxnCyID")
                    ' HdrUnqID is the row position plus one. It is set the same on header and
                    ' detail so the two rows in one block correspond.
                    .Item("HdrUnqID") = intTranDetCnt + 1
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
                dsOwnHdr.DataSetName = "NewDataSet"
                ' Each block has the shape <Ledger><NewDataSet>header row, detail
                ' row</NewDataSet></Ledger>, with the inner rows taken from the serialised
                ' NewDataSet content. strLdgrXML starts as Nothing, which the & operator treats as
                ' empty.
                strLdgrXML = strLdgrXML & "<Ledger>" & "<NewDataSet>"
                strLdgrXML = strLdgrXML & (clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet"))
                drDetlRow = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drDetlRow)
                strPrdID = dsTranDet.Tables(0).Rows(intTranDetCnt).Item("PrdID")
                strGLHeadID = dsTranDet.Tables(0).Rows(intTranDetCnt).Item("GLHeadID")
                strTxnTyp = dsTranDet.Tables(0).Rows(intTranDetCnt).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intTranDetCnt).Item("OptnTypeID")
                strOprID = dsOwnHdr.Tables(0).Rows(inCtr).Item("OprID")

                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGLHeadID, IIf(strTxnTyp = "Debit", "D", "C"), strOprID, strOptnTypeID)
                With dsOwnDet.Tables(0).Rows(inCtr)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intTranDetCnt).Item("OptnTypeID")
                    .Item("OptnName") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnName")
                    ' Here OptnID takes the row's GL head id, while the delete builder uses the
                    ' looked-up OptnId.
                    .Item("OptnID") = dsTranDet.Tables(0).Rows(intTranDetCnt).Item("GLHeadID")
                    .Item("SetlmntID") = dsBusnsOprtnDet.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsBusnsOprtnDet.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intTranDetCnt).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intTranDetCnt).Item("DrAmt"), dsTranDet.Tables(0).Rows(intTranDetCnt).Item("CrAmt"))
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(intTranDetCnt).Item("TxnID")
                    .Item("FASTxnID") = strIGrp
                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        .Item("GrdRecStatus") = "I"
                    ElseIf strOPRTN = "MC" Then
                        If dsTranDet.Tables(0).Rows(intTranDetCnt).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intTranDetCnt).Item("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If

                    End If
                    .Item("TokenNo") = 0
                    ' A BRDID sequence number is drawn only for ledger type "BRS" and only for
                    ' rows marked "MI" or "NI".
                    If strPrdType = "BRS" Then
                        If dsTranDet.Tables(0).Rows(intTranDetCnt).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intTranDetCnt).Item("GrdRecStatus") = "NI" Then
                            .Item("BRDID") = FnSetAutoNum(strPrdType, strBrId)
                        End If
                    End If
                    ' Contra ids follow the first grid row. If that row has a BOID, every later
                    ' row uses it as ContraOprtnID. The first row, and every row when BOID is
                    ' blank, uses the opposite side's operation id, so a credit row gets the debit
                    ' one.
                    If Not Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) = "" Then
                        If intTranDetCnt <> 0 Then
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

                    .Item("TXTCHQNo") = dsTranMst.Tables(0).Rows(0).Item("TXTCHQNo")
                    .Item("TTDCHQDt") = dsTranMst.Tables(0).Rows(0).Item("TTDCHQDt")
                    .Item("TXTInFavour") = dsTranMst.Tables(0).Rows(0).Item("TXTInFavour")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(intTranDetCnt).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intTranDetCnt).Item("Narration")

                    .Item("HdrUnqID") = intTranDetCnt + 1
                    ' Only a serial that is exactly one space gets a new number after intFinVal.
                    ' Serials already filled by FnBuildMiscTxnDetDS are passed through.
                    If dsTranDet.Tables(0).Rows(intTranDetCnt).Item("TxnInsGrpSlNo") = " " Then
                        .Item("InsGrpSlNo") = intInsGrpSlNo + 1
                        intInsGrpSlNo = intInsGrpSlNo + 1
                    Else
                        .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intTranDetCnt).Item("TxnInsGrpSlNo")
                    End If
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType
                    .Item("TxnType") = IIf(strTxnTyp = "Debit", "D", "C")
                End With
                dsOwnDet.DataSetName = "NewDataSet"
                strLdgrXML = strLdgrXML & (clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet"))
                strLdgrXML = strLdgrXML & "</NewDataSet>" & "</Ledger>"
                ' Removing the rows keeps each next pass serialising only its own row.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next intTranDetCnt
            FnBuildHdrDS = strLdgrXML
            FnBuildHdrDS = FnBuildHdrDS
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds ledger XML for deleted grid rows with the same block shape as FnBuildHdrDS. Both rows
    ''' are marked "WH", HdrUnqID and ValueDt are blank, and FASTxnID is taken from the header copy.
    ''' It reuses dsOwnHdr and dsOwnDet, so they must have been initialised.
    ''' </summary>
    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim drHdrRow As DataRow
        Dim drDetlRow As DataRow
        Dim dsCrOprID As DataSet
        Dim dsDrOprID As DataSet
        Dim dsBusnsOprtnDet As DataSet
        Dim dsCrOprnID As DataSet
        Dim dsDrOprnID As DataSet
        Dim dsTxnID As DataSet
        Dim strPrdType As String
        Dim intCtr As Int32
        Dim drDetRows As Int32
        Dim intTranDetCnt As Int32
        Dim strFldNm As String
        Dim strOprID As String
        Dim strGLHeadID As String
        Dim strPrdID As String
        Dim strTxnTyp As String
        Dim inCtr As Integer
        Dim strLdgrDelXML As String
        Try
            inCtr = 0
            dsTxnID = New DataSet
            dsDrOprID = New DataSet
            dsCrOprID = New DataSet
            dsCrOprnID = New DataSet
            dsDrOprnID = New DataSet
            dsBusnsOprtnDet = New DataSet
            For intTranDetCnt = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drHdrRow = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drHdrRow)
                dsCrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(intTranDetCnt).Item("PrdID"))
                dsDrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(intTranDetCnt).Item("PrdID"))
                dsCrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsDrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                strPrdType = dsCrOprID.Tables(1).Rows(0).Item("PrdType")
                With dsOwnHdr.Tables(0).Rows(inCtr)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(intTranDetCnt).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intTranDetCnt).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intTranDetCnt).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intTranDetCnt).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""

                    If dsTranDet.Tables(0).Rows(intTranDetCnt).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(intTranDetCnt).Item("BOID")) = "" Then
                            .Item("OprID") = dsCrOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intTranDetCnt).Item("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(intTranDetCnt).Item("BOID")) = "" Then
                            .Item("OprID") = dsDrOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intTranDetCnt).Item("BOID")
                        End If

                    End If


                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                    ' Deleted entries carry status "WH" and no header link. Their currency still
                    ' comes from the deleted row.
                    .Item("GrdRecStatus") = "WH"
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intTranDetCnt).Item("TxnCyID")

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
                strLdgrDelXML = strLdgrDelXML & "<Ledger>" & "<NewDataSet>"
                strLdgrDelXML = strLdgrDelXML & (clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet"))
                drDetlRow = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drDetlRow)
                strPrdID = dsTranDet.Tables(0).Rows(intTranDetCnt).Item("PrdID")
                strGLHeadID = dsTranDet.Tables(0).Rows(intTranDetCnt).Item("GLHeadID")
                strTxnTyp = dsTranDet.Tables(0).Rows(intTranDetCnt).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intTranDetCnt).Item("OptnTypeID")
                strOprID = dsOwnHdr.Tables(0).Rows(inCtr).Item("OprID")

                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGLHeadID, IIf(strTxnTyp = "Debit", "D", "C"), strOprID, strOptnTypeID)
                With dsOwnDet.Tables(0).Rows(inCtr)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intTranDetCnt).Item("OptnTypeID")
                    .Item("OptnName") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnName")
                    .Item("OptnID") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnId")
                    .Item("SetlmntID") = dsBusnsOprtnDet.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsBusnsOprtnDet.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intTranDetCnt).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intTranDetCnt).Item("DrAmt"), dsTranDet.Tables(0).Rows(intTranDetCnt).Item("CrAmt"))
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intTranDetCnt).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("GrdRecStatus") = "WH"
                    .Item("TokenNo") = 0

                    If Not Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) = "" Then
                        If intTranDetCnt <> 0 Then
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
                    ' These cheque and transfer fields are read from the header copy, so its table
                    ' must contain those columns.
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
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intTranDetCnt).Item("Narration")

                    .Item("HdrUnqID") = ""
                    ' Deleted rows keep their original serial, so the posting can match the
                    ' entries to remove.
                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intTranDetCnt).Item("TxnInsGrpSlNo")
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType
                End With
                dsOwnDet.DataSetName = "NewDataSet"
                strLdgrDelXML = strLdgrDelXML & (clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet"))
                strLdgrDelXML = strLdgrDelXML & "</NewDataSet>" & "</Ledger>"
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next intTranDetCnt
            FnBuildDelXMl = strLdgrDelXML
            FnBuildDelXMl = FnBuildDelXMl
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns a dataset with the same schema holding only the rows whose TxnType equals
    ''' strFilterTyp. With "Debit", only debit rows are loaded into its first table. The filter
    ''' value is placed inside single quotes in the Select expression.
    ''' </summary>
    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet
        Dim rowsDr() As Object
        Dim rowIndex As Integer
        Dim dsFiltered As New DataSet
        Dim dsToBeFilter As New DataSet
        Dim dtHold As New DataTable
        Dim drTemp As DataRow = dtHold.NewRow
        dsToBeFilter = dsTranDet.Copy
        Dim str1 As String = dsToBeFilter.GetXmlSchema().ToString()
        Dim sw As Object = New StringReader(str1)
        dsFiltered.ReadXmlSchema(sw)
        If dsToBeFilter.Tables(0).DefaultView.Count <> 0 Then
            dtHold = dsToBeFilter.Tables(0).Copy
        End If
        rowsDr = dsToBeFilter.Tables(0).Select("TxnType = '" & strFilterTyp & "'")
        For rowIndex = 0 To rowsDr.Length - 1
            Dim dr() As Object
            dr = rowsDr(rowIndex).ItemArray()
            dsFiltered.Tables(0).LoadDataRow(dr, False)
        Next rowIndex
        FnFilteredDS = dsFiltered
    End Function
    ''' <summary>
    ''' Resets the four builder datasets in one call. FnSetMiscTran runs it before any header,
    ''' detail or ledger builder.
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
    ''' Creates the HeaderLdgr table the ledger builders fill. The builders look it up by this name,
    ''' and every column is a string.
    ''' </summary>
    Private Function FnInitOwnHdrDS()
        Dim col As DataColumnCollection
        Try

            dsOwnHdr = New DataSet
            dsOwnHdr.Tables.Add("Table")
            dsOwnHdr.Tables(0).TableName = "HeaderLdgr"
            col = dsOwnHdr.Tables(0).Columns()
            With col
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
            End With
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Creates the DetailLdgr table. TokenNo is the only Int32 column, and BRDID is added later by
    ''' FnBuildHdrDS.
    ''' </summary>
    Private Function FnInitOwnDetlDS()
        Dim col As DataColumnCollection
        Try

            dsOwnDet = New DataSet
            dsOwnDet.Tables.Add("DetailLdgr")
            col = dsOwnDet.Tables(0).Columns()
            With col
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
    ''' Creates the MiscTxnHdr table. FnBuildMiscTxnHdrDS fills it as a single row and serialises it
    ''' in attribute format.
    ''' </summary>
    Private Function FnInitMiscHdrDS()
        Dim col As DataColumnCollection
        Try
            dsMiscHdr = New DataSet
            dsMiscHdr.Tables.Add("Table")
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            col = dsMiscHdr.Tables(0).Columns()

            With col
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
                .Add("cashamt", Type.GetType("System.String"))
                .Add("BrID1", Type.GetType("System.String"))
                .Add("PrdID1", Type.GetType("System.String"))
                .Add("AcctID1", Type.GetType("System.String"))
                .Add("GLHeadID1", Type.GetType("System.String"))
                .Add("DBrID1", Type.GetType("System.String"))
                .Add("DPrdID1", Type.GetType("System.String"))
                .Add("DAcctID1", Type.GetType("System.String"))
                .Add("DGLHeadID1", Type.GetType("System.String"))
                .Add("STApp", Type.GetType("System.String"))
                .Add("STRegNo", Type.GetType("System.String"))
                .Add("STPercent", Type.GetType("System.String"))
                .Add("STAmt", Type.GetType("System.String"))
                .Add("STEligiblePercentage", Type.GetType("System.String"))
                .Add("STGrossAmt", Type.GetType("System.String"))
                .Add("TDSApp", Type.GetType("System.String"))
                .Add("TDSPanNo", Type.GetType("System.String"))
                .Add("TDSPercent", Type.GetType("System.String"))
                .Add("TDSAmt", Type.GetType("System.String"))
                .Add("Narration1", Type.GetType("System.String"))
                .Add("TLimit", Type.GetType("System.String"))
                .Add("TCumAmt", Type.GetType("System.String"))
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

    ''' <summary>
    ''' Creates the MiscTxnDet table. FnBuildMiscTxnDetDS renames it to "MiscTxndet" just before
    ''' serialising.
    ''' </summary>
    Private Function FnInitMiscDetDS()
        Dim col As DataColumnCollection
        Try
            dsMiscDet = New DataSet
            dsMiscDet.Tables.Add("Table")
            dsMiscDet.Tables(0).TableName = "MiscTxnDet"
            col = dsMiscDet.Tables(0).Columns()
            With col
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
    ''' Creates the one-table FASDet dataset that FnBuildFASDet fills.
    ''' </summary>
    Private Function FnInitFASDS()
        Dim col As DataColumnCollection
        Try
            dsFasDet = New DataSet
            dsFasDet.Tables.Add("Table")
            dsFasDet.Tables(0).TableName = "FASDet"
            col = dsFasDet.Tables(0).Columns()
            With col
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
    ''' Builds a single FAS detail row from the branch, business date, user and log date. FASTxnID
    ''' is taken from the header copy as received, before the header builder assigns a new group id.
    ''' </summary>
    Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim dRow As DataRow
        Try
            dRow = dsFasDet.Tables("FASDet").NewRow
            dsFasDet.Tables("FASDet").Rows.Add(dRow)
            With dsFasDet.Tables(0).Rows(0)
                .Item("BrID") = strBrId
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                .Item("CrtdBy") = strUsrID
                .Item("CrtdDt") = strLogDt
                .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
            End With
            Dim strFASDet As String
            strFASDet = objTTDepr.FnXMLInAttrFrmt(dsFasDet)
            Return strFASDet
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Routes a fetch: V and M validate key fields with objBL and load details only on "-1"; G, U
    ''' and H go to FnFetchHDU. Other tags return two empty elements.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()
        Dim straryVal() As String
        Dim strInputs() As String
        ReDim straryVal(2)
        ReDim strInputs(2)
        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
        Select Case strOPRTN
            Case "V", "M"

                straryVal = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)

                If straryVal(0) = "-1" Then
                    straryVal = FnFetchDetls(XMLStr)
                End If

            Case "G", "U", "H"
                straryVal = FnFetchHDU(XMLStr)

        End Select
        Return straryVal
    End Function
    ''' <summary>
    ''' Prints a voucher report. It runs business-rule validation unless AllowOverride is True,
    ''' builds "name=value" parameters from the report's parameter list, and asks objViewReport for
    ''' a URL. The URL is placed in TBLCONTROLDEF with a P010 message. When the parameter list
    ''' cannot be read, it returns "0" with V002.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
        Dim strResults(2) As String
        Dim strAryRptParam() As String
        Dim strAryRptParamVals(3) As String
        Dim strUrl As String = ""
        Dim strOutputs(2), strIfcCode, strIfsc As String
        Dim dsReportDetls As New DataSet
        Dim strInputs() As String
        Dim dsParam, dsDocNum As New DataSet
        Dim VchrNoLiv As String
        Dim ParamName(), strParamFieldNm(), strFillColVal(), ParamTableName() As String
        Dim strParamSectionVal, strStatus As String
        Dim strParamValue(2) As String
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            Dim strPrdCode As String
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strIfsc = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr()
            ' The connection uses strUnqID as left by the calling entry point, since this method
            ' does not rebuild it. strReportDS first holds dsOM as XML for validation and is
            ' reused below for section codes.
            objTxn.FuncCreateConnection(strUnqID, strConn)
            Dim strReportName As String = "VchrLst"
            Dim strReportDS As String
            strReportDS = objTTDepr.FnDSToXML(dsOM)
            Dim dsParms As New DataSet
            ' The second column of TBLCONTROL holds XML whose parsed first table is the parameter
            ' source. Rows 0 and 1 are both filled, so that table needs at least two rows.
            dsParms = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item(1), "")
            dsParms.Tables(0).TableName = "TBLCONTROL"
            dsParms.Tables(0).Columns.Add("VchrDt")
            dsParms.Tables(0).Columns.Add("VchrType")
            dsParms.Tables(0).Columns.Add("FromDate")
            dsParms.Tables(0).Columns.Add("OptionType")
            dsParms.Tables(0).Columns.Add("ToDate")
            dsParms.Tables(0).Columns.Add("FromNo")
            dsParms.Tables(0).Columns.Add("ToNo")
            dsParms.Tables(0).Rows(0).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            dsParms.Tables(0).Rows(0).Item("VchrType") = "JVP"
            dsParms.Tables(0).Rows(0).Item("FromDate") = ""
            dsParms.Tables(0).Rows(0).Item("OptionType") = "ALL"
            dsParms.Tables(0).Rows(0).Item("ToDate") = ""
            dsParms.Tables(0).Rows(0).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            dsParms.Tables(0).Rows(0).Item("ToNo") = ""
            dsParms.Tables(0).Rows(1).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            dsParms.Tables(0).Rows(1).Item("VchrType") = "JVP"
            dsParms.Tables(0).Rows(1).Item("FromDate") = ""
            dsParms.Tables(0).Rows(1).Item("OptionType") = "ALL"
            dsParms.Tables(0).Rows(1).Item("ToDate") = ""
            dsParms.Tables(0).Rows(1).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            dsParms.Tables(0).Rows(1).Item("ToNo") = ""
            ' A validation result that converts to 0 returns the validation output unchanged. Any
            ' other value goes on to build the report.
            If AllowOverride <> CType("True", Boolean) Then
                strOutputs = objbr.FnBrValidation(strMnuID, strReportDS, strOPRTN, strUnqID, strLang, False, "", "", "", "", "")
            Else
                strOutputs(0) = "-1"
            End If
            If CType(strOutputs(0), Double) = 0 Then
            Else
                strOutputs(0) = "-1"
                strOutputs = objReports.FnGetParamByOrder(strUnqID, strReportName)
                If strOutputs(0) = "-1" Then
                    dsReportDetls = objTTDepr.FnXMLToDS(strOutputs(1), "")

                    ReDim ParamName(dsReportDetls.Tables(0).Rows.Count - 1)
                    ReDim strParamFieldNm(dsReportDetls.Tables(0).Rows.Count - 1)
                    ReDim ParamTableName(dsReportDetls.Tables(0).Rows.Count - 1)
                    Dim inRowCnt As Integer

                    ' Each parameter's section code picks its value. "D" reads a field of the
                    ' parameter table through FnGetFldValues, "H" reads an entity value, "X" uses
                    ' FASTxnID, and "V" uses the stored ParamValue. A row named P1 with section
                    ' "X" and FASTxnID 57 becomes "P1=57".
                    For inRowCnt = 0 To dsReportDetls.Tables(0).Rows.Count - 1
                        ParamName(inRowCnt) = dsReportDetls.Tables(0).Rows(inRowCnt).Item("ParameterName")
                        ParamTableName(inRowCnt) = dsReportDetls.Tables(0).Rows(inRowCnt).Item("ParamTblName")
                        strParamFieldNm(inRowCnt) = dsReportDetls.Tables(0).Rows(inRowCnt).Item("ParameterField")
                        strReportDS = dsReportDetls.Tables(0).Rows(inRowCnt).Item("ParamSection")
                        If strReportDS = "D" Then
                            ParamName(inRowCnt) = ParamName(inRowCnt) & "=" & FnGetFldValues(dsParms, ParamTableName(inRowCnt), strParamFieldNm(inRowCnt))
                        ElseIf strReportDS = "H" Then
                            ParamName(inRowCnt) = ParamName(inRowCnt) & "=" & objBSyGen.FnRtnEntColValue(ColnEntVar, strParamFieldNm(inRowCnt))

                        ElseIf strReportDS = "X" Then
                            ParamName(inRowCnt) = ParamName(inRowCnt) & "=" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")

                        ElseIf strReportDS = "V" Then

                            ParamName(inRowCnt) = ParamName(inRowCnt) & "=" + dsReportDetls.Tables(0).Rows(inRowCnt).Item("ParamValue")

                        End If

                    Next inRowCnt
                    ' The connection is closed before the report call and closed again in Finally.
                    objTxn.FuncCloseConnection(strUnqID)
                    strUrl = objViewReport.ViewReport(strUnqID, strReportName, strUsrID, ParamName, Nothing, Nothing)
                    strOutputs(0) = "-1"
                    dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("URL") = strUrl
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), "")

                    strOutputs(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    strOutputs(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"), "")
                    strOutputs(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End If
            Return strOutputs
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Looks up the named table and returns the field from its first row. A blank or whitespace
    ''' value is returned as the text "Null". If no table has that name, the function ends without a
    ''' value and returns Nothing.
    ''' </summary>
    Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Dim objParamValue As Object
        Dim inCount As Integer
        Try
            For inCount = 0 To Ds.Tables.Count - 1
                If Ds.Tables(inCount).TableName = TableName Then
                    objParamValue = Ds.Tables(inCount).Rows(0).Item(FieldName)
                    If Len(Trim(objParamValue)) = 0 Then
                        objParamValue = "Null"
                    End If
                    Return objParamValue
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Loads a saved transaction for V or M. V turns the selected rows into the ITEMDET grid and
    ''' refreshes record-status entity values. M, whether or not the main select found the record,
    ''' loads the pending-approval snapshot through FnChkRtnDS. It returns {"-1", reply} on success
    ''' or {"0", reply with a message}.
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        Dim strDS As String
        Dim dsDetls As DataSet
        Dim strResults(2) As String
        Dim strFurtherProcess As String
        Dim strInputs() As String
        Try
            ReDim strResults(2)
            ReDim strInputs(2)
            dsDetls = New DataSet
            With objDAL
                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema) 'Populate Key Fields
                strTxnFlg = "Y"
                If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
                End If
                Dim strIBTNo As String = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                Dim strFASTxnID As String
                Dim strBusnDt As String
                Dim strOutput() As String
                strFASTxnID = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
                strBusnDt = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                ' FnMiscTran_Sel receives the tag, menu, FASTxnID and business date.
                strInputs = .FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strFASTxnID, Nothing, strBusnDt, "0")
                If strInputs(0) = "-1" Then
                    If strOPRTN = "V" Then
                        dsDetls = objTTDepr.FnXMLToDS(strInputs(1), "")
                        ' FASTxnID and BusnDt are removed from the grid rows, since the header
                        ' already holds them.
                        dsDetls.Tables(0).TableName = "ITEMDET"
                        dsDetls.Tables(0).Columns.Remove("FASTxnID")
                        dsDetls.Tables(0).Columns.Remove("BusnDt")
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsDetls)
                        strScrMVal = strIBTNo & "|" & strFASTxnID & "|" & strBusnDt
                        ' For V the record-status entity values are refreshed using the screen key
                        ' with flags "Y","N". FnChkRtnDS uses "N","N" for M, U and H.
                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                        strInputs(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    ElseIf strOPRTN = "M" And strInputs(0) = "-1" Then
                        strScrMVal = strIBTNo & "|" & strFASTxnID & "|" & strBusnDt
                        strInputs = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If strInputs(0) = "-1" Then
                            strInputs = FnChkRtnDS(objTTDepr.FnXMLToDS(strInputs(1), ""), XMLstr, "")

                        End If
                    Else
                        ' Tags other than V and M that reach this point fail with V038. Element 2
                        ' is set to "0" so the mapping below passes the reply through unchanged.
                        strInputs(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", objTTDepr.FNReadResource("V038", strLang, "MSG"), "")
                        strInputs(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        strInputs(2) = "0"
                    End If
                ElseIf strOPRTN = "M" And strInputs(0) = "0" Then
                    strScrMVal = strIBTNo & "|" & strFASTxnID & "|" & strBusnDt
                    strInputs = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If strInputs(0) = "-1" Then
                        strInputs = FnChkRtnDS(objTTDepr.FnXMLToDS(strInputs(1), ""), XMLstr, "")
                    End If
                End If
                ' Final mapping: "-1" passes the reply through; "6" gives P009; element 2 equal to
                ' "0" passes the callee's reply as a failure. Any other failure appends P019 for V
                ' or V017 otherwise.
                If strInputs(0) = "-1" Then
                    strResults(0) = "-1"
                    strResults(1) = strInputs(1)
                ElseIf strInputs(0) = "6" Then
                    strResults(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                    strResults(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                ElseIf strInputs(2) = "0" Then
                    strResults(0) = "0"
                    strResults(1) = strInputs(1)
                Else
                    strResults(0) = "0"
                    If strOPRTN = "V" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                    End If

                    strResults(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
                Return strResults
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads a stored snapshot by the HDU key for G (draft) or U (pending approval) and returns it
    ''' through FnChkRtnDS. H has no case body, so element 0 stays unset and the reply always
    ''' carries Err013. An empty key also fails, with the tag's error message.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Dim dtHdr As DataTable
        Dim dtCntrl As DataTable
        Dim dtCntDef As DataTable
        Dim dtDayTrans As DataTable
        Dim dsdraft As DataSet
        Dim dsGrid As DataSet
        Dim strResults(2) As String
        Dim strFurtherProcess As String
        Dim strInputs() As String
        Try
            ReDim strInputs(2)
            ReDim strResults(2)
            dsdraft = New DataSet
            dsGrid = New DataSet
            dtHdr = New DataTable(strTNameHdr)
            dtCntrl = New DataTable("TBLCONTROL")
            dtCntDef = New DataTable("TBLCONTROLDEF")
            dtDayTrans = New DataTable("FAS_tDayTrans")
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema) 'Populate Key Fields

            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

            strTxnFlg = "Y"
            If Not strKeyID = "" Then
                Select Case strOPRTN
                    Case "G"
                        strInputs = objDrafts.FnGetDraft(strUnqID, strKeyID)
                        If strInputs(0) = "-1" Then
                            strInputs = FnChkRtnDS(objTTDepr.FnXMLToDS(strInputs(1), ""), XMLstr, strOPRTN)
                        End If
                    Case "U"

                        strInputs = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                        If strInputs(0) = "-1" Then
                            strInputs = FnChkRtnDS(objTTDepr.FnXMLToDS(strInputs(1), ""), XMLstr, strOPRTN)
                        End If
                    Case "H"
                End Select
            Else
                strInputs(0) = "0"
                strInputs(1) = XMLstr
            End If
            ' Each failed tag gets its own message (Err012, Err013 or Err011). Element 1 is
            ' rebuilt from dsOM so the reply carries it.
            If Not strInputs(0) = "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error", objTTDepr.FNReadResource("Err012", strLang, "MSG"), "")
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error", objTTDepr.FNReadResource("Err013", strLang, "MSG"), "")
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error", objTTDepr.FNReadResource("Err011", strLang, "MSG"), "")
                End If
                strInputs(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strInputs
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes the pending-approval entry for the record key in strScrMVal. For MC a fetch result of
    ''' "0" leads to an insert, and any other result updates the existing entry. When a parent menu
    ''' is set and has no entry, the parent entry with _ParentXML is inserted first. Any insert
    ''' result other than "-1" is returned as "0".
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Dim strErr() As String
        Try
            Dim strInputs() As String
            strInputs = New String(2) {}
            strErr = New String(2) {}
            With objUnAuth
                .FuncInitComp()
                If Oprtn = "MC" Then
                    strErr = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)

                    If strErr(0) = "0" Then
                        If _ParentMnuId <> "" Then
                            strErr = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If strErr(0) = "0" Then
                                strErr = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                                If strErr(0) = "-1" Then
                                    strErr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                    If strErr(0) <> "-1" Then
                                        strErr(0) = "0"
                                    End If
                                Else
                                    strErr(0) = "0"
                                End If
                            Else
                                strErr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If strErr(0) <> "-1" Then
                                    strErr(0) = "0"
                                End If
                            End If
                        Else
                            strErr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If strErr(0) <> "-1" Then
                                strErr(0) = "0"
                            End If
                        End If
                    Else
                        strErr = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                    End If
                Else

                    If _ParentMnuId <> "" Then
                        strErr = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If strErr(0) = "0" Then
                            strErr = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                            If strErr(0) = "-1" Then
                                strErr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If strErr(0) <> "-1" Then
                                    strErr(0) = "0"
                                End If
                            Else
                                strErr(0) = "0"
                            End If
                        Else
                            strErr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If strErr(0) <> "-1" Then
                                strErr(0) = "0"
                            End If
                        End If

                    Else
                        strErr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If strErr(0) <> "-1" Then
                            strErr(0) = "0"
                        End If
                    End If
                End If
            End With
            Return strErr
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves the whole dsOM as a draft in its own transaction. With no HDU key it inserts a new
    ''' draft under the screen key, and with one it updates that draft. It commits with P005 or
    ''' rolls back with P026, then closes the connection, which FnSetToDB closes again in Finally.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        Try
            Dim strKeyID As String
            Dim strErr() As String
            Dim strSXML As String
            strErr = New String(2) {}

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strSXML = objTTDepr.FnDSToXML(dsOM)
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""
            objTxn.FuncBeginTransaction(strUnqID, 4096)
            strTxnFlg = "Y"
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            With objDrafts
                If strKeyID = "" Then
                    strErr = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, strSXML, strUsrID, _
                                            strLogDtTime)
                Else
                    strErr = .FnUpdateDraft(strUnqID, strKeyID, strDispFld, strSXML, strUsrID, strLogDtTime)
                End If
            End With

            If strErr(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                strErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                strErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            objTxn.FuncCloseConnection(strUnqID)
            Return strErr
        Catch ex As Exception
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' The first cell of the fetched table holds a stored screen XML. That XML is parsed and
    ''' replaces dsOM, and HDU_PK_ID is reset from the current request so the reply keeps its key.
    ''' When the outer table is empty, both result elements stay unset.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Dim dsRes As DataSet
        Dim intRes As Int32
        Try
            dsRes = New DataSet
            Dim strKeyId As String
            Dim strResults(2) As String
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyId = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            Dim strXMLRes As String
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    strXMLRes = DS.Tables(0).Rows(0)(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(strXMLRes, "")
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strKeyId
                            strResults(0) = "-1"
                            ' For pending records the screen key is the HDU key. M, U and H then
                            ' refresh record-status entity values with flags "N","N".
                            If strOPRTN = "U" Then strScrMVal = strKeyId
                            If strOPRTN = "M" Or strOPRTN = "U" _
                            Or strOPRTN = "H" Then
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If
                            strResults(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            strResults(0) = "0"
                            strResults(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        strResults(0) = "0"
                        strResults(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If
            Return strResults
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Creates the TransactionDetails table that FnBuildFASRecs fills, one row per grid row.
    ''' </summary>
    Private Function FnInitDSForFAS()
        Dim col As DataColumnCollection
        Try
            DsFas = New DataSet
            DsFas.Tables.Add("TransactionDetails")
            col = DsFas.Tables(0).Columns()
            With col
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
    ''' Builds one FAS row per grid row, copying product, GL head, account, dates, amounts and
    ''' narration. Each row gets currency strCyId and InitFrom "STTDS".
    ''' </summary>
    Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim dRow As DataRow
        Try
            Dim inCnt As Integer
            For inCnt = 0 To dsTranDet.Tables(0).Rows.Count - 1
                dRow = DsFas.Tables("TransactionDetails").NewRow
                DsFas.Tables("TransactionDetails").Rows.Add(dRow)
                With DsFas.Tables(0).Rows(inCnt)
                    .Item("OprtngBrID") = strBrId
                    ' Voucher type depends on position. With 5 grid rows, rows 0–2 are "CPV" and
                    ' rows 3–4 "JV". With any other count, rows 0–1 are "CPV" and rows 2–3 "JV",
                    ' and rows beyond the fourth get no type.
                    If dsTranDet.Tables(0).Rows.Count = 5 Then
                        If (inCnt = 0 Or inCnt = 1 Or inCnt = 2) Then
                            .Item("VchType") = "CPV"
                        End If
                        If (inCnt = 3 Or inCnt = 4) Then
                            .Item("VchType") = "JV"
                        End If
                    End If
                    If Not dsTranDet.Tables(0).Rows.Count = 5 Then
                        If (inCnt = 0 Or inCnt = 1) Then
                            .Item("VchType") = "CPV"
                        End If
                        If (inCnt = 2 Or inCnt = 3) Then
                            .Item("VchType") = "JV"
                        End If
                    End If
                    .Item("VchNo") = ""
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(inCnt).Item("PrdID")
                    .Item("GLHeadID") = dsTranDet.Tables(0).Rows(inCnt).Item("GLHeadId")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(inCnt).Item("AcctID")
                    .Item("AcctBrID") = dsTranDet.Tables(0).Rows(inCnt).Item("BrID")
                    .Item("ValDt") = dsTranDet.Tables(0).Rows(inCnt).Item("ValueDt")
                    .Item("AvalDt") = strBusnsDt
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(inCnt).Item("TxnType") = "Debit", "D", "C")
                    .Item("DrAmt") = dsTranDet.Tables(0).Rows(inCnt).Item("DrAmt")
                    .Item("CrAmt") = dsTranDet.Tables(0).Rows(inCnt).Item("CrAmt")
                    .Item("CyID") = strCyId
                    .Item("Narration") = dsTranDet.Tables(0).Rows(inCnt).Item("Narration")
                    .Item("InitFrom") = "STTDS"

                End With
            Next inCnt
            Dim strFasHdrXML As String
            strFasHdrXML = objTTDepr.FnXMLInAttrFrmt(DsFas)
            Return strFasHdrXML
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns the next sequence value for the purpose and branch without advancing it. If the
    ''' result has no row, it returns Nothing.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsSeqNo As DataSet
        Dim dsSeqValue As DataSet
        Try
            dsSeqNo = New DataSet
            dsSeqValue = New DataSet
            With objSeqGen
                dsSeqNo = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID), "")
                If dsSeqNo.Tables.Count > 0 Then
                    If dsSeqNo.Tables(0).Rows.Count > 0 Then
                        Dim strVal As String

                        strVal = dsSeqNo.Tables(0).Rows(0).Item("Value") 'Currval to variable

                        Return strVal
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Calls SetNextValue and returns the new value when "Changed" is anything but "0". Otherwise
    ''' it returns the value passed in.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, _
                                            ByVal strBrID As String)
        Try
            Dim dsSeqNo As New DataSet
            Dim dsSeqValue As New DataSet
            With objSeqGen
                dsSeqValue = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
                If dsSeqValue.Tables(0).Rows(0).Item("Changed") <> "0" Then
                    Return dsSeqValue.Tables(0).Rows(0).Item("Value") 'New Sequence Number returned to variable
                Else
                    Return strCurVal
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Reads the next value for the purpose, then advances the sequence from it. When "Changed" is
    ''' "1" it returns the value SetNextValue reports, otherwise the value read first. It uses
    ''' strUnqID, so the entry point must have set it, and it returns Nothing when no row comes
    ''' back.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsSeqNo As DataSet
        Dim dsSeqValue As DataSet
        Try
            dsSeqNo = New DataSet
            dsSeqValue = New DataSet
            With objSeqGen
                dsSeqNo = objTTDepr.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsSeqNo.Tables.Count > 0 Then
                    If dsSeqNo.Tables(0).Rows.Count > 0 Then
                        Dim strVal As String

                        strVal = dsSeqNo.Tables(0).Rows(0).Item("Value") 'Currval to variable
                        dsSeqValue = objTTDepr.FnXMLToDS(.SetNextValue(strUnqID, strVal, strPurpose, "", strBrID), "")
                        If dsSeqValue.Tables(0).Rows(0).Item("Changed") = "1" Then
                            Return dsSeqValue.Tables(0).Rows(0).Item("Value")
                        Else
                            Return strVal
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds the column if missing, then writes the value into every row. An empty value is skipped,
    ''' so existing data is kept and a newly added column stays null.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            If Not DSet.Tables(0).Columns.Contains(ItmName) Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If

            For varI = 0 To DSet.Tables(0).Rows.Count - 1
                If Not ItmVal = "" Then
                    DSet.Tables(0).Rows(varI).Item(ItmName) = ItmVal.ToString()
                End If
            Next
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Builds a one-row HeaderDetail table with menu, branch, group id, business date, a fixed
    ''' source text, log date and user. It returns the table as XML, and the cheque and transfer
    ''' columns are left unset.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String
        Dim dtRow As DataRow
        Dim dtColumns As DataColumnCollection
        Dim strXMLDet As String
        Dim strResults() As String
        Try
            dsApproval = New DataSet
            ReDim strResults(2)
            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                dtColumns = .Tables(0).Columns
                .Tables(0).TableName = "HeaderDetail"
            End With
            With dtColumns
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
            dtRow = dsApproval.Tables(0).NewRow
            dsApproval.Tables(0).Rows.Add(dtRow)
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
            strXMLDet = objTTDepr.FnDSToXML(dsApproval)
            Return strXMLDet
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Sets the HideKeyFlds task name for N and NC and returns the dataset it was given without
    ''' changes.
    ''' </summary>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        Dim strPostTran As String
        Try
            strPostTran = "INT_tMiscTxnDet"
            If strOPRTN = "N" Or strOPRTN = "NC" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds")
            End If
            Return dsOM
        Catch ex As Exception
            Throw
        End Try
    End Function


End Class
