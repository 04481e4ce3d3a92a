Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Xml
Imports WELNONO.FAS.DAL
Imports WELNONO.FAS.BL
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW
Partial Public Class OM_MiscTrans_bulk

    Private objAdds As New DAL_Address
    Private objBSyGen As New WELNONOGEN.clsWELNONOGEN
    Private objDALBSy As New DAL_WELNONO.clsWELNONO
    Private objBL As New BL.BL_MiscTrans_bulk
    Private objDAL As New DAL.DAL_MiscTrans_bulk
    Private objILP As New clsInstLdgrPosting
    ''' <summary>
    ''' Holds the database connections and transactions for this screen. Every call on it is keyed
    ''' by strUnqID, so an entry point must set strUnqID before opening. The same key is then used
    ''' to begin, commit, roll back and close.
    ''' </summary>
    Private objTxn As New DAComCon
    Private objXMLMsg As New TTXMLMessage.clsXMLMessage
    Private objBConfg As New CBS_Config.CBS_Config
    Private objSeqGen As New TTSeqCreator.DAComCon_SeqCreator
    Private objUnAuth As New TTUnAuthorized.TTUnAuthorized
    Private objTTDepr As New TTDeveloper.StrManip
    Private objDrafts As New TTDraft.DAL_Draft
    Private objbr As New BRValidation.ClsBRValidation
    Private objViewReport As New OM_Reports.Report
    Private objReports As New DAL_Reports.DAL_Report
    ''' <summary>
    ''' Working copy of the screen data parsed from the request XML. Nearly every method parses into
    ''' it again, and the public entry points serialize it back as their reply, so it is state
    ''' shared between calls on one instance.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' Entity variables parsed from the same request, such as user, menu, branch and dates. They
    ''' are read with FnRtnEntColValue and changed with FnChngEntColValues before the reply XML is
    ''' rebuilt from them.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim ColnEntVar1() As Collection
    ''' <summary>
    ''' Language used to read message resources. It starts as en-US and is replaced only when
    ''' Fnprint reads evUsrBrwLang; after that, later messages on this instance use that value.
    ''' </summary>
    Dim strLang As String = "en-US"
    ''' <summary>
    ''' FnSetMiscTran and FnSetDraft set this to Y once they begin a transaction. Their Catch blocks
    ''' roll back only when it is Y, and FnSetMiscTran resets it to N at its start.
    ''' </summary>
    Dim strTxnFlg As String
    ''' <summary>
    ''' Key read from TBLCONTROLDEF.HDU_PK_ID by FnSetMiscTran and FnFetchHDU. After a successful GC
    ''' save, FnSetMiscTran passes it to FnDeleteDraft.
    ''' </summary>
    Dim strKeyID As String
    Dim strConn As String
    Dim StrErrMsg As String
    Dim XMLSchema As String
    Dim strMsgs As String
    Dim strScrID As String
    Dim strUsrID As String
    ''' <summary>
    ''' Operation tag read from evOprtnTag. The private helpers branch on this field rather than on
    ''' a parameter, so the entry point must set it before they run.
    ''' </summary>
    Dim strOPRTN As String
    Dim strMnuID As String
    Dim strOptnTypeID As String
    Dim strLogDt As String
    Dim strLogDtTime As String
    ''' <summary>
    ''' Connection key made by joining user id, menu id and the request date-time text. For example,
    ''' user U01 and menu M10 give U01M10 followed by the date-time. It names the connection in
    ''' objTxn and is passed to every data-layer call.
    ''' </summary>
    Dim strUnqID As String
    ''' <summary>
    ''' Name of the header table in dsOM, set to INT_tMiscTxnHdr by the entry points. Helpers such
    ''' as FnFetchDetls, FnSetDraft and Fnprint read it but never set it, so they depend on an entry
    ''' point running first.
    ''' </summary>
    Dim strTNameHdr As String
    Dim strTNameDet As String
    Dim strBrId As String
    Dim strOprBrID As String
    Dim strDispFld As String
    Dim strCyId As String
    ''' <summary>
    ''' FAS transaction rows built by FnBuildFASRecs. FnInitDSForFAS recreates it empty before each
    ''' build, so each row index matches the grid row index.
    ''' </summary>
    Dim DsFas As New DataSet
    Dim strXML As String
    Dim XMLCaption As String
    Dim xmlDoc As New System.Xml.XmlDocument
    Dim strTxnId As String
    Dim StrVchId As String
    ''' <summary>
    ''' Instrument group id of the record being saved. It is a new number for NC and GC and the
    ''' existing FASTxnID otherwise. FnBuildMiscTxnHdrDS sets it; the ledger builders read it, and
    ''' FnSetMiscTran uses it to rewrite the screen key after an insert.
    ''' </summary>
    Dim strIGrp As String
    Dim strBusnsDt As String
    ''' <summary>
    ''' Ledger header and detail tables recreated by FnInitializesDS. FnBuildHdrDS and FnBuildDelXMl
    ''' use them as one-row scratch tables, one pass per grid row.
    ''' </summary>
    Private dsOwnHdr, dsOwnDet As DataSet
    ''' <summary>
    ''' Header and detail tables sent to the miscellaneous-transaction data layer. FnInitializesDS
    ''' creates them, and FnBuildMiscTxnHdrDS and FnBuildMiscTxnDetDS fill them.
    ''' </summary>
    Private dsMiscHdr, dsMiscDet As DataSet
    Private dsFasDet As DataSet
    Dim dsApproval As DataSet
    ''' <summary>
    ''' Highest instrument-group serial that FnBuildMiscTxnDetDS finds before it numbers blank rows.
    ''' FnBuildHdrDS starts its own counter from this value, so FnBuildMiscTxnDetDS must run first.
    ''' </summary>
    Dim intFinVal As Integer
    ''' <summary>
    ''' Screen key in the form IBTNo|FASTxnID|BusnDt, for example 0|1045| followed by the business
    ''' date. It identifies the record in the unauthorized and draft calls and is rebuilt before
    ''' each use.
    ''' </summary>
    Dim strScrMVal As String = ""
    ''' <summary>
    ''' Parent menu id set by the caller. When it is not empty, FnSetUnAuthorize also makes sure an
    ''' unauthorized entry exists under this menu id, storing ParentXML there if one must be
    ''' created.
    ''' </summary>
    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    Dim _ParentXML As String

    ''' <summary>
    ''' Schema passed to every XML parse in this class and copied to objBL. Set it before calling
    ''' any entry point.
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
    ''' Caption copied to objBL before validation and to objILP before each ledger posting call.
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
    ''' <summary>
    ''' Loads data for the screen according to the operation tag. Element 0 of the result is -1 on
    ''' success and 0 otherwise, and element 1 is the rebuilt screen XML. A new entry (N) is
    ''' prefilled with a default GL head and, when an IBT number is given, with the IBT legs; the
    ''' viewing tags go through FnView. On success the XML is parsed again and, for tags other than
    ''' N, record-status values are copied into the entity variables before the reply is rebuilt.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim dsItemDet As DataSet
        Dim strBusnDt, strIBTNo As String
        Dim arrRecStat() As String
        Dim arrValues(2) As String
        Dim arrIBTLegs(2) As String
        Dim arrGLHead(2) As String
        Dim dsRecStat As DataSet
        Try
            ReDim arrRecStat(2)
            dsItemDet = New DataSet
            ' Parsing the request refills dsOM and ColnEntVar; every session value read below
            ' comes from ColnEntVar.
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
            ' The connection opened here is closed in Finally whatever the outcome. Helpers called
            ' below reach it through strUnqID instead of opening their own, except Fnprint and
            ' FnSetDraft, which also call open or close.
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' A blank IBT number is stored as 0. The later comparison with 0 then treats a missing
            ' number as no IBT, and the value also becomes the first part of the screen key.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
            End If
            ' N prepares a new entry. V, M, H, G and U load an existing record through FnView.
            Select Case strOPRTN
                Case "N"
                    ' A new entry has no transaction id yet, and 0 marks that in the returned XML.
                    dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") = "0"
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds")
                    ' Element 0 of -1 means a default GL head was returned for this menu. Its
                    ' first row then supplies TxnType, PrdID and GlHeadID for detail row 0. Any
                    ' other result still returns the screen, but with status 0.
                    arrGLHead = objDAL.FnGetGLHead_BVP(strUnqID, strMnuID)
                    If arrGLHead(0) = "-1" Then
                        dsItemDet = objTTDepr.FnXMLToDS(arrGLHead(1), "")
                        dsItemDet.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("TxnType") = dsItemDet.Tables("ITEMDET").Rows(0)("TxnType")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("PrdID") = dsItemDet.Tables("ITEMDET").Rows(0)("PrdID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("GlHeadID") = dsItemDet.Tables("ITEMDET").Rows(0)("GlHeadID")
                        arrValues(0) = "-1"
                        arrValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        arrValues(0) = "0"
                        arrValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                    ' With an IBT number, key validation runs on the original request. If it
                    ' passes, the legs for that IBT number and business date become the detail
                    ' grid. Either way the status set from the GL head above is replaced. For
                    ' example, IBTNo 0 skips this block and sets -1 even when no GL head was
                    ' found.
                    If dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") <> "0" Then
                        arrValues = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                        If arrValues(0) = "-1" Then
                            strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")
                            strBusnDt = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                            With objDAL
                                arrIBTLegs = .FnIBTMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strIBTNo, strBusnDt)
                                If arrIBTLegs(0) = "-1" Then
                                    dsItemDet = objTTDepr.FnXMLToDS(arrIBTLegs(1), "")
                                    dsItemDet.Tables(0).TableName = "ITEMDET"
                                    ' FASTxnID and BusnDt are dropped from the legs before they
                                    ' are stored in TBLCONTROL.TranDet_GrdXml, so the grid carries
                                    ' only per-row columns.
                                    dsItemDet.Tables(0).Columns.Remove("FASTxnID")
                                    dsItemDet.Tables(0).Columns.Remove("BusnDt")
                                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsItemDet)
                                    arrValues(0) = "-1"
                                    arrValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                Else
                                    arrValues(0) = "0"
                                    arrValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                End If
                            End With
                        End If
                    Else
                        arrValues(0) = "-1"
                        arrValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                ' Tags not listed in this Select leave arrValues with its three unset entries, and
                ' that array is what the method returns.
                Case "V", "M", "H", "G", "U"
                    arrValues = FnView(XMLStr)
            End Select
            ' The helper's XML is parsed back into dsOM and ColnEntVar so the record-status entity
            ' variables can be changed before the reply is rebuilt from them.
            If arrValues(0) = "-1" Then
                objXMLMsg.FuncGetXMLString(arrValues(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                If strOPRTN <> "N" Then
                    dsRecStat = New DataSet
                    ' Record status is looked up by FASTxnID, branch and business date. When
                    ' found, its SendToEdit, LstModBy and LstModDt become evRecModifiedStatus,
                    ' evModifiedBy and evModifiedDate.
                    arrRecStat = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strBrId, strBusnsDt)
                    If arrRecStat(0) = "-1" Then
                        dsRecStat = objTTDepr.FnXMLToDS(arrRecStat(1), "")
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecStat.Tables(0).Rows(0)("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecStat.Tables(0).Rows(0)("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecStat.Tables(0).Rows(0)("LstModDt"))
                    End If
                End If
                arrValues(0) = "-1"
                arrValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            FnFetchFrmDB = arrValues
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Handles a request made after a save. For the save and approval tags, element 0 holds the
    ''' reference number returned by FnFetchASLSRefNo for the FASTxnID, and element 1 holds that
    ''' FASTxnID, instead of the status-and-XML pair the other paths return. Draft and print tags
    ''' are routed as in FnSetToDB, and any other tag returns three unset entries.
    ''' </summary>
    Public Function FnLSASMSG(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim strValue(2) As String
        Dim strArr() As String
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
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
            End If
            strArr = New String(1) {}
            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    ' ToString turns a DBNull FASTxnID into an empty string before it is passed on
                    ' and returned.
                    strValue(0) = objDAL.FnFetchASLSRefNo(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID").ToString, strOprBrID, strBusnsDt)
                    strValue(1) = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID").ToString
                Case "NF", "GF" 'New and Modify Draft
                    strValue = FnSetDraft(XMLStr)
                Case "P"
                    strValue = Fnprint(XMLStr, AllowOverride)
            End Select
            FnLSASMSG = strValue
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Save entry point. It loads the session values and opens the connection, then routes create,
    ''' modify, approve and reject to FnConfirm, drafts to FnSetDraft and print to Fnprint. The
    ''' helpers begin and end their own transactions; this method only closes the connection in
    ''' Finally.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim strValue(2) As String
        Dim strArr() As String
        Try
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            'added for obtaining values from XML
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
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
            End If
            strArr = New String(1) {}
            Select Case strOPRTN
                Case "NC", "MC", "GC", "R" 'Create, Modify and Reject
                    strValue = FnConfirm(XMLStr, AllowOverride)
                ' Approve takes the same route as the tags above. FnConfirm skips record
                ' validation for A and R.
                Case "A" 'Approve
                    strValue = FnConfirm(XMLStr, AllowOverride)
                Case "NF", "GF" 'New and Modify Draft
                    strValue = FnSetDraft(XMLStr)
                Case "P"
                    strValue = Fnprint(XMLStr, AllowOverride)
            End Select
            FnSetToDB = strValue
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Deletes a miscellaneous transaction for tag D inside one ReadCommitted transaction, begun
    ''' right after the connection opens. When the approved check returns -1, the unauthorized
    ''' entries, the master rows and the instrument ledger entries are removed. Otherwise only the
    ''' first two are removed, and only if the send-to-edit check returns -1. Element 0 of the
    ''' result is -1 when every step succeeded.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim arrValues() As String
        Try
            ReDim arrValues(2)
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
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' This key finds the unauthorized entries. The IBT number is not replaced with 0 here,
            ' so a blank one gives a key that starts with |.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""
            Select Case strOPRTN
                Case "D"
                    ' Element 0 of -1 selects the branch that also removes ledger entries. Any
                    ' other value goes on to the send-to-edit check.
                    arrValues(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strOprBrID, strBusnsDt)
                    If arrValues(0) = "-1" Then
                        arrValues = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If arrValues(0) = "-1" Then
                            arrValues = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                            If arrValues(0) = "-1" Then
                                ' FASTxnID is converted with CInt, so a non-numeric id throws and
                                ' the Catch block rolls back.
                                arrValues = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, CInt(dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")), "", "Y")
                                If arrValues(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                    arrValues(1) = StrErrMsg
                                Else
                                    StrErrMsg = arrValues(1)
                                    arrValues(0) = "0"
                                End If
                            End If
                        End If
                    Else
                        ' This branch deletes only when the send-to-edit check returns -1.
                        ' Otherwise message V099 is added, and element 0 keeps the check's value,
                        ' so the transaction is rolled back below.
                        arrValues(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strOprBrID, strBusnsDt)
                        If arrValues(0) = "-1" Then
                            arrValues = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If arrValues(0) = "-1" Then
                                arrValues = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                                If arrValues(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                Else
                                    StrErrMsg = arrValues(1)
                                    arrValues(0) = "0"
                                End If
                            End If
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"), "")
                        End If
                    End If
                    ' Commit only when every step of the chosen branch returned -1. A failure at
                    ' any step leaves another value here.
                    If arrValues(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
            End Select
            ' The reply is always rebuilt from dsOM with the messages gathered so far, replacing
            ' whatever element 1 held.
            arrValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            FnDeleteFrmDB = arrValues
        Catch ex As Exception
            ' Rolling back before rethrowing means a delete that fails partway leaves no partial
            ' changes; Finally still closes the connection.
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Parses the request, reads the operation tag and applies FnSetTaskGrp, then returns status -1
    ''' with the rebuilt XML. It opens no connection.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim dsTmp As DataSet
        Dim arrValues(), arrValues1() As String
        Try
            ReDim arrValues1(2)
            ReDim arrValues(2)
            dsTmp = New DataSet
            arrValues(0) = "-1"
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            dsOM = FnSetTaskGrp(dsOM)
            arrValues(0) = "-1"
            arrValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            FnCallFrmUIEvent = arrValues
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Prefills a blank screen from the session. Branch and currency go on detail row 0, the
    ''' business date becomes both header BusnDt and detail ValueDt, and the operating branch goes
    ''' into TBLCONTROL. The request XML must already contain a first row in each of these tables.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim arrValues(2) As String
        Try
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("TxnCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("ValueDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            arrValues(0) = "-1"
            arrValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            FnInitPage = arrValues
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns list items for the given purpose as dataset XML. The key and value collections are
    ''' passed to FnRtnListItem empty.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Dim colnKeys As Collection
        Dim colnValues As New Collection
        Try
            colnKeys = New Collection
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
            ' dsOM is replaced by the list result, so after this call it no longer holds the
            ' screen data.
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, colnKeys, colnValues)
            FnRtnListItem = objTTDepr.FnDSToXML(dsOM)
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Runs record validation for NC, MC and GC, then FnSetMiscTran. strArr starts at -1, so A and
    ''' R, which skip validation, always go on to the save. Only a validation result of 0 stops the
    ''' save, and in that case the validation array itself becomes the reply.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim strArr(2) As String
        Try
            strArr(0) = "-1"
            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                strArr = objBL.FnRecordValdtion(strUnqID, XMLStr)
            End If
            If strArr(0) <> "0" Then
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                    strArr = FnSetMiscTran(XMLStr, AllowOverride)
                End If
            End If
            FnConfirm = strArr
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Main save for NC, GC, MC, A and R. It splits the screen into a master copy and the detail
    ''' grid, stamps approval fields, and builds header, detail and ledger XML. Then, in one
    ''' ReadCommitted transaction, it calls the data layer for the tag, passes the ledger XML to
    ''' FnInsertInstLdgrEntry and, when FnChkApprv returns -1, stores an unauthorized entry. It
    ''' commits when the final status is -1, rolls back otherwise, and returns that status with the
    ''' rebuilt screen XML.
    ''' </summary>
    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) ''No Draft, Direct Insert
        Dim dsTranMst, dsTranDet As DataSet
        Dim arrds() As String
        Dim DelRowXML, strLdgrDelXML As String
        Dim strMiscHdr, strLdgrXML, strMiscDet As String
        Dim strFASHdr As String
        Dim arrVals() As String
        Dim strErrCode As String
        Dim arrVal() As String
        Dim strPreAdvID As String
        Dim strFASDet As String
        Try
            ' N means no transaction has begun yet, so an exception thrown while the XML is built
            ' does not attempt a rollback.
            strTxnFlg = "N"
            dsTranMst = New DataSet
            dsTranDet = New DataSet
            ReDim arrVals(2)
            ReDim arrVal(2)
            ReDim arrds(2)
            strFASHdr = ""
            strFASDet = ""
            ' Parsed again so that dsOM and ColnEntVar match this request before the copies below
            ' are taken.
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strTxnId = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            StrVchId = ""

            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""
            ' dsTranMst copies the whole screen and then drops the detail, control,
            ' control-definition and task tables, leaving the header as Tables(0). Every builder
            ' below reads Tables(0).Rows(0) as the header. The grid rows come from the XML in
            ' TBLCONTROL.TranDet_GrdXml.
            dsTranMst = dsOM.Copy
            dsTranDet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml"), "")

            dsTranMst.Tables.Remove("INT_tMiscTxnDet")
            dsTranMst.Tables.Remove("TBLCONTROLDEF")
            dsTranMst.Tables.Remove("TBLCONTROL")
            dsTranMst.Tables.Remove("TBLOMTASK")
            If strOPRTN = "NC" Or strOPRTN = "GC" Then 'New
                ' Element 0 of 0 takes the express-approval path. A new record is then stamped as
                ' approved by Auto and FAS records are built at once; any other result leaves it
                ' with Approve N and SendToEdit Y.
                arrds = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If arrds(0) = "0" Then ''Express Approve
                    ' ADO.NET matches column names without regard to case, so the upper-case names
                    ' written here are later read as LstApprvdBy, Approve and so on.
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                    FnAssignToDS(dsTranMst, "APPROVE", "Y")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")
                    ' FnInitDSForFAS and FnInitFASDS each recreate their table empty. Each must
                    ' run immediately before its matching builder.
                    FnInitDSForFAS()
                    strFASHdr = FnBuildFASRecs(dsTranMst, dsTranDet)
                    FnInitFASDS()
                    strFASDet = FnBuildFASDet(dsTranMst, dsTranDet)
                Else
                    ' FnAssignToDS skips empty values, so these two calls only make sure the
                    ' columns exist. A newly added column stays DBNull.
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsTranMst, "APPROVE", "N")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")
                End If
                FnAssignToDS(dsTranMst, "CRTDBY", strUsrID)
                FnAssignToDS(dsTranMst, "CRTDDT", strLogDtTime)
            ElseIf strOPRTN = "MC" Then
                ' A modification always goes back to Approve N and SendToEdit Y, and no FAS
                ' records are built for it.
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
                ' Approval stamps the approver and builds the FAS records, the same way an
                ' express-approved new record does.
                FnInitDSForFAS()
                strFASHdr = FnBuildFASRecs(dsTranMst, dsTranDet)
                FnInitFASDS()
                strFASDet = FnBuildFASDet(dsTranMst, dsTranDet)
            End If
            ' Order matters here. FnInitializesDS recreates the four tables, and the header
            ' builder sets strIGrp. The detail builder numbers rows, writes transaction ids into
            ' the grid and sets intFinVal. The ledger builder then reads strIGrp, intFinVal and
            ' the detail TxnIDs by row index.
            FnInitializesDS() ''Sets DS Format
            strMiscHdr = FnBuildMiscTxnHdrDS(dsTranMst, dsTranDet)
            strMiscDet = FnBuildMiscTxnDetDS(dsTranMst, dsTranDet)
            strLdgrXML = FnBuildHdrDS(dsTranMst, dsTranDet)

            ' For new records the transaction begins only after all XML is built, so the lookups
            ' and number generation above run outside it.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                arrVals = objDAL.FnInsertMiscTran(strUnqID, strMiscHdr, strMiscDet, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)
                If arrVals(0) = "-1" Then
                    If strOPRTN = "NC" Then
                        FnInsertOffiNoteAttch(strMiscHdr, strMnuID, AllowOverride) 'For Officer Note
                    End If
                    ' After the insert, the screen key and FASTxnID switch to the new group id.
                    ' The unauthorized entry and the returned screen then refer to the saved
                    ' record; for example, IBTNo 0 and group 1045 give 0|1045| followed by BusnDt.
                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & strIGrp & "|" & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                    dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") = strIGrp
                    ' Every grid row is marked U in the returned grid. The grid also carries the
                    ' serials and transaction ids that the detail builder filled in.
                    FnAssignToDS(dsTranDet, "GrdRecStatus", "U")
                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    StrErrMsg = arrVals(1)
                    ' Message P023 takes the new group id as its parameter.
                    strMsgs = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs, "")
                    objILP.ScrXmlCaption = XMLCaption
                    ' Ledger rows are passed with type MT and no delete XML. The FAS header and
                    ' detail strings are empty unless approval was automatic.
                    arrVals = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    ' For GC, the draft is deleted after a successful ledger call. A result of 0
                    ' from the delete adds P027 and keeps status 0, which leads to a rollback
                    ' below.
                    If strOPRTN = "GC" And arrVals(0) = "-1" Then
                        arrVals = objDrafts.FnDeleteDraft(strUnqID, strKeyID) 'draft delete
                        If arrVals(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                        Else
                            arrVals(1) = StrErrMsg
                        End If
                    ElseIf arrVals(0) <> "-1" Then
                        StrErrMsg = arrVals(1)
                    End If
                Else
                    StrErrMsg = arrVals(1)
                End If
            ElseIf strOPRTN = "MC" Then 'Modify-Delete+Add
                ' Rows removed from the grid arrive as XML fragments. Wrapped in NewDataSet, they
                ' become the delete list for the data layer and, through FnBuildDelXMl, ledger
                ' rows marked WH.
                If dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows") = "" Then
                    DelRowXML = ""
                    strLdgrDelXML = ""
                Else
                    DelRowXML = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows") & "</NewDataSet>"
                    strLdgrDelXML = FnBuildDelXMl(dsTranMst, objTTDepr.FnXMLToDS(DelRowXML, ""))
                End If
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ' The deleted-row XML is passed along with the current header and detail, so one
                ' call receives both the remaining rows and the removed ones.
                arrVals = objDAL.FnModifyMiscTran(strUnqID, strMiscHdr, strMiscDet, DelRowXML, strMnuID, strOPRTN, strLang, Xmlstr)
                If arrVals(0) = "-1" Then
                    StrErrMsg = arrVals(1)
                    If strOPRTN = "MC" Then
                        FnInsertOffiNoteAttch(strMiscHdr, strMnuID, AllowOverride) 'For Officer Note
                    End If
                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    objILP.ScrXmlCaption = XMLCaption
                    arrVals = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, strLdgrDelXML, strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    If arrVals(0) <> "-1" Then
                        StrErrMsg = arrVals(1)
                    End If
                Else
                    StrErrMsg = arrVals(1)
                End If
            ElseIf strOPRTN = "R" Then 'Reject
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ' Reject first calls FnReject, and only on -1 does the data-layer reject run. If
                ' FnReject returns anything else, arrVals still holds its unset entries, so the
                ' final status check rolls back.
                arrVal = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If arrVal(0) = "-1" Then
                    arrVals = objDAL.FnRejectMiscTran(strUnqID, strMiscHdr, strMiscDet, "", strMnuID, strOPRTN, strLang, Xmlstr)
                    StrErrMsg = arrVals(1)
                End If
            ElseIf strOPRTN = "A" Then 'Approve
                strMsgs = ""
                DelRowXML = ""
                With objUnAuth
                    objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    strTxnFlg = "Y"
                    ' FnApprove has its own codes. 1 lets the approval continue; 2 is reported as
                    ' P014 but treated as success with status -1. 3, 4 and 5 map to P007, V040 and
                    ' P008, and their status is not -1, so they roll back.
                    arrVals = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)
                    If arrVals(0) = "1" Then
                        If strOPRTN = "A" Then
                            FnInsertOffiNoteAttch(strMiscHdr, strMnuID, AllowOverride) 'For Officer Note
                        End If
                        arrVals = objDAL.FnApproveMiscTran(strUnqID, strMiscHdr, strMiscDet, DelRowXML, strMnuID, strOPRTN, strLang, Xmlstr)
                        If arrVals(0) = "-1" Then
                            StrErrMsg = arrVals(1)
                            objILP.ScrXmlCaption = XMLCaption
                            arrVals = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                            If strOPRTN = "A" And arrVals(0) = "-1" Then
                                ' The header's preadvpay value is passed to the pre-advance
                                ' payment step, which runs only after the ledger call returned -1.
                                strPreAdvID = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("preadvpay")
                                arrVals = objDAL.FnPreAdvancePayement(strUnqID, strMiscHdr, strMiscDet, strOPRTN, strPreAdvID)
                            End If
                        End If
                        If arrVals(0) = "-1" Then
                            strMsgs = ""
                            ' A non-zero third element becomes message P042 with that value as its
                            ' parameter. It is appended only when a status code is set below.
                            If arrVals(2) <> "0" Then
                                strMsgs = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(arrVals(2).ToString, objTTDepr.FNReadResource("P042", strLang, "MSG"))
                            End If
                            ' Once approval is applied, FnDeleteUnAuth removes the unauthorized
                            ' entry. P003 reports success and E002 failure; a failed removal
                            ' leaves a status other than -1, so the work is rolled back.
                            arrVals = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                            If arrVals(0) = "-1" Then
                                strErrCode = "P003"
                            Else
                                strErrCode = "E002"
                            End If
                        Else
                            StrErrMsg = arrVals(1)
                        End If
                    Else
                        If arrVals(0) = "2" Then
                            strErrCode = "P014"
                            arrVals(0) = "-1"
                        ElseIf arrVals(0) = "3" Then
                            strErrCode = "P007"
                        ElseIf arrVals(0) = "4" Then
                            strErrCode = "V040"
                        ElseIf arrVals(0) = "5" Then
                            strErrCode = "P008"
                        End If
                    End If
                End With
                ' strErrCode is not assigned on some paths. VB compares an unassigned string as
                ' equal to an empty one, so in that case no message is added.
                If strErrCode <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strErrCode, "PROCESS", objTTDepr.FNReadResource(strErrCode, strLang, "MSG"), "")
                    If strMsgs <> "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                    End If
                End If
            End If
            ' After a successful create or modify, the approval setting is checked again. A result
            ' of -1 stores the full screen XML as an unauthorized entry; any other result is
            ' treated as success without one.
            If arrVals(0) = "-1" And (strOPRTN = "NC" Or strOPRTN = "GC" Or strOPRTN = "MC") Then
                arrVals = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If arrVals(0) = "-1" Then
                    ' ModDt receives the log date-time and ModBy the user id, matching the
                    ' parameter order of FnSetUnAuthorize.
                    arrVals = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)
                    If arrVals(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    arrVals(0) = "-1"
                End If
            End If
            ' The transaction is ended here in both outcomes. arrVal is reused for the reply,
            ' overwriting whatever the reject step put in it.
            If arrVals(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                arrVal(0) = "-1"
                arrVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                arrVal(0) = "0"
                arrVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            FnSetMiscTran = arrVal
        Catch ex As Exception
            ' Roll back only if a transaction was begun. A failure while the XML is being built
            ' has none.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds the one-row MiscTxnHdr XML for the data layer and sets strIGrp. NC and GC get a new
    ''' number from the IGRP series for the branch; MC, A and R reuse the master's FASTxnID.
    ''' InsGrpID and FASTxnID both receive that group id. Which approval columns are copied depends
    ''' on the tag, and those not copied stay DBNull. FnInitMiscHdrDS must have run first.
    ''' </summary>
    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim drHRow As DataRow
        Dim dsKeyDet, dsOdataSet As DataSet
        Try
            dsOdataSet = New DataSet
            dsKeyDet = New DataSet
            drHRow = dsMiscHdr.Tables("MiscTxnHdr").NewRow
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(drHRow)
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strTxnId = ""
                strIGrp = FnSetAutoNum("IGRP", strBrId)
            Else
                If strOPRTN = "MC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                    dsKeyDet = objDAL.FnFetchKeyDet(strUnqID, dsTranMst.Tables(0).Rows(0)("FASTxnID"))
                    strTxnId = ""
                    strIGrp = dsTranMst.Tables(0).Rows(0)("FASTxnID")
                End If
            End If
            With dsMiscHdr.Tables(0).Rows(0)
                .Item("OprBrID") = strBrId
                .Item("IBTNo") = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")
                .Item("InsGrpID") = strIGrp
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0)("IsRvrsl")
                .Item("JVNo") = ""
                .Item("FASTxnID") = strIGrp
                .Item("TxnID") = ""
                .Item("Attach") = dsTranMst.Tables(0).Rows(0)("Attach")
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
                    .Item("Reject") = "Y"
                End If
            End With
            dsMiscHdr.DataSetName = "NewDataSet"
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            FnBuildMiscTxnHdrDS = objTTDepr.FnXMLInAttrFrmt(dsMiscHdr)
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Builds MiscTxnDet XML with one row per grid row, in grid order. New serials and transaction
    ''' ids are written back into the grid, so later steps and the returned screen see them.
    ''' Operation ids come from a lookup by product and side; option data comes from the
    ''' business-operation lookup. It also sets intFinVal for FnBuildHdrDS.
    ''' </summary>
    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim drDetRow As DataRow
        Dim intRow As Integer
        Dim intLastSlNo As Integer
        Dim intCount As Integer
        Dim strPrdID, strGLHeadId, strOprID, strPrdType, strTxnType As String
        Dim dsOprtnTbl, dsOptnTbl As DataSet
        Dim dsDelRows As DataSet

        Try
            dsOptnTbl = New DataSet
            dsOprtnTbl = New DataSet
            dsDelRows = New DataSet


            ' The highest serial is taken over both current and deleted rows, so a new row never
            ' reuses a deleted row's number. For example, grid serials 1, 3 and blank with a
            ' deleted row 4 give a maximum of 4, and the blank row gets 5.
            intLastSlNo = 0
            For intRow = 0 To dsTranDet.Tables(0).Rows.Count - 1
                If Trim(dsTranDet.Tables(0).Rows(intRow).Item("TxnInsGrpSlNo")) <> "" Then
                    If CInt(dsTranDet.Tables(0).Rows(intRow).Item("TxnInsGrpSlNo")) > intLastSlNo Then
                        intLastSlNo = dsTranDet.Tables(0).Rows(intRow).Item("TxnInsGrpSlNo")
                    End If
                End If
            Next
            intRow = 0
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows")) <> "" Then
                dsDelRows = objTTDepr.FnXMLToDS("<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows") & "</NewDataSet>", "")
                For intRow = 0 To dsDelRows.Tables(0).Rows.Count - 1
                    If CInt(dsDelRows.Tables(0).Rows(intRow).Item("TxnInsGrpSlNo")) > intLastSlNo Then
                        intLastSlNo = dsDelRows.Tables(0).Rows(intRow).Item("TxnInsGrpSlNo")
                    End If
                Next
            End If
            ' intFinVal keeps the maximum found before numbering (4 in that example), not the last
            ' number handed out.
            intFinVal = intLastSlNo
            For intCount = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drDetRow = dsMiscDet.Tables("MiscTxnDet").NewRow
                dsMiscDet.Tables("MiscTxnDet").Rows.Add(drDetRow)
                strPrdID = CStr(dsTranDet.Tables(0).Rows(intCount)("PrdID"))
                strGLHeadId = CStr(dsTranDet.Tables(0).Rows(intCount)("GLHeadID"))
                strTxnType = CStr(dsTranDet.Tables(0).Rows(intCount)("TxnType"))
                strOptnTypeID = CStr(dsTranDet.Tables(0).Rows(intCount)("OptnTypeID"))
                ' A BOID is honoured only on the first row. When present, it becomes the operation
                ' id, and the MISCTRANCR lookup still runs to get the product type. Otherwise the
                ' side comes from TxnType: exactly Credit uses MISCTRANCR, and anything else uses
                ' MISCTRANDR.
                If intCount = 0 Then
                    If Trim(dsTranDet.Tables(0).Rows(intCount).Item("BOID")) <> "" Then
                        strOprID = dsTranDet.Tables(0).Rows(intCount).Item("BOID")
                        dsOprtnTbl = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                    Else
                        If dsTranDet.Tables(0).Rows(intCount)("TxnType") = "Credit" Then
                            dsOprtnTbl = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                            strOprID = dsOprtnTbl.Tables(0).Rows(0)("OprtnId")
                        Else
                            dsOprtnTbl = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
                            strOprID = dsOprtnTbl.Tables(0).Rows(0)("OprtnId")
                        End If
                    End If
                Else
                    If dsTranDet.Tables(0).Rows(intCount)("TxnType") = "Credit" Then
                        dsOprtnTbl = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                        strOprID = dsOprtnTbl.Tables(0).Rows(0)("OprtnId")
                    Else
                        dsOprtnTbl = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
                        strOprID = dsOprtnTbl.Tables(0).Rows(0)("OprtnId")
                    End If
                End If
                ' The product type comes from the second table of the last lookup. It selects the
                ' number series for new transaction ids.
                strPrdType = dsOprtnTbl.Tables(1).Rows(0)("PrdType")
                ' Business-operation details are looked up by product, GL head, side (D or C),
                ' operation id and option type id. The first returned row supplies OptnType and
                ' OptnId.
                dsOptnTbl = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGLHeadId, IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)
                With dsMiscDet.Tables(0).Rows(intCount)
                    If Trim(dsTranDet.Tables(0).Rows(intCount)("TxnInsGrpSlNo")) = "" Then
                        .Item("TxnInsGrpSlNo") = intLastSlNo + 1
                        dsTranDet.Tables(0).Rows(intCount)("TxnInsGrpSlNo") = intLastSlNo + 1
                        intLastSlNo = intLastSlNo + 1
                    Else
                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(intCount)("TxnInsGrpSlNo")
                    End If
                    ' A blank transaction id gets a new number from the series named by the
                    ' product type plus TXN, for example BRSTXN for product type BRS. The number
                    ' is also written back to the grid's TxnIDHdr.
                    If Trim(dsTranDet.Tables(0).Rows(intCount)("TxnIDHdr")) = "" Then
                        dsTranDet.Tables(0).Rows(intCount)("TxnIDHdr") = FnSetAutoNum(strPrdType & "TXN", strBrId)
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(intCount)("TxnIDHdr")
                    Else
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(intCount)("TxnIDHdr")
                    End If
                    .Item("BrId") = dsTranDet.Tables(0).Rows(intCount)("BrID")
                    .Item("PrdId") = dsTranDet.Tables(0).Rows(intCount)("PrdID")
                    .Item("AcctId") = dsTranDet.Tables(0).Rows(intCount)("AcctID")
                    .Item("GlHeadId") = dsTranDet.Tables(0).Rows(intCount)("GlHeadID")
                    If dsTranDet.Tables(0).Rows(intCount)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                    Else
                        .Item("OprType") = "MISCTRANDR"
                    End If
                    .Item("OprID") = strOprID
                    .Item("OptnType") = dsOptnTbl.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intCount)("OptnTypeID")
                    .Item("OptnID") = dsOptnTbl.Tables(0).Rows(0)("OptnId")
                    ' Debit maps to D with the DrAmt value; every other TxnType maps to C with
                    ' CrAmt.
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(intCount)("TxnType") = "Debit", "D", "C")
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(intCount)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intCount)("DrAmt"), dsTranDet.Tables(0).Rows(intCount)("CrAmt"))
                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(intCount)("TxnCyID")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(intCount)("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intCount)("Narration")
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    .Item("EMICHG") = dsTranDet.Tables(0).Rows(intCount)("CBOEMI")
                    ' A new create marks every row NI; other tags pass on the grid's own status.
                    If strOPRTN = "NC" Then
                        .Item("GrdRecStatus") = "NI"
                    Else
                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(intCount)("GrdRecStatus")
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
    ''' Builds the instrument ledger XML. Each grid row becomes one Ledger element holding a
    ''' NewDataSet with one HeaderLdgr row and one DetailLdgr row, and these are concatenated in
    ''' grid order. It relies on FnBuildMiscTxnDetDS having run, for the TxnID at each row index,
    ''' strIGrp and intFinVal.
    ''' </summary>
    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim drOwnHRow As DataRow
        Dim drOwnDRow As DataRow
        Dim intCount As Integer
        Dim intCntr As Integer
        Dim dsOptnTbl, dsCreOprTbl, dsDebOprTbl, dsCrOprnID, dsDrOprnID As DataSet
        Dim strLdgrXML, strPrdID, strGLHeadID, strTxnType, strPrdType, strOprID As String
        Dim intLastSlNo As Integer
        Try
            intCntr = 0
            dsDebOprTbl = New DataSet
            dsCreOprTbl = New DataSet
            dsCrOprnID = New DataSet
            dsDrOprnID = New DataSet
            dsOptnTbl = New DataSet

            intLastSlNo = intFinVal
            ' BRDID is added to the detail table here. FnBuildDelXMl, which later works on the
            ' same table, therefore finds the column already present.
            dsOwnDet.Tables("DetailLdgr").Columns.Add("BRDID", System.Type.GetType("System.String"))

            For intCount = 0 To dsTranDet.Tables(0).Rows.Count - 1

                ' Each pass adds a row at index 0 (intCntr stays 0) and removes it at the end.
                ' Each serialized fragment therefore holds exactly one header row and one detail
                ' row.
                drOwnHRow = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drOwnHRow)

                ' Both product-side lookups and both generic operation lookups run for every row.
                ' The product lookups give OprID and the product type; the generic ones give the
                ' contra operation id.
                dsCreOprTbl = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(intCount)("PrdID"))
                dsDebOprTbl = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(intCount)("PrdID"))

                dsCrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsDrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")

                strPrdType = dsCreOprTbl.Tables(1).Rows(0)("PrdType")

                With dsOwnHdr.Tables(0).Rows(intCntr)

                    .Item("BrID") = dsTranDet.Tables(0).Rows(intCount)("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intCount)("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intCount)("AcctID")
                    .Item("OprBrID") = strBrId
                    ' TxnID is taken from the detail row at the same index, so dsMiscDet must
                    ' still hold one row per grid row, in grid order.
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(intCount)("TxnID")
                    .Item("FASTxnID") = strIGrp
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    .Item("TTNDAcctlsas") = dsTranDet.Tables(0).Rows(intCount)("TTNDAcctlsas")
                    If dsTranDet.Tables(0).Rows(intCount)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(intCount).Item("BOID")) = "" Then
                            .Item("OprID") = dsCreOprTbl.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intCount).Item("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(intCount).Item("BOID")) = "" Then
                            .Item("OprID") = dsDebOprTbl.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intCount).Item("BOID")
                        End If
                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0)("IsRvrsl")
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
                        ' In a modification, rows that are new in the grid (MI or NI) become
                        ' inserts and all others updates. CrtdDt and CrtdBy end up as the modify
                        ' stamp for every row, because they are assigned again after the If.
                        If dsTranDet.Tables(0).Rows(intCount)("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intCount)("GrdRecStatus") = "NI" Then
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
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intCount)("TxnCyID")
                    ' HdrUnqID 1, 2 and so on pairs each header with its detail row; the same
                    ' number is written to the detail below.
                    .Item("HdrUnqID") = intCount + 1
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
                ' GetTagValue is asked for the NewDataSet content of the serialized header, which
                ' is placed inside a new Ledger and NewDataSet. The detail is appended and both
                ' elements are closed further down. With two rows the result is
                ' <Ledger><NewDataSet>H1 D1</NewDataSet></Ledger><Ledger><NewDataSet>H2
                ' D2</NewDataSet></Ledger>.
                strLdgrXML = strLdgrXML & "<Ledger>" & "<NewDataSet>" & TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")

                drOwnDRow = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drOwnDRow)
                strPrdID = CStr(dsTranDet.Tables(0).Rows(intCount)("PrdID"))
                strGLHeadID = CStr(dsTranDet.Tables(0).Rows(intCount)("GLHeadID"))
                strTxnType = CStr(dsTranDet.Tables(0).Rows(intCount)("TxnType"))
                strOptnTypeID = CStr(dsTranDet.Tables(0).Rows(intCount)("OptnTypeID"))
                ' The operation id chosen for the header, either the lookup result or BOID, is
                ' reused for the option lookup of the detail row.
                strOprID = CStr(dsOwnHdr.Tables(0).Rows(intCntr)("OprID"))
                dsOptnTbl = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGLHeadID, IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)
                With dsOwnDet.Tables(0).Rows(intCntr)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsOptnTbl.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intCount)("OptnTypeID")
                    .Item("OptnName") = dsOptnTbl.Tables(0).Rows(0)("OptnName")
                    .Item("OptnID") = dsTranDet.Tables(0).Rows(intCount)("GLHeadID")
                    .Item("SetlmntID") = dsOptnTbl.Tables(1).Rows(0)("SetlmntId")
                    .Item("SetlmntOptnName") = dsOptnTbl.Tables(1).Rows(0)("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intCount)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intCount)("DrAmt"), dsTranDet.Tables(0).Rows(intCount)("CrAmt"))
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(intCount)("TxnID")
                    .Item("FASTxnID") = strIGrp
                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        .Item("GrdRecStatus") = "I"
                    ElseIf strOPRTN = "MC" Then
                        If dsTranDet.Tables(0).Rows(intCount)("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intCount)("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If
                    End If
                    .Item("TokenNo") = 0
                    ' Only rows of product type BRS whose grid status is MI or NI get a BRDID,
                    ' taken from the BRS series for the branch.
                    If strPrdType = "BRS" Then
                        If dsTranDet.Tables(0).Rows(intCount)("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intCount)("GrdRecStatus") = "NI" Then
                            .Item("BRDID") = FnSetAutoNum(strPrdType, strBrId)
                        End If
                    End If
                    ' The contra operation is normally the generic id of the opposite side. When
                    ' the first grid row carries a BOID, rows after the first use that BOID
                    ' instead. For example, a first row of Credit with BOID X gives row 0 the
                    ' MISCTRANDR id and rows 1 onward X.
                    If Trim(dsTranDet.Tables(0).Rows(0)("BOID")) <> "" Then
                        If intCount <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0)("BOID")
                        Else
                            If strTxnType = "Credit" Then
                                .Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0)("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0)("OprtnId")
                            End If
                        End If
                    Else
                        If strTxnType = "Credit" Then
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
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(intCount)("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intCount)("Narration")

                    .Item("HdrUnqID") = intCount + 1
                    ' A serial that equals a single space gets the next number after intFinVal.
                    ' Any other value keeps the serial already in the grid, which
                    ' FnBuildMiscTxnDetDS has already filled for blank rows.
                    If dsTranDet.Tables(0).Rows(intCount)("TxnInsGrpSlNo") = " " Then
                        .Item("InsGrpSlNo") = intLastSlNo + 1
                        intLastSlNo = intLastSlNo + 1
                    Else
                        .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intCount)("TxnInsGrpSlNo")
                    End If
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType
                    .Item("TxnType") = IIf(strTxnType = "Debit", "D", "C")
                End With
                dsOwnDet.DataSetName = "NewDataSet"
                strLdgrXML = strLdgrXML & TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet") & "</NewDataSet>" & "</Ledger>"

                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next
            FnBuildHdrDS = strLdgrXML
            FnBuildHdrDS = FnBuildHdrDS
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds ledger XML in the same Ledger/NewDataSet shape as FnBuildHdrDS, but for rows removed
    ''' from the grid, with status WH on header and detail. It reuses dsOwnHdr and dsOwnDet, so it
    ''' must run after FnInitializesDS. The deleted rows must carry the grid columns read here,
    ''' including TxnIDHdr and TxnInsGrpSlNo. With no deleted rows it returns Nothing.
    ''' </summary>
    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim drOwnHRow As DataRow
        Dim drOwnDRow As DataRow
        Dim intCount As Integer
        Dim intCntr As Integer
        Dim strPrdType As String
        Dim dsCreOprTbl, dsDebOprTbl, dsCrOprnID, dsDrOprnID As DataSet
        Dim strLdgrDelXML, strPrdID, strGLHeadID, strTxnType, strOprID As String
        Dim dsOptnTbl As DataSet
        Try
            intCntr = 0
            dsDebOprTbl = New DataSet
            dsCreOprTbl = New DataSet
            dsCrOprnID = New DataSet
            dsDrOprnID = New DataSet
            dsOptnTbl = New DataSet
            For intCount = 0 To dsTranDet.Tables(0).Rows.Count - 1

                drOwnHRow = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drOwnHRow)

                dsCreOprTbl = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(intCount)("PrdID"))
                dsDebOprTbl = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(intCount)("PrdID"))

                dsCrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsDrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")

                strPrdType = dsCreOprTbl.Tables(1).Rows(0)("PrdType")
                With dsOwnHdr.Tables(0).Rows(intCntr)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(intCount)("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intCount)("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intCount)("AcctID")
                    .Item("OprBrID") = strBrId
                    ' Stored ids are kept: the transaction id comes from the deleted row's
                    ' TxnIDHdr and FASTxnID from the master, while InsGrpID takes strIGrp.
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intCount)("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    If dsTranDet.Tables(0).Rows(intCount)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(intCount).Item("BOID")) = "" Then
                            .Item("OprID") = dsCreOprTbl.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intCount).Item("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(intCount).Item("BOID")) = "" Then
                            .Item("OprID") = dsDebOprTbl.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intCount).Item("BOID")
                        End If
                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                    .Item("GrdRecStatus") = "WH"
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intCount)("TxnCyID")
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
                strLdgrDelXML = strLdgrDelXML & "<Ledger>" & "<NewDataSet>" & TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")

                drOwnDRow = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drOwnDRow)
                strPrdID = CStr(dsTranDet.Tables(0).Rows(intCount)("PrdID"))
                strGLHeadID = CStr(dsTranDet.Tables(0).Rows(intCount)("GLHeadID"))
                strTxnType = CStr(dsTranDet.Tables(0).Rows(intCount)("TxnType"))
                strOptnTypeID = CStr(dsTranDet.Tables(0).Rows(intCount)("OptnTypeID"))
                strOprID = CStr(dsOwnHdr.Tables(0).Rows(intCntr)("OprID"))
                dsOptnTbl = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGLHeadID, IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)

                With dsOwnDet.Tables(0).Rows(intCntr)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsOptnTbl.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intCount)("OptnTypeID")
                    .Item("OptnName") = dsOptnTbl.Tables(0).Rows(0)("OptnName")
                    ' Here OptnID comes from the option lookup result, whereas FnBuildHdrDS writes
                    ' the grid's GLHeadID into the same field.
                    .Item("OptnID") = dsOptnTbl.Tables(0).Rows(0)("OptnId")
                    .Item("SetlmntID") = dsOptnTbl.Tables(1).Rows(0)("SetlmntId")
                    .Item("SetlmntOptnName") = dsOptnTbl.Tables(1).Rows(0)("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intCount)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intCount)("DrAmt"), dsTranDet.Tables(0).Rows(intCount)("CrAmt"))
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intCount)("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")
                    .Item("GrdRecStatus") = "WH"
                    .Item("TokenNo") = 0

                    If Trim(dsTranDet.Tables(0).Rows(0)("BOID")) <> "" Then
                        If intCount <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0)("BOID")
                        Else
                            If strTxnType = "Credit" Then
                                .Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0)("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0)("OprtnId")
                            End If
                        End If
                    Else
                        If strTxnType = "Credit" Then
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
                    ' Deleted rows get an empty value date and HdrUnqID, and their serial is the
                    ' row's original TxnInsGrpSlNo.
                    .Item("ValueDt") = ""
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intCount)("Narration")
                    .Item("HdrUnqID") = ""
                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intCount)("TxnInsGrpSlNo")
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType
                End With
                dsOwnDet.DataSetName = "NewDataSet"
                strLdgrDelXML = strLdgrDelXML & TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet") & "</NewDataSet>" & "</Ledger>"

                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next
            FnBuildDelXMl = strLdgrDelXML
            FnBuildDelXMl = FnBuildDelXMl
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns a new dataset with the same schema as dsTranDet that holds only rows whose TxnType
    ''' equals strFilterTyp, for example Credit. The schema is copied through its XML form so the
    ''' result starts empty. Rows are added with LoadDataRow without accepting changes, so they stay
    ''' in the Added state.
    ''' </summary>
    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet
        Dim i As Integer
        Dim dsTmpTranDet As DataSet
        Dim dsTmpTranFill As DataSet
        Dim dtTmpTranFill As DataTable
        Dim objArr() As Object
        Dim drFoundRows() As Object
        dsTmpTranFill = New DataSet
        dsTmpTranDet = New DataSet
        dtTmpTranFill = New DataTable
        Dim drTmpTranFill As DataRow = dtTmpTranFill.NewRow
        dsTmpTranDet = dsTranDet.Copy()
        'SCHEMA
        Dim strTranDetStruct As String
        strTranDetStruct = dsTmpTranDet.GetXmlSchema.ToString
        Dim objTranDetStruct As New System.IO.StringReader(strTranDetStruct)
        dsTmpTranFill.ReadXmlSchema(objTranDetStruct)
        If dsTmpTranDet.Tables(0).DefaultView.Count <> 0 Then
            dtTmpTranFill = dsTmpTranDet.Tables(0).Copy
        End If
        drFoundRows = dsTmpTranDet.Tables(0).Select("TxnType = '" & strFilterTyp & "'")
        For i = 0 To drFoundRows.Length - 1
            objArr = drFoundRows(i).ItemArray
            dsTmpTranFill.Tables(0).LoadDataRow(objArr, False)
        Next
        Return dsTmpTranFill
    End Function
    ''' <summary>
    ''' Recreates the Misc header, Misc detail and both ledger tables empty. It is called once per
    ''' save, so rows from an earlier save on this instance do not carry over.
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
    ''' Ledger header layout. The table is created as Table and then renamed, so it serializes as
    ''' HeaderLdgr. Every column is a string.
    ''' </summary>
    Private Function FnInitOwnHdrDS()
        Try
            Dim colmDS As DataColumnCollection
            dsOwnHdr = New DataSet
            dsOwnHdr.Tables.Add("Table")
            dsOwnHdr.Tables(0).TableName = "HeaderLdgr"
            colmDS = dsOwnHdr.Tables(0).Columns
            With colmDS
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
    ''' <summary>
    ''' Ledger detail layout. Every column is a string except TokenNo, an Int32, which the builders
    ''' fill with 0. BRDID is added later by FnBuildHdrDS.
    ''' </summary>
    Private Function FnInitOwnDetlDS()
        Try
            Dim colmDS As DataColumnCollection
            dsOwnDet = New DataSet
            dsOwnDet.Tables.Add("DetailLdgr")
            colmDS = dsOwnDet.Tables(0).Columns
            With colmDS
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
    ''' <summary>
    ''' Layout of the header sent to the miscellaneous-transaction data layer. Every column is a
    ''' string, and one row is filled per save.
    ''' </summary>
    Private Function FnInitMiscHdrDS()
        Try
            Dim colmDS As DataColumnCollection
            dsMiscHdr = New DataSet
            dsMiscHdr.Tables.Add("Table")
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            colmDS = dsMiscHdr.Tables(0).Columns
            With colmDS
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
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Detail layout sent to the same data layer: string columns, one row per grid row.
    ''' </summary>
    Private Function FnInitMiscDetDS()
        Try
            Dim colmDS As DataColumnCollection
            dsMiscDet = New DataSet
            dsMiscDet.Tables.Add("Table")
            dsMiscDet.Tables(0).TableName = "MiscTxnDet"
            colmDS = dsMiscDet.Tables(0).Columns
            With colmDS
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
                .Add("EMICHG", System.Type.GetType("System.String"))
                .Add("GrdRecStatus", System.Type.GetType("System.String"))
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' FAS detail layout with a single row naming branch, business date, creator, creation date and
    ''' FASTxnID.
    ''' </summary>
    Private Function FnInitFASDS()
        Try
            Dim colmDS As DataColumnCollection
            dsFasDet = New DataSet
            dsFasDet.Tables.Add("Table")
            dsFasDet.Tables(0).TableName = "FASDet"
            colmDS = dsFasDet.Tables(0).Columns
            With colmDS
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
    ''' Fills the single FASDet row with the branch, the master's business date and FASTxnID, the
    ''' user, and strLogDt rather than the date-time. It writes to row 0, so FnInitFASDS must have
    ''' emptied the table first.
    ''' </summary>
    Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim drDetRow As DataRow
        Try

            drDetRow = dsFasDet.Tables("FASDet").NewRow
            dsFasDet.Tables("FASDet").Rows.Add(drDetRow)

            With dsFasDet.Tables(0).Rows(0)
                .Item("BrID") = strBrId
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                .Item("CrtdBy") = strUsrID
                .Item("CrtdDt") = strLogDt
                .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")
            End With
            FnBuildFASDet = objTTDepr.FnXMLInAttrFrmt(dsFasDet)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Routes the viewing tags. V and M go through key-field validation and, on -1, are loaded by
    ''' FnFetchDetls. G, U and H are loaded by FnFetchHDU from a draft or unauthorized entry. A
    ''' failed validation returns its own array unchanged.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()
        Dim strArr(2) As String
        Try
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case strOPRTN
                Case "V", "M"
                    strArr = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If strArr(0) = "-1" Then
                        strArr = FnFetchDetls(XMLStr) 'Fetch Back Unauthorized trandet 
                    End If
                Case "G", "U", "H"
                    strArr = FnFetchHDU(XMLStr) 'Fetch Back based on HDU to Session
            End Select
            FnView = strArr
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Produces the VchrLst report for the current transaction. The report result goes into
    ''' TBLCONTROLDEF.URL, and a receipt message is added. Business rules run unless override is
    ''' allowed; report parameters are then built from the parameter list returned for the report
    ''' and filled from the screen, the session or stored values.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
        Dim strReceiptNo As String
        Dim strDSXML As String
        Dim strReportId As String
        Dim strResult As String
        Dim strOprBrID As String
        Dim arrValues(2) As String
        Dim strParamVals(), ParamFlds(), ParamTbls() As String
        Dim dsParam As DataSet
        Dim intCount As Integer
        strResult = ""
        dsParam = New DataSet
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            ' strLang is the shared field, so the browser language stays in effect for later
            ' messages on this instance.
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            ' A local strOprBrID is declared in this method, so this assignment does not change
            ' the shared field.
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr
            ' strUnqID is not rebuilt here, so it must already hold the key set by the calling
            ' entry point.
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strReportId = "VchrLst"
            strDSXML = objTTDepr.FnDSToXML(dsOM)
            Dim dsJVP As New DataSet
            ' The second column of TBLCONTROL holds XML that is parsed into dsJVP. Rows 0 and 1
            ' are then filled, so that XML must yield at least two rows.
            dsJVP = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item(1), "")
            dsJVP.Tables(0).TableName = "TBLCONTROL"
            dsJVP.Tables(0).Columns.Add("VchrDt")
            dsJVP.Tables(0).Columns.Add("VchrType")
            dsJVP.Tables(0).Columns.Add("FromDate")
            dsJVP.Tables(0).Columns.Add("OptionType")
            dsJVP.Tables(0).Columns.Add("ToDate")
            dsJVP.Tables(0).Columns.Add("FromNo")
            dsJVP.Tables(0).Columns.Add("ToNo")
            dsJVP.Tables(0).Rows(0).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            dsJVP.Tables(0).Rows(0).Item("VchrType") = "JVP"
            dsJVP.Tables(0).Rows(0).Item("FromDate") = ""
            dsJVP.Tables(0).Rows(0).Item("OptionType") = "ALL"
            dsJVP.Tables(0).Rows(0).Item("ToDate") = ""
            dsJVP.Tables(0).Rows(0).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            dsJVP.Tables(0).Rows(0).Item("ToNo") = ""
            dsJVP.Tables(0).Rows(1).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            dsJVP.Tables(0).Rows(1).Item("VchrType") = "JVP"
            dsJVP.Tables(0).Rows(1).Item("FromDate") = ""
            dsJVP.Tables(0).Rows(1).Item("OptionType") = "ALL"
            dsJVP.Tables(0).Rows(1).Item("ToDate") = ""
            dsJVP.Tables(0).Rows(1).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            dsJVP.Tables(0).Rows(1).Item("ToNo") = ""


            ' When override is not allowed, business-rule validation runs on the serialized
            ' screen; otherwise validation is treated as passed with -1.
            If AllowOverride <> "True" Then
                arrValues = objbr.FnBrValidation(strMnuID, strDSXML, strOPRTN, strUnqID, strLang, False, "", "", "", "", "")
            Else
                arrValues(0) = "-1"
            End If


            ' Any non-zero status, such as -1, goes on to the report. A status of 0 returns the
            ' validation array unchanged, and a non-numeric status makes CDbl throw.
            If CDbl(arrValues(0)) <> 0 Then
                arrValues(0) = "-1"
                'fetching the reportQuery
                arrValues = objReports.FnGetParamByOrder(strUnqID, strReportId)
                If arrValues(0) = "-1" Then
                    dsParam = objTTDepr.FnXMLToDS(arrValues(1), "")
                    ReDim strParamVals(dsParam.Tables(0).Rows.Count - 1)
                    ReDim ParamFlds(dsParam.Tables(0).Rows.Count - 1)
                    ReDim ParamTbls(dsParam.Tables(0).Rows.Count - 1)
                    ' Each parameter row gives a name, a table, a field and a section, and the
                    ' section decides the value's source. D reads the field from dsJVP, H reads an
                    ' entity variable, X uses FASTxnID and V the stored ParamValue. For example,
                    ' name FromNo with section X becomes FromNo=1045; any other section leaves the
                    ' bare name.
                    For intCount = 0 To dsParam.Tables(0).Rows.Count - 1
                        strParamVals(intCount) = dsParam.Tables(0).Rows(intCount).Item("ParameterName")
                        ParamTbls(intCount) = dsParam.Tables(0).Rows(intCount).Item("ParamTblName")
                        ParamFlds(intCount) = dsParam.Tables(0).Rows(intCount).Item("ParameterField")
                        strDSXML = dsParam.Tables(0).Rows(intCount).Item("ParamSection")
                        If strDSXML = "D" Then
                            strParamVals(intCount) = strParamVals(intCount) & "=" & FnGetFldValues(dsJVP, ParamTbls(intCount), ParamFlds(intCount))
                        ElseIf strDSXML = "H" Then
                            strParamVals(intCount) = strParamVals(intCount) & "=" & objBSyGen.FnRtnEntColValue(ColnEntVar, ParamFlds(intCount))
                        ElseIf strDSXML = "X" Then
                            strParamVals(intCount) = strParamVals(intCount) & "=" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
                        ElseIf strDSXML = "V" Then
                            strParamVals(intCount) = strParamVals(intCount) + "=" + dsParam.Tables(0).Rows(intCount).Item("ParamValue")
                        End If
                    Next
                    ' The connection is closed before the report is requested, and Finally closes
                    ' it again by the same key.
                    objTxn.FuncCloseConnection(strUnqID)
                    strResult = objViewReport.ViewReport(strUnqID, strReportId, strUsrID, strParamVals, Nothing, Nothing)
                    arrValues(0) = "-1"
                    dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("URL") = strResult
                    strReceiptNo = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString
                    ' Message P010 carries the text Receipt Number followed by the FASTxnID.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " & strReceiptNo, "")
                    arrValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    arrValues(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"), "")
                    arrValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End If
            Fnprint = arrValues
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Returns the named field from the first row of the first table whose name matches exactly. A
    ''' blank value becomes the text Null, which the report parameter then receives. If no table
    ''' matches, the result is Nothing.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Dim strVal As Object
        Try
            For intCtr As Integer = 0 To Ds.Tables.Count - 1
                If Ds.Tables(intCtr).TableName = TableName Then
                    strVal = Ds.Tables(intCtr).Rows(0).Item(FieldName)
                    If Len(Trim(strVal)) = 0 Then
                        strVal = "Null"
                    End If
                    FnGetFldValues = strVal
                    Exit For
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Loads an existing transaction for V or M by FASTxnID and business date. V fills the grid and
    ''' the record-status variables. M takes the copy held in the unauthorized store under
    ''' IBTNo|FASTxnID|BusnDt, and tries this even when the select returns 0. Results are mapped to
    ''' -1 or 0 with message P009, P019, V017 or V038.
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        Dim arrValues, arrValues1 As String()
        Dim dsItemDet As DataSet
        Try

            'initialise
            ReDim arrValues(2)
            ReDim arrValues1(2)
            dsItemDet = New DataSet
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strTxnFlg = "Y"
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
            End If
            'For Validation and Modify
            Dim strIBTNo As String = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")
            Dim strFasTxnId As String = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            Dim strBusnDt As String = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            arrValues1 = objDAL.FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strFasTxnId, Nothing, strBusnDt, "0")
            If arrValues1(0) = "-1" Then
                If strOPRTN = "V" Then
                    dsItemDet = objTTDepr.FnXMLToDS(arrValues1(1), "")
                    dsItemDet.Tables(0).TableName = "ITEMDET"
                    dsItemDet.Tables(0).Columns.Remove("FASTxnID")
                    dsItemDet.Tables(0).Columns.Remove("BusnDt")
                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsItemDet)
                    strScrMVal = strIBTNo & "|" & strFasTxnId & "|" & strBusnDt
                    ' Record-status entity variables for the key IBTNo|FASTxnID|BusnDt are filled
                    ' before the XML is rebuilt, so the reply carries them.
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                    arrValues1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                ElseIf strOPRTN = "M" And arrValues1(0) = "-1" Then
                    strScrMVal = strIBTNo & "|" & strFasTxnId & "|" & strBusnDt
                    arrValues1 = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If arrValues1(0) = "-1" Then
                        arrValues1 = FnChkRtnDS(objTTDepr.FnXMLToDS(arrValues1(1), ""), XMLstr, "")
                    End If
                Else
                    ' A tag other than V or M reaching here gets V038, with element 2 set to 0;
                    ' the mapping below then treats it as no data and passes this XML through.
                    arrValues1(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", objTTDepr.FNReadResource("V038", strLang, "MSG"), "")
                    arrValues1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    arrValues1(2) = "0"
                End If
                'For Modify
            ElseIf strOPRTN = "M" And arrValues1(0) = "0" Then
                strScrMVal = strIBTNo & "|" & strFasTxnId & "|" & strBusnDt
                arrValues1 = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If arrValues1(0) = "-1" Then
                    arrValues1 = FnChkRtnDS(objTTDepr.FnXMLToDS(arrValues1(1), ""), XMLstr, "")
                End If
            End If
            ' Mapping: -1 passes the XML through, and 6 adds P009. An element 2 of 0 means no data
            ' and passes the XML as built. Anything else adds P019 for V, or V017 otherwise.
            If arrValues1(0) = "-1" Then
                arrValues(0) = "-1"
                arrValues(1) = arrValues1(1)
            ElseIf arrValues1(0) = "6" Then
                arrValues(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                arrValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            ElseIf arrValues1(2) = "0" Then 'no data
                arrValues(0) = "0"
                arrValues(1) = arrValues1(1)
            Else
                arrValues(0) = "0"
                If strOPRTN = "V" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                End If
                arrValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            FnFetchDetls = arrValues
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Loads a draft (G) or an unauthorized entry (U) by the HDU_PK_ID key and rebuilds the screen
    ''' from it with FnChkRtnDS. H and a blank key load nothing. In those cases, or when a load
    ''' fails, Err012, Err013 or Err011 is added for G, H or U, and the screen is returned with a
    ''' status other than -1.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Dim ds, dsDet As DataSet
        Dim dtHdr, dtTBLCONTROL, dtTBLCONTROLDEF, dtFAS_tDayTrans As Data.DataTable
        Dim strValue() As String
        Try
            ReDim strValue(2)
            ds = New DataSet
            dsDet = New DataSet
            dtHdr = New Data.DataTable(strTNameHdr)
            dtTBLCONTROL = New Data.DataTable("TBLCONTROL")
            dtTBLCONTROLDEF = New Data.DataTable("TBLCONTROLDEF")
            dtFAS_tDayTrans = New Data.DataTable("FAS_tDayTrans")
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strTxnFlg = "Y"
            If strKeyID <> "" Then
                If strOPRTN = "G" Then 'Get
                    strValue = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If strValue(0) = "-1" Then
                        strValue = FnChkRtnDS(objTTDepr.FnXMLToDS(strValue(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then 'modify
                    strValue = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If strValue(0) = "-1" Then
                        strValue = FnChkRtnDS(objTTDepr.FnXMLToDS(strValue(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "H" Then 'active
                End If
            Else
                strValue(0) = "0"
                strValue(1) = XMLstr
            End If
            ' An unset entry never equals -1, so H and any failed load take this path and get
            ' their message.
            If strValue(0) <> "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error", objTTDepr.FNReadResource("Err012", strLang, "MSG"), "")
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error", objTTDepr.FNReadResource("Err013", strLang, "MSG"), "")
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error", objTTDepr.FNReadResource("Err011", strLang, "MSG"), "")
                End If
                strValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            FnFetchHDU = strValue
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Stores the screen XML as an unauthorized entry keyed by menu and strScrMVal. For MC, an
    ''' existing entry is updated with ModBy and ModDt. When none exists, and for every other tag, a
    ''' new entry is inserted. With a parent menu set, the parent's entry is checked first and, if
    ''' missing, inserted with ParentXML before the child. Any failure is normalised to 0.
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Try
            Dim arrVals() As String
            Dim arrValues() As String
            ReDim arrVals(2)
            ReDim arrValues(2)
            With objUnAuth
                .FuncInitComp()
                If Oprtn = "MC" Then
                    ' Any result other than 0 from this fetch, including an error code, leads to
                    ' the update branch.
                    arrValues = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    If arrValues(0) = "0" Then
                        If _ParentMnuId <> "" Then
                            arrValues = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If arrValues(0) = "0" Then
                                ' The parent is inserted first. If that insert does not return -1,
                                ' the child is not inserted and 0 is returned.
                                arrValues = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                                If arrValues(0) = "-1" Then
                                    arrValues = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                    If arrValues(0) <> "-1" Then
                                        arrValues(0) = "0"
                                    End If
                                Else
                                    arrValues(0) = "0"
                                End If
                            Else
                                arrValues = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If arrValues(0) <> "-1" Then
                                    arrValues(0) = "0"
                                End If
                            End If
                        Else
                            arrValues = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If arrValues(0) <> "-1" Then
                                arrValues(0) = "0"
                            End If
                        End If
                    Else 'Modify
                        arrValues = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                    End If
                Else
                    If _ParentMnuId <> "" Then
                        arrValues = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If arrValues(0) = "0" Then
                            arrValues = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                            If arrValues(0) = "-1" Then
                                arrValues = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If arrValues(0) <> "-1" Then
                                    arrValues(0) = "0"
                                End If
                            Else
                                arrValues(0) = "0"
                            End If
                        Else
                            arrValues = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If arrValues(0) <> "-1" Then
                                arrValues(0) = "0"
                            End If
                        End If
                    Else
                        arrValues = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If arrValues(0) <> "-1" Then
                            arrValues(0) = "0"
                        End If
                    End If
                End If
            End With
            FnSetUnAuthorize = arrValues
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Saves the screen as a draft in its own transaction: it inserts when HDU_PK_ID is blank and
    ''' otherwise updates that draft. It commits with P005 or rolls back with P026, then closes the
    ''' connection itself; the calling entry point's Finally closes it again. The local strKeyID
    ''' hides the field of the same name.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        Dim strXML, strKeyID As String
        Dim arrValues() As String
        Try
            ReDim arrValues(2)
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strXML = objTTDepr.FnDSToXML(dsOM)
            ' The draft is stored under the same IBTNo|FASTxnID|BusnDt key used for unauthorized
            ' entries.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            With objDrafts
                If strKeyID = "" Then

                    arrValues = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, strXML, strUsrID, strLogDtTime)
                Else

                    arrValues = .FnUpdateDraft(strUnqID, strKeyID, strDispFld, strXML, strUsrID, strLogDtTime)
                End If
            End With
            If arrValues(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                arrValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                arrValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            objTxn.FuncCloseConnection(strUnqID)
            FnSetDraft = arrValues
        Catch ex As Exception
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Rebuilds the screen from a stored record. The first cell of DS holds screen XML, which
    ''' replaces dsOM. HDU_PK_ID from the current request is then written back, so the key the
    ''' client sent survives. For U the key also becomes strScrMVal, and for M, U and H the
    ''' record-status variables are refreshed. An empty DS returns three unset entries, and stored
    ''' XML without rows returns 0 with the current screen.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Dim strDSXml, strKeyID As String
        Dim dsNew As DataSet
        Dim arrValues() As String
        Try
            dsNew = New DataSet
            ReDim arrValues(2)
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    strDSXml = DS.Tables(0).Rows(0)(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(strDSXml, "")
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy
                            ' The stored XML carries its own HDU_PK_ID, and overwriting it keeps
                            ' the key of the draft or entry just read.
                            dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strKeyID
                            arrValues(0) = "-1"
                            If strOPRTN = "U" Then strScrMVal = strKeyID
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If
                            arrValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            arrValues(0) = "0"
                            arrValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else 'rejected
                        arrValues(0) = "0"
                        arrValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If
            FnChkRtnDS = arrValues
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Recreates the FAS transaction table empty. FnBuildFASRecs writes to the row index equal to
    ''' the grid index, so this must run right before it.
    ''' </summary>
    Private Function FnInitDSForFAS()
        Try
            Dim colmDS As DataColumnCollection
            DsFas = New DataSet
            DsFas.Tables.Add("TransactionDetails")
            colmDS = DsFas.Tables(0).Columns
            With colmDS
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
    ''' Builds one JV TransactionDetails row per grid row, copying both DrAmt and CrAmt, with
    ''' TxnType D for Debit and C otherwise. Every row gets the branch currency strCyId and the
    ''' business date strBusnsDt as availability date, whatever the grid row's own currency.
    ''' </summary>
    Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim intCount As Integer
        Dim drowRows As DataRow
        Try
            For intCount = 0 To dsTranDet.Tables(0).Rows.Count - 1

                drowRows = DsFas.Tables("TransactionDetails").NewRow
                DsFas.Tables("TransactionDetails").Rows.Add(drowRows)

                With DsFas.Tables(0).Rows(intCount)
                    .Item("OprtngBrID") = strBrId
                    .Item("VchType") = "JV"
                    .Item("VchNo") = ""
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intCount)("PrdID")
                    .Item("GLHeadID") = dsTranDet.Tables(0).Rows(intCount)("GLHeadId")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intCount)("AcctID")
                    .Item("AcctBrID") = dsTranDet.Tables(0).Rows(intCount)("BrID")
                    .Item("ValDt") = dsTranDet.Tables(0).Rows(intCount)("ValueDt")
                    .Item("AvalDt") = strBusnsDt
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(intCount)("TxnType") = "Debit", "D", "C")
                    .Item("DrAmt") = dsTranDet.Tables(0).Rows(intCount)("DrAmt")
                    .Item("CrAmt") = dsTranDet.Tables(0).Rows(intCount)("CrAmt")
                    .Item("CyID") = strCyId
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intCount)("Narration")
                    .Item("InitFrom") = "FAS"
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0)("IsRvrsl")
                End With
            Next
            FnBuildFASRecs = objTTDepr.FnXMLInAttrFrmt(DsFas)
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns the next sequence Value for the purpose and branch without calling SetNextValue. If
    ''' the reply has no table or row, the function returns Nothing.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsDatSet As DataSet
        Dim dsXmlDatSet As DataSet
        Try
            dsDatSet = New DataSet
            dsXmlDatSet = New DataSet
            Dim strSeqVal As String
            dsDatSet = objTTDepr.FnXMLToDS(objSeqGen.GetNextValue(strUniqueID, strPurpose, strBrID), "")
            If dsDatSet.Tables.Count > 0 Then
                If dsDatSet.Tables(0).Rows.Count > 0 Then
                    strSeqVal = dsDatSet.Tables(0).Rows(0).Item("Value")
                    Return strSeqVal
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Passes strCurVal to SetNextValue. When the reply's Changed flag is anything but 0, its Value
    ''' is returned; otherwise strCurVal is.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, _
                             ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsChkSeq As DataSet
        Try
            dsChkSeq = New DataSet
            Dim dsXmlLstValSet As DataSet
            dsXmlLstValSet = New DataSet
            Dim strLstVal As String
            dsXmlLstValSet = objTTDepr.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
            If dsXmlLstValSet.Tables(0).Rows(0).Item("Changed") <> "0" Then
                strLstVal = dsXmlLstValSet.Tables(0).Rows(0).Item("Value")
            Else
                strLstVal = strCurVal
            End If
            Return strLstVal
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Gets the next number for a purpose and branch with GetNextValue, then passes it to
    ''' SetNextValue, both on strUnqID. If the reply says Changed = 1, its Value wins; otherwise the
    ''' first number is used. It is used for IGRP group ids, transaction ids and BRDIDs. With no
    ''' table or row in the first reply, it returns Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsXmlDatSet As DataSet
        Dim strSeqVal As String
        Dim dsXmlLstValSet As DataSet
        Try
            dsXmlDatSet = New DataSet
            dsXmlLstValSet = New DataSet
            dsXmlDatSet = objTTDepr.FnXMLToDS(objSeqGen.GetNextValue(strUnqID, strPurpose, strBrID), "")
            If dsXmlDatSet.Tables.Count > 0 Then
                If dsXmlDatSet.Tables(0).Rows.Count > 0 Then
                    strSeqVal = dsXmlDatSet.Tables(0).Rows(0).Item("Value")
                    dsXmlLstValSet = objTTDepr.FnXMLToDS(objSeqGen.SetNextValue(strUnqID, strSeqVal, strPurpose, "", strBrID), "")
                    If dsXmlLstValSet.Tables(0).Rows(0).Item("Changed") = "1" Then
                        Return dsXmlLstValSet.Tables(0).Rows(0).Item("Value")
                    Else
                        Return strSeqVal
                    End If
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes one value to every row of the first table, first adding a string column when none
    ''' matches the name. An empty ItmVal writes nothing but still adds the column, which
    ''' FnSetMiscTran relies on for approval columns left blank.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Dim intRowIdx As Integer
        Try
            If Not DSet.Tables(0).Columns.Contains(ItmName) Then
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If
            For intRowIdx = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(intRowIdx)(ItmName) = ItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Builds a one-row HeaderDetail dataset with menu, branch, group id, business date, creator
    ''' and the fixed source text, and returns it as XML. The DETAIL dataset name is replaced by
    ''' NewDataSet before serialization.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String
        Dim drHHdr As DataRow
        Dim arrValues(2) As String
        Try
            dsApproval = New DataSet
            Dim colmDS As DataColumnCollection
            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                colmDS = .Tables(0).Columns
                .Tables(0).TableName = "HeaderDetail"
            End With
            With colmDS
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
            drHHdr = dsApproval.Tables(0).NewRow
            dsApproval.Tables(0).Rows.Add(drHHdr)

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
            FnRtnXMLForApprvl = objTTDepr.FnDSToXML(dsApproval)
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' For N and NC, sets evTASKNAME. strTaskName is never assigned, and VB concatenation treats it
    ''' as empty, so the value becomes HideKeyFlds. The dataset passed in is returned as is.
    ''' </summary>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        Dim strTaskName As String
        Try
            'Enabling Task Group Begin
            If strOPRTN = "N" Or strOPRTN = "NC" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", strTaskName & "HideKeyFlds")
            End If
            'Enabling Task Group End
            Return dsOM
        Catch ex As Exception
            Throw
        End Try
    End Function
End Class
