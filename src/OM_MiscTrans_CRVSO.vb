Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONO.FAS.DAL
Imports WELNONO.FAS.BL
Imports WELNONO.WELNONOGEN
Imports WELNONO.BRValidation
Imports WELNONO.OM_Reports
''' <summary>
''' Server-side handler for one miscellaneous-transaction screen. Each public entry point takes the
''' screen XML and parses it into dsOM and ColnEntVar through objXMLMsg. It then works on that data
''' and returns a string array. Element 0 is a status, and "-1" is the value every branch here
''' commits on. Element 1 is the rebuilt screen XML. Private methods share instance fields, so
''' concurrent calls on one instance would overwrite each other's state.
''' </summary>
Public Class OM_MiscTrans_CRVSO

#Region "Variable Declaration"
    ''' <summary>
    ''' Helper and data-access objects are created once with the instance and reused across calls.
    ''' The data-access calls below pass strUnqID, which names the connection opened through objTxn.
    ''' </summary>
    Private objAdds As New DAL_Address
    Private objBSyGen As New clsWELNONOGEN()
    Private objDALBSy As New DAL_WELNONO.clsWELNONO
    Private objBL As New BL_MiscTrans_CRVSO
    Private objDAL As New DAL_MiscTrans_CRVSO
    Private objILP As New clsInstLdgrPosting
    '***************************************************'
    Private objTxn As New DAComCon
    Private objXMLMsg As New clsXMLMessage
    Private objBConfg As New CBS_Config
    Private objSeqGen As New DAComCon_SeqCreator
    Private objUnAuth As New TTUnAuthorized
    Private objTTDepr As New StrManip
    Private objDrafts As New DAL_Draft
    Private objbr As New ClsBRValidation
    Private objViewReport As New Report
    Private objReports As New DAL_Reports.DAL_Report
    ''' <summary>
    ''' Working copy of the screen data. Every FuncGetXMLString call refills it from XML, and
    ''' FnInitPage, FnRtnListItem and FnChkRtnDS replace it outright. Private methods therefore see
    ''' whatever the most recent parse or replacement left here.
    ''' </summary>
    Private dsOM As DataSet
    ''' <summary>
    ''' Environment-value collection filled by FuncGetXMLString and read through FnRtnEntColValue.
    ''' Values changed with FnChngEntColValues are written back into the response when
    ''' FuncSetXMLString rebuilds the XML.
    ''' </summary>
    Private ColnEntVar(), ColnEntVar1() As Collection
    ''' <summary>
    ''' Message language passed to FNReadResource and data-access calls. It starts as "en-US" and
    ''' only Fnprint overwrites it, from evUsrBrwLang. The new value then stays for later calls on
    ''' the same instance.
    ''' </summary>
    Private strLang As String = "en-US"
    ''' <summary>
    ''' strTxnFlg becomes "Y" once FnSetMiscTran or FnSetDraft has begun a transaction, and their
    ''' Catch blocks roll back only when it is "Y". strKeyID holds the HDU_PK_ID of the draft or
    ''' unauthorised record being worked on.
    ''' </summary>
    Private strTxnFlg, strKeyID As String
    Private strConn As String
    Private StrErrMsg, XMLSchema, strMsgs As String
    Private strScrID As String
    Private strUsrID, strOPRTN, strMnuID, strOptnTypeID As String
    Private strLogDt, strLogDtTime As String
    ''' <summary>
    ''' Connection key: user ID, menu ID and evDateTime joined with no separator, so "U1", "M5" and
    ''' "T9" give "U1M5T9". The fetch, save, delete and list entry points rebuild it. Fnprint and
    ''' the private methods reuse the value set last.
    ''' </summary>
    Private strUnqID As String
    ''' <summary>
    ''' strTNameHdr is set to "INT_tMiscTxnHdr" by the fetch, save and delete entry points. The
    ''' private methods index dsOM by it, so one of those entry points must have run first.
    ''' </summary>
    Private strTNameHdr, strTNameDet As String
    Private strBrId, strOprBrID As String
    Private strDispFld As String
    Private strCyId As String
    Private DsFas As New DataSet()
    Private strXML, XMLCaption As String
    Private xmlDoc As New Xml.XmlDocument
    Private strTxnId, StrVchId As String
    ''' <summary>
    ''' Group ID for the current save. FnBuildMiscTxnHdrDS fills it with a new sequence value or the
    ''' existing FASTxnID. FnBuildHdrDS, FnBuildDelXMl and FnSetMiscTran then copy it into ledger
    ''' rows, FASTxnID and message text.
    ''' </summary>
    Private strIGrp, strBusnsDt As String
    ''' <summary>
    ''' Ledger header and detail datasets, recreated by FnInitializesDS. FnBuildHdrDS and
    ''' FnBuildDelXMl add one row to each, serialize it and remove it again, so both are empty
    ''' between iterations.
    ''' </summary>
    Dim dsOwnHdr, dsOwnDet As DataSet
    ''' <summary>
    ''' Containers for the misc-transaction header and detail XML, the FAS detail row and the
    ''' approval XML. Each is recreated by its own init or builder function before it is filled.
    ''' </summary>
    Dim dsMiscHdr, dsMiscDet, dsFasDet, dsApproval As DataSet
    ''' <summary>
    ''' Highest TxnInsGrpSlNo that FnBuildMiscTxnDetDS found among grid and deleted rows before it
    ''' numbered new rows. FnBuildHdrDS starts its own serial counter from this value.
    ''' </summary>
    Private intFinVal As Integer
    ''' <summary>
    ''' Key that identifies the record to the draft and unauthorised stores: IBTNo, FASTxnID and
    ''' BusnDt joined with "|". For example, IBTNo "0", FASTxnID "125" and BusnDt "D1" give
    ''' "0|125|D1".
    ''' </summary>
    Private strScrMVal As String = ""
#End Region

#Region "Properties"

    ''' <summary>
    ''' Parent screen context set by the caller. When _ParentMnuId is not empty, FnSetUnAuthorize
    ''' also inserts a record under the parent menu with _ParentXML before inserting this screen's
    ''' own record.
    ''' </summary>
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String

    ''' <summary>
    ''' The backing field XMLSchema is passed to every FuncGetXMLString call in this class. The
    ''' entry points also copy it into objBL.ScrXmlSchema before validation runs.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Set(ByVal value As String)
            XMLSchema = value
        End Set
        Get
            Return XMLSchema
        End Get
    End Property

    ''' <summary>
    ''' The caption is copied into objBL by the entry points and into objILP.ScrXmlCaption before
    ''' each ledger posting.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Set(ByVal value As String)
            XMLCaption = value
        End Set
        Get
            Return XMLCaption
        End Get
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

    ''' <summary>
    ''' Stored as the parent menu's unauthorised record when FnSetUnAuthorize inserts one for
    ''' _ParentMnuId.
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

#Region "Function FnFetchFrmDB"

    ''' <summary>
    ''' Fetch entry point. Tag "N" prepares a new entry with default GL head details and, when an
    ''' IBT number is given, its IBT lines. Tags "V", "M", "H", "G" and "U" go to FnView. On success
    ''' the returned XML is parsed back into dsOM, and for tags other than "N" record-status values
    ''' are added to the environment. A tag outside these cases leaves the result elements unset.
    ''' Finally always closes the connection.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try
            Dim strBusnDt, strIBTNo As String
            Dim dsIBTLines, BldGetGLHead_BVPDS As New DataSet()
            Dim dsRecStat As DataSet
            Dim aryDFRslt(2), aryRslt(2), aryIBTRslt(2), aryRecStatRslt(2) As String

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
            ' The connection opened here is closed in Finally, and every data-access call in this
            ' method reaches it through strUnqID.
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTNameHdr = "INT_tMiscTxnHdr"

            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            ' A blank IBTNo is stored as "0" so the "N" branch can tell an IBT-based entry from a
            ' plain one with a single comparison against "0".
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"

            Select Case strOPRTN
                Case "N"
                    ' A new entry has no transaction yet, so FASTxnID is reset to "0". evTASKNAME
                    ' is set to "HideKeyFlds" for the screen.
                    dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") = "0"
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds")
                    ' The header cash amount becomes the control debit amount shown for the new
                    ' entry.
                    dsOM.Tables("TBLCONTROL").Rows(0)("DrAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("cashamt")
                    ' FnGetGLHead_BVP returns a status and XML. On "-1" only the first returned
                    ' row is used: its TxnType, PrdID, GlHeadID, OptiontypeId and AcctID go into
                    ' the first detail row. Any other status returns the screen unchanged with
                    ' status "0".
                    aryDFRslt = objDAL.FnGetGLHead_BVP(strUnqID, strMnuID) ' CALLING DAL
                    If aryDFRslt(0) = "-1" Then
                        BldGetGLHead_BVPDS = objTTDepr.FnXMLToDS(aryDFRslt(1), "")
                        BldGetGLHead_BVPDS.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("TxnType") = BldGetGLHead_BVPDS.Tables("ITEMDET").Rows(0)("TxnType")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("PrdID") = BldGetGLHead_BVPDS.Tables("ITEMDET").Rows(0)("PrdID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("GlHeadID") = BldGetGLHead_BVPDS.Tables("ITEMDET").Rows(0)("GlHeadID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("OptnTypeID") = BldGetGLHead_BVPDS.Tables("ITEMDET").Rows(0)("OptiontypeId")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("AcctID") = BldGetGLHead_BVPDS.Tables("ITEMDET").Rows(0)("AcctID")
                        aryRslt(0) = "-1"
                        aryRslt(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        aryRslt(0) = "0"
                        aryRslt(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                    ' With an IBT number present, the result built above is replaced. Key-field
                    ' validation runs first, and only on "-1" are the IBT lines for that number
                    ' and business date loaded. If validation fails, its own result is returned.
                    If dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") <> "0" Then
                        aryRslt = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                        If aryRslt(0) = "-1" Then
                            strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")
                            strBusnDt = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt") ' IBTNO NOT SENT
                            aryIBTRslt = objDAL.FnIBTMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strIBTNo, strBusnDt)
                            If aryIBTRslt(0) = "-1" Then
                                dsIBTLines = objTTDepr.FnXMLToDS(aryIBTRslt(1), "")
                                dsIBTLines.Tables(0).TableName = "ITEMDET"
                                ' FASTxnID and BusnDt are dropped from the IBT lines before they
                                ' are written to TranDet_GrdXml, so the grid carries only
                                ' line-level columns.
                                dsIBTLines.Tables(0).Columns.Remove("FASTxnID")
                                dsIBTLines.Tables(0).Columns.Remove("BusnDt")
                                dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsIBTLines)
                                aryRslt(0) = "-1"
                                aryRslt(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Else
                                aryRslt(0) = "0"
                                aryRslt(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            End If
                        End If
                    Else
                        aryRslt(0) = "-1"
                        aryRslt(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                ' View-type tags go through FnView, which either validates keys and loads the
                ' saved record or loads a stored draft or unauthorised copy.
                Case "V", "M", "H", "G", "U"
                    aryRslt = FnView(XMLStr)
            End Select
            ' The XML from whichever branch ran is parsed again so dsOM and ColnEntVar match it.
            ' This matters when FnChkRtnDS has replaced the whole dataset with stored XML.
            If aryRslt(0) = "-1" Then
                objXMLMsg.FuncGetXMLString(aryRslt(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                If strOPRTN <> "N" Then
                    dsRecStat = New DataSet()
                    ' Record status is looked up by the FASTxnID now in the header, the branch and
                    ' the business date. Only the first row's SendToEdit, LstModBy and LstModDt
                    ' are copied into the environment. A non-"-1" status leaves them untouched and
                    ' does not fail the fetch.
                    aryRecStatRslt = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strBrId, strBusnsDt)
                    If aryRecStatRslt(0) = "-1" Then
                        dsRecStat = objTTDepr.FnXMLToDS(aryRecStatRslt(1), "")
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecStat.Tables(0).Rows(0)("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecStat.Tables(0).Rows(0)("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecStat.Tables(0).Rows(0)("LstModDt"))
                    End If
                End If
                aryRslt(0) = "-1"
                aryRslt(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return aryRslt
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
#End Region

#Region "Function FnSetToDB"

    ''' <summary>
    ''' Save entry point. It parses the request, opens the connection and routes by tag: "NC", "MC",
    ''' "A", "GC" and "R" go to FnConfirm, "NF" and "GF" to FnSetDraft, and "P" to Fnprint.
    ''' Transactions are begun inside those callees. Any other tag returns an array with unset
    ''' elements. Finally closes the connection, including after callees that closed it themselves.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim ary(2) As String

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
            ' Fnprint does not rebuild the key, so the value built here is also the one the print
            ' path uses.
            strUnqID = strUsrID & strMnuID & strLogDtTime

            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTNameHdr = "INT_tMiscTxnHdr"

            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"

            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    ary = FnConfirm(XMLStr, AllowOverride)
                Case "NF", "GF"
                    ary = FnSetDraft(XMLStr)
                Case "P"
                    ary = Fnprint(XMLStr, AllowOverride)
            End Select
            Return ary
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
#End Region

