Imports System
Imports System.IO
Imports System.Xml
Imports System.Data
Imports System.Resources
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper.StrManip
''' <summary>
''' All request state lives in instance fields that every entry point overwrites, such as strUnqID,
''' strOPRTN, dsOM and ColnEntVar. Two calls running on one instance at the same time would read
''' each other's values, so each call should finish before the next one starts.
''' </summary>
Public Class OM_MiscTrans_CPV

    Dim objAdds As New DAL_Address
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO

    ''' <summary>
    ''' objBL supplies the key and record validations (FnKeyFiledValdtion, FnRecordValdtion). Every
    ''' entry point copies the screen caption and schema into it before calling it.
    ''' </summary>
    Dim objBL As New WELNONO.FAS.BL.BL_MiscTrans_CPV
    ''' <summary>
    ''' objDAL does the screen's own selects, inserts, modifications, approvals, rejections and
    ''' deletions, plus the operation and business-operation lookups that the XML builders depend
    ''' on.
    ''' </summary>
    Dim objDAL As New WELNONO.FAS.DAL.DAL_MiscTrans_CPV


    ''' <summary>
    ''' objILP posts and deletes the instrument-ledger entries that FnBuildHdrDS, FnBuildDelXMl and
    ''' the FAS builders prepare. Its success code is "-1" like the rest of this class.
    ''' </summary>
    Dim objILP As New clsInstLdgrPosting
    ''' <summary>
    ''' Connections and transactions are addressed by the string key strUnqID. Create, Begin,
    ''' Commit, Rollback and Close must all be called with the same key value to act on the same
    ''' connection.
    ''' </summary>
    Dim objTxn As New DAComCon
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator()
    ''' <summary>
    ''' objUnAuth keeps the pending-approval copy of a record, keyed by menu and the strScrMVal
    ''' string. It is also used to approve, reject and delete that copy.
    ''' </summary>
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' objDrafts stores screen drafts under the HDU_PK_ID key. FnSetDraft writes drafts, FnFetchHDU
    ''' reads them back, and a GC save deletes them.
    ''' </summary>
    Dim objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objbr As New WELNONO.BRValidation.ClsBRValidation
    Dim objViewReport As New WELNONO.OM_Reports.Report
    Dim objReports As New WELNONO.DAL_Reports.DAL_Report

    ''' <summary>
    ''' dsOM holds the parsed screen message. The code reads row 0 of TBLCONTROL, TBLCONTROLDEF,
    ''' INT_tMiscTxnHdr and INT_tMiscTxnDet, so each of these tables must have at least one row.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' ColnEntVar holds the ev* environment values. Changes made to it with FnChngEntColValues
    ''' reach the caller only because every reply is rebuilt from it by FuncSetXMLString.
    ''' </summary>
    Dim ColnEntVar(), ColnEntVar1() As Collection
    ''' <summary>
    ''' This starts as en-US, but Fnprint overwrites it from evUsrBrwLang. Messages produced later
    ''' by the same instance then use that language.
    ''' </summary>
    Private strLang As String = "en-US"
    ''' <summary>
    ''' strTxnFlg is set to "Y" once a transaction has been begun, so that catch blocks roll back
    ''' only when there is something to roll back. strKeyID holds the HDU_PK_ID of the draft or
    ''' unauthorized record.
    ''' </summary>
    Private strTxnFlg, strKeyID, strConn, StrErrMsg, XMLSchema, strMsgs As String
    Private strScrID, strUsrID, strOPRTN, strMnuID, strOptnTypeID, strLogDt, strLogDtTime As String
    ''' <summary>
    ''' strUnqID is the connection key, e.g. user "U1", menu "M5" and timestamp "T9" give "U1M5T9".
    ''' strTNameHdr is always set to "INT_tMiscTxnHdr" by the entry points before any helper indexes
    ''' dsOM with it.
    ''' </summary>
    Private strUnqID, strTNameHdr, strTNameDet, strBrId, strOprBrID, strDispFld, strCyId As String
    Private DsFas As DataSet = New DataSet
    Private strXML As String
    Private XMLCaption As String
    Private xmlDoc As XmlDocument = New XmlDocument
    ''' <summary>
    ''' strIGrp is the group number written as FASTxnID and InsGrpID. FnBuildMiscTxnHdrDS fills it
    ''' with a new sequence value for NC/GC, or with the existing FASTxnID for other operations,
    ''' before the detail and ledger builders read it.
    ''' </summary>
    Private strTxnId, StrVchId, strIGrp, strBusnsDt As String

    ''' <summary>
    ''' dsOwnHdr and dsOwnDet hold the ledger header and detail schemas. FnBuildHdrDS and
    ''' FnBuildDelXMl each keep exactly one row in each table while serializing a block.
    ''' </summary>
    Private dsOwnHdr, dsOwnDet As DataSet
    ''' <summary>
    ''' These working datasets are recreated by the FnInit* helpers on each save, so nothing carries
    ''' over between saves on the same instance.
    ''' </summary>
    Private dsMiscHdr, dsMiscDet, dsFasDet, dsApproval As DataSet
    ''' <summary>
    ''' intFinVal is the highest TxnInsGrpSlNo that FnBuildMiscTxnDetDS found before it numbered new
    ''' rows. FnBuildHdrDS continues numbering from it.
    ''' </summary>
    Private intFinVal As Integer
    ''' <summary>
    ''' strScrMVal is the record key used for drafts, unauthorized copies and record status, in the
    ''' form IBTNo|FASTxnID|BusnDt. For example IBTNo "0", FASTxnID "125" and BusnDt "D" give
    ''' "0|125|D".
    ''' </summary>
    Private strScrMVal As String = ""
    ''' <summary>
    ''' When _ParentMnuId is not empty, FnSetUnAuthorize also makes sure an unauthorized record
    ''' exists under the parent menu, storing _ParentXML there.
    ''' </summary>
    Private _ParentMnuId, _ParentScrId, _ParentXML As String
    ''' <summary>
    ''' This schema is passed to every FuncGetXMLString and FuncSetXMLString call and copied into
    ''' objBL. The caller must set it before the first entry point is used.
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
#Region "Function Fetch from Database"
    ''' <summary>
    ''' Loads the screen for a given operation tag. "N" prepares a new record, taking default detail
    ''' values and, when an IBT number was entered, its grid rows. "V", "M", "H", "G" and "U" are
    ''' delegated to FnView. After a successful non-new fetch, it adds the record's modified status,
    ''' user and date to the environment values. The connection opened here is closed in Finally,
    ''' whatever the outcome.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim UdtTran As WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
            Dim strIBTNo, strBusnDt As String
            Dim RtnArr(2), RtnArr1(2), RtnArr2(2), RtnArr3(2) As String
            Dim dsTemp As New DataSet
            ' The rest of this method reads dsOM and ColnEntVar in the form loaded by this parse.
            ' Every other entry point starts the same way.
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
            ' The key concatenates user, menu and timestamp with no separator. Every later
            ' connection and transaction call in this request, including those inside the helpers,
            ' uses this field.
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            '******** Here Set Hdr Key Fields *********
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                ' A blank IBT number is stored as "0" so that the "<> "0"" test below and the key
                ' string built from it always have a value.
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If
            Select Case strOPRTN
                Case "N"
                    ' A new record has no transaction number yet. FASTxnID "0" also becomes the
                    ' middle part of the key string until a save assigns the real group number.
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = "0"
                    ' Setting evTASKNAME to HideKeyFlds is passed back to the screen in the reply
                    ' through ColnEntVar.
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds")
                    ' The header's cashamt is copied into TBLCONTROL CrAmt.
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("CrAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("cashamt")
                    ' When the menu's default GL head lookup succeeds, its first row fills
                    ' TxnType, PrdID, GlHeadID, AcctID and OptnTypeID of the first detail row.
                    RtnArr2 = objDAL.FnGetGLHead_BVP(strUnqID, strMnuID)
                    If RtnArr2(0) = "-1" Then
                        dsTemp = objTTDepr.FnXMLToDS(RtnArr2(1), "")
                        dsTemp.Tables(0).TableName = "ITEMDET"

                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnType") = dsTemp.Tables("ITEMDET").Rows(0)("TxnType")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("PrdID") = dsTemp.Tables("ITEMDET").Rows(0)("PrdID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("GlHeadID") = dsTemp.Tables("ITEMDET").Rows(0)("GlHeadID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("AcctID") = dsTemp.Tables("ITEMDET").Rows(0)("AcctID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("OptnTypeID") = dsTemp.Tables("ITEMDET").Rows(0)("OptiontypeId")
                        RtnArr(0) = "-1"
                        RtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        ' A failed default lookup returns "0" here. When IBTNo is "0", however,
                        ' this result is replaced by "-1" further down, so a new screen still
                        ' opens without the defaults.
                        RtnArr(0) = "0"
                        RtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                    ' With an IBT number, the key is validated first and the IBT's rows are then
                    ' loaded into the grid. If validation fails, the validator's array is returned
                    ' unchanged.
                    If dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") <> "0" Then
                        RtnArr = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                        If RtnArr(0) = "-1" Then
                            strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                            strBusnDt = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                            RtnArr1 = objDAL.FnIBTMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strIBTNo, strBusnDt)
                            If RtnArr1(0) = "-1" Then
                                dsTemp = objTTDepr.FnXMLToDS(RtnArr1(1), "")
                                dsTemp.Tables(0).TableName = "ITEMDET"
                                ' FASTxnID and BusnDt are dropped so the grid XML keeps only
                                ' detail columns. Both values already live in the header table.
                                dsTemp.Tables(0).Columns.Remove("FASTxnID")
                                dsTemp.Tables(0).Columns.Remove("BusnDt")

                                ' The grid travels inside TBLCONTROL as an attribute-format XML
                                ' string. FnSetMiscTran later parses it back from TranDet_GrdXml.
                                dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsTemp)
                                RtnArr(0) = "-1"
                                RtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Else
                                RtnArr(0) = "0"
                                RtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            End If
                        End If
                    Else
                        RtnArr(0) = "-1"
                        RtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                Case "V", "M", "H", "G", "U"
                    RtnArr = FnView(XMLStr)
            End Select

            ' The reply is parsed again because FnView may have replaced dsOM entirely, so the
            ' status lookup must read FASTxnID from the returned record, not from the request.
            If RtnArr(0) = "-1" Then
                objXMLMsg.FuncGetXMLString(RtnArr(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                If strOPRTN <> "N" Then
                    Dim DsRecStat As New DataSet
                    ' The status lookup uses FASTxnID, branch and business date. Its first row
                    ' supplies SendToEdit, LstModBy and LstModDt, which go back to the screen as
                    ' environment values.
                    RtnArr3 = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strBrId, strBusnsDt)
                    If RtnArr3(0) = "-1" Then
                        DsRecStat = objTTDepr.FnXMLToDS(RtnArr3(1), "")
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", DsRecStat.Tables(0).Rows(0).Item("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", DsRecStat.Tables(0).Rows(0).Item("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", DsRecStat.Tables(0).Rows(0).Item("LstModDt"))

                    End If
                End If
                RtnArr(0) = "-1"
                RtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            Return RtnArr
        Catch ex As Exception
            Throw
        Finally
            ' The connection is closed on success, on failure and on exception alike.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Handles the reference-number request, draft saves and printing. For the confirm tags it asks
    ''' the data layer for the reference number of the current FASTxnID. For a tag that matches no
    ''' case, the returned array has only Nothing elements.
    ''' </summary>
    Public Function FnLSASMSG(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim RtnArr(2) As String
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
            '******** Here Set Hdr Key Fields *********
            Dim UdtTran As WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If

            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    ' In this branch element 0 carries whatever FnFetchASLSRefNo returns, not the
                    ' usual "-1"/"0" status, and element 1 carries the FASTxnID as text.
                    RtnArr(0) = objDAL.FnFetchASLSRefNo(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString, strOprBrID, strBusnsDt)
                    RtnArr(1) = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString
                Case "NF", "GF"
                    RtnArr = FnSetDraft(XMLStr)
                Case "P"
                    RtnArr = Fnprint(XMLStr, AllowOverride)

            End Select

            Return RtnArr
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

#Region "Save to DataBase"
    ''' <summary>
    ''' Save entry point. NC, MC, A, GC and R go through validation and FnSetMiscTran, NF and GF
    ''' store a draft, and P prints. All of them run on the connection opened here, which Finally
    ''' closes. Any other tag returns an array with Nothing elements.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim UdtTran As WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized

            Dim RtnArr(2) As String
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
            '******** Here Set Hdr Key Fields *********
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                ' A blank IBT number becomes "0" before the save so that the key strings built in
                ' FnSetMiscTran start with a value.
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If

            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    RtnArr = FnConfirm(XMLStr, AllowOverride)
                Case "NF", "GF"
                    RtnArr = FnSetDraft(XMLStr)
                Case "P"
                    RtnArr = Fnprint(XMLStr, AllowOverride)

            End Select

            Return RtnArr
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region
#Region "Function Delete from Database"
    ''' <summary>
    ''' Deletes a miscellaneous transaction for tag "D". The delete is chained as checks, then the
    ''' unauthorized copy, then the master, and, on the first branch, the instrument-ledger entries.
    ''' A single commit or rollback at the end decides the outcome for the whole chain.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim UdtTran As WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized

            Dim RtnArr(2) As String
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
            ' The transaction begins before any check runs, so every delete below shares it and is
            ' undone together if a later step fails.
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.TxnReadCommitted)
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' The key has the same IBTNo|FASTxnID|BusnDt layout that FnSetMiscTran and FnSetDraft
            ' use, so FnDelUnAuthRecs finds the same unauthorized record those methods wrote.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""

            Select Case strOPRTN
                Case "D"
                    ' When this check returns "-1", the ledger entries are deleted as well.
                    ' Otherwise the SendToEdit check decides whether only the unauthorized copy
                    ' and the master are deleted.
                    RtnArr(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
                    If RtnArr(0) = "-1" Then
                        RtnArr = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If RtnArr(0) = "-1" Then
                            RtnArr = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                            If RtnArr(0) = "-1" Then
                                ' CInt throws when FASTxnID is not numeric. The catch block then
                                ' rolls back and rethrows.
                                RtnArr = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, CInt(dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")), "", "Y")
                                If RtnArr(0) = "-1" Then
                                    ' On success the P002 message is also copied into element 1.
                                    ' The reply built after the Select replaces that element in
                                    ' any case.
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"))
                                    RtnArr(1) = StrErrMsg
                                Else
                                    StrErrMsg = RtnArr(1)
                                    RtnArr(0) = "0"
                                End If
                            End If
                        End If
                    Else
                        RtnArr(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
                        If RtnArr(0) = "-1" Then
                            RtnArr = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If RtnArr(0) = "-1" Then
                                RtnArr = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                                If RtnArr(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"))
                                Else
                                    StrErrMsg = RtnArr(1)
                                    RtnArr(0) = "0"
                                End If
                            End If
                        Else
                            ' When neither check passes, RtnArr(0) still holds the SendToEdit
                            ' check's result, which is not "-1", so the V099 message is returned
                            ' together with a rollback.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"))
                        End If
                    End If

                    ' Any "0" from any step in the chain leaves RtnArr(0) not equal to "-1", and
                    ' everything deleted so far in this transaction is undone.
                    If RtnArr(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
            End Select
            ' The reply XML is rebuilt here for every tag, so the messages appended above reach
            ' the screen.
            RtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return RtnArr
        Catch ex As Exception
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region
#Region "Call from UI Event"
    ''' <summary>
    ''' Re-parses the message, applies the task-name rule of FnSetTaskGrp and returns the message
    ''' with success. It opens no connection and touches no table.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        'The Ctrl and EventName parameters are declared by the interface and are not used here.

        Try
            Dim UdtTran As WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
            Dim RtnArr1(2), RtnArr2(2) As String
            Dim dsTemp As New DataSet


            RtnArr1(0) = "-1"
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

            '*************** Set Taskname
            dsOM = FnSetTaskGrp(dsOM)
            ' The result is always "-1". Only a thrown exception reports a failure.
            RtnArr1(0) = "-1"
            RtnArr1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Return RtnArr1
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
#End Region
#Region "Init Page"
    ''' <summary>
    ''' Fills defaults for an empty screen from the environment values. The detail row gets branch,
    ''' currency and a value date equal to the business date, the header gets the business date, and
    ''' TBLCONTROL gets the operating branch. No database access happens here.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim RtnArr(2) As String
            ' A fresh dataset is created first, so tables left over from an earlier call on this
            ' instance cannot leak into the new page.
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")

            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("ValueDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            RtnArr(0) = "-1"
            RtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return RtnArr
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
#Region "Fn Return Listitems"
    ''' <summary>
    ''' Returns list items as dataset XML for the given purpose code. The key collections stay empty
    ''' for every purpose, because the TSKTY and CY cases add nothing to them.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Try
            Dim MKey As New Collection
            Dim AKey As New Collection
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
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, AKey, MKey)
            Return objTTDepr.FnDSToXML(dsOM)
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
#Region "Confirm Transactions - Global Functions..."
    ''' <summary>
    ''' Runs record validation for NC, MC and GC, then hands off to FnSetMiscTran. A and R skip
    ''' validation because RtnArr(0) starts at "-1".
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim RtnArr(2) As String
            RtnArr(0) = "-1"

            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                RtnArr = objBL.FnRecordValdtion(strUnqID, XMLStr)
            End If
            ' Any validator result other than exactly "0" lets the save go on. A "0" result is
            ' returned to the caller unchanged, with the validator's own message XML.
            If RtnArr(0) <> "0" Then
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                    RtnArr = FnSetMiscTran(XMLStr, AllowOverride)
                End If
            End If
            Return RtnArr
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Performs the actual save for NC, GC, MC, A and R. It splits the message into a header copy
    ''' and grid rows, stamps audit and approval columns, builds the XML payloads, then begins a
    ''' transaction, writes through objDAL, posts ledger entries and, where approvals are
    ''' configured, stores an unauthorized copy. It returns a fresh two-element result, RtnArr1,
    ''' instead of the intermediate results.
    ''' </summary>
    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean)
        Dim RtnArr(2), RtnArr1(2), RtnArr2(2) As String
        Dim dsTranDet, dsTranMst As DataSet
        Dim strApprvSts, strRejectSts, strLdgrXML, strUnqNo As String
        Dim UdtTran As WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Dim strFASHdr, strXMLHdr, strXMLDet, strXMLDelRows, strXMLDelLdgr As String
        Dim strFASDet, strTmpInsGrpID, strMomRowId As String
        Try
            ' strTxnFlg is reset so that an exception thrown before the transaction begins does
            ' not trigger a rollback in the catch block.
            strTxnFlg = "N"
            dsTranMst = New DataSet
            dsTranDet = New DataSet
            strFASHdr = ""
            strFASDet = ""
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            ' HDU_PK_ID is kept so that a GC save can delete the draft it came from once the
            ' insert and ledger posting succeed.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnId = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            StrVchId = ""

            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""
            ' The builders read Tables(0) of dsTranMst as the header, so removing the other four
            ' tables must leave the header table in first position.
            dsTranMst = dsOM.Copy()
            ' The grid rows come from the XML stored in TranDet_GrdXml, not from INT_tMiscTxnDet.
            ' Each row becomes one detail, ledger and FAS record.
            dsTranDet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml"), "")

            dsTranMst.Tables.Remove("INT_tMiscTxnDet")
            dsTranMst.Tables.Remove("TBLCONTROLDEF")
            dsTranMst.Tables.Remove("TBLCONTROL")
            dsTranMst.Tables.Remove("TBLOMTASK")
            If (strOPRTN = "NC") Or (strOPRTN = "GC") Then
                ' A "0" from FnChkApprv means no approval step for this menu. The record is then
                ' stamped as auto-approved and the FAS payloads are built at once. Otherwise it is
                ' stamped as pending with SendToEdit "Y".
                RtnArr2 = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If RtnArr2(0) = "0" Then 'No Approve system
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                    FnAssignToDS(dsTranMst, "APPROVE", "Y")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")
                    ' Each FnInit call must come right before its builder because the builder adds
                    ' rows to the dataset it resets. Where these calls are skipped, the FAS
                    ' strings stay "" and are passed to the ledger posting as empty.
                    FnInitDSForFAS()
                    strFASHdr = FnBuildFASRecs(dsTranMst, dsTranDet)
                    FnInitFASDS()
                    strFASDet = FnBuildFASDet(dsTranMst, dsTranDet)
                Else
                    ' FnAssignToDS ignores empty values. These two calls therefore only make sure
                    ' the columns exist, and the header keeps whatever LstApprvdBy and LstApprvdDt
                    ' values it already had.
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsTranMst, "APPROVE", "N")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")
                End If
                FnAssignToDS(dsTranMst, "CRTDBY", strUsrID)
                FnAssignToDS(dsTranMst, "CRTDDT", strLogDtTime)
            ElseIf (strOPRTN = "MC") Then
                FnAssignToDS(dsTranMst, "LSTMODBY", strUsrID)
                FnAssignToDS(dsTranMst, "LSTMODDT", strLogDtTime)
                FnAssignToDS(dsTranMst, "APPROVE", "N")
                FnAssignToDS(dsTranMst, "REJECT", "N")
                FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")
            ElseIf (strOPRTN = "A") Then 'Approve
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
            ' The builders must run in this order. The header builder sets strIGrp. The detail
            ' builder then fills TxnIDHdr and TxnInsGrpSlNo in dsTranDet, fills dsMiscDet and sets
            ' intFinVal. The ledger builder reads all of these.
            FnInitializesDS() 'Initialize the header, detail and ledger datasets
            strXMLHdr = FnBuildMiscTxnHdrDS(dsTranMst, dsTranDet)
            strXMLDet = FnBuildMiscTxnDetDS(dsTranMst, dsTranDet) 'Build the XML string for the detail dataset
            strLdgrXML = FnBuildHdrDS(dsTranMst, dsTranDet)


            If (strOPRTN = "NC") Or (strOPRTN = "GC") Then
                ' The transaction begins only after all sequence numbers have been drawn. The
                ' FnSetAutoNum calls in the builders therefore run outside it and are not rolled
                ' back.
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.TxnReadCommitted)
                strTxnFlg = "Y"

                RtnArr = objDAL.FnInsertMiscTran(strUnqID, strXMLHdr, strXMLDet, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)
                If RtnArr(0) = "-1" Then
                    ' After a successful insert, the key and the header's FASTxnID switch to the
                    ' new group number. The unauthorized copy stored later and the reply then both
                    ' carry the saved identity.
                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & strIGrp & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = strIGrp

                    ' Marking every grid row "U" and storing the grid back into TBLCONTROL means
                    ' that a later save of the returned screen treats these rows as existing.
                    FnAssignToDS(dsTranDet, "GrdRecStatus", "U")
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)

                    StrErrMsg = RtnArr(1)
                    ' The new group number is substituted into the P023 text. For example, strIGrp
                    ' "125" goes into the message read from the resources.
                    strMsgs = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs, "") 'Insert Into Inst Ldgr
                    objILP.ScrXmlCaption = XMLCaption
                    ' The ledger posting receives the ledger XML, no deleted-row XML and both FAS
                    ' strings. Source "MT" is passed for every operation in this method.
                    RtnArr = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, , strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride)

                    ' A GC save also removes its draft. If the draft delete returns "0", the P027
                    ' message is added and the whole save is rolled back further down.
                    If strOPRTN = "GC" And RtnArr(0) = "-1" Then
                        RtnArr = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        If RtnArr(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"))
                        Else
                            RtnArr(1) = StrErrMsg
                        End If
                    Else
                        If RtnArr(0) <> "-1" Then
                            StrErrMsg = RtnArr(1)
                        End If
                    End If
                Else
                    StrErrMsg = RtnArr(1)
                End If

            ElseIf strOPRTN = "MC" Then
                ' TranDet_DelRows is a fragment of deleted grid rows. It is wrapped in a
                ' NewDataSet element so it can be parsed, then turned into "WH" ledger blocks for
                ' the posting.
                If dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") = "" Then
                    strXMLDelRows = ""
                    strXMLDelLdgr = ""
                Else
                    strXMLDelRows = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") & "</NewDataSet>"
                    strXMLDelLdgr = FnBuildDelXMl(dsTranMst, objTTDepr.FnXMLToDS(strXMLDelRows, ""))
                End If
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.TxnReadCommitted)
                strTxnFlg = "Y"
                ' The modify call receives the deleted rows as well, so they can be handled in the
                ' same transaction as the updated rows.
                RtnArr = objDAL.FnModifyMiscTran(strUnqID, strXMLHdr, strXMLDet, strXMLDelRows, strMnuID, strOPRTN, strLang, Xmlstr)
                If RtnArr(0) = "-1" Then
                    StrErrMsg = RtnArr(1)
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    objILP.ScrXmlCaption = XMLCaption
                    RtnArr = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, strXMLDelLdgr, strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride)
                    If RtnArr(0) <> "-1" Then
                        StrErrMsg = RtnArr(1)
                    End If
                Else
                    StrErrMsg = RtnArr(1)
                End If
            ElseIf strOPRTN = "R" Then 'Reject
                ' A rejection first marks the unauthorized copy. If FnReject does not return "-1",
                ' RtnArr keeps no status and the final check rolls the transaction back.
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.TxnReadCommitted)
                strTxnFlg = "Y"
                RtnArr1 = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If RtnArr1(0) = "-1" Then
                    RtnArr = objDAL.FnRejectMiscTran(strUnqID, strXMLHdr, strXMLDet, "", strMnuID, strOPRTN, strLang, Xmlstr)
                    StrErrMsg = RtnArr(1)
                End If
            ElseIf strOPRTN = "A" Then 'Approve
                strMsgs = ""
                strXMLDelRows = ""
                UdtTran = objUnAuth
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.TxnReadCommitted)
                strTxnFlg = "Y"
                ' FnApprove returns a code rather than "-1". "1" allows the approval, "2" is
                ' treated as success with P014, and "3", "4" and "5" produce P007, V040 and P008
                ' with a rollback.
                RtnArr = UdtTran.FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)
                If RtnArr(0) = "1" Then  'Not the Same User.. Can Approve Rows
                    RtnArr = objDAL.FnApproveMiscTran(strUnqID, strXMLHdr, strXMLDet, strXMLDelRows, strMnuID, strOPRTN, strLang, Xmlstr)
                    If RtnArr(0) = "-1" Then
                        StrErrMsg = RtnArr(1)
                        objILP.ScrXmlCaption = XMLCaption
                        RtnArr = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, , strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride)
                    End If
                    If RtnArr(0) = "-1" Then
                        strMsgs = ""
                        ' Element 2 of the ledger result, when not "0", is substituted into the
                        ' P042 text. That message is appended after the approval status.
                        If RtnArr(2) <> "0" Then
                            strMsgs = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(RtnArr(2).ToString(), objTTDepr.FNReadResource("P042", strLang, "MSG"))
                        End If
                        ' The unauthorized copy is removed only after the master approval and the
                        ' ledger posting succeed. If this removal fails, E002 is reported and
                        ' everything is rolled back.
                        RtnArr = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If RtnArr(0) = "-1" Then
                            strApprvSts = "P003"
                        Else
                            strApprvSts = "E002"
                        End If
                    Else
                        StrErrMsg = RtnArr(1)
                    End If
                ElseIf RtnArr(0) = "2" Then 'Already Authorised
                    strApprvSts = "P014"
                    ' An already authorised record is reported with P014 but counts as success, so
                    ' the transaction is committed.
                    RtnArr(0) = "-1"
                ElseIf RtnArr(0) = "3" Then 'Record Modified / Delete(By Other User)
                    strApprvSts = "P007"
                ElseIf RtnArr(0) = "4" Then 'Same User Cannot Authorise
                    strApprvSts = "V040"
                ElseIf RtnArr(0) = "5" Then 'record Deleted
                    strApprvSts = "P008"
                End If
                UdtTran = Nothing
                If strApprvSts <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strApprvSts, "PROCESS", objTTDepr.FNReadResource(strApprvSts, strLang, "MSG"))
                    If strMsgs <> "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs)
                    End If
                End If
            End If
            ' For NC, GC and MC, a menu with an approval step ("-1" from FnChkApprv) also gets the
            ' full current message stored as an unauthorized copy. Any other result is treated as
            ' success.
            If (RtnArr(0) = "-1") And (strOPRTN = "NC" Or strOPRTN = "GC" Or strOPRTN = "MC") Then
                RtnArr = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If RtnArr(0) = "-1" Then
                    ' The current dsOM is serialized, including the new FASTxnID and the grid
                    ' marked "U". This is what the M and U fetch paths later load back through
                    ' FnChkRtnDS.
                    RtnArr = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)
                    If RtnArr(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"))
                    End If
                Else
                    RtnArr(0) = "-1"
                End If
            End If
            ' A single decision point commits or rolls back every write made since the transaction
            ' began. The reply carries the messages gathered along the way.
            If RtnArr(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                RtnArr1(0) = "-1"
                RtnArr1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                RtnArr1(0) = "0"
                RtnArr1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return RtnArr1
        Catch ex As Exception
            ' A rollback happens only when a transaction was actually begun. The exception is then
            ' rethrown.
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds the one-row MiscTxnHdr payload. For NC/GC it draws a new group number from the IGRP
    ''' sequence of the branch. For MC, A and R it reuses the incoming FASTxnID. The columns filled
    ''' depend on the tag, and the result is attribute-format XML.
    ''' </summary>
    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim rowHdrRow As DataRow
        Dim dsTmpMst, dsTmpDet As DataSet
        Dim strHdr As String
        Try
            dsTmpMst = New DataSet
            dsTmpDet = New DataSet
            rowHdrRow = dsMiscHdr.Tables("MiscTxnHdr").NewRow
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(rowHdrRow)
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strTxnId = ""
                ' The group number comes from FnSetAutoNum, which reads and advances the branch's
                ' IGRP sequence through objSeqGen.
                strIGrp = FnSetAutoNum("IGRP", strBrId)
            ElseIf strOPRTN = "MC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                dsTmpMst = objDAL.FnFetchKeyDet(strUnqID, dsTranMst.Tables(0).Rows(0).Item("FASTxnID"))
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
                ' Each tag writes only its own columns. NC/GC write the creation and approval
                ' stamps, MC writes the modification stamps, A writes the approval stamps and R
                ' writes only Reject "Y". All other columns stay null.
                If (strOPRTN = "NC") Or (strOPRTN = "GC") Then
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
                ElseIf strOPRTN = "R" Then 'For Reject
                    .Item("Reject") = "Y"
                End If
            End With
            dsMiscHdr.DataSetName = "NewDataSet"
            ' The table is renamed to MiscTxnHdr right before serialization, so the element name
            ' in the XML is fixed here.
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            strHdr = objTTDepr.FnXMLInAttrFrmt(dsMiscHdr)
            Return strHdr
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the MiscTxnDet payload, one row per grid row, in grid order. First it finds the
    ''' highest existing TxnInsGrpSlNo so that new rows get the next numbers. Then it looks up the
    ''' operation and business-operation details and allocates transaction ids for rows without one.
    ''' It writes the allocated numbers back into dsTranDet, where the ledger builder and the reply
    ''' read them.
    ''' </summary>
    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim rowDetRow As DataRow
        Dim dsBusnsOprtnDet, dsDelRows, dsOprID As DataSet
        Dim intCtr, intSubIDCount, intLstSubID, intNewDataCount, intNewDataIns As Integer
        Dim strPrdId, strGlHead, strXMLDet, strAcctID, strOprtnID, strSIngleDRCR, strOprTyp As String
        Dim strPrdType As String
        Try
            dsBusnsOprtnDet = New DataSet
            dsOprID = New DataSet
            dsDelRows = New DataSet
            intSubIDCount = 0
            For intCtr = 0 To dsTranDet.Tables(0).Rows.Count - 1
                ' Blank serial numbers are skipped in this pass. For example, grid serials 1, 2
                ' and blank give a maximum of 2 so far.
                If Trim(dsTranDet.Tables(0).Rows(intCtr).Item("TxnInsGrpSlNo")) <> "" Then
                    If CInt(dsTranDet.Tables(0).Rows(intCtr).Item("TxnInsGrpSlNo")) > intSubIDCount Then
                        intSubIDCount = CInt(dsTranDet.Tables(0).Rows(intCtr).Item("TxnInsGrpSlNo"))
                    End If
                End If
            Next
            intCtr = 0
            ' Deleted rows count toward the maximum too, so a new row never reuses a deleted row's
            ' serial. With a deleted serial 3, the blank row above gets 4.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows")) <> "" Then
                dsDelRows = objTTDepr.FnXMLToDS("<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") & "</NewDataSet>", "")
                For intCtr = 0 To dsDelRows.Tables(0).Rows.Count - 1
                    If CInt(dsDelRows.Tables(0).Rows(intCtr).Item("TxnInsGrpSlNo")) > intSubIDCount Then
                        intSubIDCount = CInt(dsDelRows.Tables(0).Rows(intCtr).Item("TxnInsGrpSlNo"))
                    End If
                Next
            End If
            ' intFinVal keeps the maximum from before any new number is assigned. FnBuildHdrDS
            ' reads it as its starting point.
            intFinVal = intSubIDCount
            For intNewDataCount = 0 To dsTranDet.Tables(0).Rows.Count - 1
                rowDetRow = dsMiscDet.Tables("MiscTxnDet").NewRow
                dsMiscDet.Tables("MiscTxnDet").Rows.Add(rowDetRow)
                strPrdId = dsTranDet.Tables(0).Rows(intNewDataCount).Item("PrdID")
                strGlHead = dsTranDet.Tables(0).Rows(intNewDataCount).Item("GLHeadID")
                strOprTyp = dsTranDet.Tables(0).Rows(intNewDataCount).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intNewDataCount).Item("OptnTypeID")

                ' Only the first grid row may carry a BOID. When it does, BOID becomes the
                ' operation id, but the credit lookup still runs because its second table supplies
                ' PrdType.
                If intNewDataCount = 0 Then
                    If Trim(dsTranDet.Tables(0).Rows(intNewDataCount).Item("BOID")) <> "" Then
                        strOprtnID = dsTranDet.Tables(0).Rows(intNewDataCount).Item("BOID")
                        dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                    Else
                        If dsTranDet.Tables(0).Rows(intNewDataCount).Item("TxnType") = "Credit" Then
                            dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                            strOprtnID = dsOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdId)
                            strOprtnID = dsOprID.Tables(0).Rows(0).Item("OprtnId")
                        End If
                    End If
                Else
                    If dsTranDet.Tables(0).Rows(intNewDataCount).Item("TxnType") = "Credit" Then
                        dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                        strOprtnID = dsOprID.Tables(0).Rows(0).Item("OprtnId")
                    Else
                        dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdId)
                        strOprtnID = dsOprID.Tables(0).Rows(0).Item("OprtnId")
                    End If
                End If

                ' PrdType comes from the second table of the operation lookup. It selects the
                ' sequence used for new transaction ids below.
                strPrdType = dsOprID.Tables(1).Rows(0).Item("PrdType")

                ' The business-operation lookup takes product, GL head, "D" for Debit or "C"
                ' otherwise, operation id and option type id. Its first row supplies OptnType and
                ' OptnId.
                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, _
                                                      strPrdId, strGlHead, IIf(strOprTyp = "Debit", "D", "C"), strOprtnID, strOptnTypeID)

                With dsMiscDet.Tables(0).Rows(intNewDataCount)
                    ' A blank serial gets the next number, and the number is written both into the
                    ' payload and back into the grid row.
                    If Trim(dsTranDet.Tables(0).Rows(intNewDataCount).Item("TxnInsGrpSlNo")) = "" Then
                        .Item("TxnInsGrpSlNo") = intSubIDCount + 1
                        dsTranDet.Tables(0).Rows(intNewDataCount).Item("TxnInsGrpSlNo") = intSubIDCount + 1
                        intSubIDCount = intSubIDCount + 1
                    Else
                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(intNewDataCount).Item("TxnInsGrpSlNo")
                    End If
                    ' A row without TxnIDHdr draws a new id from the sequence named PrdType
                    ' followed by "TXN", e.g. PrdType "X" uses "XTXN". The id is stored back in
                    ' the grid for the ledger builder and the reply.
                    If Trim(dsTranDet.Tables(0).Rows(intNewDataCount).Item("TxnIDHdr")) = "" Then
                        dsTranDet.Tables(0).Rows(intNewDataCount).Item("TxnIDHdr") = FnSetAutoNum(strPrdType & "TXN", strBrId)
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(intNewDataCount).Item("TxnIDHdr")
                    Else
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(intNewDataCount).Item("TxnIDHdr")
                    End If
                    .Item("BrId") = dsTranDet.Tables(0).Rows(intNewDataCount).Item("BrID")
                    .Item("PrdId") = dsTranDet.Tables(0).Rows(intNewDataCount).Item("PrdID")
                    .Item("AcctId") = dsTranDet.Tables(0).Rows(intNewDataCount).Item("AcctID")
                    .Item("GlHeadId") = dsTranDet.Tables(0).Rows(intNewDataCount).Item("GlHeadID")
                    If dsTranDet.Tables(0).Rows(intNewDataCount).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                    Else
                        .Item("OprType") = "MISCTRANDR"
                    End If
                    .Item("OprID") = strOprtnID
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intNewDataCount).Item("OptnTypeID")
                    .Item("OptnID") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnId")
                    ' TxnType becomes "D" only for exactly "Debit", and every other value becomes
                    ' "C". TxnAmt takes DrAmt for debits and CrAmt for everything else.
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(intNewDataCount).Item("TxnType") = "Debit", "D", "C")
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(intNewDataCount).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intNewDataCount).Item("DrAmt"), dsTranDet.Tables(0).Rows(intNewDataCount).Item("CrAmt"))
                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(intNewDataCount).Item("TxnCyID")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(intNewDataCount).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intNewDataCount).Item("Narration")
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    ' For NC every row is sent as "NI". Other operations pass on the grid's own
                    ' row status, such as "U", "MI" or "NI".
                    If strOPRTN = "NC" Then
                        .Item("GrdRecStatus") = "NI"
                    Else
                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(intNewDataCount).Item("GrdRecStatus")
                    End If
                End With
            Next
            dsMiscDet.DataSetName = "NewDataSet"
            ' The table is renamed "MiscTxndet" before serialization, so the element name in the
            ' XML is fixed here.
            dsMiscDet.Tables(0).TableName = "MiscTxndet"
            strXMLDet = objTTDepr.FnXMLInAttrFrmt(dsMiscDet)
            Return strXMLDet
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the ledger payload as one "&lt;Ledger&gt;&lt;NewDataSet&gt;header
    ''' detail&lt;/NewDataSet&gt;&lt;/Ledger&gt;" block per grid row, concatenated in grid order.
    ''' Each pass adds one HeaderLdgr row and one DetailLdgr row, serializes both, then removes
    ''' them, which is why row index intCtrHdr stays 0. It depends on dsMiscDet, strIGrp and
    ''' intFinVal from the earlier builders.
    ''' </summary>
    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim rowOwnHdr, rowOwnDet As DataRow
        Dim intCtrHdr, intCtrAd, intLoop, intLstInsGrp As Integer
        Dim strGlHead, strPrdID, strATyp, strPrdType, strOprtnID As String
        Dim dsTmpMst, dsCrOprID, dsCrOprnID, dsBusnsOprtnDet, dsDrOprnID, dsTmpLC, dsDrOprID As DataSet
        Dim strLdgrXML As String
        Try
            intCtrHdr = 0
            dsDrOprID = New DataSet
            dsCrOprID = New DataSet
            dsTmpMst = New DataSet
            dsBusnsOprtnDet = New DataSet
            dsTmpLC = New DataSet
            ' Serial numbering for rows with a single-space TxnInsGrpSlNo continues from
            ' intFinVal. For example, intFinVal 3 gives 4, then 5.
            intLstInsGrp = intFinVal

            ' BRDID is added to a freshly created DetailLdgr. Adding it twice to the same dataset
            ' would throw, so FnInitializesDS must run before every call.
            dsOwnDet.Tables("DetailLdgr").Columns.Add("BRDID", System.Type.GetType("System.String"))

            For intCtrAd = 0 To dsTranDet.Tables(0).Rows.Count - 1
                rowOwnHdr = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(rowOwnHdr)

                ' All four lookups run on every row. The credit operation lookup's second table
                ' gives PrdType, and the two operation-id lookups supply contra ids.
                dsCrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(intCtrAd).Item("PrdID"))
                dsDrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(intCtrAd).Item("PrdID"))
                dsCrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsDrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                strPrdType = dsCrOprID.Tables(1).Rows(0).Item("PrdType")
                With dsOwnHdr.Tables(0).Rows(intCtrHdr)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(intCtrAd).Item("BrID")

                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intCtrAd).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intCtrAd).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    ' TxnID is read from dsMiscDet at the same index, so the detail builder must
                    ' already have run on the same grid.
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(intCtrAd).Item("TxnID")
                    .Item("FASTxnID") = strIGrp
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    .Item("TTNDAcctlsas") = dsTranDet.Tables(0).Rows(intCtrAd).Item("TTNDAcctlsas")
                    If dsTranDet.Tables(0).Rows(intCtrAd).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        ' A row's own BOID takes precedence over the looked-up operation id, for
                        ' credit and debit rows alike.
                        If Trim(dsTranDet.Tables(0).Rows(intCtrAd).Item("BOID")) = "" Then
                            .Item("OprID") = dsCrOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intCtrAd).Item("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(intCtrAd).Item("BOID")) = "" Then
                            .Item("OprID") = dsDrOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intCtrAd).Item("BOID")
                        End If

                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")
                    If (strOPRTN = "NC") Or (strOPRTN = "GC") Then
                        .Item("GrdRecStatus") = "I"
                        .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0).Item("CrtdDt")
                        .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0).Item("CrtdBy")
                        .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdBy")
                        .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdDt")
                        .Item("Approve") = dsTranMst.Tables(0).Rows(0).Item("Approve")
                        .Item("Reject") = dsTranMst.Tables(0).Rows(0).Item("Reject")
                        .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0).Item("SendToEdit")
                    ElseIf strOPRTN = "MC" Then
                        ' In MC, rows with status MI or NI are posted as inserts ("I") and all
                        ' other rows as updates ("U"). The creation stamps are the modification
                        ' stamps in both cases.
                        If dsTranDet.Tables(0).Rows(intCtrAd).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intCtrAd).Item("GrdRecStatus") = "NI" Then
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
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intCtrAd).Item("TxnCyID")
                    ' HdrUnqID numbers the blocks from 1 and ties each header row to the detail
                    ' row serialized with it.
                    .Item("HdrUnqID") = intCtrAd + 1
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
                ' Only the content of the serialized NewDataSet element is kept, so header and
                ' detail rows share one NewDataSet inside each Ledger block.
                strLdgrXML = strLdgrXML & "<Ledger><NewDataSet>" & WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")

                rowOwnDet = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(rowOwnDet)
                strPrdID = dsTranDet.Tables(0).Rows(intCtrAd).Item("PrdID")
                strGlHead = dsTranDet.Tables(0).Rows(intCtrAd).Item("GLHeadID")
                strATyp = dsTranDet.Tables(0).Rows(intCtrAd).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intCtrAd).Item("OptnTypeID")
                ' The detail lookup uses the header's resolved OprID, either BOID or the looked-up
                ' id, as its operation id.
                strOprtnID = CStr(dsOwnHdr.Tables(0).Rows(intCtrHdr).Item("OprID"))
                ' REM Hdr OprtnID
                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGlHead, IIf(strATyp = "Debit", "D", "C"), strOprtnID, strOptnTypeID)
                With dsOwnDet.Tables(0).Rows(intCtrHdr)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intCtrAd).Item("OptnTypeID")
                    .Item("OptnName") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnName")
                    ' In this payload OptnID carries the row's GLHeadID, while FnBuildDelXMl uses
                    ' the business operation's OptnId.
                    .Item("OptnID") = dsTranDet.Tables(0).Rows(intCtrAd).Item("GLHeadID") 'setlID
                    .Item("SetlmntID") = dsBusnsOprtnDet.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsBusnsOprtnDet.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intCtrAd).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intCtrAd).Item("DrAmt"), dsTranDet.Tables(0).Rows(intCtrAd).Item("CrAmt"))
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(intCtrAd).Item("TxnID")
                    .Item("FASTxnID") = strIGrp
                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        .Item("GrdRecStatus") = "I"
                    ElseIf strOPRTN = "MC" Then
                        If dsTranDet.Tables(0).Rows(intCtrAd).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intCtrAd).Item("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If
                    End If
                    .Item("TokenNo") = 0
                    ' Only ledgers of type "BRS" get a BRDID, and only for rows the grid marks MI
                    ' or NI. The value is drawn from the branch's "BRS" sequence.
                    If strPrdType = "BRS" Then
                        If dsTranDet.Tables(0).Rows(intCtrAd).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intCtrAd).Item("GrdRecStatus") = "NI" Then
                            .Item("BRDID") = FnSetAutoNum(strPrdType, strBrId)
                        End If
                    End If
                    ' When the first grid row has a BOID, every later row uses that BOID as its
                    ' contra. The first row, and every row when there is no BOID, gets the
                    ' opposite side's operation id: a credit row gets the debit id and a debit row
                    ' gets the credit id.
                    If Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "" Then
                        If Not intCtrAd = 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        ElseIf strATyp = "Credit" Then
                            .Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0).Item("OprtnId")
                        End If
                    Else
                        If strATyp = "Credit" Then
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
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(intCtrAd).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intCtrAd).Item("Narration")
                    .Item("HdrUnqID") = intCtrAd + 1
                    ' The comparison is with a single space, not a trimmed blank. Any other value,
                    ' including the serial the detail builder just assigned, is copied as it is.
                    If dsTranDet.Tables(0).Rows(intCtrAd).Item("TxnInsGrpSlNo") = " " Then
                        .Item("InsGrpSlNo") = intLstInsGrp + 1
                        intLstInsGrp = intLstInsGrp + 1
                    Else
                        .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intCtrAd).Item("TxnInsGrpSlNo")
                    End If
                    .Item("MnLdgrInsGrpID") = "" 'TxnIdHdr
                    .Item("MnLdgrInsGrpSlNo") = "" 'TxnR
                    .Item("Ldgr") = strPrdType
                    .Item("TxnType") = IIf(strATyp = "Debit", "D", "C")
                End With
                dsOwnDet.DataSetName = "NewDataSet"
                strLdgrXML = strLdgrXML & WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strLdgrXML = strLdgrXML & "</NewDataSet></Ledger>"
                ' Removing the pair leaves both tables empty, so the next row is again added at
                ' index 0.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next

            FnBuildHdrDS = strLdgrXML
            Return FnBuildHdrDS

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the ledger blocks for grid rows deleted in an MC save, in the same block layout as
    ''' FnBuildHdrDS but with status "WH". TxnID comes from the deleted row's TxnIDHdr, FASTxnID
    ''' from the header, and HdrUnqID and ValueDt are blank. It reuses dsOwnHdr and dsOwnDet, so
    ''' FnInitializesDS must have run first, as it does before the MC branch.
    ''' </summary>
    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim rowOwnHdr, rowOwnDet As DataRow
        Dim intCtrHdr, intCtrAd, intLoop, intLstInsGrp As Integer
        Dim strGlHead, strPrdID, strATyp, strPrdType, strOprtnID As String
        Dim dsTmpMst, dsCrOprID, dsCrOprnID, dsBusnsOprtnDet, dsDrOprnID, dsTmpLC, dsDrOprID As DataSet
        Dim strLdgrDelXML As String
        Try
            intCtrHdr = 0
            dsCrOprID = New DataSet
            dsCrOprnID = New DataSet
            dsDrOprnID = New DataSet
            dsDrOprID = New DataSet
            dsTmpMst = New DataSet
            dsBusnsOprtnDet = New DataSet
            dsTmpLC = New DataSet

            For intCtrAd = 0 To dsTranDet.Tables(0).Rows.Count - 1
                rowOwnHdr = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(rowOwnHdr)

                dsCrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(intCtrAd).Item("PrdID"))
                dsDrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(intCtrAd).Item("PrdID"))
                dsCrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsDrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                strPrdType = dsCrOprID.Tables(1).Rows(0).Item("PrdType")
                With dsOwnHdr.Tables(0).Rows(intCtrHdr)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(intCtrAd).Item("BrID")

                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intCtrAd).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intCtrAd).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intCtrAd).Item("TxnIDHdr")
                    ' FASTxnID comes from the header copy, not from strIGrp. For MC both hold the
                    ' same value, because the header builder reuses the incoming FASTxnID.
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    If dsTranDet.Tables(0).Rows(intCtrAd).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(intCtrAd).Item("BOID")) = "" Then
                            .Item("OprID") = dsCrOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intCtrAd).Item("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(intCtrAd).Item("BOID")) = "" Then
                            .Item("OprID") = dsDrOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intCtrAd).Item("BOID")
                        End If
                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                    .Item("GrdRecStatus") = "WH"
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intCtrAd).Item("TxnCyID")
                    .Item("HdrUnqID") = ""
                    .Item("MnLdgrInsGrpID") = "" 'TxnIdHdr
                    .Item("MnLdgrInsGrpSlNo") = "" 'TxnR
                    .Item("Ldgr") = strPrdType
                    .Item("TxnSrc") = "M" 'TxnMst
                    .Item("RVersion") = ""

                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"


                End With


                dsOwnHdr.DataSetName = "NewDataSet"
                strLdgrDelXML = strLdgrDelXML & "<Ledger><NewDataSet>" & WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")

                rowOwnDet = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(rowOwnDet)
                strPrdID = dsTranDet.Tables(0).Rows(intCtrAd).Item("PrdID")
                strGlHead = dsTranDet.Tables(0).Rows(intCtrAd).Item("GLHeadID")
                strATyp = dsTranDet.Tables(0).Rows(intCtrAd).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intCtrAd).Item("OptnTypeID")
                strOprtnID = CStr(dsOwnHdr.Tables(0).Rows(intCtrHdr).Item("OprID"))
                ' REM Hdr OprtnID
                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, _
                    strPrdID, strGlHead, IIf(strATyp = "Debit", "D", "C"), strOprtnID, strOptnTypeID)
                With dsOwnDet.Tables(0).Rows(intCtrHdr)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intCtrAd).Item("OptnTypeID")
                    .Item("OptnName") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnName")
                    .Item("OptnID") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnId") 'setlID
                    .Item("SetlmntID") = dsBusnsOprtnDet.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsBusnsOprtnDet.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intCtrAd).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intCtrAd).Item("DrAmt"), dsTranDet.Tables(0).Rows(intCtrAd).Item("CrAmt"))
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intCtrAd).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("GrdRecStatus") = "WH"
                    .Item("TokenNo") = 0

                    ' The contra rule matches FnBuildHdrDS, but here it tests the BOID of the
                    ' first deleted row.
                    If Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "" Then
                        If Not intCtrAd = 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        ElseIf strATyp = "Credit" Then
                            .Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0).Item("OprtnId")
                        End If
                    Else
                        If strATyp = "Credit" Then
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
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intCtrAd).Item("Narration")
                    .Item("HdrUnqID") = ""
                    ' The deleted row's stored serial is kept so that the posting can match the
                    ' entry that was written before.
                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intCtrAd).Item("TxnInsGrpSlNo")
                    .Item("MnLdgrInsGrpID") = "" 'TxnIdHdr
                    .Item("MnLdgrInsGrpSlNo") = "" 'TxnR
                    .Item("Ldgr") = strPrdType
                End With
                dsOwnDet.DataSetName = "NewDataSet"
                strLdgrDelXML = strLdgrDelXML & WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strLdgrDelXML = strLdgrDelXML & "</NewDataSet></Ledger>"
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next

            FnBuildDelXMl = strLdgrDelXML
            Return FnBuildDelXMl

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns a dataset with the same schema as dsTranDet that holds only the rows whose TxnType
    ''' equals the filter. For example, "Debit" keeps the debit rows. The schema is copied through
    ''' an XML schema string so the result starts with no rows.
    ''' </summary>
    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet
        Dim dsTemp, dsDet As New DataSet 'Dataset is only Created..Set/Modify to new values ,Structure should be same.
        Dim tblNewContrler As DataTable = New DataTable
        Dim rowSpl As DataRow
        Dim arrDel() As Object
        Dim aParamVal() As Object
        Dim i As Integer
        rowSpl = tblNewContrler.NewRow

        dsTemp = dsTranDet.Copy
        Dim tReader As Object
        Dim strRes As String = dsTemp.GetXmlSchema.ToString
        tReader = New StringReader(strRes)
        dsDet.ReadXmlSchema(tReader)
        If dsTemp.Tables(0).DefaultView.Count Then
            tblNewContrler = dsTemp.Tables(0).Copy
        End If
        arrDel = dsTemp.Tables(0).Select("TxnType = '" & strFilterTyp & "'")
        For i = 0 To arrDel.Length - 1
            aParamVal = arrDel(i).ItemArray
            ' LoadDataRow with False leaves each copied row in the Added state, so the result
            ' looks like new data.
            dsDet.Tables(0).LoadDataRow(aParamVal, False)
        Next i
        Return dsDet
    End Function
    ''' <summary>
    ''' Recreates the MiscTxnHdr, MiscTxnDet, HeaderLdgr and DetailLdgr schemas. The next build then
    ''' starts from empty tables and FnBuildHdrDS can add BRDID again.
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

    Private Function FnInitOwnHdrDS()
        Try
            'init the ds setstructure
            Dim DCHeader As DataColumnCollection
            ' The builders assign every column by name, so a column missing here makes the
            ' matching assignment throw. All columns are strings, and numbers such as HdrUnqID are
            ' stored as text.
            dsOwnHdr = New DataSet
            dsOwnHdr.Tables.Add("Table")
            dsOwnHdr.Tables(0).TableName = "HeaderLdgr"
            DCHeader = dsOwnHdr.Tables(0).Columns
            With DCHeader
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
        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Function FnInitOwnDetlDS()
        Try
            'init the ds setstructure
            Dim DCfinance As DataColumnCollection
            ' The table is created under its final name DetailLdgr, which FnBuildHdrDS and
            ' FnBuildDelXMl look up by name.
            dsOwnDet = New DataSet
            dsOwnDet.Tables.Add("DetailLdgr")
            DCfinance = dsOwnDet.Tables(0).Columns
            With DCfinance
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
                ' TokenNo is the only typed column and is Int32. The builders always assign it 0.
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
            'init the ds setstructure
            Dim DCHeader As DataColumnCollection
            ' The header payload table. The order of columns here is the order of attributes in
            ' the XML that FnBuildMiscTxnHdrDS produces.
            dsMiscHdr = New DataSet
            dsMiscHdr.Tables.Add("Table")
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            DCHeader = dsMiscHdr.Tables(0).Columns
            With DCHeader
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

            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    Private Function FnInitMiscDetDS()
        Try
            'init the ds setstructure
            Dim DCDet As DataColumnCollection
            ' The detail payload table. FnBuildMiscTxnDetDS fills one row per grid row by index,
            ' so it must start empty.
            dsMiscDet = New DataSet
            dsMiscDet.Tables.Add("Table")
            dsMiscDet.Tables(0).TableName = "MiscTxnDet"
            DCDet = dsMiscDet.Tables(0).Columns
            With DCDet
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
            'init the ds setstructure
            Dim DCHeader As DataColumnCollection
            ' A one-row table that carries branch, business date, creator and FASTxnID for the FAS
            ' posting.
            dsFasDet = New DataSet
            dsFasDet.Tables.Add("Table")
            dsFasDet.Tables(0).TableName = "FASDet"
            DCHeader = dsFasDet.Tables(0).Columns
            With DCHeader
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
    ''' Builds the single FASDet row. FASTxnID is taken from the header copy as received, because
    ''' this runs before FnBuildMiscTxnHdrDS assigns strIGrp. CrtdDt is the log date, not the full
    ''' timestamp.
    ''' </summary>
    Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim intLoopCtr As Integer
        Dim rowDetRow As DataRow
        Dim strFASDet As String
        Dim arrTrnAmtDr(), arrTrnAmtCr() As Double
        Dim intDrTltCnt, intCrTltCnt As Integer
        Try
            rowDetRow = dsFasDet.Tables("FASDet").NewRow
            dsFasDet.Tables("FASDet").Rows.Add(rowDetRow)
            With dsFasDet.Tables(0).Rows(0)
                .Item("BrID") = strBrId

                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                .Item("CrtdBy") = strUsrID
                .Item("CrtdDt") = strLogDt
                .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
            End With

            strFASDet = objTTDepr.FnXMLInAttrFrmt(dsFasDet)
            FnBuildFASDet = strFASDet
            Return FnBuildFASDet
        Catch ex As Exception
            Throw
        End Try

    End Function


#End Region

#Region "Get Function"

#Region "FnView"
    'Function for View/Modify/Approve Mode
    Private Function FnView(ByVal XMLStr As String) As String()
        ' Dispatches view-type tags. V and M validate the key, then load the saved record or its
        ' pending copy. G, U and H load from the draft or unauthorized store. Any other tag
        ' returns an empty array.
        Dim RtnArr(2) As String
        Try
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case strOPRTN
                Case "V", "M"
                    RtnArr = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If RtnArr(0) = "-1" Then
                        RtnArr = FnFetchDetls(XMLStr)

                    End If
                Case "G", "U", "H"
                    RtnArr = FnFetchHDU(XMLStr)
            End Select
            Return RtnArr
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "FnPrint"
    ''' <summary>
    ''' Builds the parameter list for the VchrLst report, checks business rules unless AllowOverride
    ''' is set, asks the report layer for a URL, and returns it in TBLCONTROLDEF URL. The connection
    ''' uses whatever strUnqID the calling entry point set, because it is not recomputed here.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
        Dim RtnArr(2), RtnArr1(3), RtnArr2(2) As String
        Dim strUnqNo, strReceiptNo, strParamSection, strRptTxnId, strRptBrId As String
        Dim rptURL As String = ""
        Dim dsRptParams, dsTempMstr, dsCntlText As DataSet
        dsRptParams = New DataSet
        dsTempMstr = New DataSet
        dsCntlText = New DataSet
        Dim ArrRtn() As String = New String(2) {}
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            ' The language taken from the environment replaces the class-level default. Message
            ' lookups made later by this instance use it too.
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strRptBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")

            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            Dim strRptName As String = "VchrLst"
            Dim tgOprType As String
            Dim tgTranID As String
            Dim strXMLDtls As String
            Dim strFilter As String

            strXMLDtls = objTTDepr.FnDSToXML(dsOM)
            Dim dsParams As DataSet = New DataSet
            ' Column 1 of TBLCONTROL holds an XML string. It is parsed into dsParams, and its
            ' first two rows receive the voucher filter values, so that XML must contain at least
            ' two rows.
            dsParams = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item(1), "")
            dsParams.Tables(0).TableName = "TBLCONTROL"
            dsParams.Tables(0).Columns.Add("VchrDt")
            dsParams.Tables(0).Columns.Add("VchrType")
            dsParams.Tables(0).Columns.Add("FromDate")
            dsParams.Tables(0).Columns.Add("OptionType")
            dsParams.Tables(0).Columns.Add("ToDate")
            dsParams.Tables(0).Columns.Add("FromNo")
            dsParams.Tables(0).Columns.Add("ToNo")
            ' Both rows get the same filter: voucher date equal to the business date, type "JVP",
            ' option "ALL", and FromNo equal to the FASTxnID.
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

            ' With AllowOverride False the business-rule validator runs. With True it is skipped
            ' and the print continues as if validation passed.
            If AllowOverride <> "True" Then
                RtnArr = objbr.FnBrValidation(strMnuID, strXMLDtls, strOPRTN, strUnqID, strLang)
            Else
                RtnArr(0) = "-1"
            End If

            ' A "0" from validation ends the method with the validator's array returned as it is.
            ' Every other code continues to the report.
            If RtnArr(0) = 0 Then
            Else

                RtnArr(0) = "-1"

                RtnArr = objReports.FnGetParamByOrder(strUnqID, strRptName)

                If RtnArr(0) = "-1" Then
                    dsRptParams = objTTDepr.FnXMLToDS(RtnArr(1), "")
                    Dim ParamName(dsRptParams.Tables(0).Rows.Count - 1), ParamField(dsRptParams.Tables(0).Rows.Count - 1) As String
                    Dim ParamTable(dsRptParams.Tables(0).Rows.Count - 1) As String
                    ' Each report parameter becomes "Name=value". Section D reads a dsParams field
                    ' through FnGetFldValues, H an environment value, X the FASTxnID and V the
                    ' stored ParamValue. For example, name "FromNo" with section X and FASTxnID
                    ' 125 gives "FromNo=125".
                    For i As Integer = 0 To dsRptParams.Tables(0).Rows.Count - 1

                        ParamName(i) = dsRptParams.Tables(0).Rows(i).Item("ParameterName")
                        ParamTable(i) = dsRptParams.Tables(0).Rows(i).Item("ParamTblName")
                        ParamField(i) = dsRptParams.Tables(0).Rows(i).Item("ParameterField")
                        strParamSection = dsRptParams.Tables(0).Rows(i).Item("ParamSection")

                        If strParamSection = "D" Then
                            ParamName(i) = ParamName(i) & "=" & FnGetFldValues(dsParams, ParamTable(i), ParamField(i))
                        ElseIf strParamSection = "H" Then
                            ParamName(i) = ParamName(i) & "=" & objBSyGen.FnRtnEntColValue(ColnEntVar, ParamField(i))
                        ElseIf strParamSection = "X" Then
                            strRptTxnId = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString
                            ParamName(i) = ParamName(i) & "=" & strRptTxnId
                        ElseIf strParamSection = "V" Then 'Value Conetent from Database
                            ParamName(i) = ParamName(i) + "=" + dsRptParams.Tables(0).Rows(i).Item("ParamValue")
                        End If

                    Next

                    ' The connection is closed before the report is rendered. Finally closes it
                    ' again when the method leaves.
                    objTxn.FuncCloseConnection(strUnqID)

                    rptURL = objViewReport.ViewReport(strUnqID, strRptName, strUsrID, ParamName)

                    RtnArr(0) = "-1"
                    dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("URL") = rptURL
                    strReceiptNo = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString
                    ' The receipt number in the P010 message is the header's FASTxnID, e.g.
                    ' "Receipt Number 125".
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " & strReceiptNo)
                    RtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                Else
                    RtnArr(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"))
                    RtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If

            End If


            Return RtnArr
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Returns row 0 of the named field from the first table whose name matches. Blank values come
    ''' back as the text "Null", so the ToDate set to "" above is passed as "ToDate=Null". If no
    ''' table matches, the result is Nothing.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Dim Rtn As String
        Dim tmpVal As Object
        Dim intloop As Integer
        Try
            For intloop = 0 To Ds.Tables.Count - 1
                If Ds.Tables(intloop).TableName = TableName Then
                    tmpVal = Ds.Tables(intloop).Rows(0).Item(FieldName)
                    If Len(Trim(tmpVal)) = 0 Then tmpVal = "Null"
                    Rtn = tmpVal
                    Exit For
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
        Return Rtn
    End Function
#End Region

#Region "FnFetchDetls"
    'Returns details in the XML Format. This XML will be udes to poulate the detail grid..
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        ' Loads a saved record for V or M. V reads the master rows into the grid and attaches
        ' record status. M loads the pending unauthorized copy through FnChkRtnDS, trying it even
        ' when the master select finds nothing. The select's codes are then mapped to a reply and
        ' messages.
        Dim strBusnDt, strIBTNo, strFASTranID, strTranID As String
        Dim RtnArr(), RtnArr1() As String
        Dim dsMstDet As DataSet
        Try
            RtnArr = New String(2) {}
            RtnArr1 = New String(2) {}
            dsMstDet = New DataSet
            With objDAL

                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strTxnFlg = "Y"

                If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
                End If
                ' The three parts read here form the key string "IBTNo|FASTxnID|BusnDt" used below
                ' for the status and unauthorized lookups.
                strIBTNo = CStr(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo"))
                strFASTranID = CStr(dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"))
                strBusnDt = CStr(dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt"))
                'TO CHECK FOR A REJECTED TRANSACTION

                RtnArr1 = .FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strFASTranID, strTranID, strBusnDt, "0")
                ' A "-1" select with a tag other than V or M yields V038, with element 2 set to
                ' "0" so that the mapping below passes that reply through.
                If RtnArr1(0) = "-1" Then
                    If strOPRTN = "V" Then
                        'retreives details including child records
                        dsMstDet = objTTDepr.FnXMLToDS(RtnArr1(1), "")
                        dsMstDet.Tables(0).TableName = "ITEMDET"
                        ' Like the IBT load, the grid XML drops FASTxnID and BusnDt because the
                        ' header already carries them.
                        dsMstDet.Tables(0).Columns.Remove("FASTxnID")
                        dsMstDet.Tables(0).Columns.Remove("BusnDt")
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsMstDet)
                        strScrMVal = strIBTNo & "|" & strFASTranID & "|" & strBusnDt
                        ' The "Y","N" flags passed here differ from the "N","N" that FnChkRtnDS
                        ' passes for records loaded from the drafts or unauthorized store.
                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                        RtnArr1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    ElseIf strOPRTN = "M" And RtnArr1(0) = "-1" Then 'return mstr data
                        ' The five parts join into the same key layout as strScrMVal elsewhere.
                        ' For example "0", "|", "125", "|", "D" give "0|125|D".
                        Dim arUnAuthKey() As String = New String(4) {}
                        arUnAuthKey(0) = strIBTNo
                        arUnAuthKey(1) = "|"
                        arUnAuthKey(2) = strFASTranID
                        arUnAuthKey(3) = "|"
                        arUnAuthKey(4) = strBusnDt
                        strScrMVal = CStr(String.Concat(arUnAuthKey))
                        'data retereived fr modify
                        RtnArr1 = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        ' FnChkRtnDS replaces dsOM with the stored XML, so in M mode the screen
                        ' shows the pending edit instead of the saved master.
                        If RtnArr1(0) = "-1" Then
                            RtnArr1 = FnChkRtnDS(objTTDepr.FnXMLToDS(RtnArr1(1), ""), XMLstr)
                        End If
                    Else
                        RtnArr1(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", objTTDepr.FNReadResource("V038", strLang, "MSG"))
                        RtnArr1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        RtnArr1(2) = "0"
                    End If
                Else
                    If strOPRTN = "M" And RtnArr1(0) = "0" Then 'return mstr data
                        Dim arUnAuthKey() As String = New String(4) {}
                        arUnAuthKey(0) = strIBTNo
                        arUnAuthKey(1) = "|"
                        arUnAuthKey(2) = strFASTranID
                        arUnAuthKey(3) = "|"
                        arUnAuthKey(4) = strBusnDt
                        strScrMVal = CStr(String.Concat(arUnAuthKey))

                        'data retereived fr modify
                        RtnArr1 = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If RtnArr1(0) = "-1" Then
                            RtnArr1 = FnChkRtnDS(objTTDepr.FnXMLToDS(RtnArr1(1), ""), XMLstr)
                        End If
                    End If
                End If

                ' Mapping of results: "-1" passes the reply through, "6" gives P009, and element 2
                ' "0" passes the existing reply through. Any other result gives P019 for V or V017
                ' for M.
                If RtnArr1(0) = "-1" Then
                    RtnArr(0) = "-1"
                    RtnArr(1) = RtnArr1(1)
                Else
                    If RtnArr1(0) = "6" Then
                        RtnArr(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"))
                        RtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    ElseIf RtnArr1(2) = "0" Then
                        RtnArr(0) = "0"
                        RtnArr(1) = RtnArr1(1)
                    Else
                        RtnArr(0) = "0"
                        If strOPRTN = "V" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"))
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"))
                        End If
                        RtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                End If

                Return RtnArr
            End With
        Catch ex As Exception
            Throw
        End Try

    End Function
#End Region

#Region "FnFetchHDU"
    ''' <summary>
    ''' Loads a record from the draft store (G) or the unauthorized store (U) by the HDU_PK_ID key
    ''' and replaces dsOM with it through FnChkRtnDS. An empty key or a failed load appends Err012,
    ''' Err013 or Err011 according to the tag.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Dim dtTableMst, dtTableDet, dtTableCntlDtl, dtTableCntlDef, dtTempTxn As DataTable
        Dim rowSpl As DataRow
        Dim RtnArr(2), RtnArr1(2) As String
        Dim dsTemp, dstblTemp As DataSet
        Dim arrTranID() As String
        Dim strArrTrnID As String
        Try
            RtnArr = New String(2) {}
            RtnArr1 = New String(2) {}
            dsTemp = New DataSet
            dstblTemp = New DataSet
            dtTableMst = New DataTable(strTNameHdr)
            dtTableCntlDtl = New DataTable("TBLCONTROL")
            dtTableCntlDef = New DataTable("TBLCONTROLDEF")
            dtTempTxn = New DataTable("FAS_tDayTrans")
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnFlg = "Y"
            ' H has no lookup, so RtnArr(0) stays Nothing and Err013 is always added for it.
            If strKeyID <> "" Then
                If strOPRTN = "G" Then
                    RtnArr = objDrafts.FnGetDraft(strUnqID, strKeyID)

                    If RtnArr(0) = "-1" Then
                        RtnArr = FnChkRtnDS(objTTDepr.FnXMLToDS(RtnArr(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    RtnArr = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If RtnArr(0) = "-1" Then
                        RtnArr = FnChkRtnDS(objTTDepr.FnXMLToDS(RtnArr(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "H" Then


                End If
            Else
                ' With an empty key the incoming XML is placed in element 1, but the block below
                ' replaces it with a reply that carries the error message.
                RtnArr(0) = "0"
                RtnArr(1) = XMLstr
            End If

            If RtnArr(0) <> "-1" Then 'No Previous Record in draft / unauth
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error", objTTDepr.FNReadResource("Err012", strLang, "MSG"))
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error", objTTDepr.FNReadResource("Err013", strLang, "MSG"))
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error", objTTDepr.FNReadResource("Err011", strLang, "MSG"))
                End If
                RtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            Return RtnArr
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "FnUnauthorize"
    ''' <summary>
    ''' Creates or refreshes the unauthorized copy under the key strScrMVal. For MC an existing copy
    ''' is updated with ModBy and ModDt, and a missing one is inserted. Other tags always insert.
    ''' When a parent menu is set and has no copy yet, the parent copy with _ParentXML is inserted
    ''' first. Any failure is reduced to "0".
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Try
            Dim RtnArr(2), RtnArr1(2) As String
            With objUnAuth
                ' The component is initialized before any lookup, insert or update is made through
                ' it.
                .FuncInitComp()
                If Oprtn = "MC" Then
                    RtnArr1 = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    ' A "0" from the lookup means no copy exists under this menu and key. Any
                    ' other result, "-1" included, takes the update path instead.
                    If RtnArr1(0) = "0" Then
                        If _ParentMnuId <> "" Then
                            RtnArr1 = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If RtnArr1(0) = "0" Then
                                ' The parent copy goes in before the child copy. If the parent
                                ' insert fails, the child is not inserted and "0" is returned.
                                RtnArr1 = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                                If RtnArr1(0) = "-1" Then
                                    RtnArr1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                    If RtnArr1(0) <> "-1" Then
                                        RtnArr1(0) = "0"
                                    End If
                                Else
                                    RtnArr1(0) = "0"
                                End If
                            Else
                                RtnArr1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If RtnArr1(0) <> "-1" Then
                                    RtnArr1(0) = "0"
                                End If
                            End If
                        Else
                            RtnArr1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If RtnArr1(0) <> "-1" Then
                                RtnArr1(0) = "0"
                            End If
                        End If
                    Else
                        ' The update path passes ModBy and ModDt. FnSetMiscTran supplies them as
                        ' the user and the log timestamp.
                        RtnArr1 = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                    End If
                Else
                    If _ParentMnuId <> "" Then
                        RtnArr1 = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If RtnArr1(0) = "0" Then
                            RtnArr1 = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                            If RtnArr1(0) = "-1" Then
                                RtnArr1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If RtnArr1(0) <> "-1" Then
                                    RtnArr1(0) = "0"
                                End If
                            Else
                                RtnArr1(0) = "0"
                            End If
                        Else
                            RtnArr1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If RtnArr1(0) <> "-1" Then
                                RtnArr1(0) = "0"
                            End If
                        End If
                    Else
                        RtnArr1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If RtnArr1(0) <> "-1" Then
                            RtnArr1(0) = "0"
                        End If
                    End If
                End If
            End With
            Return RtnArr1
        Catch ex As Exception
            Throw
        End Try


    End Function
