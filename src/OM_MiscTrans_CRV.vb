Imports WELNONO.FAS.BL
Imports WELNONO.FAS.DAL
Imports WELNONOFRW.FRW
Imports TTDataAccess.FRW.TTDataAccess
Public Class OM_MiscTrans_CRV
    '-------------------------------------------------------------------------------------------------------------------------------
    '<Comments> Declaration </Comments>
    '-------------------------------------------------------------------------------------------------------------------------------

    Dim objAdds As New DAL_Address
    ''' <summary>
    ''' Collaborators created once per instance and shared by every method below. objXMLMsg turns
    ''' screen XML into ColnEntVar and dsOM and back again, and objBSyGen reads and changes single
    ''' environment values. objDAL, objUnAuth, objDrafts, objILP and objSeqGen do the data reads and
    ''' writes, each addressed by the key strUnqID.
    ''' </summary>
    Dim objBSyGen As New WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As New DAL_WELNONO.clsWELNONO
    Dim objBL As New BL_MiscTrans_CRV
    Dim objDAL As New DAL_MiscTrans_CRV
    Dim objILP As New clsInstLdgrPosting
    ''' <summary>
    ''' Connections and transactions are named by the string key strUnqID rather than held as
    ''' objects. FnFetchFrmDB, FnLSASMSG, FnSetToDB, FnDeleteFrmDB and Fnprint each open one under
    ''' that key and close it in a Finally block. Every begin, commit and rollback in this class
    ''' passes the same key.
    ''' </summary>
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objXMLMsg As New TTXMLMessage.clsXMLMessage
    Dim objBConfg As New CBS_Config.CBS_Config
    Dim objSeqGen As New TTSeqCreator.DAComCon_SeqCreator
    Dim objUnAuth As New TTUnAuthorized.TTUnAuthorized
    Dim objTTDepr As New TTDeveloper.StrManip
    Dim objDrafts As New TTDraft.DAL_Draft
    Dim objbr As New BRValidation.ClsBRValidation
    Dim objViewReport As New OM_Reports.Report
    Dim objReports As New DAL_Reports.DAL_Report
    'Variables To Hold Values from DB
    Private dsOM As DataSet
    ''' <summary>
    ''' Environment values of the current request (user, menu, branch, dates, operation tag) as
    ''' filled by FuncGetXMLString. They are read with FnRtnEntColValue and changed with
    ''' FnChngEntColValues, and FuncSetXMLString writes them back into the reply, so any change made
    ''' here reaches the screen.
    ''' </summary>
    Private ColnEntVar() As Collection
    Private ColnEntVar1() As Collection
    ''' <summary>
    ''' Language used to read resource messages. It stays "en-US" unless Fnprint runs, which
    ''' overwrites it from evUsrBrwLang; that value then remains for later calls on the same
    ''' instance.
    ''' </summary>
    Dim strLang As String = "en-US"
    ''' <summary>
    ''' Set to "Y" once a transaction may be open, so that catch blocks roll back only in that case.
    ''' FnSetMiscTran resets it to "N" before it builds anything.
    ''' </summary>
    Private strTxnFlg As String
    Private strKeyID As String
    Private strConn As String
    Private StrErrMsg As String
    Private XMLSchema As String
    Private strMsgs As String
    Private strScrID As String
    Private strUsrID As String
    Private strOPRTN As String
    Private strMnuID As String
    Private strOptnTypeID As String
    Private strLogDt As String
    Private strLogDtTime As String
    ''' <summary>
    ''' Key built from user id, menu id and request date-time. For example "U7" &amp; "M12" &amp;
    ''' "T1" gives "U7M12T1". It names the connection in objTxn and is passed to every data-access
    ''' call, so every database method must run after an entry point has set it.
    ''' </summary>
    Private strUnqID As String
    Private strTNameHdr As String
    Private strTNameDet As String
    Private strBrId As String
    Private strOprBrID As String
    Private strDispFld As String
    Private strCyId As String
    Private DsFas As New DataSet
    Private strXML As String
    Private XMLCaption As String
    Private xmlDoc As New Xml.XmlDocument
    Private strTxnId As String
    Private StrVchId As String
    ''' <summary>
    ''' Instance group id of the transaction being saved: a fresh "IGRP" sequence value for NC and
    ''' GC, otherwise the existing FASTxnID. FnBuildMiscTxnHdrDS sets it, and the detail, ledger and
    ''' queue steps read it, so that builder must run first.
    ''' </summary>
    Private strIGrp As String
    Private strBusnsDt As String

    ''' <summary>
    ''' Scratch datasets recreated by the FnInit methods before each save. The builders only add
    ''' rows to them and then serialize them into the XML passed to the data layer.
    ''' </summary>
    Private dsOwnHdr, dsOwnDet, dsMiscHdr, dsMiscDet, dsFasDet, dsApproval As DataSet
    ''' <summary>
    ''' Highest TxnInsGrpSlNo among current and deleted grid lines, taken before new serials are
    ''' handed out. FnBuildMiscTxnDetDS writes it and FnBuildHdrDS uses it as the base for its own
    ''' numbering.
    ''' </summary>
    Dim intFinVal As Integer
    ''' <summary>
    ''' Composite record key "IBTNo|FASTxnID|BusnDt". For example IBTNo "0", FASTxnID "125" and
    ''' business date D give "0|125|D". It identifies the record in the approval queue and in
    ''' drafts; FnChkRtnDS replaces it with the queue key for tag "U".
    ''' </summary>
    Dim strScrMVal As String = ""

#Region "XML Property"

    ''' <summary>
    ''' Schema XML handed to every FuncGetXMLString call and to objBL, so it must be set before any
    ''' entry point runs.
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
    ''' Caption copied onto objBL and objILP before each of them is used.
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

    ''' <summary>
    ''' Menu id of a parent screen. When it is not empty, FnSetUnAuthorize makes sure a queue entry
    ''' for that menu exists before it queues this screen's record.
    ''' </summary>
    Private _ParentMnuId As String
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property

    ''' <summary>
    ''' XML stored as the parent menu's queue entry when FnSetUnAuthorize has to create that entry.
    ''' </summary>
    Private _ParentXML As String
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property

#End Region