#Region "Function FnDeleteFrmDB"

    ''' <summary>
    ''' Delete entry point. Unlike fetch and save, it begins a ReadCommitted transaction itself. For
    ''' tag "D" it removes the unauthorised record and the transaction master, and on one path also
    ''' the ledger entry. It commits only if every step returned "-1". The Catch rolls back before
    ''' rethrowing, and Finally closes the connection.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim ary(2) As String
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
            ' The transaction starts before any removal so the unauthorised, master and ledger
            ' deletions commit or roll back together.
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)

            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            ' The screen key has the same IBTNo|FASTxnID|BusnDt form used when the record was
            ' saved. FnDelUnAuthRecs relies on it to find the unauthorised record.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""
            Select Case strOPRTN
                Case "D"
                    ' FnMiscTxnApprvdChk returns only a status string here. On "-1" three removals
                    ' run in order: the unauthorised record by screen key, the master by FASTxnID,
                    ' then the ledger entry. Each runs only if the previous one returned "-1". A
                    ' ledger failure copies its message into StrErrMsg and forces status "0".
                    ary(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strOprBrID, strBusnsDt)
                    If ary(0) = "-1" Then
                        ary = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If ary(0) = "-1" Then
                            ary = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                            If ary(0) = "-1" Then
                                ary = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), "", "Y")
                                If ary(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                    ary(1) = StrErrMsg
                                Else
                                    StrErrMsg = ary(1)
                                    ary(0) = "0"
                                End If
                            End If
                        End If
                    Else
                        ' When the first check is not "-1", FnMiscTxnSendToEditChk decides. On
                        ' "-1" the unauthorised record and master are removed without touching the
                        ' ledger. Otherwise V099 is added and the check's own status stays in
                        ' ary(0), which leads to rollback.
                        ary(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strOprBrID, strBusnsDt)
                        If ary(0) = "-1" Then
                            ary = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If ary(0) = "-1" Then
                                ary = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                                If ary(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                Else
                                    StrErrMsg = ary(1)
                                    ary(0) = "0"
                                End If
                            End If
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"), "")
                        End If
                    End If
                    ' Only status "-1" commits. Any earlier failure leaves another value in
                    ' ary(0), and every removal done in this transaction is rolled back.
                    If ary(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
            End Select
            ' The response XML is rebuilt whatever the outcome, so messages appended on failure
            ' still reach the screen.
            ary(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return ary

        Catch ex As Exception
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)

        End Try

    End Function
#End Region

#Region "Function FnCallFrmUIEvent"

    ''' <summary>
    ''' UI-event hook. It parses the request, reads the operation tag and lets FnSetTaskGrp adjust
    ''' evTASKNAME. It then returns "-1" with the rebuilt XML unless parsing throws. No connection
    ''' is opened.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim DSHChrgs As New DataSet()
            Dim strDelCond, Filter, arydbRslt(2), aryRslt(2) As String
            aryRslt(0) = "-1"

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

            dsOM = FnSetTaskGrp(dsOM)

            aryRslt(0) = "-1" : aryRslt(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return aryRslt
        Catch
            Throw
        Finally
        End Try

    End Function
#End Region

#Region "Function FnInitPage"

    ''' <summary>
    ''' Fills the defaults a blank screen needs from the environment. Branch, currency and business
    ''' date go into the first header, detail and control rows, and the business date serves as both
    ''' BusnDt and the detail value date. No connection is opened, and the status is always "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try

            Dim aryRslt(2) As String
            dsOM = New DataSet()

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("ValueDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

            aryRslt(0) = "-1"
            aryRslt(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return aryRslt
        Catch
            Throw
        End Try

    End Function
#End Region

#Region "Function FnRtnListItem"

    ''' <summary>
    ''' Returns list items for the given purpose as XML. The purpose cases are empty, so the key and
    ''' value collections passed on are always empty. dsOM is replaced by the list dataset, and
    ''' later calls parse fresh XML over it.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Try
            Dim colnKeys As Collection
            Dim colnValues As New Collection()
            colnKeys = New Collection()
            dsOM = New DataSet()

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

            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, colnKeys, colnValues)
            Return objTTDepr.FnDSToXML(dsOM)
        Catch
            Throw
        End Try

    End Function
#End Region

#Region "Fn-s for Set To DB"

#Region "Function FnConfirm"

    ''' <summary>
    ''' Starts from "-1" so approve ("A") and reject ("R") skip record validation. For "NC", "MC"
    ''' and "GC", objBL.FnRecordValdtion runs first, and only a "0" result stops the save. When it
    ''' stops, the validation result is what gets returned.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

        Try
            Dim ary(2) As String

            ary(0) = "-1"

            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then ary = objBL.FnRecordValdtion(strUnqID, XMLStr)

            If ary(0) <> "0" Then
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                    ary = FnSetMiscTran(XMLStr, AllowOverride)
                End If
            End If
            Return ary

        Catch
            Throw
        End Try

    End Function

#End Region

    'June 2013
#Region "Misc Tran Set"

    ''' <summary>
    ''' Core save path for new, modify, approve and reject. It rebuilds header and grid datasets
    ''' from the XML and stamps audit and approval columns by tag. It builds the misc-transaction
    ''' and ledger XML, plus FAS XML when the record is approved. Inside one transaction it calls
    ''' the matching data-access method and posts through objILP, then writes an unauthorised copy
    ''' where required. "-1" commits, anything else rolls back.
    ''' </summary>
    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean)
        Try
            ' Cleared first so an exception raised before FuncBeginTransaction does not trigger a
            ' rollback in the Catch.
            strTxnFlg = "N"
            Dim DsTranMst, DsTranDet As DataSet
            Dim aryRslt(2), aryAppRslt(2), aryChkApprv(2) As String
            Dim Action As String
            Dim strMiscDet, strMiscHdr, strLdgrXML, strCrtdBy, strCrtdDt, strFASHdr, strFASDet, strDelXML, strDelLdgrXML As String
            Dim objTTUnAuth As TTUnAuthorized

            DsTranMst = New DataSet()
            DsTranDet = New DataSet()
            strFASHdr = ""
            strFASDet = ""

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' HDU_PK_ID identifies the draft being turned into a transaction. For "GC" the draft
            ' under this ID is deleted after posting.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnId = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            StrVchId = ""

            ' The key is built from the incoming FASTxnID. New entries rebuild it after the
            ' insert, once the new group ID is known.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")

            strDispFld = ""

            ' After the removals, DsTranMst keeps only the remaining header table. Every builder
            ' reads Tables(0).Rows(0) of it as the header, so INT_tMiscTxnHdr must be the first
            ' remaining table. DsTranDet is the grid rebuilt from TranDet_GrdXml and drives every
            ' per-line loop.
            DsTranMst = dsOM.Copy
            DsTranDet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml"), "")

            DsTranMst.Tables.Remove("INT_tMiscTxnDet")
            DsTranMst.Tables.Remove("TBLCONTROLDEF")
            DsTranMst.Tables.Remove("TBLCONTROL")
            DsTranMst.Tables.Remove("TBLOMTASK")

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' When FnChkApprv returns "0", the new record is approved at once: it is stamped
                ' approved by "Auto" and the FAS XML is built now. Otherwise it stays pending with
                ' SENDTOEDIT "Y". FnAssignToDS skips empty values, so the blank approver and date
                ' only add the columns.
                aryChkApprv = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If aryChkApprv(0) = "0" Then
                    Call FnAssignToDS(DsTranMst, "LSTAPPRVDBY", "Auto")
                    Call FnAssignToDS(DsTranMst, "LSTAPPRVDDT", strLogDtTime)
                    Call FnAssignToDS(DsTranMst, "APPROVE", "Y")
                    Call FnAssignToDS(DsTranMst, "REJECT", "N")
                    Call FnAssignToDS(DsTranMst, "SENDTOEDIT", "N")
                    ' Each FAS builder needs its dataset freshly initialised. FnBuildFASRecs fills
                    ' DsFas from FnInitDSForFAS, and FnBuildFASDet fills dsFasDet from
                    ' FnInitFASDS. FnBuildFASDet reads FASTxnID from DsTranMst as it stands before
                    ' FnBuildMiscTxnHdrDS picks the group ID.
                    Call FnInitDSForFAS()
                    strFASHdr = FnBuildFASRecs(DsTranMst, DsTranDet)
                    Call FnInitFASDS()
                    strFASDet = FnBuildFASDet(DsTranMst, DsTranDet)
                Else
                    Call FnAssignToDS(DsTranMst, "LSTAPPRVDBY", "")
                    Call FnAssignToDS(DsTranMst, "LSTAPPRVDDT", "")
                    Call FnAssignToDS(DsTranMst, "APPROVE", "N")
                    Call FnAssignToDS(DsTranMst, "REJECT", "N")
                    Call FnAssignToDS(DsTranMst, "SENDTOEDIT", "Y")
                End If
                Call FnAssignToDS(DsTranMst, "CRTDBY", strUsrID)
                Call FnAssignToDS(DsTranMst, "CRTDDT", strLogDtTime)
            ElseIf strOPRTN = "MC" Then
                ' A modification goes back for approval: the modifier is stamped, APPROVE is "N"
                ' and SENDTOEDIT is "Y". No FAS XML is built, so strFASHdr and strFASDet stay
                ' empty for the ledger posting.
                Call FnAssignToDS(DsTranMst, "LSTMODBY", strUsrID)
                Call FnAssignToDS(DsTranMst, "LSTMODDT", strLogDtTime)
                Call FnAssignToDS(DsTranMst, "APPROVE", "N")
                Call FnAssignToDS(DsTranMst, "REJECT", "N")
                Call FnAssignToDS(DsTranMst, "SENDTOEDIT", "Y")
            ElseIf strOPRTN = "A" Then
                ' Approval stamps the approving user and time and builds the FAS XML, which the
                ' ledger posting in the "A" branch receives.
                Call FnAssignToDS(DsTranMst, "APPROVE", "Y")
                Call FnAssignToDS(DsTranMst, "REJECT", "N")
                Call FnAssignToDS(DsTranMst, "SENDTOEDIT", "N")
                Call FnAssignToDS(DsTranMst, "LSTAPPRVDBY", strUsrID)
                Call FnAssignToDS(DsTranMst, "LSTAPPRVDDT", strLogDtTime)
                Call FnInitDSForFAS()
                strFASHdr = FnBuildFASRecs(DsTranMst, DsTranDet)
                Call FnInitFASDS()
                strFASDet = FnBuildFASDet(DsTranMst, DsTranDet)
            End If

            ' Order matters here. FnInitializesDS clears the four working datasets, and
            ' FnBuildMiscTxnHdrDS sets strIGrp. FnBuildMiscTxnDetDS then assigns serials and
            ' TxnIDs and sets intFinVal. FnBuildHdrDS reads all of these to build the ledger XML.
            FnInitializesDS()
            strMiscHdr = FnBuildMiscTxnHdrDS(DsTranMst, DsTranDet)
            strMiscDet = FnBuildMiscTxnDetDS(DsTranMst, DsTranDet)
            strLdgrXML = FnBuildHdrDS(DsTranMst, DsTranDet)

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' The transaction begins only after all XML is built, so the sequence calls made
                ' by the builders happen before it starts.
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                aryRslt = objDAL.FnInsertMiscTran(strUnqID, strMiscHdr, strMiscDet, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)
                If aryRslt(0) = "-1" Then
                    ' After a successful insert, the screen key, header FASTxnID and grid switch
                    ' to the new group ID, and every grid row is marked "U". The unauthorised copy
                    ' and the returned screen then refer to the saved transaction.
                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & strIGrp & "|"
                    strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                    dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") = strIGrp
                    Call FnAssignToDS(DsTranDet, "GrdRecStatus", "U")
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(DsTranDet)
                    StrErrMsg = aryRslt(1)
                    ' P023 is filled with the new group ID through FnAssgnMsgParam before being
                    ' appended to the insert messages.
                    strMsgs = clsXMLMessage.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs, "")

                    objILP.ScrXmlCaption = XMLCaption

                    ' Ledger and FAS XML are posted with source tag "MT". Its result replaces the
                    ' insert result and decides the commit.
                    aryRslt = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)

                    If strOPRTN = "GC" And aryRslt(0) = "-1" Then
                        ' A draft turned into a transaction ("GC") is deleted only after the
                        ' ledger posting succeeds. If deletion returns "0", that status stays in
                        ' aryRslt, P027 is added and the whole save rolls back.
                        aryRslt = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        If aryRslt(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                        Else
                            aryRslt(1) = StrErrMsg
                        End If
                    ElseIf aryRslt(0) <> "-1" Then
                        StrErrMsg = aryRslt(1)
                    End If
                Else
                    StrErrMsg = aryRslt(1)
                End If

            ElseIf strOPRTN = "MC" Then
                ' TranDet_DelRows holds deleted grid rows as XML fragments without a root.
                ' Wrapping them in NewDataSet lets them be parsed. FnBuildDelXMl then turns them
                ' into ledger rows marked "WH", posted alongside the new ones.
                If dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") = "" Then
                    strDelXML = ""
                    strDelLdgrXML = ""
                Else
                    strDelXML = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") & "</NewDataSet>"
                    strDelLdgrXML = FnBuildDelXMl(DsTranMst, objTTDepr.FnXMLToDS(strDelXML, ""))
                End If
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"

                ' Modify sends the header and detail XML together with the deleted rows. The
                ' ledger posting runs only when this returns "-1".
                aryRslt = objDAL.FnModifyMiscTran(strUnqID, strMiscHdr, strMiscDet, strDelXML, strMnuID, strOPRTN, strLang, Xmlstr)
                If aryRslt(0) = "-1" Then
                    StrErrMsg = aryRslt(1)
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(DsTranDet)
                    objILP.ScrXmlCaption = XMLCaption

                    aryRslt = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, strDelLdgrXML, strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)

                    If aryRslt(0) <> "-1" Then
                        StrErrMsg = aryRslt(1)
                    End If
                Else
                    StrErrMsg = aryRslt(1)
                End If
            ElseIf strOPRTN = "R" Then
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"

                ' Reject first updates the unauthorised record through FnReject. If that does not
                ' return "-1", aryRslt stays unset, the commit test fails and the transaction is
                ' rolled back.
                aryAppRslt = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If aryAppRslt(0) = "-1" Then
                    aryRslt = objDAL.FnRejectMiscTran(strUnqID, strMiscHdr, strMiscDet, "", strMnuID, strOPRTN, strLang, Xmlstr)
                    StrErrMsg = aryRslt(1)
                End If
            ElseIf strOPRTN = "A" Then
                strMsgs = ""
                strDelXML = ""
                objTTUnAuth = objUnAuth
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ' FnApprove answers with a code rather than "-1". "1" lets the approval proceed,
                ' and "2" to "5" each choose a message. Code "2" also sets the status to "-1", so
                ' that case commits. "3", "4" and "5" leave their code in aryRslt(0) and roll
                ' back.
                aryRslt = objTTUnAuth.FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)

                If aryRslt(0) = "1" Then
                    ' With code "1" the misc record is approved and then posted to the ledger. The
                    ' unauthorised record is removed only if both return "-1".
                    aryRslt = objDAL.FnApproveMiscTran(strUnqID, strMiscHdr, strMiscDet, strDelXML, strMnuID, strOPRTN, strLang, Xmlstr)
                    If aryRslt(0) = "-1" Then
                        StrErrMsg = aryRslt(1)
                        objILP.ScrXmlCaption = XMLCaption
                        aryRslt = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    End If
                    If aryRslt(0) = "-1" Then
                        strMsgs = ""
                        ' A third element other than "0" from the ledger posting is inserted into
                        ' P042, which is appended after the action message.
                        If aryRslt(2) <> "0" Then strMsgs = clsXMLMessage.FnAssgnMsgParam(aryRslt(2).ToString, objTTDepr.FNReadResource("P042", strLang, "MSG"))
                        ' If removing the unauthorised record fails, E002 is chosen and the
                        ' non-"-1" status rolls the approval back.
                        aryRslt = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If aryRslt(0) = "-1" Then
                            Action = "P003" ' "Authorised Successfully"
                        Else
                            Action = "E002" ' "Authorisation Failed"
                        End If
                    Else
                        StrErrMsg = aryRslt(1)
                    End If
                ElseIf aryRslt(0) = "2" Then
                    Action = "P014" ' "Scrutiny User Cannot Authorise The Transaction."
                    aryRslt(0) = "-1"
                ElseIf aryRslt(0) = "3" Then
                    Action = "P007" ' "The User Who Prepared The Transaction, Cannot Authorise it." 
                ElseIf aryRslt(0) = "4" Then
                    Action = "V040"
                ElseIf aryRslt(0) = "5" Then
                    Action = "P008" ' "The User Who Gave Send To Edit instructions, Cannot Authorise it."
                End If
                objTTUnAuth = Nothing
                ' Action is set only on the branches above. When none ran it is still Nothing,
                ' which equals "" in Visual Basic comparison, so no message is appended.
                If Action <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, Action, "PROCESS", objTTDepr.FNReadResource(Action, strLang, "MSG"), "")
                    If strMsgs <> "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                    End If
                End If
            End If
            ' After a successful new or modified save, FnChkApprv is asked again. On "-1", an
            ' unauthorised copy of the current dsOM is written through FnSetUnAuthorize, and a "0"
            ' from that write adds E002 and rolls back. Any other FnChkApprv result is forced to
            ' "-1" so the save still commits.
            If aryRslt(0) = "-1" And (strOPRTN = "NC" Or strOPRTN = "GC" Or strOPRTN = "MC") Then
                aryRslt = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If aryRslt(0) = "-1" Then
                    aryRslt = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)
                    If aryRslt(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    aryRslt(0) = "-1"
                End If
            End If
            ' aryAppRslt is reused as the return value. The response XML carries StrErrMsg on both
            ' commit and rollback.
            If aryRslt(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                aryAppRslt(0) = "-1"
                aryAppRslt(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                aryAppRslt(0) = "0"
                aryAppRslt(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return aryAppRslt

        Catch
            ' Rollback only if a transaction was begun, then the exception is rethrown to
            ' FnConfirm and on to the caller.
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        End Try

    End Function

#End Region

#Region "Function FnBuildMiscTxnHdrDS"

    ''' <summary>
    ''' Builds the single-row MiscTxnHdr XML and decides the group ID. New entries ("NC", "GC") draw
    ''' one from the "IGRP" sequence for the branch, while "MC", "A" and "R" reuse the header
    ''' FASTxnID. The ID fills both InsGrpID and FASTxnID, and TxnID and JVNo stay blank.
    ''' GrdRecStatus is "I" for new, "U" for modified, and unset for approve and reject.
    ''' </summary>
    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim drNewRow As DataRow
            Dim dsKeyDet, dsMFX As New DataSet
            Dim strMiscHdr As String

            drNewRow = dsMiscHdr.Tables("MiscTxnHdr").NewRow()
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(drNewRow)

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strTxnId = ""
                strIGrp = FnSetAutoNum("IGRP", strBrId)
            ElseIf strOPRTN = "MC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                dsKeyDet = objDAL.FnFetchKeyDet(strUnqID, dsTranMst.Tables(0).Rows(0)("FASTxnID"))
                strTxnId = ""
                strIGrp = dsTranMst.Tables(0).Rows(0)("FASTxnID")
            End If

            With dsMiscHdr.Tables(0).Rows(0)
                .Item("OprBrID") = strBrId
                .Item("IBTNo") = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                .Item("InsGrpID") = strIGrp
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0)("IsRvrsl")
                .Item("JVNo") = ""
                .Item("FASTxnID") = strIGrp
                .Item("TxnID") = ""
                ' Which audit and status columns are copied depends on the tag. Columns not named
                ' for a tag stay unset in the row.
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
                    ' Reject carries only the Reject flag. The other status and audit columns stay
                    ' unset.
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

#End Region

#Region "Function FnBuildMiscTxnDetDS"

    ''' <summary>
    ''' Builds one MiscTxnDet row per grid row. It also writes new serial numbers and transaction
    ''' IDs back into the grid rows, so FnBuildHdrDS and the returned grid see the same values.
    ''' </summary>
    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim drNewRow As DataRow
            Dim dsDelRows, dsOprID, dsBusnsOprtnDet As New DataSet
            Dim strMiscDet, strPrdId, strGLHeadId, strTxnType, strOprId, strPrdType As String
            Dim inti As Integer
            Dim inti1 As Integer
            Dim intCntr As Integer = 0


            ' First pass finds the highest TxnInsGrpSlNo already used in the grid, ignoring blank
            ' ones.
            For inti = 0 To dsTranDet.Tables(0).Rows.Count - 1
                If Trim(dsTranDet.Tables(0).Rows(inti)("TxnInsGrpSlNo")) <> "" Then
                    If CInt(dsTranDet.Tables(0).Rows(inti)("TxnInsGrpSlNo")) > intCntr Then intCntr = dsTranDet.Tables(0).Rows(inti)("TxnInsGrpSlNo")
                End If
            Next

            inti = 0

            ' Deleted rows count too, so a serial freed by a deletion is not handed out again. For
            ' example, grid serials 1, 3 and a blank plus deleted serial 4 give intCntr 4, and the
            ' blank row receives 5.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows")) <> "" Then
                dsDelRows = objTTDepr.FnXMLToDS("<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows") & "</NewDataSet>", "")
                For inti = 0 To dsDelRows.Tables(0).Rows.Count - 1
                    If CInt(dsDelRows.Tables(0).Rows(inti)("TxnInsGrpSlNo")) > intCntr Then intCntr = dsDelRows.Tables(0).Rows(inti)("TxnInsGrpSlNo")
                Next
            End If
            ' intFinVal is captured before new rows are numbered, so it holds the highest existing
            ' serial rather than the last one assigned.
            intFinVal = intCntr
            For inti1 = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drNewRow = dsMiscDet.Tables("MiscTxnDet").NewRow()
                dsMiscDet.Tables("MiscTxnDet").Rows.Add(drNewRow)

                strPrdId = dsTranDet.Tables(0).Rows(inti1)("PrdID")
                strGLHeadId = dsTranDet.Tables(0).Rows(inti1)("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(inti1)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(inti1)("OptnTypeID")
                ' The first grid row may carry BOID, in which case BOID is its operation ID. The
                ' MISCTRANCR lookup still runs because its second table supplies the product type.
                ' All other rows, and a first row without BOID, take the operation ID from the
                ' credit or debit lookup for their product.
                If inti1 = 0 Then
                    If Trim(dsTranDet.Tables(0).Rows(inti1)("BOID")) <> "" Then
                        strOprId = dsTranDet.Tables(0).Rows(inti1)("BOID")
                        dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                    Else
                        If dsTranDet.Tables(0).Rows(inti1)("TxnType") = "Credit" Then
                            dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                            strOprId = dsOprID.Tables(0).Rows(0)("OprtnId")
                        Else
                            dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdId)
                            strOprId = dsOprID.Tables(0).Rows(0)("OprtnId")
                        End If
                    End If
                Else
                    If dsTranDet.Tables(0).Rows(inti1)("TxnType") = "Credit" Then
                        dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                        strOprId = dsOprID.Tables(0).Rows(0)("OprtnId")
                    Else
                        dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdId)
                        strOprId = dsOprID.Tables(0).Rows(0)("OprtnId")
                    End If
                End If

                ' PrdType from the lookup's second table also names the sequence used for new
                ' transaction IDs below.
                strPrdType = dsOprID.Tables(1).Rows(0)("PrdType")
                ' Business-operation details are keyed by product, GL head, "D" or "C", operation
                ' ID and option-type ID. Only the first returned row is read, for OptnType and
                ' OptnId.
                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdId, strGLHeadId, IIf(strTxnType = "Debit", "D", "C"), strOprId, strOptnTypeID)

                With dsMiscDet.Tables(0).Rows(inti1)
                    ' Blank serials are numbered consecutively after intCntr, and each number is
                    ' written to both the output row and the grid row.
                    If Trim(dsTranDet.Tables(0).Rows(inti1)("TxnInsGrpSlNo")) = "" Then
                        .Item("TxnInsGrpSlNo") = intCntr + 1
                        dsTranDet.Tables(0).Rows(inti1).Item("TxnInsGrpSlNo") = intCntr + 1
                        intCntr = intCntr + 1
                    Else
                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(inti1)("TxnInsGrpSlNo")
                    End If
                    ' A grid row without TxnIDHdr gets a new ID from the sequence named by the
                    ' product type plus "TXN", scoped to strBrId. For example, product type "X"
                    ' gives purpose "XTXN".
                    If Trim(dsTranDet.Tables(0).Rows(inti1)("TxnIDHdr")) = "" Then
                        dsTranDet.Tables(0).Rows(inti1)("TxnIDHdr") = FnSetAutoNum(strPrdType & "TXN", strBrId)
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(inti1)("TxnIDHdr")
                    Else
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(inti1)("TxnIDHdr")
                    End If
                    .Item("BrId") = dsTranDet.Tables(0).Rows(inti1)("BrID")
                    .Item("PrdId") = dsTranDet.Tables(0).Rows(inti1)("PrdID")
                    .Item("AcctId") = dsTranDet.Tables(0).Rows(inti1)("AcctID")
                    .Item("GlHeadId") = dsTranDet.Tables(0).Rows(inti1)("GlHeadID")
                    If dsTranDet.Tables(0).Rows(inti1)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                    Else
                        .Item("OprType") = "MISCTRANDR"
                    End If
                    .Item("OprID") = strOprId
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(inti1)("OptnTypeID")
                    .Item("OptnID") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnId")
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(inti1)("TxnType") = "Debit", "D", "C")
                    ' The amount comes from DrAmt for "Debit" lines and from CrAmt for every other
                    ' TxnType. TxnType itself is reduced to "D" or "C".
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(inti1)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(inti1)("DrAmt"), dsTranDet.Tables(0).Rows(inti1)("CrAmt"))
                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(inti1)("TxnCyID")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(inti1)("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(inti1)("Narration")
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    ' New entries mark every detail row "NI". Other tags pass on the grid's own
                    ' row status.
                    If strOPRTN = "NC" Then
                        .Item("GrdRecStatus") = "NI"
                    Else
                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(inti1)("GrdRecStatus")
                    End If
                End With
            Next
            dsMiscDet.DataSetName = "NewDataSet"
            dsMiscDet.Tables(0).TableName = "MiscTxndet"
            strMiscDet = objTTDepr.FnXMLInAttrFrmt(dsMiscDet)
            Return strMiscDet
        Catch ex As Exception
            Throw
        End Try

    End Function
#End Region

#Region "Function FnBuildHdrDS"
    ''' <summary>
    ''' Builds the ledger XML for objILP. For each grid row, one HeaderLdgr row and one DetailLdgr
    ''' row are filled, serialized and joined inside a &lt;Ledger&gt;&lt;NewDataSet&gt; block. The
    ''' blocks are concatenated in grid order. TxnID is read from dsMiscDet by row index, so
    ''' FnBuildMiscTxnDetDS must have run on the same grid first.
    ''' </summary>
    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim drNewRow, drNewRow1 As DataRow
            Dim dsBusnsOprtnDet, dsCrOprID, dsDrOprID As New DataSet
            Dim dsCrOprnID, dsDrOprnID As New DataSet
            Dim intCntDr As Integer
            Dim strPrdId, strGLHeadId, strTxnType, strPrdType As String
            Dim strLdgrXML As String
            Dim intCtr As Integer
            Dim inti As Integer
            Dim strOprId, strResult As String
            Dim intSlNo As Integer

            intCntDr = 0

            ' Serials for grid rows still holding a single space continue from intFinVal.
            intSlNo = intFinVal
            ' BRDID is not in FnInitOwnDetlDS's schema, so it is added here and filled only for
            ' BRS lines. FnInitializesDS recreates dsOwnDet before each save, so this Add does not
            ' meet an existing column.
            dsOwnDet.Tables("DetailLdgr").Columns.Add("BRDID", System.Type.GetType("System.String"))
            ' intCntDr stays 0 because each iteration adds one row to each ledger dataset and
            ' removes it at the end. Row 0 is always the current row.
            For intCtr = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drNewRow = dsOwnHdr.Tables("HeaderLdgr").NewRow()
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drNewRow)

                ' Four lookups run per grid row. Two fetch credit and debit operation IDs for the
                ' product, and the credit one also gives PrdType. The other two fetch the credit
                ' and debit operation rows used for the contra ID.
                dsCrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(intCtr)("PrdID"))
                dsDrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(intCtr)("PrdID"))
                dsCrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsDrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                strPrdType = dsCrOprID.Tables(1).Rows(0)("PrdType")

                With dsOwnHdr.Tables(0).Rows(intCntDr)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(intCtr)("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intCtr)("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intCtr)("AcctID")
                    .Item("OprBrID") = strBrId


                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(intCtr)("TxnID")
                    .Item("FASTxnID") = strIGrp
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    .Item("TTNDAcctlsas") = dsTranDet.Tables(0).Rows(intCtr)("TTNDAcctlsas")
                    ' OprID follows the line's side, unless the grid row carries BOID, which then
                    ' overrides the lookup.
                    If dsTranDet.Tables(0).Rows(intCtr)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(intCtr)("BOID")) = "" Then
                            .Item("OprID") = dsCrOprID.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intCtr)("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(intCtr)("BOID")) = "" Then
                            .Item("OprID") = dsDrOprID.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intCtr)("BOID")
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
                        ' In a modification, grid rows added as "MI" or "NI" are inserted and the
                        ' rest updated. In both cases CrtdDt and CrtdBy end up as the modification
                        ' date and user.
                        If dsTranDet.Tables(0).Rows(intCtr)("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intCtr)("GrdRecStatus") = "NI" Then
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
                        ' On approval, the approver and approval date are also written as the
                        ' ledger header's CrtdDt and CrtdBy.
                        .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0)("LstApprvdDt")
                        .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0)("LstApprvdBy")
                        .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0)("LstApprvdDt")
                        .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0)("LstApprvdBy")
                    End If
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intCtr)("TxnCyID")
                    ' HdrUnqID is the one-based grid position, written to both header and detail
                    ' rows so the pair inside one Ledger block can be matched.
                    .Item("HdrUnqID") = intCtr + 1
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
                ' GetTagValue takes the content inside NewDataSet, so the header row and then the
                ' detail row end up in a single NewDataSet for this Ledger block. strLdgrXML
                ' starts as Nothing, which & treats as an empty string.
                strLdgrXML = strLdgrXML & "<Ledger>" & "<NewDataSet>" & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")


                drNewRow1 = dsOwnDet.Tables("DetailLdgr").NewRow()
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drNewRow1)
                strPrdId = dsTranDet.Tables(0).Rows(intCtr)("PrdID")
                strGLHeadId = dsTranDet.Tables(0).Rows(intCtr)("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(intCtr)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intCtr)("OptnTypeID")
                strOprId = dsOwnHdr.Tables(0).Rows(intCntDr)("OprID")

                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdId, strGLHeadId, IIf(strTxnType = "Debit", "D", "C"), strOprId, strOptnTypeID)

                With dsOwnDet.Tables(0).Rows(intCntDr)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intCtr)("OptnTypeID")
                    .Item("OptnName") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnName")
                    ' Here OptnID is the grid's GL head ID, whereas the misc detail row and
                    ' FnBuildDelXMl take OptnId from the lookup.
                    .Item("OptnID") = dsTranDet.Tables(0).Rows(intCtr)("GLHeadID")
                    ' Settlement ID and name come from the first row of the lookup's second table.
                    .Item("SetlmntID") = dsBusnsOprtnDet.Tables(1).Rows(0)("SetlmntId")
                    .Item("SetlmntOptnName") = dsBusnsOprtnDet.Tables(1).Rows(0)("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intCtr)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intCtr)("DrAmt"), dsTranDet.Tables(0).Rows(intCtr)("CrAmt"))
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(intCtr)("TxnID")
                    .Item("FASTxnID") = strIGrp
                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        .Item("GrdRecStatus") = "I"
                    ElseIf strOPRTN = "MC" Then
                        If dsTranDet.Tables(0).Rows(intCtr)("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intCtr)("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If
                    End If
                    .Item("TokenNo") = 0
                    ' Only BRS-type lines newly added in the grid ("MI" or "NI") get a BRDID,
                    ' drawn from the sequence named by the product type.
                    If strPrdType = "BRS" Then
                        If dsTranDet.Tables(0).Rows(intCtr)("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intCtr)("GrdRecStatus") = "NI" Then
                            .Item("BRDID") = FnSetAutoNum(strPrdType, strBrId)
                        End If
                    End If
                    ' The first grid row's BOID decides the contra for the whole loop. With a
                    ' BOID, every row after the first takes that BOID, and the first row takes the
                    ' opposite side's operation. Without one, each row takes the opposite side, so
                    ' a credit line gets the MISCTRANDR operation and a debit line the MISCTRANCR
                    ' one.
                    If Trim(dsTranDet.Tables(0).Rows(0)("BOID")) <> "" Then
                        If Not (intCtr = 0) Then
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
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(intCtr)("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intCtr)("Narration")
                    .Item("HdrUnqID") = intCtr + 1
                    ' A serial of exactly one space is replaced by the next number after
                    ' intFinVal. Any other value, including one written by FnBuildMiscTxnDetDS, is
                    ' copied unchanged.
                    If dsTranDet.Tables(0).Rows(intCtr)("TxnInsGrpSlNo") = " " Then
                        .Item("InsGrpSlNo") = intSlNo + 1
                        intSlNo = intSlNo + 1
                    Else
                        .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intCtr)("TxnInsGrpSlNo")
                    End If
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType
                    .Item("TxnType") = IIf(strTxnType = "Debit", "D", "C")
                End With

                dsOwnDet.DataSetName = "NewDataSet"
                strLdgrXML = strLdgrXML + clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strLdgrXML = strLdgrXML & "</NewDataSet>" & "</Ledger>"

                ' Removing the pair resets both datasets for the next grid row and leaves them
                ' empty for FnBuildDelXMl.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))

            Next
            strResult = strLdgrXML
            Return strResult
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "Function FnBuildDelXMl"

    ''' <summary>
    ''' Builds ledger XML for grid rows deleted during a modification, in the same Ledger-block
    ''' format as FnBuildHdrDS. Every header and detail row is marked "WH". TxnID comes from the
    ''' deleted row's TxnIDHdr and FASTxnID from the header, while HdrUnqID and ValueDt are left
    ''' blank. It reuses dsOwnHdr and dsOwnDet, which FnBuildHdrDS leaves empty.
    ''' </summary>
    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim drNewRow, drNewRow1 As DataRow
            Dim dsBusnsOprtnDet, dsCrOprID, dsDrOprID As New DataSet
            Dim dsCrOprnID, dsDrOprnID As New DataSet
            Dim intCntDr As Integer
            Dim strPrdId, strGLHeadId, strTxnType, strPrdType As String
            Dim strLdgrDelXML As String
            Dim intCtr As Integer
            Dim inti As Integer
            Dim strOprId, strResult As String
            intCntDr = 0

            For intCtr = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drNewRow = dsOwnHdr.Tables("HeaderLdgr").NewRow()
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drNewRow)
                dsCrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(intCtr)("PrdID"))
                dsDrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(intCtr)("PrdID"))
                dsCrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsDrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                strPrdType = dsCrOprID.Tables(1).Rows(0)("PrdType")
                With dsOwnHdr.Tables(0).Rows(intCntDr)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(intCtr)("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intCtr)("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intCtr)("AcctID")
                    .Item("OprBrID") = strBrId
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intCtr)("TxnIDHdr")
                    ' The header's FASTxnID is used here rather than strIGrp. For "MC" the two are
                    ' the same value, since FnBuildMiscTxnHdrDS copies FASTxnID into strIGrp.
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    If dsTranDet.Tables(0).Rows(intCtr)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(intCtr)("BOID")) = "" Then
                            .Item("OprID") = dsCrOprID.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intCtr)("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(intCtr)("BOID")) = "" Then
                            .Item("OprID") = dsDrOprID.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intCtr)("BOID")
                        End If
                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")

                    .Item("GrdRecStatus") = "WH"

                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intCtr)("TxnCyID")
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
                strLdgrDelXML = strLdgrDelXML & "<Ledger>" & "<NewDataSet>" & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")

                drNewRow1 = dsOwnDet.Tables("DetailLdgr").NewRow()
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drNewRow1)
                strPrdId = dsTranDet.Tables(0).Rows(intCtr)("PrdID")
                strGLHeadId = dsTranDet.Tables(0).Rows(intCtr)("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(intCtr)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intCtr)("OptnTypeID")
                strOprId = dsOwnHdr.Tables(0).Rows(intCntDr)("OprID")

                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdId, strGLHeadId, IIf(strTxnType = "Debit", "D", "C"), strOprId, strOptnTypeID)

                With dsOwnDet.Tables(0).Rows(intCntDr)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intCtr)("OptnTypeID")
                    .Item("OptnName") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnName")
                    ' OptnID comes from the business-operation lookup here, not from the grid's GL
                    ' head as in FnBuildHdrDS.
                    .Item("OptnID") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnId")
                    .Item("SetlmntID") = dsBusnsOprtnDet.Tables(1).Rows(0)("SetlmntId")
                    .Item("SetlmntOptnName") = dsBusnsOprtnDet.Tables(1).Rows(0)("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intCtr)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intCtr)("DrAmt"), dsTranDet.Tables(0).Rows(intCtr)("CrAmt"))
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intCtr)("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")
                    .Item("GrdRecStatus") = "WH"
                    .Item("TokenNo") = 0

                    ' The contra rule is the same as in FnBuildHdrDS: the first deleted row's BOID
                    ' decides for all rows.
                    If Trim(dsTranDet.Tables(0).Rows(0)("BOID")) <> "" Then
                        If Not (intCtr = 0) Then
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
                    .Item("ValueDt") = ""
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intCtr)("Narration")
                    .Item("HdrUnqID") = ""

                    ' Deleted rows keep their original serial, and no new numbers are assigned.
                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intCtr)("TxnInsGrpSlNo")
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType

                End With

                dsOwnDet.DataSetName = "NewDataSet"
                strLdgrDelXML = strLdgrDelXML + clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strLdgrDelXML = strLdgrDelXML & "</NewDataSet>" & "</Ledger>"

                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))

            Next
            strResult = strLdgrDelXML
            Return strResult
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Function FnFilteredDS"

    ''' <summary>
    ''' Returns a dataset with the same schema as dsTranDet, holding only first-table rows whose
    ''' TxnType equals strFilterTyp, for example "Credit". The schema is copied through GetXmlSchema
    ''' and ReadXmlSchema. Rows are added with LoadDataRow on the new dataset, so the source is not
    ''' changed.
    ''' </summary>
    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet
        Dim ValueRow() As Object
        Dim dsNewDs As New DataSet
        Dim dsNewDs1 As New DataSet
        Dim dt As New DataTable
        Dim dr() As DataRow
        Dim retValue As Integer
        Dim drow As DataRow = dt.NewRow()
        dsNewDs1 = dsTranDet.Copy()
        Dim strSchema As String = dsNewDs1.GetXmlSchema().ToString()
        Dim strReader As New System.IO.StringReader(strSchema)
        dsNewDs.ReadXmlSchema(strReader)
        If dsNewDs1.Tables(0).DefaultView.Count <> 0 Then
            dt = dsNewDs1.Tables(0).Copy()
        End If

        ' The filter value is placed between single quotes inside the Select expression.
        dr = dsNewDs1.Tables(0).Select("TxnType = '" & strFilterTyp & "'")
        For retValue = 0 To dr.Length() - 1
            ValueRow = dr(retValue).ItemArray()
            dsNewDs.Tables(0).LoadDataRow(ValueRow, False)
        Next
        Return dsNewDs
    End Function