#End Region

#End Region
#Region "Save As Draft"
    ''' <summary>
    ''' Saves the whole current message as a draft inside its own transaction. An empty HDU_PK_ID
    ''' creates a new draft under the key string, and an existing id updates that draft. The reply
    ''' gets P005 on success and P026 on failure, and the method closes the connection itself.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        Dim RtnArr(2) As String
        Dim strDraftID, strDraftXml As String
        Dim UdtTran As WELNONOFRW.FRW.TTDraft.DAL_Draft
        Try
            'genararte the xml  from the data
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The draft holds the full dsOM serialized, so loading it through FnChkRtnDS restores
            ' every table of the screen.
            strDraftXml = objTTDepr.FnDSToXML(dsOM)
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.TxnReadCommitted)
            strTxnFlg = "Y"
            strDraftID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")


            UdtTran = objDrafts
            If strDraftID = "" Then
                RtnArr = UdtTran.FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, strDraftXml, strUsrID, strLogDtTime)
            Else
                RtnArr = UdtTran.FnUpdateDraft(strUnqID, strDraftID, strDispFld, strDraftXml, strUsrID, strLogDtTime)

            End If
            UdtTran = Nothing
            If RtnArr(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"))
                RtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"))
                RtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            ' The connection is closed here. The calling entry point's Finally then calls close
            ' again with the same key.
            objTxn.FuncCloseConnection(strUnqID)
            Return RtnArr
        Catch ex As Exception
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Takes a dataset whose first cell holds a saved screen XML, replaces dsOM with the parsed
    ''' copy, and returns the rebuilt message. The incoming HDU_PK_ID is written back into the
    ''' loaded copy so that the screen keeps the key it asked for. An empty input leaves the result
    ''' array with Nothing elements, which callers treat as not found.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Dim RtnArr(2) As String
        Dim strDraftXml, strDocID As String
        Dim strtest As String
        Dim strAllscreenlist As String
        Dim dsC_CMod, dsOwnHdrMod As DataSet
        Dim intcounter, intcounter1, intMasCount As Integer

        Try
            dsC_CMod = New DataSet
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Dim strDocID1 As String


            strDocID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    ' Only the first column of the first row is read. The draft and unauthorized
                    ' stores return the saved XML in that position.
                    strDraftXml = CStr(DS.Tables(0).Rows(0).Item(0))
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(strDraftXml, "")  'Converted the xml to dataset
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy

                            ' Without this step the key stored inside the saved XML would replace
                            ' the one the screen used for this fetch.
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strDocID

                            RtnArr(0) = "-1"
                            ' For U the record key becomes the HDU_PK_ID itself, not the
                            ' "IBTNo|FASTxnID|BusnDt" string.
                            If strOPRTN = "U" Then strScrMVal = strDocID
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If

                            RtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                        Else

                            RtnArr(0) = "0"
                            RtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                        End If
                    Else

                        RtnArr(0) = "0"
                        RtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                    End If
                End If
            End If
            Return RtnArr

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Recreates the TransactionDetails schema. FnBuildFASRecs adds rows by index from 0, so it
    ''' must be called first.
    ''' </summary>
    Private Function FnInitDSForFAS()
        Try
            Dim dcFincal As DataColumnCollection
            DsFas = New DataSet
            DsFas.Tables.Add("TransactionDetails")
            dcFincal = DsFas.Tables(0).Columns
            With dcFincal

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
    ''' Builds one TransactionDetails row per grid row for the FAS posting. Debit and credit amounts
    ''' are both copied, TxnType becomes "D" for "Debit" and "C" otherwise, and the available date
    ''' is the business date.
    ''' </summary>
    Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim rowSpl As DataRow
        Dim intLoopCtr As Integer
        Dim strFASHdr As String
        Dim arrTrnAmtDr(), arrTrnAmtCr() As Double
        Dim intDrTltCnt, intCrTltCnt As Integer
        Try
            For intLoopCtr = 0 To dsTranDet.Tables(0).Rows.Count - 1
                rowSpl = DsFas.Tables("TransactionDetails").NewRow
                DsFas.Tables("TransactionDetails").Rows.Add(rowSpl)
                With DsFas.Tables(0).Rows(intLoopCtr)
                    .Item("OprtngBrID") = strBrId
                    .Item("VchType") = "CPV" 'ENTERED
                    .Item("VchNo") = "" 'Donot account for voucher modines as per discussion Last Vchr incremented
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intLoopCtr).Item("PrdID")
                    .Item("GLHeadID") = dsTranDet.Tables(0).Rows(intLoopCtr).Item("GLHeadId")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intLoopCtr).Item("AcctID")
                    .Item("AcctBrID") = dsTranDet.Tables(0).Rows(intLoopCtr).Item("BrID")
                    .Item("ValDt") = dsTranDet.Tables(0).Rows(intLoopCtr).Item("ValueDt")
                    .Item("AvalDt") = strBusnsDt
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(intLoopCtr).Item("TxnType") = "Debit", "D", "C")
                    .Item("DrAmt") = dsTranDet.Tables(0).Rows(intLoopCtr).Item("DrAmt")
                    .Item("CrAmt") = dsTranDet.Tables(0).Rows(intLoopCtr).Item("CrAmt")
                    ' Currency comes from the environment's evBrCyId for every row, not from each
                    ' row's TxnCyID.
                    .Item("CyID") = strCyId
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intLoopCtr).Item("Narration")
                    .Item("InitFrom") = "FAS" 'If flag set is individuval this check not to be there
                    ' Every row takes IsRvrsl from the single header row, so one save cannot mix
                    ' reversal and non-reversal lines.
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")
                End With
            Next

            strFASHdr = objTTDepr.FnXMLInAttrFrmt(DsFas)
            FnBuildFASRecs = strFASHdr
            Return FnBuildFASRecs
        Catch ex As Exception
            Throw
        End Try
    End Function

#Region "FnSetAutoNum_Inc"
    ''' <summary>
    ''' Reads the next value for the purpose and branch without advancing the sequence. When the
    ''' sequence returns no rows, the function ends without a Return and gives Nothing.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsXmlTmp, dsXmlTmp2 As DataSet
        Dim strVal As String
        Try
            dsXmlTmp = New DataSet
            dsXmlTmp2 = New DataSet
            With objSeqGen
                dsXmlTmp = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID), "")
                If dsXmlTmp.Tables.Count > 0 Then
                    If dsXmlTmp.Tables(0).Rows.Count > 0 Then
                        strVal = CStr(dsXmlTmp.Tables(0).Rows(0).Item("Value"))
                        Return strVal

                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Asks the sequence to store strCurVal. When it reports Changed other than "0", its stored
    ''' value is returned. Otherwise strCurVal comes back as it was.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsXmlTmp, dsXmlTmp2 As DataSet
        Dim strOut As String
        Try
            dsXmlTmp = New DataSet
            dsXmlTmp2 = New DataSet
            With objSeqGen
                dsXmlTmp2 = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
                If dsXmlTmp2.Tables(0).Rows(0).Item("Changed") <> "0" Then
                    strOut = CStr(dsXmlTmp2.Tables(0).Rows(0).Item("Value"))
                    Return strOut
                Else
                    Return strCurVal
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads the next value, then stores it back through SetNextValue. When that reports Changed
    ''' "1" its value is returned, otherwise the value that was read. For example, read "41" and
    ''' stored "42" with Changed "1" return "42". It uses the field strUnqID as the connection key,
    ''' so an entry point must have set it.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsXmlTmp, dsXmlTmp2 As DataSet
        Dim strValMst, strValDet As String
        Try
            dsXmlTmp = New DataSet
            dsXmlTmp2 = New DataSet
            With objSeqGen
                dsXmlTmp = objTTDepr.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsXmlTmp.Tables.Count > 0 Then
                    If dsXmlTmp.Tables(0).Rows.Count > 0 Then
                        strValMst = CStr(dsXmlTmp.Tables(0).Rows(0).Item("Value"))
                        dsXmlTmp2 = objTTDepr.FnXMLToDS(.SetNextValue(strUnqID, strValMst, strPurpose, "", strBrID), "")
                        If dsXmlTmp2.Tables(0).Rows(0).Item("Changed") = "1" Then
                            Return dsXmlTmp2.Tables(0).Rows(0).Item("Value")
                        Else
                            Return strValMst
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Adds a string column when it is missing and writes the value to every row of the first
    ''' table. An empty value leaves the rows as they are, so the column can stay null or keep an
    ''' older value. Column lookup in a DataTable ignores case when no two columns differ only by
    ''' case, so "LSTAPPRVDBY" here and "LstApprvdBy" in the builders name the same column.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Dim intPRowCnt As Integer
        Try
            If Not DSet.Tables(0).Columns.Contains(ItmName) Then
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If
            For intPRowCnt = 0 To DSet.Tables(0).Rows.Count - 1
                If Not ItmVal = "" Then
                    DSet.Tables(0).Rows(intPRowCnt).Item(ItmName) = ItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds a one-row HeaderDetail XML from the menu id, branch, strIGrp, business date, log date
    ''' and user. strIGrp must already hold the group number, which FnBuildMiscTxnHdrDS sets.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String
        Dim dcApproval As DataColumnCollection
        Dim rowMstrRow As DataRow
        Dim strMasterXML As String
        Dim strArrApprovalXML() As String
        Try
            dsApproval = New DataSet
            strArrApprovalXML = New String(2) {}
            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                dcApproval = .Tables(0).Columns
                .Tables(0).TableName = "HeaderDetail"
            End With
            With dcApproval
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
            rowMstrRow = dsApproval.Tables(0).NewRow
            dsApproval.Tables(0).Rows.Add(rowMstrRow)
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
            strMasterXML = objTTDepr.FnDSToXML(dsApproval)
            Return strMasterXML
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The parameter hides the dsOM field and the same object is returned unchanged. Only the
    ''' environment value changes: for N and NC evTASKNAME becomes "HideKeyFlds", because
    ''' strTaskName is Nothing and concatenating Nothing adds no text.
    ''' </summary>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        Dim strTaskName As String = Nothing
        Try
            Dim TblName As String = "INT_tMiscTxnDet"
            If strOPRTN = "N" Or strOPRTN = "NC" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", strTaskName & "HideKeyFlds")
            End If

            Return dsOM
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