#Region "Fetching From DB"
    '-------------------------------------------------------------------------------------------------------------------------------

    Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Fetch entry point. The reply is a string array: element 0 is "-1" on success and "0"
        ' otherwise, element 1 is the screen XML with messages, and element 2 is filled by some
        ' callees. Tag "N" prepares a new entry with default ledger details. Tags V, M, H, G and U
        ' are handed to FnView. On success, the saved record's status is copied into the
        ' environment. Any other tag leaves every element of the reply unset.
        Dim strRes(2) As String, strGetXML(2) As String, arrXML(2) As String, strArrXML(2) As String, dsTb As New DataSet
        Try
            ' Parses the incoming XML into ColnEntVar and dsOM. Every read of the environment or
            ' of dsOM below depends on this call having run first.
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

            ' An empty IBTNo is normalised to "0". The later comparisons with "0" and the
            ' composite key then always see a value.
            If Trim((dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo"))) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If

            ' Splits the new-entry tag from the view, modify, draft and queue tags. Each branch
            ' leaves a reply array that the success step below reads.
            Select Case strOPRTN
                Case "N"
                    ' A new entry starts with FASTxnID "0". The real id is assigned only when the
                    ' entry is confirmed, in FnSetMiscTran.
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = "0"
                    Call objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds")
                    ' DrAmt in the control row starts equal to the header cash amount. evTASKNAME
                    ' was set to "HideKeyFlds" just before.
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("DrAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("cashamt")
                    'Here Changes for Date Saving
                    strGetXML = objDAL.FnGetGLHead_BVP(strUnqID, strMnuID)
                    ' When FnGetGLHead_BVP returns "-1", its first row fills the transaction type,
                    ' product, GL head, option type and account of the first detail line. The
                    ' status set in either branch is always replaced by the IBTNo branch below, so
                    ' only the changes to dsOM carry forward.
                    If strGetXML(0) = "-1" Then
                        dsTb = objTTDepr.FnXMLToDS(strGetXML(1))
                        dsTb.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnType") = dsTb.Tables("ITEMDET").Rows(0).Item("TxnType")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("PrdID") = dsTb.Tables("ITEMDET").Rows(0).Item("PrdID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("GlHeadID") = dsTb.Tables("ITEMDET").Rows(0).Item("GlHeadID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("OptnTypeID") = dsTb.Tables("ITEMDET").Rows(0).Item("OptiontypeId")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("AcctID") = dsTb.Tables("ITEMDET").Rows(0).Item("AcctID")
                        strRes(0) = "-1"
                        strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        strRes(0) = "0"
                        strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                    ' A non-zero IBTNo makes the entry start from an existing IBT record. After
                    ' key validation, that record's lines are loaded into the grid XML. A failed
                    ' validation result is returned as it is, and "0" is returned when no lines
                    ' are found.
                    If dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") <> "0" Then
                        strRes = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                        If strRes(0) = "-1" Then

                            Dim strIBTNo As String = CStr(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo"))
                            Dim strBusnDt As String = CStr(dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt"))
                            strGetXML = objDAL.FnIBTMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strIBTNo, strBusnDt)
                            If strGetXML(0) = "-1" Then
                                dsTb = objTTDepr.FnXMLToDS(strGetXML(1))
                                dsTb.Tables(0).TableName = "ITEMDET"
                                ' FASTxnID and BusnDt are header values. They are dropped from
                                ' each grid row before the rows are serialized into
                                ' TranDet_GrdXml.
                                dsTb.Tables(0).Columns.Remove("FASTxnID")
                                dsTb.Tables(0).Columns.Remove("BusnDt")
                                dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsTb)
                                strRes(0) = "-1"
                                strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Else
                                strRes(0) = "0"
                                strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            End If
                        End If

                    Else
                        strRes(0) = "-1"
                        strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                    'Here Changes for Date Saving End 

                Case "V", "M", "H", "G", "U"
                    ' FnView parses the XML again itself and does its own key validation for the
                    ' view and modify tags.
                    strRes = FnView(XMLStr)
            End Select

            ' On success the returned XML is parsed again, so dsOM and ColnEntVar hold what is
            ' sent back. For any tag but "N", the saved record's SendToEdit flag, last modifier
            ' and last modification date are then copied into the environment before the reply is
            ' rebuilt.
            If strRes(0) = "-1" Then
                Call objXMLMsg.FuncGetXMLString(strRes(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                If strOPRTN <> "N" Then
                    Dim dsRecStat As New DataSet
                    ' The saved record is looked up by the FASTxnID now in dsOM, together with the
                    ' branch and business date. A lookup that does not return "-1" leaves the
                    ' environment untouched.
                    strArrXML = objDAL.FnFetchRecStat(strUnqID, CStr(dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")), strBrId, strBusnsDt)
                    If strArrXML(0) = "-1" Then
                        dsRecStat = objTTDepr.FnXMLToDS(strArrXML(1))
                        Call objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsRecStat.Tables(0).Rows(0).Item("SendToEdit")))


                        Call objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsRecStat.Tables(0).Rows(0).Item("LstModBy")))
                        Call objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsRecStat.Tables(0).Rows(0).Item("LstModDt")))
                    End If
                End If

                strRes(0) = "-1"
                strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strRes
        Catch ex As Exception
            Throw
        Finally
            ' Closes the connection opened above on every exit path, including when an exception
            ' is rethrown.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Second fetch-style entry point. For tags NC, MC, A, GC and R, element 0 holds
    ''' FnFetchASLSRefNo's result and element 1 holds the header FASTxnID instead of screen XML.
    ''' Draft tags and the print tag go to FnSetDraft and Fnprint exactly as FnSetToDB sends them.
    ''' Any other tag returns an array with unset elements.
    ''' </summary>
    Public Function FnLSASMSG(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim strRes(2) As String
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

            If Trim((dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo"))) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If

            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    ' The lookup is keyed by the current FASTxnID, operating branch and business
                    ' date.
                    strRes(0) = objDAL.FnFetchASLSRefNo(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString(), strOprBrID, strBusnsDt)
                    strRes(1) = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString()
                Case "NF", "GF"
                    strRes = FnSetDraft(XMLStr)
                Case "P"
                    strRes = Fnprint(XMLStr, AllowOverride)
            End Select

            Return strRes

        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

#End Region

#Region "Set To DB"
    '-------------------------------------------------------------------------------------------------------------------------------

    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        ' Save entry point. After the shared set-up, the confirm, approve and reject tags go to
        ' FnConfirm, draft tags NF and GF go to FnSetDraft, and "P" goes to Fnprint. Each of these
        ' works on the connection opened here under strUnqID and builds its own reply array.
        Dim strRes(2) As String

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
            ' The connection must be open before the dispatch below, because FnSetMiscTran and
            ' FnSetDraft begin their transactions on it by key.
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            If Trim((dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo"))) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If
            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    ' FnConfirm validates first and only then calls FnSetMiscTran, which owns the
                    ' transaction for these tags.
                    strRes = FnConfirm(XMLStr, AllowOverride)
                Case "NF", "GF"
                    strRes = FnSetDraft(XMLStr)
                Case "P"
                    strRes = Fnprint(XMLStr, AllowOverride)
            End Select
            Return strRes
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

#Region "Delete From DB"
    '-------------------------------------------------------------------------------------------------------------------------------

    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Deletes a transaction for tag "D" inside one repeatable-read transaction. If
        ' FnMiscTxnApprvdChk returns "-1", the queue entries, master rows and instrument-ledger
        ' entries are removed. Otherwise FnMiscTxnSendToEditChk must return "-1" before the queue
        ' entries and master rows are removed, and V099 is reported when it does not. The reply is
        ' "-1" only when every step returned "-1".
        Dim strRes(2) As String
        Try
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
            ' The transaction is begun before any check, so the queue, master and ledger deletions
            ' are committed or rolled back together. Only the "D" branch commits or rolls back.
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)

            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' The key uses the same "IBTNo|FASTxnID|BusnDt" form as when the record was queued, so
            ' FnDelUnAuthRecs finds the same entry.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""
            Select Case strOPRTN
                Case "D"
                    ' Only element 0 is taken from this check. The later calls replace the whole
                    ' array.
                    strRes(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, CStr(dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")), strOprBrID, strBusnsDt)
                    If strRes(0) = "-1" Then
                        strRes = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If strRes(0) = "-1" Then
                            strRes = objDAL.FnDelMiscTxnMst(strUnqID, CStr(dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")), strLang, strOprBrID, strBusnsDt)
                            If strRes(0) = "-1" Then
                                ' Ledger entries are removed by FASTxnID converted with CInt. A
                                ' non-numeric id throws InvalidCastException and reaches the
                                ' rollback in the catch block.
                                strRes = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, CInt(dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")), "", "Y")
                                If strRes(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                    ' On full success P002 is also placed in element 1. Element 1
                                    ' is rebuilt as screen XML after the Select, so callers see
                                    ' P002 only inside that XML.
                                    strRes(1) = StrErrMsg
                                Else
                                    ' A ledger failure turns the result into "0" and its message
                                    ' replaces StrErrMsg, which forces the rollback below.
                                    StrErrMsg = strRes(1)
                                    strRes(0) = "0"
                                End If
                            End If
                        End If
                    Else
                        ' This path runs when the approval check did not return "-1". It never
                        ' touches the instrument ledger.
                        strRes(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, CStr(dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")), strOprBrID, strBusnsDt)
                        If strRes(0) = "-1" Then
                            strRes = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If strRes(0) = "-1" Then
                                strRes = objDAL.FnDelMiscTxnMst(strUnqID, CStr(dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")), strLang, strOprBrID, strBusnsDt)
                                If strRes(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                Else
                                    StrErrMsg = strRes(1)
                                    strRes(0) = "0"
                                End If
                            End If
                        Else
                            ' strRes(0) keeps the send-to-edit check's own code here, which is not
                            ' "-1". The transaction is therefore rolled back and only V099 is
                            ' reported.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"), "")
                        End If
                    End If
                    If strRes(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
            End Select
            ' Element 1 always ends as the screen XML carrying the messages gathered above,
            ' whatever the outcome.
            strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strRes
        Catch ex As Exception
            ' Rolls back before rethrowing, so a failure in any data call leaves no partial
            ' deletion.
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

#Region "UI_EVENTS"

    ''' <summary>
    ''' UI-event hook. It only parses the XML, lets FnSetTaskGrp adjust evTASKNAME for new entries,
    ''' and returns the re-serialised XML with "-1". The reply is the same for any control or event
    ''' name passed in.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strRes(2) As String, objRes(2) As String, StrMnu As String, dsGrid As DataSet
        Dim DsModal As DataSet
        Dim strDelFilter As String

        Try
            DsModal = New DataSet
            objRes(0) = "-1"
            Call objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

            'Here set Taskname dynamically
            dsOM = FnSetTaskGrp(dsOM)
            'End Here
            objRes(0) = "-1"
            objRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return objRes
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
#End Region

#Region "Add/Update Function for Master Table"
    '-------------------------------------------------------------------------------------------------------------------------------

    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Fills the blank screen with defaults from the environment. Branch, branch currency and
        ' value date go to the first detail line, business date to the header, and operating
        ' branch to the control row. The XML must already contain one row in each of these tables,
        ' or Rows(0) throws.
        Dim strRes(2) As String
        Try

            dsOM = New DataSet
            Call objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("BrId") = CStr(objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId"))
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("BusnDt") = CStr(objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt"))
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnCyID") = CStr(objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId"))
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("ValueDt") = CStr(objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt"))
            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = CStr(objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID"))

            strRes(0) = "-1"
            strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strRes
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "Get XMl for Object population"

    ''' <summary>
    ''' Returns list items for a purpose code as dataset XML. The purpose goes straight to
    ''' objDALBSy.FnRtnListItem with empty parameter and key collections, and the key comes from the
    ''' environment.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Dim colItemPKVals As New Collection
        Dim colItemParamVals As Collection
        Dim strFnRtn As String
        Try

            colItemParamVals = New Collection
            dsOM = New DataSet

            Call objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strUnqID = strUsrID + strMnuID + strLogDtTime

            Select Case purpose
                Case "TSKTY"
                Case "CY"

            End Select
            ' dsOM is replaced by the list result, so after this call the field no longer holds
            ' the screen data.
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, colItemParamVals, colItemPKVals)
            strFnRtn = objTTDepr.FnDSToXML(dsOM)
            Return strFnRtn

        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "Private Function"
    '-------------------------------------------------------------------------------------

    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

        ' Element 0 starts as "-1", so approve and reject skip record validation and go straight
        ' to FnSetMiscTran. NC, MC and GC first pass objBL.FnRecordValdtion, and a "0" from it is
        ' returned without touching the database. Any other tag returns the preset "-1" with no
        ' XML.
        Dim strRes(2) As String
        Try
            strRes(0) = "-1"
            'If Operation is New | Modify | Draft confirm
            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                ' The validator receives the original XML and the connection key, and its whole
                ' reply replaces strRes.
                strRes = objBL.FnRecordValdtion(strUnqID, XMLStr)
            End If
            If strRes(0) <> "0" Then
                ' True when no validation or no error in from validation function
                ' If True then perform DB operations depending on operation is True
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                    ' The reply of FnSetMiscTran becomes the reply of the save, including its
                    ' commit or rollback outcome.
                    strRes = FnSetMiscTran(XMLStr, AllowOverride)

                End If
            End If
            Return strRes
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Core save. It splits dsOM into a header copy and grid lines and stamps approval and audit
    ''' fields for the tag. It then builds the misc header, misc detail and ledger XML, plus FAS XML
    ''' when the entry is auto-approved or approved. These are written in one repeatable-read
    ''' transaction: insert for NC/GC, modify for MC, reject for R, approve for A. Successful new or
    ''' modified entries are queued when a checker is configured. The transaction commits when
    ''' element 0 ends as "-1" and rolls back otherwise.
    ''' </summary>
    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As Object
        Dim dsTranDet As DataSet, dsTranMst As DataSet
        Dim strArrXML(2) As String, strErrCode As String
        Dim strMiscDet As String, strLdgrXML As String, strMiscHdr As String, strFASHdr As String, strFASDetXml As String
        Dim arrChkApprv(2) As String
        Dim arrQue(2) As String
        Dim strRelatedRec As String, strDelXml As String
        Dim strLdgrDelXML As String
        Try
            ' Cleared first, so the catch block rolls back only after a transaction has been begun
            ' below.
            strTxnFlg = "N"
            dsTranMst = New DataSet
            dsTranDet = New DataSet
            strFASHdr = ""
            strFASDetXml = ""
            Call objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' HDU_PK_ID is the key of the draft the entry was loaded from. A GC confirm uses it to
            ' delete that draft.
            strKeyID = CStr(dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"))
            strTxnId = CStr(dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"))
            StrVchId = ""
            ' The composite key is built from the FASTxnID as submitted. For NC and GC it is
            ' rebuilt with the new id after the insert.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""
            ' The header copy is dsOM without the detail, control-def, control and task tables,
            ' and the builders read header values from its Tables(0).Rows(0). Grid lines come from
            ' the TranDet_GrdXml string, not from the INT_tMiscTxnDet table.
            dsTranMst = dsOM.Copy()
            dsTranDet = objTTDepr.FnXMLToDS(CStr(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml")))
            dsTranMst.Tables.Remove("INT_tMiscTxnDet")
            dsTranMst.Tables.Remove("TBLCONTROLDEF")
            dsTranMst.Tables.Remove("TBLCONTROL")
            dsTranMst.Tables.Remove("TBLOMTASK")
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' FnChkApprv returning "0" is treated as no checker being configured. The entry is
                ' then stamped as approved by "Auto" at the request time and the FAS XML is built
                ' now. Otherwise it is stamped as waiting (Approve "N", SendToEdit "Y"), and both
                ' FAS strings stay empty.
                arrChkApprv = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If arrChkApprv(0) = "0" Then    'Checker not mentioned
                    Call FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "Auto")
                    Call FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                    Call FnAssignToDS(dsTranMst, "APPROVE", "Y")
                    Call FnAssignToDS(dsTranMst, "REJECT", "N")
                    Call FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")
                    ' Each FAS builder needs its dataset freshly created. FnBuildFASRecs appends
                    ' one row per grid line to DsFas, and FnBuildFASDet fills row 0 of dsFasDet.
                    Call FnInitDSForFAS()
                    strFASHdr = FnBuildFASRecs(dsTranMst, dsTranDet)
                    Call FnInitFASDS()
                    strFASDetXml = FnBuildFASDet(dsTranMst, dsTranDet)
                Else
                    ' FnAssignToDS skips empty values, so these two calls only make sure the
                    ' columns exist. Each row keeps the value it already had, or DBNull when the
                    ' column is new.
                    Call FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "")
                    Call FnAssignToDS(dsTranMst, "LSTAPPRVDDT", "")
                    Call FnAssignToDS(dsTranMst, "APPROVE", "N")
                    Call FnAssignToDS(dsTranMst, "REJECT", "N")
                    Call FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")
                End If
                Call FnAssignToDS(dsTranMst, "CRTDBY", strUsrID)
                Call FnAssignToDS(dsTranMst, "CRTDDT", strLogDtTime)

            ElseIf strOPRTN = "MC" Then
                ' A modify records the modifier and puts the entry back in waiting state. Creation
                ' fields are left as submitted.
                Call FnAssignToDS(dsTranMst, "LSTMODBY", strUsrID)
                Call FnAssignToDS(dsTranMst, "LSTMODDT", strLogDtTime)
                Call FnAssignToDS(dsTranMst, "APPROVE", "N")
                Call FnAssignToDS(dsTranMst, "REJECT", "N")
                Call FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")
            ElseIf strOPRTN = "A" Then
                ' Approval stamps the approver and time and builds the FAS XML, just as the
                ' auto-approve path does for new entries.
                Call FnAssignToDS(dsTranMst, "APPROVE", "Y")
                Call FnAssignToDS(dsTranMst, "REJECT", "N")
                Call FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")
                Call FnAssignToDS(dsTranMst, "LSTAPPRVDBY", strUsrID)
                Call FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                Call FnInitDSForFAS()
                strFASHdr = FnBuildFASRecs(dsTranMst, dsTranDet)
                Call FnInitFASDS()
                strFASDetXml = FnBuildFASDet(dsTranMst, dsTranDet)
            End If
            ' Recreates the four scratch datasets, then runs the builders in a fixed order. The
            ' header builder fixes strIGrp. The detail builder assigns transaction ids and
            ' serials, writes them back into dsTranDet and sets intFinVal. FnBuildHdrDS indexes
            ' dsMiscDet rows by grid position, so it fails if run before the detail builder.
            Call FnInitializesDS()
            strMiscHdr = FnBuildMiscTxnHdrDS(dsTranMst, dsTranDet)
            strMiscDet = FnBuildMiscTxnDetDS(dsTranMst, dsTranDet)
            strLdgrXML = FnBuildHdrDS(dsTranMst, dsTranDet)
            'if new condition
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
                strTxnFlg = "Y"
                ' The insert receives the misc header and detail XML, the menu, tag, language and
                ' original XML. Its element 1 carries the messages used from here on.
                strArrXML = objDAL.FnInsertMiscTran(strUnqID, strMiscHdr, strMiscDet, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)
                If strArrXML(0) = "-1" Then
                    ' After a successful insert the screen points at the new record: the composite
                    ' key and FASTxnID take strIGrp. Every grid line is marked "U" and the grid
                    ' XML is rebuilt from dsTranDet, so it also carries the new serials and
                    ' transaction ids. P023 is added with strIGrp as its parameter.
                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & strIGrp & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = strIGrp
                    Call FnAssignToDS(dsTranDet, "GrdRecStatus", "U")
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    StrErrMsg = strArrXML(1)
                    strMsgs = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs, "")
                    objILP.ScrXmlCaption = XMLCaption
                    ' Ledger entries are written in the same transaction from the built ledger
                    ' XML, with no deletion XML and source "MT". StrErrMsg carries the messages
                    ' gathered so far.
                    strArrXML = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASHdr, strFASDetXml, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    ' For a draft confirm, the draft under strKeyID is deleted only after the
                    ' ledger write succeeded. A "0" from that delete appends P027, and because
                    ' element 0 is no longer "-1", the whole save is rolled back.
                    If strOPRTN = "GC" And strArrXML(0) = "-1" Then
                        strArrXML = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        If strArrXML(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                        Else
                            ' A successful draft delete keeps the gathered messages in element 1.
                            strArrXML(1) = StrErrMsg
                        End If
                    Else
                        If strArrXML(0) <> "-1" Then
                            StrErrMsg = strArrXML(1)
                        End If
                    End If
                Else
                    StrErrMsg = strArrXML(1)
                End If
            ElseIf strOPRTN = "MC" Then
                ' Grid lines deleted on the screen arrive as XML fragments in TranDet_DelRows.
                ' Wrapped in a NewDataSet root, they are passed to the data layer and also turned
                ' by FnBuildDelXMl into ledger entries to withdraw. An empty value sends empty
                ' strings for both.
                If dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") = "" Then
                    strDelXml = ""
                    strLdgrDelXML = ""
                Else
                    strDelXml = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") & "</NewDataSet>"
                    ' This runs after FnBuildHdrDS has emptied the scratch ledger tables, so
                    ' FnBuildDelXMl starts again from row 0. strIGrp already holds the existing
                    ' FASTxnID here.
                    strLdgrDelXML = FnBuildDelXMl(dsTranMst, objTTDepr.FnXMLToDS(strDelXml))
                End If
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
                strTxnFlg = "Y"
                ' The modify receives the deleted-row XML along with the new header and detail
                ' XML.
                strArrXML = objDAL.FnModifyMiscTran(strUnqID, strMiscHdr, strMiscDet, strDelXml, strMnuID, strOPRTN, strLang, Xmlstr)
                If strArrXML(0) = "-1" Then
                    StrErrMsg = strArrXML(1)
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    objILP.ScrXmlCaption = XMLCaption
                    ' The ledger call gets both the new-entry XML and the withdrawal XML in one
                    ' call.
                    strArrXML = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, strLdgrDelXML, strFASHdr, strFASDetXml, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    If strArrXML(0) <> "-1" Then
                        StrErrMsg = strArrXML(1)
                    End If
                Else
                    StrErrMsg = strArrXML(1)
                End If
            ElseIf strOPRTN = "R" Then
                ' A reject first calls FnReject on the queue. Only if that returns "-1" is the
                ' saved transaction marked rejected. Otherwise strArrXML keeps its unset elements,
                ' which never equal "-1", so the transaction is rolled back.
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
                strTxnFlg = "Y"
                arrQue = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If arrQue(0) = "-1" Then
                    strArrXML = objDAL.FnRejectMiscTran(strUnqID, strMiscHdr, strMiscDet, "", strMnuID, strOPRTN, strLang, Xmlstr)
                    StrErrMsg = strArrXML(1)
                End If
            ElseIf strOPRTN = "A" Then
                strMsgs = ""
                strRelatedRec = ""
                With objUnAuth
                    objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
                    strTxnFlg = "Y"
                    ' FnApprove's code decides the outcome. "1" continues with the approval write,
                    ' the ledger write and removal of the queue entry, ending in P003 or E002
                    ' depending on that removal. "2" is reported as P014 but counts as success and
                    ' is committed. "3", "4" and "5" map to P007, V040 and P008 and are rolled
                    ' back.
                    strArrXML = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)
                    If strArrXML(0) = "1" Then
                        ' strRelatedRec is passed empty. Element 1 of a successful approval
                        ' supplies the messages handed to the ledger call.
                        strArrXML = objDAL.FnApproveMiscTran(strUnqID, strMiscHdr, strMiscDet, strRelatedRec, strMnuID, strOPRTN, strLang, Xmlstr)
                        If strArrXML(0) = "-1" Then
                            StrErrMsg = strArrXML(1)
                            objILP.ScrXmlCaption = XMLCaption
                            strArrXML = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASHdr, strFASDetXml, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                        End If
                        If strArrXML(0) = "-1" Then
                            strMsgs = ""
                            ' When element 2 of the ledger result is not "0", it becomes the
                            ' parameter of message P042, which is added after the status message.
                            If strArrXML(2) <> "0" Then
                                strMsgs = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(CStr(strArrXML(2)), objTTDepr.FNReadResource("P042", strLang, "MSG"))
                            End If
                            ' The queue entry is removed only after both writes succeeded. Its
                            ' result alone decides commit or rollback, so an E002 outcome also
                            ' undoes the approval.
                            strArrXML = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                            If strArrXML(0) = "-1" Then
                                strErrCode = "P003"
                            Else
                                strErrCode = "E002"
                            End If
                        Else
                            StrErrMsg = strArrXML(1)
                        End If
                    ElseIf strArrXML(0) = "2" Then
                        strErrCode = "P014"
                        strArrXML(0) = "-1"
                    ElseIf strArrXML(0) = "3" Then
                        strErrCode = "P007"
                    ElseIf strArrXML(0) = "4" Then
                        strErrCode = "V040"
                    ElseIf strArrXML(0) = "5" Then
                        strErrCode = "P008"
                    End If
                End With
                ' The status message is added only when a code was chosen. A code from FnApprove
                ' outside "1" to "5", or a failed approval write, adds no status message.
                If strErrCode <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strErrCode, "PROCESS", objTTDepr.FNReadResource(strErrCode, strLang, "MSG"), "")
                    If strMsgs <> "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                    End If
                End If
            End If
            ' Only NC, GC and MC entries that were written successfully are queued. FnChkApprv
            ' returning "-1" is taken to mean a checker is configured, and the whole screen XML is
            ' then stored through FnSetUnAuthorize. A failure there appends E002 and leads to the
            ' rollback; any other answer skips queuing and counts as success.
            If strArrXML(0) = "-1" And (strOPRTN = "NC" Or strOPRTN = "GC" Or strOPRTN = "MC") Then
                strArrXML = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strArrXML(0) = "-1" Then
                    ' The stored XML is dsOM after the insert updates above, so for NC and GC it
                    ' already carries the new FASTxnID and serials.
                    strArrXML = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)
                    If strArrXML(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    strArrXML(0) = "-1"
                End If
            End If

            ' Commit or rollback depends only on element 0 of the last step. The reply is rebuilt
            ' from dsOM either way, so messages reach the screen.
            If strArrXML(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                arrQue(0) = "-1"
                arrQue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                arrQue(0) = "0"
                arrQue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            Return arrQue
        Catch ex As Exception
            ' Rolls back only when a transaction was begun. An exception while building the XML is
            ' rethrown without a rollback call.
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the single-row misc header XML and fixes strIGrp: NC and GC take a new "IGRP" value
    ''' for the branch, while MC, A and R reuse the header's FASTxnID. New entries get creation and
    ''' approval fields with status "I". Modify gets modification fields with "U", approve copies
    ''' the approval fields, and reject only sets Reject to "Y". FnInitMiscHdrDS must run first,
    ''' since the first row is the one filled.
    ''' </summary>
    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim drnew As DataRow, dsKeyDet, ds As New DataSet
        Try

            drnew = dsMiscHdr.Tables("MiscTxnHdr").NewRow()
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(drnew)


            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strTxnId = ""
                strIGrp = CStr(FnSetAutoNum("IGRP", strBrId))
            ElseIf strOPRTN = "MC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                ' The key details are fetched by FASTxnID. Only the id itself is used in what
                ' follows.
                dsKeyDet = objDAL.FnFetchKeyDet(strUnqID, CStr(dsTranMst.Tables(0).Rows(0).Item("FASTxnID")))
                strTxnId = ""
                strIGrp = CStr(dsTranMst.Tables(0).Rows(0).Item("FASTxnID"))
            End If
            With dsMiscHdr.Tables(0).Rows(0)
                .Item("OprBrID") = strBrId
                ' IBTNo comes from the control row rather than the header copy. InsGrpID and
                ' FASTxnID both take the id chosen above.
                .Item("IBTNo") = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                .Item("InsGrpID") = strIGrp
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")
                .Item("JVNo") = ""
                .Item("FASTxnID") = strIGrp
                .Item("TxnID") = ""
                ' Status fields are copied from the header copy, where FnSetMiscTran stamped them
                ' for the tag.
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
                    ' A reject changes only this flag, so the header status and audit columns stay
                    ' empty.
                    .Item("Reject") = "Y"
                End If
            End With

            ' The root and table names are set again before serializing, since the data layer
            ' receives the XML under these names.
            dsMiscHdr.DataSetName = "NewDataSet"
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            FnBuildMiscTxnHdrDS = objTTDepr.FnXMLInAttrFrmt(dsMiscHdr)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds one misc-detail row per grid line. Along the way it gives each line a serial and a
    ''' transaction id when it has none, and writes both back into dsTranDet so later builders and
    ''' the saved grid see them. Operation ids are looked up per product and side, and option
    ''' details come from FnFetchBusnsOprtnDet. FnInitMiscDetDS must run first.
    ''' </summary>
    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim ds, dsGetOprid, dsDelRows As New DataSet
        Dim dtrNew As DataRow
        Dim i, MaxVal, intCtr As Integer
        Dim strTxnTyp, strOprtnID, strGLHead, strPrdTyp, strPrdID As String
        Try
            MaxVal = 0
            ' New serials continue past the highest serial present in the grid and among deleted
            ' lines, so a deleted line's serial is never reused. Example: grid serials 1 and 2,
            ' one blank line, and a deleted line with 3 give MaxVal 3, and the blank line gets 4.
            For i = 0 To dsTranDet.Tables(0).Rows.Count - 1
                If Trim(dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")) <> "" Then
                    If CInt(dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")) > MaxVal Then
                        MaxVal = CInt(dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo"))
                    End If
                End If
            Next
            i = 0
            ' Deleted lines count towards the maximum only when TranDet_DelRows is not blank.
            ' Their serials must be numeric, or CInt throws.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows")) <> "" Then
                dsDelRows = objTTDepr.FnXMLToDS("<NewDataSet>" & CStr(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows")) & "</NewDataSet>")
                For i = 0 To dsDelRows.Tables(0).Rows.Count - 1
                    If CInt(dsDelRows.Tables(0).Rows(i).Item("TxnInsGrpSlNo")) > MaxVal Then
                        MaxVal = CInt(dsDelRows.Tables(0).Rows(i).Item("TxnInsGrpSlNo"))
                    End If
                Next
            End If
            ' intFinVal keeps the maximum before any blank line is numbered (3 in the example).
            ' FnBuildHdrDS starts its own numbering from that value.
            intFinVal = MaxVal

            For intCtr = 0 To dsTranDet.Tables(0).Rows.Count - 1
                dtrNew = dsMiscDet.Tables("MiscTxnDet").NewRow()
                dsMiscDet.Tables("MiscTxnDet").Rows.Add(dtrNew)


                strPrdID = CStr(dsTranDet.Tables(0).Rows(intCtr).Item("PrdID"))
                strGLHead = CStr(dsTranDet.Tables(0).Rows(intCtr).Item("GLHeadID"))
                strTxnTyp = CStr(dsTranDet.Tables(0).Rows(intCtr).Item("TxnType"))
                strOptnTypeID = CStr(dsTranDet.Tables(0).Rows(intCtr).Item("OptnTypeID"))
                ' For the first line, a BOID typed on the screen is used as the operation id, and
                ' the credit lookup is still made so that the product type below can be read.
                ' Every other line, and a first line without a BOID, takes the operation id of its
                ' side: MISCTRANCR for "Credit", MISCTRANDR otherwise.
                If intCtr = 0 Then
                    If Trim(dsTranDet.Tables(0).Rows(intCtr).Item("BOID")) <> "" Then
                        strOprtnID = CStr(dsTranDet.Tables(0).Rows(intCtr).Item("BOID"))
                        dsGetOprid = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                    ElseIf dsTranDet.Tables(0).Rows(intCtr).Item("TxnType") = "Credit" Then
                        dsGetOprid = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                        strOprtnID = CStr(dsGetOprid.Tables(0).Rows(0).Item("OprtnId"))
                    Else
                        dsGetOprid = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
                        strOprtnID = CStr(dsGetOprid.Tables(0).Rows(0).Item("OprtnId"))
                    End If
                Else
                    If dsTranDet.Tables(0).Rows(intCtr).Item("TxnType") = "Credit" Then
                        dsGetOprid = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                        strOprtnID = CStr(dsGetOprid.Tables(0).Rows(0).Item("OprtnId"))
                    Else
                        dsGetOprid = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
                        strOprtnID = CStr(dsGetOprid.Tables(0).Rows(0).Item("OprtnId"))
                    End If
                End If


                ' The product type comes from the second table of the operation lookup. It serves
                ' as the ledger type and as the sequence purpose for new transaction ids.
                strPrdTyp = CStr(dsGetOprid.Tables(1).Rows(0).Item("PrdType"))
                ' Option details are looked up with the side reduced to "D" for "Debit" and "C"
                ' for anything else. The first row of the result supplies OptnType and OptnId.
                ds = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGLHead, CStr(IIf(strTxnTyp = "Debit", "D", "C")), strOprtnID, strOptnTypeID)
                With dsMiscDet.Tables(0).Rows(intCtr)
                    If Trim(dsTranDet.Tables(0).Rows(intCtr).Item("TxnInsGrpSlNo")) = "" Then
                        ' A blank serial takes MaxVal + 1, which is written to both the misc row
                        ' and the grid line, and MaxVal moves on. Two blank lines after MaxVal 3
                        ' get 4 and 5.
                        .Item("TxnInsGrpSlNo") = MaxVal + 1
                        dsTranDet.Tables(0).Rows(intCtr).Item("TxnInsGrpSlNo") = MaxVal + 1
                        MaxVal = MaxVal + 1
                    Else
                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(intCtr).Item("TxnInsGrpSlNo")
                    End If
                    ' A line without TxnIDHdr gets a new id from the sequence whose purpose is the
                    ' product type plus "TXN". For example, product type P uses purpose "PTXN".
                    If Trim(dsTranDet.Tables(0).Rows(intCtr).Item("TxnIDHdr")) = "" Then
                        dsTranDet.Tables(0).Rows(intCtr).Item("TxnIDHdr") = FnSetAutoNum(strPrdTyp + "TXN", strBrId)
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(intCtr).Item("TxnIDHdr")
                    Else
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(intCtr).Item("TxnIDHdr")
                    End If
                    .Item("BrId") = dsTranDet.Tables(0).Rows(intCtr).Item("BrID")
                    .Item("PrdId") = dsTranDet.Tables(0).Rows(intCtr).Item("PrdID")
                    .Item("AcctId") = dsTranDet.Tables(0).Rows(intCtr).Item("AcctID")
                    .Item("GlHeadId") = dsTranDet.Tables(0).Rows(intCtr).Item("GlHeadID")
                    If dsTranDet.Tables(0).Rows(intCtr).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                    Else
                        .Item("OprType") = "MISCTRANDR"
                    End If
                    .Item("OprID") = strOprtnID
                    .Item("OptnType") = ds.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intCtr).Item("OptnTypeID")
                    .Item("OptnID") = ds.Tables(0).Rows(0).Item("OptnId")
                    ' A "Debit" line stores "D" and its DrAmt. Any other value stores "C" and
                    ' CrAmt.
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(intCtr).Item("TxnType") = "Debit", "D", "C")
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(intCtr).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intCtr).Item("DrAmt"), dsTranDet.Tables(0).Rows(intCtr).Item("CrAmt"))
                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(intCtr).Item("TxnCyID")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(intCtr).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intCtr).Item("Narration")
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    ' A new confirm marks every misc row "NI", and other tags keep the grid line's
                    ' status. FnBuildHdrDS reads the grid line's own status, not this column.
                    If strOPRTN = "NC" Then
                        .Item("GrdRecStatus") = "NI"
                    Else
                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(intCtr).Item("GrdRecStatus")
                    End If
                End With
            Next
            ' The table is renamed "MiscTxndet" before serializing, so the XML carries that
            ' element name, not the "MiscTxnDet" used above.
            dsMiscDet.DataSetName = "NewDataSet"
            dsMiscDet.Tables(0).TableName = "MiscTxndet"
            FnBuildMiscTxnDetDS = objTTDepr.FnXMLInAttrFrmt(dsMiscDet)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the ledger XML as one &lt;Ledger&gt;&lt;NewDataSet&gt;header
    ''' detail&lt;/NewDataSet&gt;&lt;/Ledger&gt; block per grid line, joined in grid order. The
    ''' scratch tables hold only the current line: a header row and a detail row are added,
    ''' serialized, then removed at the end of each pass, so intPos 0 always points at the line
    ''' being built. Ids come from strIGrp and dsMiscDet, so both misc builders must have run.
    ''' </summary>
    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim drnew1, drnew As DataRow, ds, dsCrOprID, dsDrOprnID, dsDrOprID, dsCrOprnID As DataSet
        Dim intCtr, intPos, intLstInsGrp As Integer, strPrdID, strGLHead, strTxnTyp, strOprtnID As String
        Dim strPrdType As String
        Dim strLdgrXML As String
        Try
            intPos = 0                  'when no records present
            dsDrOprID = New DataSet
            dsCrOprID = New DataSet
            dsCrOprnID = New DataSet
            dsDrOprnID = New DataSet
            ds = New DataSet
            intLstInsGrp = intFinVal
            ' BRDID is added here rather than in FnInitOwnDetlDS. A second call without
            ' reinitialising would throw, because the column already exists. FnBuildDelXMl, which
            ' runs afterwards on the same tables, inherits the column and leaves it empty.
            dsOwnDet.Tables("DetailLdgr").Columns.Add("BRDID", System.Type.GetType("System.String"))
            For intCtr = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drnew = dsOwnHdr.Tables("HeaderLdgr").NewRow()
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drnew)

                ' For every line, the product's credit and debit operation ids and the generic
                ' credit and debit operation ids are all fetched. The generic ids serve as contra
                ' ids below.
                dsCrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", CStr(dsTranDet.Tables(0).Rows(intCtr).Item("PrdID")))
                dsDrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", CStr(dsTranDet.Tables(0).Rows(intCtr).Item("PrdID")))
                dsCrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")

                dsDrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")

                ' The ledger type is read from the credit lookup's product table, whatever side
                ' the line is on.
                strPrdType = CStr(dsCrOprID.Tables(1).Rows(0).Item("PrdType"))

                ' Row intPos is always 0, the only row the header table holds during a pass.
                With dsOwnHdr.Tables(0).Rows(intPos)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(intCtr).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intCtr).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intCtr).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(intCtr).Item("TxnID")
                    .Item("FASTxnID") = strIGrp
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    .Item("TTNDAcctlsas") = dsTranDet.Tables(0).Rows(intCtr).Item("TTNDAcctlsas")
                    ' The operation id is the line's BOID when one was typed, otherwise the
                    ' product operation id for the line's side.
                    If dsTranDet.Tables(0).Rows(intCtr).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(intCtr).Item("BOID")) = "" Then 'when dont have BOID from main screen take from table
                            .Item("OprID") = dsCrOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intCtr).Item("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(intCtr).Item("BOID")) = "" Then 'when dont have BOID from main screen take from table
                            .Item("OprID") = dsDrOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intCtr).Item("BOID")
                        End If
                    End If
                    ' Business date and reversal flag are taken from the header copy for every
                    ' line.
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
                        ' On a modify, lines whose grid status is "MI" or "NI" are inserted and
                        ' all others are updated. In both cases the creation fields end up holding
                        ' the modifier and the modification time.
                        If dsTranDet.Tables(0).Rows(intCtr).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intCtr).Item("GrdRecStatus") = "NI" Then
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
                        ' On approval the ledger's creation fields carry the approver and the
                        ' approval time.
                        .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdDt")
                        .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdBy")
                        .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdDt")
                        .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdBy")
                    End If
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intCtr).Item("TxnCyID")
                    ' HdrUnqID numbers the lines from 1 and is written to both the header and the
                    ' detail row of the same block. For example, the third grid line gets 3 in
                    ' both.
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

                ' strLdgrXML starts unset, and VB concatenation treats that as an empty string.
                ' Only what GetTagValue returns for the NewDataSet element of the serialized
                ' header is embedded. The detail is appended inside the same NewDataSet before it
                ' is closed.
                strLdgrXML = strLdgrXML & "<Ledger><NewDataSet>" & TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")

                'Insert Detailledger
                drnew1 = dsOwnDet.Tables("DetailLdgr").NewRow()
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drnew1)

                strPrdID = CStr(dsTranDet.Tables(0).Rows(intCtr).Item("PrdID"))
                strGLHead = CStr(dsTranDet.Tables(0).Rows(intCtr).Item("GLHeadID"))
                strTxnTyp = CStr(dsTranDet.Tables(0).Rows(intCtr).Item("TxnType"))
                strOptnTypeID = CStr(dsTranDet.Tables(0).Rows(intCtr).Item("OptnTypeID"))
                strOprtnID = CStr(dsOwnHdr.Tables(0).Rows(intPos).Item("OprID"))
                ds = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGLHead, CStr(IIf(strTxnTyp = "Debit", "D", "C")), strOprtnID, strOptnTypeID)
                With dsOwnDet.Tables(0).Rows(intPos)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = ds.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intCtr).Item("OptnTypeID")
                    .Item("OptnName") = ds.Tables(0).Rows(0).Item("OptnName")
                    .Item("OptnID") = dsTranDet.Tables(0).Rows(intCtr).Item("GLHeadID")
                    .Item("SetlmntID") = ds.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = ds.Tables(1).Rows(0).Item("SetlmntName")
                    ' The amount is DrAmt for a "Debit" line and CrAmt otherwise, matching the D/C
                    ' code written to TxnType.
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intCtr).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intCtr).Item("DrAmt"), dsTranDet.Tables(0).Rows(intCtr).Item("CrAmt"))
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(intCtr).Item("TxnID")
                    .Item("FASTxnID") = strIGrp
                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        .Item("GrdRecStatus") = "I"
                    ElseIf strOPRTN = "MC" Then
                        If dsTranDet.Tables(0).Rows(intCtr).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intCtr).Item("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If
                    End If
                    .Item("TokenNo") = 0
                    ' On a "BRS" ledger, lines whose grid status is "MI" or "NI" get a BRDID from
                    ' the "BRS" sequence for the branch. Other lines leave it empty.
                    If strPrdType = "BRS" Then
                        If dsTranDet.Tables(0).Rows(intCtr).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intCtr).Item("GrdRecStatus") = "NI" Then
                            .Item("BRDID") = FnSetAutoNum(strPrdType, strBrId)
                        End If
                    End If
                    ' The contra id depends on whether the first grid line has a BOID. If it does,
                    ' every later line uses that BOID, and the first line takes the generic id of
                    ' the opposite side. If it does not, each line takes the opposite side's
                    ' generic id; for example, a "Credit" line gets the MISCTRANDR operation id.
                    If Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "" Then
                        If intCtr <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        ElseIf strTxnTyp = "Credit" Then
                            .Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0).Item("OprtnId")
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
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(intCtr).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intCtr).Item("Narration")
                    .Item("HdrUnqID") = intCtr + 1
                    ' A serial that is exactly one space gets the next number after intLstInsGrp.
                    ' Starting from 3, two such lines get 4 and 5. Any other value, including the
                    ' serials FnBuildMiscTxnDetDS wrote back, is copied as it is.
                    If dsTranDet.Tables(0).Rows(intCtr).Item("TxnInsGrpSlNo") = " " Then
                        .Item("InsGrpSlNo") = intLstInsGrp + 1
                        intLstInsGrp = intLstInsGrp + 1
                    Else
                        .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intCtr).Item("TxnInsGrpSlNo")
                    End If

                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType
                    .Item("TxnType") = IIf(strTxnTyp = "Debit", "D", "C")
                End With
                dsOwnDet.DataSetName = "NewDataSet"
                strLdgrXML = strLdgrXML & TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet") & "</NewDataSet></Ledger>"
                ' Removing both rows leaves the scratch tables empty for the next line and for
                ' FnBuildDelXMl.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next
            Return strLdgrXML
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds ledger XML for lines deleted during a modify, in the same block layout as
    ''' FnBuildHdrDS. Each header and detail is marked "WH" and uses the line's existing TxnIDHdr
    ''' and serial and the header FASTxnID. Value date and HdrUnqID stay empty, and OptnID comes
    ''' from the business-operation lookup instead of the GL head. It depends on the scratch tables
    ''' being empty, as FnBuildHdrDS leaves them.
    ''' </summary>
    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim drnew1, drnew As DataRow, ds, dsCrOprID, dsDrOprnID, dsDrOprID, dsCrOprnID, dsOprnDet As DataSet
        Dim intCtr, intPos As Integer, strPrdID, strGLHead, strTxnTyp, strOprtnID As String
        Dim strPrdType As String
        Dim strLdgrDelXML As String
        Try
            intPos = 0                  'when no records present
            dsCrOprID = New DataSet
            dsOprnDet = New DataSet
            dsCrOprnID = New DataSet
            dsDrOprID = New DataSet
            dsDrOprnID = New DataSet
            ds = New DataSet
            For intCtr = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drnew = dsOwnHdr.Tables("HeaderLdgr").NewRow()
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drnew)

                dsCrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", CStr(dsTranDet.Tables(0).Rows(intCtr).Item("PrdID")))
                dsDrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", CStr(dsTranDet.Tables(0).Rows(intCtr).Item("PrdID")))
                dsCrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")

                dsDrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")

                strPrdType = CStr(dsCrOprID.Tables(1).Rows(0).Item("PrdType"))

                With dsOwnHdr.Tables(0).Rows(intPos)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(intCtr).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intCtr).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intCtr).Item("AcctID")
                    .Item("OprBrID") = strBrId

                    ' A deleted line keeps the transaction id it was saved with. No new id is
                    ' drawn.
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intCtr).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    If dsTranDet.Tables(0).Rows(intCtr).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(intCtr).Item("BOID")) = "" Then 'when dont have BOID from main screen take from table
                            .Item("OprID") = dsCrOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intCtr).Item("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(intCtr).Item("BOID")) = "" Then 'when dont have BOID from main screen take from table
                            .Item("OprID") = dsDrOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intCtr).Item("BOID")
                        End If
                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                    ' Both the header and the detail of every deleted line carry status "WH".
                    .Item("GrdRecStatus") = "WH"
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intCtr).Item("TxnCyID")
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

                strLdgrDelXML = strLdgrDelXML & "<Ledger><NewDataSet>" & TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")

                'Insert Detailledger
                drnew1 = dsOwnDet.Tables("DetailLdgr").NewRow()
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drnew1)

                strPrdID = CStr(dsTranDet.Tables(0).Rows(intCtr).Item("PrdID"))
                strGLHead = CStr(dsTranDet.Tables(0).Rows(intCtr).Item("GLHeadID"))
                strTxnTyp = CStr(dsTranDet.Tables(0).Rows(intCtr).Item("TxnType"))
                strOptnTypeID = CStr(dsTranDet.Tables(0).Rows(intCtr).Item("OptnTypeID"))
                strOprtnID = CStr(dsOwnHdr.Tables(0).Rows(intPos).Item("OprID"))
                ds = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGLHead, CStr(IIf(strTxnTyp = "Debit", "D", "C")), strOprtnID, strOptnTypeID)
                With dsOwnDet.Tables(0).Rows(intPos)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = ds.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intCtr).Item("OptnTypeID")
                    .Item("OptnName") = ds.Tables(0).Rows(0).Item("OptnName")
                    ' Unlike FnBuildHdrDS, the option id comes from the lookup result, not from
                    ' the line's GL head.
                    .Item("OptnID") = ds.Tables(0).Rows(0).Item("OptnId")
                    .Item("SetlmntID") = ds.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = ds.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intCtr).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intCtr).Item("DrAmt"), dsTranDet.Tables(0).Rows(intCtr).Item("CrAmt"))
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intCtr).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("GrdRecStatus") = "WH"
                    .Item("TokenNo") = 0
                    ' The contra rule matches the one for new lines, but here row 0 is the first
                    ' deleted line, so its BOID decides.
                    If Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "" Then
                        If intCtr <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        ElseIf strTxnTyp = "Credit" Then
                            .Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0).Item("OprtnId")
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
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intCtr).Item("Narration")
                    .Item("HdrUnqID") = ""
                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intCtr).Item("TxnInsGrpSlNo")
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType

                End With
                dsOwnDet.DataSetName = "NewDataSet"
                strLdgrDelXML = strLdgrDelXML & TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet") & "</NewDataSet></Ledger>"
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next
            Return strLdgrDelXML
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns a dataset with the schema of dsTranDet's first table, holding only the rows whose
    ''' TxnType equals strFilterTyp. The schema is copied by writing it out as XML schema and
    ''' reading it into an empty dataset. Matching rows are added with LoadDataRow without accepting
    ''' changes. dsTranDet is copied first and is not changed.
    ''' </summary>
    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet
        Dim objCloneDs As DataSet = New DataSet, objFilterDS As DataSet = New DataSet, objFilterTbl As DataTable
        Dim objDR() As DataRow, objDataStream As IO.StringReader, arrData() As Object, ii As Integer
        objFilterTbl = New DataTable
        objFilterTbl.NewRow()

        objFilterDS = dsTranDet.Copy

        'READ OFF SCHEMA FROM THIS DATASET AND CREATE A SAME SCHEMA TABLE
        objDataStream = New IO.StringReader(objFilterDS.GetXmlSchema.ToString)
        objCloneDs.ReadXmlSchema(objDataStream)

        If objFilterDS.Tables(0).DefaultView.Count <> 0 Then
            objFilterTbl = objFilterDS.Tables(0).Copy
        End If
        ' For example, strFilterTyp "Credit" builds the filter TxnType = 'Credit'.
        objDR = objFilterDS.Tables(0).Select("TxnType = '" & strFilterTyp & "'")

        'insert selected recs
        For ii = 0 To objDR.Length - 1
            arrData = objDR(ii).ItemArray
            objCloneDs.Tables(0).LoadDataRow(arrData, False)
        Next

        Return objCloneDs
    End Function

    ''' <summary>
    ''' Recreates the misc header, misc detail and both ledger scratch datasets with empty tables.
    ''' The builders only ever add rows, so this must run before each save's builders. It returns
    ''' Nothing.
    ''' </summary>
    Private Function FnInitializesDS()
        Try
            FnInitializesDS = Nothing
            FnInitMiscHdrDS()
            FnInitMiscDetDS()
            FnInitOwnHdrDS()
            FnInitOwnDetlDS()
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Schema of the ledger header table. Every column is a string, and each name must exist here,
    ''' because setting a row item by an unknown column name throws.
    ''' </summary>
    Private Function FnInitOwnHdrDS()
        Dim dtc As DataColumnCollection
        Try
            dsOwnHdr = New DataSet
            dsOwnHdr.Tables.Add("Table")
            dsOwnHdr.Tables(0).TableName = "HeaderLdgr"
            dtc = dsOwnHdr.Tables(0).Columns
            With dtc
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
    ''' Schema of the ledger detail table. TokenNo is its only integer column, and BRDID is added
    ''' later by FnBuildHdrDS.
    ''' </summary>
    Private Function FnInitOwnDetlDS()
        Dim dtc As DataColumnCollection
        Try
            dsOwnDet = New DataSet
            dsOwnDet.Tables.Add("DetailLdgr")
            dtc = dsOwnDet.Tables(0).Columns
            With dtc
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
    ''' Schema of the one-row misc header table filled by FnBuildMiscTxnHdrDS. Every column is a
    ''' string.
    ''' </summary>
    Private Function FnInitMiscHdrDS()
        Dim dtc As DataColumnCollection
        Try
            dsMiscHdr = New DataSet
            dsMiscHdr.Tables.Add("Table")
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            dtc = dsMiscHdr.Tables(0).Columns
            With dtc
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

    ''' <summary>
    ''' Schema of the misc detail table, which FnBuildMiscTxnDetDS fills with one row per grid line.
    ''' </summary>
    Private Function FnInitMiscDetDS()
        Dim dtc As DataColumnCollection
        Try
            dsMiscDet = New DataSet
            dsMiscDet.Tables.Add("Table")
            dsMiscDet.Tables(0).TableName = "MiscTxnDet"
            dtc = dsMiscDet.Tables(0).Columns
            With dtc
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

    ''' <summary>
    ''' Schema of the single-row FAS detail table filled by FnBuildFASDet.
    ''' </summary>
    Private Function FnInitFASDS()
        Dim dtc As DataColumnCollection
        Try
            dsFasDet = New DataSet
            dsFasDet.Tables.Add("Table")
            dsFasDet.Tables(0).TableName = "FASDet"
            dtc = dsFasDet.Tables(0).Columns
            With dtc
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
    ''' Serializes one FAS detail row: branch, business date and FASTxnID from the header copy, with
    ''' the user and the log date (not date-time) as creator. The FASTxnID is the header value as
    ''' submitted, which for a new entry is the value before strIGrp is assigned.
    ''' </summary>
    Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim drnew As DataRow
        Try
            drnew = dsFasDet.Tables("FASDet").NewRow()
            dsFasDet.Tables("FASDet").Rows.Add(drnew)
            With dsFasDet.Tables(0).Rows(0)
                .Item("BrID") = strBrId
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                .Item("CrtdBy") = strUsrID
                .Item("CrtdDt") = strLogDt
                .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
            End With
            FnBuildFASDet = objTTDepr.FnXMLInAttrFrmt(dsFasDet)
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region


#Region "View"
    '-------------------------------------------------------------------------------------------------------------------------------

    Private Function FnView(ByVal XMLStr As String) As String()
        ' View and modify tags pass key validation and then go to FnFetchDetls. The draft, queue
        ' and H tags go to FnFetchHDU without validation. A failed validation result is returned
        ' as it is.
        Dim arrView(2) As String
        Try
            Call objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case strOPRTN
                Case "V", "M"
                    arrView = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If arrView(0) = "-1" Then
                        arrView = FnFetchDetls(XMLStr)
                    End If
                Case "G", "U", "H"
                    arrView = FnFetchHDU(XMLStr)
            End Select
            Return arrView
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
#Region "Print"
    ''' <summary>
    ''' Prints the voucher-list report for the current transaction. strUnqID and strTNameHdr must
    ''' already be set by an entry point, because neither is recomputed here. Unless AllowOverride
    ''' is True, business-rule validation runs first, and a "0" from it is returned at once.
    ''' Otherwise the report parameters are fetched in order and given values, the report is
    ''' rendered, and its URL is stored in TBLCONTROLDEF with P010 naming the receipt number.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean) As Object
        Dim dsRptParams, dsAcctDt, dsAcctLvl As New DataSet, iCtr As Integer
        Dim strMsgReturn(2) As String, arrQue(3) As String, strReceiptNo As String
        Dim strArrXml(2) As String
        Dim strRptURL As String, strBrID As String, strRepID As String, strParam As String, strParamSec As String
        Dim strRes(2) As String
        strRptURL = ""

        Try
            Call objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)

            strRepID = "VchrLst"
            strReceiptNo = CStr(dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"))
            strParam = objTTDepr.FnDSToXML(dsOM)

            Dim dsParams As New DataSet
            ' Parameter values come from the XML in the second column of the control row. The
            ' first two rows are written, so that XML must give at least two rows, or Rows(1)
            ' throws.
            dsParams = objTTDepr.FnXMLToDS(CStr(dsOM.Tables("TBLCONTROL").Rows(0).Item(1)))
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
            ' CBool("True") is True, so validation is skipped only when AllowOverride is True.
            If AllowOverride <> CBool("True") Then
                strMsgReturn = objbr.FnBrValidation(strMnuID, strParam, strOPRTN, strUnqID, strLang, False, "", "", "", "", "")
            Else
                strMsgReturn(0) = "-1"
            End If
            ' A validator reply of "0" returns at once with the validator's own array. A
            ' non-numeric element 0 makes CDbl throw.
            If CDbl(strMsgReturn(0)) = 0 Then
                Return strMsgReturn
            End If
            strMsgReturn(0) = "-1"
            ' Report parameters are read in their stored order for the report id "VchrLst". A "0"
            ' reply ends with V002.
            strMsgReturn = objReports.FnGetParamByOrder(strUnqID, strRepID)
            If strMsgReturn(0) = "-1" Then
                dsRptParams = objTTDepr.FnXMLToDS(strMsgReturn(1))
                Dim arrParamName(dsRptParams.Tables(0).Rows.Count - 1) As String, arrParamTbl(dsRptParams.Tables(0).Rows.Count - 1) As String, arrParamFld(dsRptParams.Tables(0).Rows.Count - 1) As String
                ' Each parameter becomes "name=value", with the section choosing the source: D
                ' reads row 0 of the named table in dsParams, H an environment value, X the
                ' receipt number, V the stored literal. A parameter with any other section is
                ' passed without "=". Example: FromNo in section X with receipt 125 gives
                ' "FromNo=125".
                For iCtr = 0 To dsRptParams.Tables(0).Rows.Count - 1
                    arrParamName(iCtr) = CStr(dsRptParams.Tables(0).Rows(iCtr).Item("ParameterName"))
                    arrParamTbl(iCtr) = CStr(dsRptParams.Tables(0).Rows(iCtr).Item("ParamTblName"))
                    arrParamFld(iCtr) = CStr(dsRptParams.Tables(0).Rows(iCtr).Item("ParameterField"))
                    strParamSec = CStr(dsRptParams.Tables(0).Rows(iCtr).Item("ParamSection"))
                    If strParamSec = "D" Then
                        arrParamName(iCtr) = arrParamName(iCtr) & "=" & FnGetFldValues(dsParams, arrParamTbl(iCtr), arrParamFld(iCtr))

                    ElseIf strParamSec = "H" Then
                        arrParamName(iCtr) = arrParamName(iCtr) & "=" & objBSyGen.FnRtnEntColValue(ColnEntVar, arrParamFld(iCtr))
                    ElseIf strParamSec = "X" Then
                        arrParamName(iCtr) = arrParamName(iCtr) & "=" & strReceiptNo
                    ElseIf strParamSec = "V" Then
                        arrParamName(iCtr) = arrParamName(iCtr) + "=" + dsRptParams.Tables(0).Rows(iCtr).Item("ParamValue")
                    End If

                Next

                ' The connection is closed before the report is rendered, and the Finally block
                ' closes it again.
                objTxn.FuncCloseConnection(strUnqID)
                strRptURL = objViewReport.ViewReport(strUnqID, strRepID, strUsrID, arrParamName, Nothing, Nothing)
                strMsgReturn(0) = "-1"
                dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("URL") = strRptURL
                ' The receipt number is the header FASTxnID read at the start.
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " & strReceiptNo, "")
                strMsgReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                strMsgReturn(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"), "")
                strMsgReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strMsgReturn
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Returns, as a string, a field from row 0 of the first table with the given name. A blank or
    ''' whitespace value comes back as the text "Null", and the result is Nothing when no table
    ''' matches. Example: FromDate "" in TBLCONTROL gives "Null". A DBNull value makes CStr throw.
    ''' </summary>
    Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String

        Dim objFldVal As Object
        Try
            For intTblCtr As Integer = 0 To Ds.Tables.Count - 1
                If Ds.Tables(intTblCtr).TableName = TableName Then
                    objFldVal = Ds.Tables(intTblCtr).Rows(0).Item(FieldName)
                    If Len(Trim(CStr(objFldVal))) = 0 Then
                        objFldVal = "Null"
                    End If

                    Return CStr(objFldVal)
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region
#Region "Fetch Detail"

    ''' <summary>
    ''' Loads a saved transaction for view or modify. For V, the saved lines go into the grid XML
    ''' and the record status is added. For M, when the saved read returns "-1" or "0", a pending
    ''' queue entry under the same composite key replaces the screen through FnChkRtnDS. The final
    ''' mapping turns "6" into P009 and passes through a result whose element 2 is "0". Anything
    ''' else gets P019 for V and V017 otherwise.
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        Dim strArrXML(2) As String, arrQue(2) As String, dsGrid As New DataSet, strBusnDt As String, strVchId As String
        Dim strIBTNo As String, strFASTxnID As String
        Try
            Dim objScrDAL As DAL_MiscTrans_CRV = objDAL

            Call objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strTxnFlg = "Y"
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If
            strIBTNo = CStr(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo"))

            strFASTxnID = CStr(dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"))

            strBusnDt = CStr(dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt"))
            ' The three values read here are joined below into the composite key that queue
            ' entries are stored under.
            strArrXML = objScrDAL.FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strFASTxnID, strVchId, strBusnDt, "0")
            If strArrXML(0) = "-1" Then
                ' The grid is rebuilt without the header-level FASTxnID and BusnDt columns, and
                ' the record status is added with flags "Y" and "N".
                If strOPRTN = "V" Then
                    dsGrid = objTTDepr.FnXMLToDS(strArrXML(1))
                    dsGrid.Tables(0).TableName = "ITEMDET"
                    dsGrid.Tables(0).Columns.Remove("FASTxnID")
                    dsGrid.Tables(0).Columns.Remove("BusnDt")
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsGrid)
                    strScrMVal = strIBTNo & "|" & strFASTxnID & "|" & strBusnDt
                    Call objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                    strArrXML(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                ElseIf strOPRTN = "M" And strArrXML(0) = "-1" Then
                    'Start Checking for status in Unauth file
                    strScrMVal = strIBTNo & "|" & strFASTxnID & "|" & strBusnDt
                    ' A modify of a saved record prefers its pending queue copy when there is one.
                    ' A missing entry leaves the queue result's code to the mapping below.
                    strArrXML = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If strArrXML(0) = "-1" Then
                        strArrXML = FnChkRtnDS(objTTDepr.FnXMLToDS(strArrXML(1)), XMLstr, "")

                    End If
                Else
                    strArrXML(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", objTTDepr.FNReadResource("V038", strLang, "MSG"), "")
                    strArrXML(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    strArrXML(2) = "0"
                End If
            ElseIf strOPRTN = "M" And strArrXML(0) = "0" Then
                strScrMVal = strIBTNo & "|" & strFASTxnID & "|" & strBusnDt
                strArrXML = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If strArrXML(0) = "-1" Then
                    strArrXML = FnChkRtnDS(objTTDepr.FnXMLToDS(strArrXML(1)), XMLstr, "")
                End If
            End If

            If strArrXML(0) = "-1" Then
                arrQue(0) = "-1"
                arrQue(1) = strArrXML(1)

            ElseIf strArrXML(0) = "6" Then
                arrQue(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                arrQue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            ElseIf strArrXML(2) = "0" Then
                arrQue(0) = "0"
                arrQue(1) = strArrXML(1)
            Else
                arrQue(0) = "0"
                If strOPRTN = "V" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                End If
                arrQue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return arrQue
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
#Region "Fetch For Header && Grid"

    ''' <summary>
    ''' Loads a draft (G) or a pending queue entry (U) by the key in HDU_PK_ID and replaces the
    ''' screen with its stored XML through FnChkRtnDS. With an empty key, or for tag H, nothing is
    ''' loaded. The reply is then "0" with Err012, Err013 or Err011 for G, H and U.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Dim dtName As DataTable, dtControl As DataTable, dtDef As DataTable, strArrXML(2) As String
        Dim arrChk(2) As String
        Dim dsExtAcct As DataSet, dsPK As DataSet
        Dim dtFDTxns As DataTable
        Try
            dsExtAcct = New DataSet
            dsPK = New DataSet

            dtName = New DataTable(strTNameHdr)
            dtControl = New DataTable("TBLCONTROL")
            dtDef = New DataTable("TBLCONTROLDEF")
            dtFDTxns = New DataTable("FAS_tDayTrans")
            Call objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = CStr(dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"))
            strTxnFlg = "Y"
            ' An empty key gives "0" with the incoming XML, and element 1 is then rebuilt below
            ' with the error message.
            If strKeyID <> "" Then
                If strOPRTN = "G" Then
                    strArrXML = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If strArrXML(0) = "-1" Then
                        strArrXML = FnChkRtnDS(objTTDepr.FnXMLToDS(strArrXML(1)), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    strArrXML = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If strArrXML(0) = "-1" Then
                        strArrXML = FnChkRtnDS(objTTDepr.FnXMLToDS(strArrXML(1)), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "H" Then
                End If
            Else
                strArrXML(0) = "0"
                strArrXML(1) = XMLstr
            End If
            If strArrXML(0) <> "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error", objTTDepr.FNReadResource("Err012", strLang, "MSG"), "")
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error", objTTDepr.FNReadResource("Err013", strLang, "MSG"), "")
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error", objTTDepr.FNReadResource("Err011", strLang, "MSG"), "")
                End If
                strArrXML(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strArrXML
        Catch ex As Exception
            Throw
        End Try
    End Function


#End Region
#Region "UNAUTHORISE"

    ''' <summary>
    ''' Puts the screen XML into the approval queue under strScrMVal. For MC, an existing entry is
    ''' updated with the modifier and date; otherwise a new entry is inserted. When ParentMnuId is
    ''' set and that menu has no entry for the key, the parent entry is inserted first from
    ''' ParentXML, and this screen's entry only after that succeeded. Any insert result other than
    ''' "-1" is normalised to "0".
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()

        Try
            Dim arrChkApprv(2) As String, arrUnAuth(2) As String

            objUnAuth.FuncInitComp()

            ' For MC, the update path is used only when an entry already exists; its result is
            ' returned without normalising.
            If Oprtn = "MC" Then
                arrUnAuth = objUnAuth.FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                If arrUnAuth(0) = "0" Then
                    If _ParentMnuId <> "" Then
                        arrUnAuth = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If arrUnAuth(0) = "0" Then
                            arrUnAuth = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                            If arrUnAuth(0) = "-1" Then
                                arrUnAuth = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If arrUnAuth(0) <> "-1" Then
                                    arrUnAuth(0) = "0"
                                End If
                            Else
                                arrUnAuth(0) = "0"
                            End If
                        Else
                            arrUnAuth = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If arrUnAuth(0) <> "-1" Then
                                arrUnAuth(0) = "0"
                            End If
                        End If
                    Else
                        arrUnAuth = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If arrUnAuth(0) <> "-1" Then
                            arrUnAuth(0) = "0"
                        End If
                    End If

                Else
                    arrUnAuth = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                End If
            Else
                ' For other tags the same parent-first rule applies, and a new entry is always
                ' inserted.
                If _ParentMnuId <> "" Then
                    arrUnAuth = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                    If arrUnAuth(0) = "0" Then
                        arrUnAuth = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                        If arrUnAuth(0) = "-1" Then
                            arrUnAuth = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If arrUnAuth(0) <> "-1" Then
                                arrUnAuth(0) = "0"
                            End If
                        Else
                            arrUnAuth(0) = "0"
                        End If
                    Else
                        arrUnAuth = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If arrUnAuth(0) <> "-1" Then
                            arrUnAuth(0) = "0"
                        End If
                    End If
                Else
                    arrUnAuth = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                    If arrUnAuth(0) <> "-1" Then
                        arrUnAuth(0) = "0"
                    End If
                End If
            End If
            Return arrUnAuth
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "Set DRAFT"
    ''' <summary>
    ''' Saves the whole screen as a draft in its own transaction. An empty HDU_PK_ID inserts a new
    ''' draft under the composite key; otherwise the draft with that key is updated. P005 or P026 is
    ''' appended. The method closes the connection itself after the commit or rollback.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        ' The local strKeyID hides the field of the same name, so the field is not changed here.
        Dim strDraftXml As String, strKeyID As String
        Dim arrDraft(2) As String
        Try


            Call objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strDraftXml = objTTDepr.FnDSToXML(dsOM)
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
            strTxnFlg = "Y"
            strKeyID = CStr(dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"))
            With objDrafts
                If strKeyID = "" Then
                    arrDraft = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, strDraftXml, strUsrID, strLogDtTime)
                Else
                    arrDraft = .FnUpdateDraft(strUnqID, strKeyID, strDispFld, strDraftXml, strUsrID, strLogDtTime)
                End If
            End With
            ' Only "-1" commits. Any other code rolls back and is returned as element 0.
            If arrDraft(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                arrDraft(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                arrDraft(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            objTxn.FuncCloseConnection(strUnqID)
            Return arrDraft
        Catch ex As Exception
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        End Try
    End Function

#End Region

#Region "ChkReturn DS"

    ''' <summary>
    ''' Replaces dsOM with a stored screen. The first column of DS's first row holds the saved XML,
    ''' which is parsed, copied into dsOM and given the current HDU_PK_ID back. For M, U and H the
    ''' record status is added with flags "N" and "N". Stored XML without rows gives "0", and a DS
    ''' with no tables or no rows leaves the reply elements unset.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Dim dsNew As DataSet, strCompXml As String, arrReturn(2) As String, strKeyID As String
        Try
            dsNew = New DataSet
            Call objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = CStr(dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"))
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    strCompXml = CStr(DS.Tables(0).Rows(0).Item(0))
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(strCompXml)
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy()
                            ' The key read from the request is written into the loaded data, so a
                            ' later draft update or a GC confirm uses the same key.
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strKeyID
                            arrReturn(0) = "-1"
                            ' For U, the queue key itself becomes the composite key used for the
                            ' record-status lookup.
                            If strOPRTN = "U" Then strScrMVal = strKeyID
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                Call objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If
                            arrReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            arrReturn(0) = "0"
                            arrReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        arrReturn(0) = "0"
                        arrReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If
            Return arrReturn
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Initialize DS for FAS"
    ''' <summary>
    ''' Schema of the FAS transaction table. FnBuildFASRecs fills it row by row from index 0, so it
    ''' must be recreated before each build.
    ''' </summary>
    Private Function FnInitDSForFAS()
        Dim dtc As DataColumnCollection
        Try
            DsFas = New DataSet
            DsFas.Tables.Add("TransactionDetails")
            dtc = DsFas.Tables(0).Columns
            With dtc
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
#End Region

#Region "Building DS for FAS"
    ''' <summary>
    ''' Serializes one FAS row per grid line, with voucher type "CRV" and the line's product, GL
    ''' head, account, branch and value date. The business date is used as available date and the
    ''' branch currency as currency. DrAmt and CrAmt are both copied as they are. TxnType becomes
    ''' "D" for "Debit" and "C" otherwise.
    ''' </summary>
    Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim drnew As DataRow
        Dim ctr As Integer
        Try
            For ctr = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drnew = DsFas.Tables("TransactionDetails").NewRow()
                DsFas.Tables("TransactionDetails").Rows.Add(drnew)
                With DsFas.Tables(0).Rows(ctr)
                    .Item("OprtngBrID") = strBrId
                    .Item("VchType") = "CRV"
                    .Item("VchNo") = ""
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(ctr).Item("PrdID")
                    .Item("GLHeadID") = dsTranDet.Tables(0).Rows(ctr).Item("GLHeadId")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(ctr).Item("AcctID")
                    .Item("AcctBrID") = dsTranDet.Tables(0).Rows(ctr).Item("BrID")
                    .Item("ValDt") = dsTranDet.Tables(0).Rows(ctr).Item("ValueDt")
                    .Item("AvalDt") = strBusnsDt
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(ctr).Item("TxnType") = "Debit", "D", "C")
                    .Item("DrAmt") = dsTranDet.Tables(0).Rows(ctr).Item("DrAmt")
                    .Item("CrAmt") = dsTranDet.Tables(0).Rows(ctr).Item("CrAmt")
                    .Item("CyID") = strCyId
                    .Item("Narration") = dsTranDet.Tables(0).Rows(ctr).Item("Narration")
                    .Item("InitFrom") = "FAS"
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")
                End With
            Next
            FnBuildFASRecs = objTTDepr.FnXMLInAttrFrmt(DsFas)
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Set ID AutoGen"
    ''' <summary>
    ''' Reads the next sequence value for a purpose and branch, without the SetNextValue step that
    ''' FnSetAutoNum adds. With no row in the reply, it falls through and returns Nothing.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsId As New DataSet
        Dim dsVal As New DataSet
        Try
            dsId = New DataSet
            dsVal = New DataSet
            dsId = objTTDepr.FnXMLToDS(objSeqGen.GetNextValue(strUniqueID, strPurpose, strBrID))
            If dsId.Tables.Count > 0 Then
                If dsId.Tables(0).Rows.Count > 0 Then
                    Dim strNewVal As String
                    strNewVal = CStr(dsId.Tables(0).Rows(0).Item("Value"))
                    Return strNewVal
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
#Region "Set Val ChkGen"
    ''' <summary>
    ''' Offers strCurVal to the sequence store. When the reply's Changed is not "0", the stored
    ''' Value is returned instead; otherwise strCurVal is kept.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsId As New DataSet
        Dim dsVal As New DataSet
        Try
            dsVal = objTTDepr.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID))
            If dsVal.Tables(0).Rows(0).Item("Changed") <> "0" Then
                Return CStr(dsVal.Tables(0).Rows(0).Item("Value"))
            Else
                Return strCurVal
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Set ID AutoNum"
    ''' <summary>
    ''' Draws a number in two steps: GetNextValue proposes a value, then SetNextValue is called with
    ''' it. A reply with Changed "1" supplies a different value to use. Example: proposal 41 with
    ''' Changed "1" and Value 42 returns 42, while Changed "0" returns 41. It uses the field
    ''' strUnqID, and an empty reply returns Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsId As New DataSet
        Dim dsVal As New DataSet
        Dim strNewVal As String
        Try
            dsId = New DataSet
            dsVal = New DataSet
            dsId = objTTDepr.FnXMLToDS(objSeqGen.GetNextValue(strUnqID, strPurpose, strBrID))
            If dsId.Tables.Count > 0 Then
                If dsId.Tables(0).Rows.Count > 0 Then
                    strNewVal = CStr(dsId.Tables(0).Rows(0).Item("Value"))
                    dsVal = objTTDepr.FnXMLToDS(objSeqGen.SetNextValue(strUnqID, strNewVal, strPurpose, "", strBrID))
                    If dsVal.Tables(0).Rows(0).Item("Changed") = "1" Then
                        Return dsVal.Tables(0).Rows(0).Item("Value")
                    Else
                        Return strNewVal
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
    ''' Sets a column on every row of the first table, adding it as a string column first if it is
    ''' missing. An empty ItmVal writes nothing, so ("LSTAPPRVDBY", "") only makes sure the column
    ''' exists. Column lookup ignores case, so "APPROVE" set here is what the builders read as
    ''' "Approve".
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Dim intCtr As Integer
        Try

            If Not (DSet.Tables(0).Columns.Contains(ItmName)) Then
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If

            For intCtr = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(intCtr).Item(ItmName) = ItmVal.ToString
                End If
            Next

        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Rtn XML For Apprvl"
    ''' <summary>
    ''' Builds a one-row HeaderDetail XML from the menu, branch, instance group, business date, log
    ''' date and user, with a fixed source text. The dataset is renamed to "NewDataSet" after first
    ''' being named "DETAIL", so that later name is the one serialized.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String
        Dim drnew1 As DataRow, dscols As DataColumnCollection
        Dim strRtnXML As String, strErr() As String
        Try
            dsApproval = New DataSet
            ReDim strErr(2)

            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                dscols = .Tables(0).Columns
                .Tables(0).TableName = "HeaderDetail"
            End With
            With dscols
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
            drnew1 = dsApproval.Tables(0).NewRow
            dsApproval.Tables(0).Rows.Add(drnew1)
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
            strRtnXML = objTTDepr.FnDSToXML(dsApproval)
            Return strRtnXML
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' For tags N and NC it sets evTASKNAME. strHideKeyFlds holds Nothing, which concatenation
    ''' treats as empty, so the value is exactly "HideKeyFlds". The dataset is returned unchanged,
    ''' and the parameter hides the field of the same name.
    ''' </summary>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        Dim strHideKeyFlds As String
        Try
            Dim strTblName As String
            strTblName = "INT_tMiscTxnDet"
            If strOPRTN = "N" Or strOPRTN = "NC" Then
                Call objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", strHideKeyFlds & "HideKeyFlds")
            End If
            Return dsOM
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

End Class