#End Region

#Region "Function FnInitializesDS "

    ''' <summary>
    ''' Recreates the misc header, misc detail and both ledger datasets. Rows from an earlier save
    ''' on this instance therefore cannot leak into the next XML.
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
#End Region

#Region "Function FnInitOwnHdrDS "

    ''' <summary>
    ''' Schema for HeaderLdgr rows, with every column a string. Names must match what FnBuildHdrDS
    ''' and FnBuildDelXMl assign, since assigning a column that does not exist throws.
    ''' </summary>
    Private Function FnInitOwnHdrDS()
        Try
            Dim dt As DataColumnCollection
            Dim type As System.Type

            dsOwnHdr = New DataSet()
            dsOwnHdr.Tables.Add("Table")
            dsOwnHdr.Tables(0).TableName = "HeaderLdgr"

            dt = dsOwnHdr.Tables(0).Columns
            With dt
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
#End Region

#Region "Function FnInitOwnDetlDS "

    ''' <summary>
    ''' Schema for DetailLdgr rows. TokenNo is the only Int32 column, and the rest are strings.
    ''' BRDID is added later by FnBuildHdrDS.
    ''' </summary>
    Private Function FnInitOwnDetlDS()
        Try
            Dim dt As DataColumnCollection
            Dim type As System.Type

            dsOwnDet = New DataSet()
            dsOwnDet.Tables.Add("DetailLdgr")

            dt = dsOwnDet.Tables(0).Columns
            With dt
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
#End Region

#Region "Function FnInitMiscHdrDS "

    ''' <summary>
    ''' Schema for the MiscTxnHdr row built by FnBuildMiscTxnHdrDS. Columns a given tag does not
    ''' fill stay unset in the row.
    ''' </summary>
    Private Function FnInitMiscHdrDS()
        Try
            Dim dt As DataColumnCollection
            Dim type As System.Type

            dsMiscHdr = New DataSet()
            dsMiscHdr.Tables.Add("Table")
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"

            dt = dsMiscHdr.Tables(0).Columns
            With dt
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
#End Region

#Region "Function FnInitMiscDetDS "

    ''' <summary>
    ''' Schema for MiscTxnDet rows, one per grid line, filled by FnBuildMiscTxnDetDS. TxnAmt is held
    ''' as a string like every other column.
    ''' </summary>
    Private Function FnInitMiscDetDS()
        Try
            Dim dt As DataColumnCollection
            Dim type As System.Type

            dsMiscDet = New DataSet()
            dsMiscDet.Tables.Add("Table")
            dsMiscDet.Tables(0).TableName = "MiscTxnDet"

            dt = dsMiscDet.Tables(0).Columns
            With dt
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
#End Region

#Region "Function FnInitFASDS "

    ''' <summary>
    ''' Single-table schema for the FAS detail row written by FnBuildFASDet.
    ''' </summary>
    Private Function FnInitFASDS()
        Try
            Dim dt As DataColumnCollection
            Dim type As System.Type

            dsFasDet = New DataSet()
            dsFasDet.Tables.Add("Table")
            dsFasDet.Tables(0).TableName = "FASDet"

            dt = dsFasDet.Tables(0).Columns
            With dt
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
#End Region

#Region "Function FnBuildFASDet"

    ''' <summary>
    ''' Builds a one-row FAS detail from the branch, header business date and current user. CrtdDt
    ''' is strLogDt, the log date, not the date-time used for other audit columns. FASTxnID is read
    ''' from the header as it stands when this runs.
    ''' </summary>
    Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim drNewRow As DataRow
            Dim dblAryTotlDebit() As Double
            Dim intLoop, intCntr As Integer
            Dim strFASDet As String

            drNewRow = dsFasDet.Tables("FASDet").NewRow()
            dsFasDet.Tables("FASDet").Rows.Add(drNewRow)

            With dsFasDet.Tables(0).Rows(0)
                .Item("BrID") = strBrId
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                .Item("CrtdBy") = strUsrID
                .Item("CrtdDt") = strLogDt
                .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")
            End With

            strFASDet = objTTDepr.FnXMLInAttrFrmt(dsFasDet)

            Return strFASDet
        Catch
            Throw
        End Try

    End Function
#End Region

#Region "Function FnView"

    ''' <summary>
    ''' Dispatches view tags. "V" and "M" must pass objBL key-field validation before FnFetchDetls
    ''' loads the record. "G", "U" and "H" go to FnFetchHDU, which works from HDU_PK_ID.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()
        Try

            Dim ary(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case strOPRTN
                Case "V", "M"
                    ary = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If ary(0) = "-1" Then ary = FnFetchDetls(XMLStr)
                Case "G", "U", "H"
                    ary = FnFetchHDU(XMLStr)
            End Select
            Return ary

        Catch
            Throw
        End Try

    End Function
#End Region

#Region "Function Print"

    ''' <summary>
    ''' Prints the voucher-list report for the current transaction. It fills two selection rows with
    ''' the business date, type "JVP", option "ALL" and FASTxnID. Business-rule validation runs
    ''' unless AllowOverride is True. It then builds "name=value" report parameters and gets a URL
    ''' from objViewReport, which is stored in TBLCONTROLDEF. strUnqID and strTNameHdr must already
    ''' be set by FnSetToDB.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)

        Dim strReportName As String
        Dim strReceiptNo, strURL As String
        Dim aryret(3), aryRslt(2), aryRefNos(2) As String
        Dim DsView1, dsRptParams, dsVchrSelLst As New DataSet()
        Dim ParameterFields(), ParToColnName(), ParToTblName() As String
        Dim intParam As Integer
        Dim Branchid, strOfflineReportPath As String
        Dim strFileName, strProjectPath As String
        Dim strXmlDs As String
        Dim aryUnAuthRslt(2) As String

        strURL = ""

        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            ' The browser language replaces strLang here and stays in the field for later calls on
            ' this instance.
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            Branchid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")

            strConn = objBConfg.GetCnStr
            ' A connection is opened under the existing key. It is closed before the report call
            ' and again in Finally.
            objTxn.FuncCreateConnection(strUnqID, strConn)

            strReportName = "VchrLst"


            strXmlDs = objTTDepr.FnDSToXML(dsOM)


            dsVchrSelLst = New DataSet()
            ' Column index 1 of the first control row holds the selection XML. Rows 0 and 1 of its
            ' first table are both filled below, so that XML must yield at least two rows.
            dsVchrSelLst = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)(1), "")
            dsVchrSelLst.Tables(0).TableName = "TBLCONTROL"


            dsVchrSelLst.Tables(0).Columns.Add("VchrDt")
            dsVchrSelLst.Tables(0).Columns.Add("VchrType")
            dsVchrSelLst.Tables(0).Columns.Add("FromDate")
            dsVchrSelLst.Tables(0).Columns.Add("OptionType")
            dsVchrSelLst.Tables(0).Columns.Add("ToDate")
            dsVchrSelLst.Tables(0).Columns.Add("FromNo")
            dsVchrSelLst.Tables(0).Columns.Add("ToNo")

            dsVchrSelLst.Tables(0).Rows(0).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            dsVchrSelLst.Tables(0).Rows(0).Item("VchrType") = "JVP"
            dsVchrSelLst.Tables(0).Rows(0).Item("FromDate") = ""
            dsVchrSelLst.Tables(0).Rows(0).Item("OptionType") = "ALL"
            dsVchrSelLst.Tables(0).Rows(0).Item("ToDate") = ""
            dsVchrSelLst.Tables(0).Rows(0).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            dsVchrSelLst.Tables(0).Rows(0).Item("ToNo") = ""


            dsVchrSelLst.Tables(0).Rows(1).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            dsVchrSelLst.Tables(0).Rows(1).Item("VchrType") = "JVP"
            dsVchrSelLst.Tables(0).Rows(1).Item("FromDate") = ""
            dsVchrSelLst.Tables(0).Rows(1).Item("OptionType") = "ALL"
            dsVchrSelLst.Tables(0).Rows(1).Item("ToDate") = ""
            dsVchrSelLst.Tables(0).Rows(1).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            dsVchrSelLst.Tables(0).Rows(1).Item("ToNo") = ""


            ' AllowOverride True bypasses FnBrValidation and continues as if validation had
            ' passed.
            If Not AllowOverride = CBool("True") Then
                aryRslt = objbr.FnBrValidation(strMnuID, strXmlDs, strOPRTN, strUnqID, strLang, False, "", "", "", "", "")
            Else
                aryRslt(0) = "-1"
            End If

            ' aryRslt(0) is compared with the number 0, so Visual Basic converts the string. A
            ' validation result of "0" is returned unchanged, and any other value goes on to build
            ' the report.
            If aryRslt(0) = 0 Then
            Else
                aryRslt(0) = "-1"
                ' Parameters come back ordered from FnGetParamByOrder. The three arrays are sized
                ' to the parameter count so index intParam lines up across them.
                aryRslt = objReports.FnGetParamByOrder(strUnqID, strReportName)
                If aryRslt(0) = "-1" Then
                    dsRptParams = objTTDepr.FnXMLToDS(aryRslt(1), "")
                    ReDim ParameterFields(dsRptParams.Tables(0).Rows.Count - 1)
                    ReDim ParToColnName(dsRptParams.Tables(0).Rows.Count - 1)
                    ReDim ParToTblName(dsRptParams.Tables(0).Rows.Count - 1)

                    For intParam = 0 To dsRptParams.Tables(0).Rows.Count - 1
                        ParameterFields(intParam) = dsRptParams.Tables(0).Rows(intParam)("ParameterName")
                        ParToTblName(intParam) = dsRptParams.Tables(0).Rows(intParam)("ParamTblName")
                        ParToColnName(intParam) = dsRptParams.Tables(0).Rows(intParam)("ParameterField")
                        ' ParamSection picks the value source: "D" reads the named table and
                        ' column of dsVchrSelLst, "H" an environment value, "X" the header
                        ' FASTxnID, and "V" the stored ParamValue. For example, name "P" with
                        ' section "X" and FASTxnID "125" gives "P=125". Other sections leave the
                        ' bare name. strXmlDs is reused to hold the section code.
                        strXmlDs = dsRptParams.Tables(0).Rows(intParam)("ParamSection")

                        If strXmlDs = "D" Then
                            ParameterFields(intParam) = ParameterFields(intParam) & "=" & FnGetFldValues(dsVchrSelLst, ParToTblName(intParam), ParToColnName(intParam))
                        ElseIf strXmlDs = "H" Then
                            ParameterFields(intParam) = ParameterFields(intParam) & "=" & objBSyGen.FnRtnEntColValue(ColnEntVar, ParToColnName(intParam))
                        ElseIf strXmlDs = "X" Then
                            ParameterFields(intParam) = ParameterFields(intParam) & "=" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
                        ElseIf strXmlDs = "V" Then
                            ParameterFields(intParam) = ParameterFields(intParam) & "=" + (dsRptParams.Tables(0).Rows(intParam)("ParamValue"))
                        End If
                    Next

                    objTxn.FuncCloseConnection(strUnqID)
                    strURL = objViewReport.ViewReport(strUnqID, strReportName, strUsrID, ParameterFields, Nothing, Nothing)
                    aryRslt(0) = "-1"
                    dsOM.Tables("TBLCONTROLDEF").Rows(0)("URL") = strURL
                    strReceiptNo = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID").ToString
                    ' The receipt number shown with P010 is the header FASTxnID.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " & strReceiptNo & "", "")
                    aryRslt(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    ' When the report parameters cannot be fetched, the status is "0" with V002,
                    ' and no URL is set.
                    aryRslt(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"), "")
                    aryRslt(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End If
            Return aryRslt
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

#Region "FnGetFldValues"

    ''' <summary>
    ''' Reads FieldName from the first row of the first table named TableName. A blank or
    ''' whitespace-only value becomes the literal string "Null", so "  " gives "Null". If no table
    ''' matches, the function returns its default value, Nothing.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String

        Dim i As Integer
        Dim strValue As Object
        Try

            For i = 0 To Ds.Tables.Count - 1
                If Ds.Tables(i).TableName = TableName Then
                    strValue = Ds.Tables(i).Rows(0)(FieldName)
                    If Len(Trim(strValue)) = 0 Then
                        strValue = "Null"
                    End If
                    FnGetFldValues = strValue
                    Exit Function
                End If
            Next

        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#End Region

#Region "Get Misc Trans Details"

#Region "Fn Fetch Details"
    ''' <summary>
    ''' Loads a saved transaction for view ("V") or modify ("M"), selecting by FASTxnID and business
    ''' date. For "V", the lines become the grid and record status is set. "M" reads the
    ''' unauthorised copy keyed by IBTNo|FASTxnID|BusnDt, whether the select returned "-1" or "0".
    ''' The final block maps the status to the response.
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()

        Try
            Dim strAry(2), aryDFRslt(2) As String
            Dim dsGrid As New DataSet()
            Dim objScrDAL As DAL_MiscTrans_CRVSO
            objScrDAL = objDAL
            Dim strIBTNo, strBusnDt, strFasTxnID, strSelTxnId As String
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema) ' Setting the data in respective data set.

            strTxnFlg = "Y"
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
            strFasTxnID = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            strBusnDt = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            ' The business date from the header and the last argument "0" are passed to the select
            ' along with the operation tag and menu.
            aryDFRslt = objScrDAL.FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strFasTxnID, strSelTxnId, strBusnDt, "0")
            If aryDFRslt(0) = "-1" Then
                If strOPRTN = "V" Then
                    dsGrid = objTTDepr.FnXMLToDS(aryDFRslt(1), "")
                    dsGrid.Tables(0).TableName = "ITEMDET"
                    dsGrid.Tables(0).Columns.Remove("FASTxnID")
                    dsGrid.Tables(0).Columns.Remove("BusnDt")
                    ' FASTxnID and BusnDt are dropped before the lines become TranDet_GrdXml,
                    ' matching the grid shape built for IBT lines in FnFetchFrmDB.
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsGrid)

                    strScrMVal = strIBTNo & "|" & strFasTxnID & "|" & strBusnDt
                    ' Record status for the viewed record is written into ColnEntVar before the
                    ' XML is rebuilt, so the screen receives it.
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                    aryDFRslt(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                ElseIf strOPRTN = "M" And aryDFRslt(0) = "-1" Then
                    strScrMVal = strIBTNo & "|" & strFasTxnID & "|" & strBusnDt
                    aryDFRslt = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If aryDFRslt(0) = "-1" Then
                        aryDFRslt = FnChkRtnDS(objTTDepr.FnXMLToDS(aryDFRslt(1), ""), XMLstr)
                    End If
                Else
                    ' Other tags get V038 and third element "0", which the mapping below returns
                    ' as status "0" with this XML.
                    aryDFRslt(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", objTTDepr.FNReadResource("V038", strLang, "MSG"), "")
                    aryDFRslt(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    aryDFRslt(2) = "0"
                End If
            ElseIf strOPRTN = "M" And aryDFRslt(0) = "0" Then
                strScrMVal = strIBTNo & "|" & strFasTxnID & "|" & strBusnDt
                aryDFRslt = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If aryDFRslt(0) = "-1" Then
                    aryDFRslt = FnChkRtnDS(objTTDepr.FnXMLToDS(aryDFRslt(1), ""), XMLstr)
                End If
            End If
            ' Mapping: "-1" passes the XML through, and "6" adds P009. A third element of "0"
            ' returns element 1 as is. Any other outcome adds P019 for view or V017 otherwise.
            If aryDFRslt(0) = "-1" Then
                strAry(0) = "-1"
                strAry(1) = aryDFRslt(1)
            ElseIf aryDFRslt(0) = "6" Then
                strAry(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                strAry(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            ElseIf aryDFRslt(2) = "0" Then
                strAry(0) = "0"
                strAry(1) = aryDFRslt(1)
            Else
                strAry(0) = "0"
                If strOPRTN = "V" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                End If
                strAry(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            Return strAry

        Catch
            Throw
        End Try

    End Function
#End Region

#Region "Fn Fetch HDU"
    ''' <summary>
    ''' Loads a stored copy of the screen by HDU_PK_ID. "G" reads from drafts and "U" from
    ''' unauthorised records, each unwrapped by FnChkRtnDS. "H" makes no lookup, so its status stays
    ''' unset and Err013 is added. A blank key returns status "0" with the error for the tag.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()

        Try
            Dim dtHdrDet, dtCntrlDet, dtCntlDef, dtDayTrns As DataTable
            Dim aryDFRslt(2), StrAryView(2) As String
            Dim DsView3, dsMiscTranDet As New DataSet()
            dtHdrDet = New DataTable(strTNameHdr)
            dtCntrlDet = New DataTable("TBLCONTROL")
            dtCntlDef = New DataTable("TBLCONTROLDEF")
            dtDayTrns = New DataTable("FAS_tDayTrans")
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnFlg = "Y"
            If Not strKeyID = "" Then
                If strOPRTN = "G" Then
                    aryDFRslt = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If aryDFRslt(0) = "-1" Then
                        aryDFRslt = FnChkRtnDS(objTTDepr.FnXMLToDS(aryDFRslt(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    aryDFRslt = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If aryDFRslt(0) = "-1" Then
                        aryDFRslt = FnChkRtnDS(objTTDepr.FnXMLToDS(aryDFRslt(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "H" Then
                End If
            Else
                ' With no key, element 1 is first set to the request XML. The block below then
                ' replaces it with the rebuilt screen and message.
                aryDFRslt(0) = "0"
                aryDFRslt(1) = XMLstr
            End If
            If Not aryDFRslt(0) = "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error", objTTDepr.FNReadResource("Err012", strLang, "MSG"), "")
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error", objTTDepr.FNReadResource("Err013", strLang, "MSG"), "")
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error", objTTDepr.FNReadResource("Err011", strLang, "MSG"), "")
                End If
                aryDFRslt(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return aryDFRslt
        Catch
            Throw
        End Try

    End Function
#End Region

#End Region

#Region "Unauthorize Function"

    ''' <summary>
    ''' Writes the unauthorised copy of the record under strScrMVal. For "MC" an existing record is
    ''' updated with ModBy and ModDt. When none exists, or for other tags, a new one is inserted. If
    ''' _ParentMnuId is set and the parent has no record, the parent's is inserted first with
    ''' _ParentXML, and this one only if that succeeds. A failing insert is reported as "0".
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Try
            Dim aryRslt(2), aryUnAuthRslt(2) As String

            Dim objUnAuth1 As TTUnAuthorized
            objUnAuth1 = objUnAuth
            ' objUnAuth1 is another reference to the same objUnAuth object, so FuncInitComp acts
            ' on the shared instance used everywhere else.
            objUnAuth1.FuncInitComp()

            If Oprtn = "MC" Then
                aryUnAuthRslt = objUnAuth1.FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                ' A "0" from FnFetchFrmUnAuth is treated as no record for this key, so an insert
                ' is done instead of an update.
                If aryUnAuthRslt(0) = "0" Then
                    If Not (_ParentMnuId = "") Then
                        aryUnAuthRslt = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If aryUnAuthRslt(0) = "0" Then
                            aryUnAuthRslt = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                            If aryUnAuthRslt(0) = "-1" Then
                                aryUnAuthRslt = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If Not aryUnAuthRslt(0) = "-1" Then aryUnAuthRslt(0) = "0"
                            Else
                                aryUnAuthRslt(0) = "0"
                            End If
                        Else
                            aryUnAuthRslt = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If Not aryUnAuthRslt(0) = "-1" Then aryUnAuthRslt(0) = "0"
                        End If
                    Else
                        aryUnAuthRslt = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If Not aryUnAuthRslt(0) = "-1" Then aryUnAuthRslt(0) = "0"
                    End If
                Else
                    aryUnAuthRslt = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                End If
            Else
                If Not (_ParentMnuId = "") Then
                    aryUnAuthRslt = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                    If aryUnAuthRslt(0) = "0" Then
                        aryUnAuthRslt = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                        If aryUnAuthRslt(0) = "-1" Then
                            aryUnAuthRslt = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If Not aryUnAuthRslt(0) = "-1" Then aryUnAuthRslt(0) = "0"
                        Else
                            aryUnAuthRslt(0) = "0"
                        End If
                    Else
                        aryUnAuthRslt = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If Not aryUnAuthRslt(0) = "-1" Then aryUnAuthRslt(0) = "0"
                    End If
                Else
                    aryUnAuthRslt = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                    If Not aryUnAuthRslt(0) = "-1" Then aryUnAuthRslt(0) = "0"
                End If
            End If
            objUnAuth1 = Nothing
            Return aryUnAuthRslt
        Catch
            Throw
        End Try

    End Function

#End Region

#Region "Function FnSetDraft"

    ''' <summary>
    ''' Saves the whole screen as a draft in its own ReadCommitted transaction. A blank HDU_PK_ID
    ''' inserts a new draft keyed by strScrMVal; otherwise that draft is updated. It commits with
    ''' P005 on "-1" and rolls back with P026 otherwise. It closes the connection itself before
    ''' returning.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        Try
            Dim strDraftID As String
            Dim ary(2) As String
            Dim strDraftXml As String
            Dim objDrf1 As DAL_Draft

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The draft holds dsOM serialized with FnDSToXML, which FnFetchHDU later reads back
            ' through FnChkRtnDS.
            strDraftXml = objTTDepr.FnDSToXML(dsOM)

            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"
            strDraftID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            objDrf1 = objDrafts
            If strDraftID = "" Then
                ary = objDrf1.FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, strDraftXml, strUsrID, strLogDtTime)
            Else
                ary = objDrf1.FnUpdateDraft(strUnqID, strDraftID, strDispFld, strDraftXml, strUsrID, strLogDtTime)
            End If
            objDrf1 = Nothing
            If ary(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                ary(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                ary(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            objTxn.FuncCloseConnection(strUnqID)
            Return ary
        Catch
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Unwraps a stored screen. The first column of the first row holds the saved XML, which is
    ''' parsed and, if it has rows, becomes dsOM with HDU_PK_ID restored from the request. For "M",
    ''' "U" and "H" record status is added. An empty outer dataset returns with both elements unset.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Try
            Dim DsView2 As New DataSet()
            Dim aryAryRslt(2) As String
            Dim strDocID As String
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strDocID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    Dim strInnerXML As String = DS.Tables(0).Rows(0).Item(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(strInnerXML, "")
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strDocID
                            aryAryRslt(0) = "-1"
                            ' For "U" the document ID becomes the record key passed to
                            ' FnReturnRecStatusEnt.
                            If strOPRTN = "U" Then strScrMVal = strDocID
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If
                            aryAryRslt(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            aryAryRslt(0) = "0"
                            aryAryRslt(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        aryAryRslt(0) = "0"
                        aryAryRslt(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If
            Return aryAryRslt
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Schema for the TransactionDetails rows that FnBuildFASRecs fills, one per grid line, all as
    ''' strings.
    ''' </summary>
    Private Function FnInitDSForFAS()
        Try
            Dim dt As DataColumnCollection
            Dim type As System.Type

            DsFas = New DataSet()
            DsFas.Tables.Add("TransactionDetails")

            dt = DsFas.Tables(0).Columns
            With dt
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
    ''' Builds one TransactionDetails row per grid line, with voucher type and origin "CRVSO" and
    ''' the business date as available date. Every line gets the branch currency strCyId and the
    ''' header's IsRvrsl. Both DrAmt and CrAmt are copied, and TxnType is reduced to "D" or "C".
    ''' </summary>
    Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim drNewRow As DataRow
            Dim dblAryTotlDebit() As Double
            Dim intLoop, intCntr As Integer
            Dim strFASHdr As String

            ' Row index intCntr matches the grid index because DsFas starts empty from
            ' FnInitDSForFAS.
            For intCntr = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drNewRow = DsFas.Tables("TransactionDetails").NewRow()
                DsFas.Tables("TransactionDetails").Rows.Add(drNewRow)

                With DsFas.Tables(0).Rows(intCntr)
                    .Item("OprtngBrID") = strBrId
                    .Item("VchType") = "CRVSO"
                    .Item("VchNo") = ""
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intCntr)("PrdID")
                    .Item("GLHeadID") = dsTranDet.Tables(0).Rows(intCntr)("GLHeadId")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intCntr)("AcctID")
                    .Item("AcctBrID") = dsTranDet.Tables(0).Rows(intCntr)("BrID")
                    .Item("ValDt") = dsTranDet.Tables(0).Rows(intCntr)("ValueDt")
                    .Item("AvalDt") = strBusnsDt
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(intCntr)("TxnType") = "Debit", "D", "C")
                    .Item("DrAmt") = dsTranDet.Tables(0).Rows(intCntr)("DrAmt")
                    .Item("CrAmt") = dsTranDet.Tables(0).Rows(intCntr)("CrAmt")
                    .Item("CyID") = strCyId
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intCntr)("Narration")
                    .Item("InitFrom") = "CRVSO"
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0)("IsRvrsl")
                End With
            Next
            strFASHdr = objTTDepr.FnXMLInAttrFrmt(DsFas)
            Return strFASHdr
        Catch
            Throw
        End Try

    End Function

#Region "Generate ID Function"

    ''' <summary>
    ''' Returns the "Value" of the first row GetNextValue gives for the purpose and branch, or
    ''' Nothing when it returns no rows. It does not call SetNextValue.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strBrID As String)

        Dim dsGen, dsSet As New DataSet
        Dim strVal As String
        Try
            dsGen = objTTDepr.FnXMLToDS(objSeqGen.GetNextValue(strUniqueID, strPurpose, strBrID), "")
            If dsGen.Tables.Count > 0 Then
                If dsGen.Tables(0).Rows.Count > 0 Then
                    strVal = dsGen.Tables(0).Rows(0)("Value")
                    Return strVal
                End If
            End If


        Catch
            Throw
        End Try

    End Function
#End Region

#Region "Set Id Function"

    ''' <summary>
    ''' Passes the current value to SetNextValue. When the returned Changed is anything but "0", the
    ''' returned Value is used; otherwise the value passed in is kept.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsSet As New DataSet()
            Dim dsGET As New DataSet()
            Dim strVal As String

            dsSet = objTTDepr.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
            If dsSet.Tables(0).Rows(0)("Changed") <> "0" Then
                strVal = dsSet.Tables(0).Rows(0)("Value")
            Else
                strVal = strCurVal
            End If
            Return strVal
        Catch
            Throw
        End Try

    End Function
#End Region

#Region "Set Auto Number Function"

    ''' <summary>
    ''' Draws a number for strPurpose and branch: it reads the next value, then passes it to
    ''' SetNextValue. If Changed is "1", the value SetNextValue returned wins; otherwise the one
    ''' read first is used. An empty GetNextValue result makes it return Nothing. It always uses the
    ''' field strUnqID.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBrID As String)

        Dim dsGEN, dsSetNext As New DataSet()
        Dim strCurValue As String
        Try
            dsGEN = objTTDepr.FnXMLToDS(objSeqGen.GetNextValue(strUnqID, strPurpose, strBrID), "")
            If dsGEN.Tables.Count > 0 Then
                If dsGEN.Tables(0).Rows.Count > 0 Then
                    strCurValue = dsGEN.Tables(0).Rows(0)("Value")

                    dsSetNext = objTTDepr.FnXMLToDS(objSeqGen.SetNextValue(strUnqID, strCurValue, strPurpose, "", strBrID), "")
                    If dsSetNext.Tables(0).Rows(0)("Changed") = "1" Then
                        Return dsSetNext.Tables(0).Rows(0)("Value")
                    Else
                        Return strCurValue
                    End If
                End If
            End If

        Catch ex As Exception
            Throw
        End Try

    End Function
#End Region

#Region "Assign to DS"

    ''' <summary>
    ''' Sets one column on every row of the first table, adding it as a string column if missing. An
    ''' empty ItmVal adds the column but writes nothing, so existing values or DBNull stay. For
    ''' example, ("APPROVE", "Y") on a one-row header adds APPROVE and sets it to "Y".
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim i As Integer
            With DSet
                If Not .Tables(0).Columns.Contains(ItmName) Then
                    .Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
                End If
                For i = 0 To DSet.Tables(0).Rows.Count - 1
                    If ItmVal <> "" Then
                        DSet.Tables(0).Rows(i).Item(ItmName) = ItmVal.ToString
                    End If
                Next
            End With
        Catch
            Throw
        End Try
    End Function
#End Region

#Region "Approval XML"
    ''' <summary>
    ''' Builds a one-row HeaderDetail dataset with menu ID, branch, group ID, business date, a fixed
    ''' source text, log date and user. The final DataSetName is "NewDataSet", since it is set again
    ''' after "DETAIL".
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String
        Try
            Dim dtable As DataColumnCollection
            Dim drHdr As DataRow
            Dim aryKeyValue() As String
            Dim strApprovalXML, strTxnSrc As String

            dsApproval = New DataSet()
            aryKeyValue = New String(2) {}
            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                dtable = .Tables(0).Columns
                .Tables(0).TableName = "HeaderDetail"
            End With
            With dtable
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

            drHdr = dsApproval.Tables(0).NewRow()
            dsApproval.Tables(0).Rows.Add(drHdr)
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

            strApprovalXML = objTTDepr.FnDSToXML(dsApproval)

            Return strApprovalXML

        Catch
            Throw
        End Try

    End Function
#End Region

#Region "Function FnSetTaskGrp"
    ''' <summary>
    ''' For tags "N" and "NC", sets evTASKNAME. strFrmName holds Nothing here, and Nothing &amp;
    ''' "HideKeyFlds" is "HideKeyFlds", the same value FnFetchFrmDB sets. The dataset parameter is
    ''' returned as received.
    ''' </summary>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        Dim strTNameDet, strFrmName As String
        Try
            strTNameDet = "INT_tMiscTxnDet"
            If strOPRTN = "N" Or strOPRTN = "NC" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", strFrmName & "HideKeyFlds")
            End If
            Return dsOM
        Catch
            Throw
        End Try
    End Function
#End Region

End Class
