' Drives a miscellaneous-transaction screen. Each public entry point parses the screen XML into
' dsOM and ColnEntVar, builds strUnqID from user, menu and timestamp, opens a connection under
' that key and dispatches on the evOprtnTag operation tag. Results come back as three-element
' string arrays: element 0 is "-1" on success and "0" on failure, and element 1 is usually the
' rebuilt screen XML carrying StrErrMsg. Confirm tags reach FnSetMiscTran, whose FnBuild* helpers
' turn the header and grid legs into XML that is written in one transaction. Working state lives
' in private fields that each call overwrites, so the helpers rely on an entry point having set
' them first.
#Region " Imports "

Imports System.Data.SqlClient
Imports System.Math


Imports TTDataAccess.FRW.TTDataAccess.DataSvc
Imports TTDataAccess.FRW.TTDataAccess.DAComCon

Imports WELNONO.BRValidation
Imports WELNONO.OM_Reports
Imports WELNONO.DAL_Reports
Imports WELNONO.FAS.BL

Imports WELNONOFRW.FRW.GlobalConstants
Imports WELNONOFRW.FRW.TTStrXMLConverter
Imports WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
Imports WELNONOFRW.FRW.CBS_Config.CBS_Config
Imports WELNONOFRW.FRW.TTDeveloper.StrManip
Imports WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
Imports WELNONOFRW.FRW.TTSecurity.TTSecurity
Imports WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDraft.DAL_Draft

#End Region

Partial Public Class OM_MiscTrans_BRVRO


#Region " Global Data Declarations "

#Region "Variables"

    Private objAdds As New DAL_Address
    Private objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' objBL gets this class's ScrXmlSchema and ScrXmlCaption at the start of each entry point,
    ''' before its key and record validators are called with the raw screen XML.
    ''' </summary>
    Private objBL As New WELNONO.FAS.BL.BL_MiscTrans_BRVRO
    Private objDAL As New WELNONO.FAS.DAL.DAL_MiscTrans_BRVRO
    ''' <summary>
    ''' objILP writes and removes ledger postings. FnSetMiscTran copies XMLCaption into it before
    ''' each FnInsertInstLdgrEntry call, and FnDeleteFrmDB uses it to remove the postings of an
    ''' approved record.
    ''' </summary>
    Private objILP As New clsInstLdgrPosting
    ''' <summary>
    ''' objTxn keeps connections and transactions under a string key. Passing strUnqID to it and to
    ''' every DAL method is what lets those calls share one connection and one transaction.
    ''' </summary>
    Private objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' objUnAuth holds records awaiting authorisation, keyed by menu ID and strScrMVal. Its
    ''' FnChkApprv result also decides whether a save is queued or stamped as approved.
    ''' </summary>
    Private objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' objDrafts stores whole screen XML under the TBLCONTROLDEF.HDU_PK_ID key. NF and GF save to
    ''' it, G loads from it, and GC deletes the draft after a successful posting.
    ''' </summary>
    Private objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Private objbr As New ClsBRValidation
    Private objViewReport As New WELNONO.OM_Reports.Report
    Private objReports As New WELNONO.DAL_Reports.DAL_Report

    ''' <summary>
    ''' dsOM holds the screen's tables (INT_tMiscTxnHdr, INT_tMiscTxnDet, TBLCONTROL, TBLCONTROLDEF,
    ''' TBLOMTASK) and is reloaded from XML by most methods. Its contents reflect the last
    ''' FuncGetXMLString call, which is not necessarily the caller's.
    ''' </summary>
    Private dsOM As DataSet
    ''' <summary>
    ''' ColnEntVar carries the entity variables (evUsrId, evMnuId, evOprtnTag and others) read by
    ''' FnRtnEntColValue. Changes to it, such as the record-status values, count only if made before
    ''' FuncSetXMLString serialises it back.
    ''' </summary>
    Private ColnEntVar() As Collection
    Private ColnEntVar1() As Collection
    ''' <summary>
    ''' strLang starts as "en-US" for message lookups. Fnprint overwrites it from evUsrBrwLang, and
    ''' the new value then stays for later calls on the same instance.
    ''' </summary>
    Private strLang As String = "en-US"
    ''' <summary>
    ''' strTxnFlg becomes "Y" once a transaction has been begun, so the catch blocks in
    ''' FnSetMiscTran and FnSetDraft roll back only after one exists.
    ''' </summary>
    Private strTxnFlg As String
    Private strKeyID As String
    Private strConn As String
    ''' <summary>
    ''' StrErrMsg accumulates process and validation messages through FuncAppendMessage. Every reply
    ''' built by FuncSetXMLString embeds whatever it holds at that moment.
    ''' </summary>
    Private StrErrMsg As String
    Private XMLSchema As String
    Private strMsgs As String

    ''' <summary>
    ''' The fields from strScrID to strCyId are copied from entity variables by the entry points.
    ''' Most private helpers read these fields rather than the XML.
    ''' </summary>
    Private strScrID As String
    Private strUsrID As String
    Private strOPRTN As String
    Private strMnuID As String
    Private strOptnTypeID As String
    Private strLogDt As String
    Private strLogDtTime As String
    ''' <summary>
    ''' strUnqID is user ID, menu ID and log timestamp joined with no separator; for example "U7",
    ''' "M42" and "T9" give "U7M42T9". It names the connection and transaction in objTxn and is
    ''' passed to every data call.
    ''' </summary>
    Private strUnqID As String
    ''' <summary>
    ''' strTNameHdr names the header table in dsOM. Entry points set it to "INT_tMiscTxnHdr" and the
    ''' helpers index dsOM.Tables with it, so they depend on an entry point having run first.
    ''' </summary>
    Private strTNameHdr As String
    Private strTNameDet As String
    Private strBrId As String
    Private strOprBrID As String
    Private strDispFld As String
    Private strCyId As String

    ''' <summary>
    ''' DsFas holds the TransactionDetails rows built by FnBuildFASRecs. FnInitDSForFAS replaces it
    ''' so that each confirm starts from an empty table.
    ''' </summary>
    Private DsFas As New DataSet
    Private strXML As String
    Private XMLCaption As String
    Private xmlDoc As New Xml.XmlDocument
    Private strTxnId As String
    Private StrVchId As String
    ''' <summary>
    ''' strIGrp is the group ID of the transaction being saved: a new sequence value for NC and GC,
    ''' otherwise the existing FASTxnID. FnBuildMiscTxnHdrDS sets it, and the detail, ledger and
    ''' approval builders read it.
    ''' </summary>
    Private strIGrp As String
    Private strBusnsDt As String

    ''' <summary>
    ''' dsOwnHdr and dsOwnDet are scratch tables for the ledger XML. FnBuildHdrDS and FnBuildDelXMl
    ''' add one row, serialise it and remove it again for each leg.
    ''' </summary>
    Private dsOwnHdr As DataSet
    Private dsOwnDet As DataSet
    ''' <summary>
    ''' dsMiscHdr and dsMiscDet collect the header and detail rows saved through objDAL.
    ''' FnBuildHdrDS reads TxnIDs back from dsMiscDet by row position.
    ''' </summary>
    Private dsMiscHdr As DataSet
    Private dsMiscDet As DataSet
    Private dsFasDet As DataSet
    Private dsApproval As DataSet
    ''' <summary>
    ''' intFinVal is the highest TxnInsGrpSlNo that FnBuildMiscTxnDetDS finds among grid and deleted
    ''' legs before it issues new serials. FnBuildHdrDS starts its counter from it.
    ''' </summary>
    Private intFinVal As Integer

#End Region

#End Region

    ''' <summary>
    ''' strScrMVal is the record key "IBTNo|FASTxnID|BusnDt" used for unauthorised and draft
    ''' records. For IBTNo 0 and FASTxnID 125 it is "0|125|" followed by the business date.
    ''' </summary>
    Private strScrMVal As String = ""
    ''' <summary>
    ''' _ParentMnuId and _ParentXML let FnSetUnAuthorize first queue a parent screen's record under
    ''' the parent menu and then this screen's own record. An empty _ParentMnuId skips the parent
    ''' step.
    ''' </summary>
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String

#Region "Assignment OF XMLSchema and XMLCaption"


    ''' <summary>
    ''' ScrXmlSchema is handed to FuncGetXMLString on every parse and copied into objBL, so it must
    ''' be set before any entry point is called.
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
    ''' ScrXmlCaption is copied into objBL and objILP before validation and ledger posting.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Set(ByVal value As String)
            XMLCaption = value
        End Set
        Get
            Return XMLCaption
        End Get
    End Property

    Property ParentScrId() As String
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
        Get
            Return _ParentScrId
        End Get

    End Property
    Property ParentMnuId() As String
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
        Get
            Return _ParentMnuId
        End Get

    End Property
    Property ParentXML() As String
        Set(ByVal value As String)
            _ParentXML = value
        End Set
        Get
            Return _ParentXML
        End Get

    End Property

#End Region

#Region "Fetch For Update"

    ''' <summary>
    ''' FnFetchFrmDB prepares the screen for new entry or loads an existing record. For "N" it
    ''' defaults the first detail row from the menu's GL head data and, when an IBTNo is given,
    ''' loads the IBT legs into the grid. The view-type tags go to FnView. On success the reply is
    ''' parsed back so that, for any tag but "N", the record's status, last modifier and
    ''' modification date can be copied into entity variables before the final XML is built.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try   ' Try-1
#Region "User Defined Datas"

            Dim dsGLHeadDet As DataSet
            Dim strBusnDt As String
            Dim strIBTNo As String

            Dim strRtnMsg(2) As String
            Dim strOprDet(2) As String
            Dim strGLandTypeDet(2) As String
            Dim strIBTLegs(2) As String
            dsGLHeadDet = New DataSet

#End Region

            ' Parsing fills dsOM and ColnEntVar, and every field read below comes from the entity
            ' variables it produced.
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
            ' The connection is opened under strUnqID so the DAL calls below, given the same key,
            ' use it. The Finally block closes it even when an exception is rethrown.
            objTxn.FuncCreateConnection(strUnqID, strConn)

            strTNameHdr = "INT_tMiscTxnHdr"

#Region "TO CREATE THE COMPONENT OBJETCS"

            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

#End Region


            ' A blank IBTNo is normalised to "0", the value the "N" branch tests for "no IBT".
            ' FnSetToDB, FnLSASMSG and FnFetchDetls apply the same rule.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
            End If

            Select Case strOPRTN

                ' A new record starts with FASTxnID "0" and evTASKNAME "HideKeyFlds".
                Case "N"
                    dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") = "0"
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds")

                    ' The control debit amount mirrors the instrument amount typed in the header.
                    dsOM.Tables("TBLCONTROL").Rows(0)("DrAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("InstrAmt")

                    ' FnGetGLHead_BVP returns "-1" and an XML table of defaults for the menu. Its
                    ' first row's TxnType, PrdID and AcctID seed the first detail row, while
                    ' GlHeadID is copied from the header's TXTtrBrID, which FnInitPage fills.
                    strGLandTypeDet = objDAL.FnGetGLHead_BVP(strUnqID, strMnuID)
                    If strGLandTypeDet(0) = "-1" Then
                        dsGLHeadDet = objTTDepr.FnXMLToDS(strGLandTypeDet(1), "")
                        dsGLHeadDet.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("TxnType") = dsGLHeadDet.Tables("ITEMDET").Rows(0)("TxnType")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("PrdID") = dsGLHeadDet.Tables("ITEMDET").Rows(0)("PrdID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("GlHeadID") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TXTtrBrID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("AcctID") = dsGLHeadDet.Tables("ITEMDET").Rows(0)("AcctID")

                        strRtnMsg(0) = "-1"
                        strRtnMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                    Else
                        strRtnMsg(0) = "0"
                        strRtnMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If


                    ' An IBTNo other than "0" leads to fetching IBT legs. Whatever the GL-head
                    ' step returned, strRtnMsg is then replaced by the outcome of this branch or
                    ' of the Else below.
                    If dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") <> "0" Then
                        ' The key validator must return "-1" before the IBT legs are fetched. If
                        ' it fails, its own result array is what the caller receives.
                        strRtnMsg = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                        If strRtnMsg(0) = "-1" Then
                            strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")
                            strBusnDt = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                            With objDAL

                                strIBTLegs = .FnIBTMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strIBTNo, strBusnDt)
                                If strIBTLegs(0) = "-1" Then
                                    dsGLHeadDet = objTTDepr.FnXMLToDS(strIBTLegs(1), "")

                                    dsGLHeadDet.Tables(0).TableName = "ITEMDET"
                                    ' FASTxnID and BusnDt are dropped from the fetched legs so the
                                    ' grid XML carries only leg columns. FnFetchDetls trims a
                                    ' viewed record the same way.
                                    dsGLHeadDet.Tables(0).Columns.Remove("FASTxnID")
                                    dsGLHeadDet.Tables(0).Columns.Remove("BusnDt")
                                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsGLHeadDet)

                                    strRtnMsg(0) = "-1"
                                    strRtnMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                                Else
                                    strRtnMsg(0) = "0"
                                    strRtnMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                End If
                            End With
                        End If
                    Else
                        strRtnMsg(0) = "-1"
                        strRtnMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                ' These five tags go to FnView, which reads V and M from the transaction tables
                ' and passes G, U and H to FnFetchHDU.
                Case "V", "M", "H", "G", "U"
                    strRtnMsg = FnView(XMLStr)
            End Select


            ' Reparsing the reply makes dsOM and ColnEntVar match what FnView or the "N" branch
            ' produced. The record-status values below therefore land on the same entity set that
            ' is then serialised.
            If strRtnMsg(0) = "-1" Then
                objXMLMsg.FuncGetXMLString(strRtnMsg(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                If strOPRTN <> "N" Then
                    Dim dsRecStat As New DataSet

                    ' FnFetchRecStat gets the header's FASTxnID, the login branch and the business
                    ' date. Only when it returns "-1" are SendToEdit, LstModBy and LstModDt copied
                    ' into evRecModifiedStatus, evModifiedBy and evModifiedDate.
                    strOprDet = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strBrId, strBusnsDt)
                    If strOprDet(0) = "-1" Then
                        dsRecStat = objTTDepr.FnXMLToDS(strOprDet(1), "")
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecStat.Tables(0).Rows(0)("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecStat.Tables(0).Rows(0)("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecStat.Tables(0).Rows(0)("LstModDt"))
                    End If
                End If
                strRtnMsg(0) = "-1"
                strRtnMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            Return strRtnMsg

        Catch ex As Exception   ' Catch-1
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try   ' Try-1-

    End Function

#End Region

#Region " DB Related Functions "

#Region "Fetch "

#End Region

#Region "Confirm "

    ''' <summary>
    ''' FnSetToDB is the save entry point. It sets the shared fields and the connection, then routes
    ''' confirm tags (NC, MC, A, GC, R) to FnConfirm, draft tags (NF, GF) to FnSetDraft and P to
    ''' Fnprint. Transactions are begun by those helpers, not here; this method only makes sure the
    ''' connection is closed afterwards.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

        Try

            Dim strRtnMsg(2) As String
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

            'Only One Time
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
            End If

            Select Case strOPRTN

                Case "NC", "MC", "A", "GC", "R"

                    strRtnMsg = FnConfirm(XMLStr, AllowOverride)

                Case "NF", "GF"

                    strRtnMsg = FnSetDraft(XMLStr)

                Case "P"

                    strRtnMsg = Fnprint(XMLStr, AllowOverride)

            End Select


            ' A tag outside the three cases returns the array with all three elements Nothing.
            Return strRtnMsg

        Catch ex As Exception   ' Catch

            Throw
        Finally
            ' FnSetDraft and Fnprint also close this connection themselves. The call here covers
            ' every other path, including exceptions.
            objTxn.FuncCloseConnection(strUnqID)
        End Try


    End Function

#End Region

#Region "Delete "

    ''' <summary>
    ''' FnDeleteFrmDB deletes a record inside one ReadCommitted transaction. For tag "D", an
    ''' approved record loses its unauthorised entries, its master rows and its ledger postings. An
    ''' unapproved one is deleted only when FnMiscTxnSendToEditChk allows it, and then without the
    ''' ledger step. The transaction commits only if the final status is "-1".
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strRtnMsg(2) As String

        Try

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
            ' The transaction begins before the tag is checked. For "D" it is committed or rolled
            ' back below, and the catch block rolls it back on any exception.
            objTxn.FuncBeginTransaction(strUnqID, IsolationLevel.ReadCommitted)

#Region "TO CREATE THE COMPONENT OBJETCS"

            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

#End Region

            ' The key must be built exactly as when the record was queued, because FnDelUnAuthRecs
            ' finds the unauthorised entry by it.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & _
                         dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"

            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")

            strDispFld = ""
            Select Case strOPRTN

                Case "D"

                    ' Only element 0 is assigned here, so strRtnMsg(1) keeps whatever it held.
                    ' "-1" sends the record down the approved-record path.
                    strRtnMsg(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strOprBrID, strBusnsDt)

                    If strRtnMsg(0) = "-1" Then

                        strRtnMsg = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)

                        If strRtnMsg(0) = "-1" Then

                            strRtnMsg = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strLang, strOprBrID, strBusnsDt)

                            If strRtnMsg(0) = "-1" Then

                                ' FnDeleteInstLdgrEntry takes FASTxnID as an Integer. CInt throws
                                ' for a non-numeric ID, and the catch block then rolls the whole
                                ' delete back.
                                strRtnMsg = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, CInt(dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")), "", "Y")

                                If strRtnMsg(0) = "-1" Then
                                    ' P002 is appended on success. On a ledger failure the ledger
                                    ' message becomes StrErrMsg and the status is forced to "0",
                                    ' so the transaction rolls back.
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                    strRtnMsg(1) = StrErrMsg
                                Else
                                    StrErrMsg = strRtnMsg(1)
                                    strRtnMsg(0) = "0"
                                End If
                            End If
                        End If

                    Else

                        ' An unapproved record can be deleted only when this check returns "-1".
                        ' Otherwise V099 is appended and the status stays as returned, which leads
                        ' to a rollback.
                        strRtnMsg(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strOprBrID, strBusnsDt)

                        If strRtnMsg(0) = "-1" Then

                            strRtnMsg = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)

                            If strRtnMsg(0) = "-1" Then

                                strRtnMsg = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strLang, strOprBrID, strBusnsDt)

                                If strRtnMsg(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                Else
                                    StrErrMsg = strRtnMsg(1)
                                    strRtnMsg(0) = "0"

                                End If

                            End If

                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"), "")
                        End If
                    End If

                    ' Any status other than "-1", including one left by a failed check, undoes the
                    ' unauthorised-record and master deletions done above.
                    If strRtnMsg(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If


            End Select
            ' On this path element 1 is replaced by the rebuilt screen XML, discarding any message
            ' XML the data calls returned. Their messages survive only if they were copied into
            ' StrErrMsg.
            strRtnMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Return strRtnMsg

        Catch ex As Exception
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function


#End Region

#End Region

    ''' <summary>
    ''' FnCallFrmUIEvent answers screen events by reparsing the XML, applying FnSetTaskGrp for the
    ''' current tag and returning the screen with status "-1". It opens no connection.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strRtnMsg(2) As String
        Dim strUpdtDt As String
        Dim strUpdtBy As String
        Dim StrFldVal As String
        Dim strBrowseDetls(2) As String
        Dim dsDesg As DataSet
        Try


            dsDesg = New DataSet
            strBrowseDetls(0) = "-1"
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            dsOM = FnSetTaskGrp(dsOM)
            strRtnMsg(0) = "-1"
            strRtnMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strRtnMsg

        Catch ex As Exception
            Throw
        Finally


        End Try


    End Function

    ''' <summary>
    ''' FnInitPage seeds a blank screen. Branch, business date, currency and value date from the
    ''' entity variables go into row 0 of the header and detail tables, and the operating branch
    ''' goes into TBLCONTROL. TXTtrBrID gets a fixed literal that FnFetchFrmDB later copies into the
    ''' first leg's GlHeadID. The parsed XML must already hold one row in each of these tables.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strRtnMsg(2) As String
        dsOM = New DataSet


        Try

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("TxnCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("ValueDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

            dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TXTtrBrID") = "501010"
            strRtnMsg(0) = "-1"
            strRtnMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Return strRtnMsg


        Catch ex As Exception
            Throw

        End Try


    End Function

    ''' <summary>
    ''' FnRtnListItem returns a lookup list as XML for the given purpose. Neither Case adds
    ''' anything, so objDALBSy.FnRtnListItem receives strUnqID, the purpose and two empty
    ''' collections, and its dataset is returned through FnDSToXML. No connection is opened here.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Dim ColDes As New Collection
        Dim ColcommonPara As New Collection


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


            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, ColcommonPara, ColDes)

            Return objTTDepr.FnDSToXML(dsOM)

        Catch ex As Exception
            Throw

        End Try


    End Function


#Region "Confirm"

    ''' <summary>
    ''' FnConfirm runs the record validator for NC, MC and GC, then calls FnSetMiscTran unless
    ''' validation returned "0". A and R skip validation and go straight through, since strRtnMsg
    ''' starts at "-1".
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

        Try
            Dim strRtnMsg(2) As String
            strRtnMsg(0) = "-1"

            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                strRtnMsg = objBL.FnRecordValdtion(strUnqID, XMLStr)
            End If

            If strRtnMsg(0) <> "0" Then
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                    strRtnMsg = FnSetMiscTran(XMLStr, AllowOverride)
                End If
            End If

            Return strRtnMsg

        Catch ex As Exception
            Throw

        End Try
    End Function

    ''' <summary>
    ''' FnLSASMSG sets up the same shared state as FnSetToDB. For confirm tags it only asks
    ''' FnFetchASLSRefNo about the header's FASTxnID and returns that status with the FASTxnID as
    ''' element 1, without touching the record. Draft and print tags behave as in FnSetToDB.
    ''' </summary>
    Public Function FnLSASMSG(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

        Try

            Dim strRtnMsg(2) As String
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

            'Only One Time
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
            End If

            Select Case strOPRTN

                Case "NC", "MC", "A", "GC", "R"

                    strRtnMsg(0) = objDAL.FnFetchASLSRefNo(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID").ToString(), strOprBrID, strBusnsDt)
                    strRtnMsg(1) = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID").ToString()

                Case "NF", "GF"

                    strRtnMsg = FnSetDraft(XMLStr)

                Case "P"

                    strRtnMsg = Fnprint(XMLStr, AllowOverride)

            End Select

            Return strRtnMsg

        Catch ex As Exception   ' Catch

            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function


#End Region

#Region "Insert and Modify"

    ''' <summary>
    ''' FnSetMiscTran performs the save for NC, GC, MC, A and R. It copies the header, parses the
    ''' leg grid and stamps audit and approval flags by tag. It builds the header, detail and ledger
    ''' XML, plus FAS XML when the record is approved in the same step, and writes them through
    ''' objDAL and objILP in one transaction. NC, GC and MC records are queued in the unauthorised
    ''' store when the menu requires authorisation, and the transaction commits only if the last
    ''' status is "-1". The reply carries the updated grid with any TxnIDs and serials assigned
    ''' here.
    ''' </summary>
    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean)

        Dim dsTranMst As New DataSet
        Dim dsTranDet As New DataSet
        Dim strDelXML As String
        Dim strLdgrDelXML As String
        Dim strGSTKeyVal As String
        Dim strOprDet(2) As String
        Dim strRtnMsg(2) As String
        Dim strUNAuthStatus(2) As String
        Dim strLdgrXML As String
        Dim strFASDet As String
        Dim strFASHdr As String
        strFASHdr = ""
        strFASDet = ""

        Dim strMiscHdr As String
        Dim strMiscDet As String
        Dim strAllowDupli As String
        Dim ErrorMsg As String
        Dim UnAuth As WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized

        Try    ' Try-1

            ' Reparsing resets dsOM and ColnEntVar to exactly what Xmlstr holds before any of the
            ' changes below.
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            ' strKeyID is the draft key from TBLCONTROLDEF. GC uses it to delete the draft once
            ' the record is posted.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strTxnId = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            strTxnFlg = "N"
            StrVchId = ""

            ' The key is built from the incoming values here. For NC and GC it is rebuilt after
            ' the insert with the new group ID.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & _
                         dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"

            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")

            strDispFld = ""

            ' dsTranMst keeps only the header, and the builders read header fields from its
            ' Tables(0). dsTranDet is the leg grid parsed from TranDet_GrdXml.
            dsTranMst = dsOM.Copy
            dsTranDet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml"), "")


            ' Removing these tables leaves the header as the table that FnAssignToDS and the
            ' builders reach through Tables(0), provided the parsed screen holds no other table
            ' ahead of it.
            dsTranMst.Tables.Remove("INT_tMiscTxnDet")
            dsTranMst.Tables.Remove("TBLCONTROLDEF")
            dsTranMst.Tables.Remove("TBLCONTROL")
            dsTranMst.Tables.Remove("TBLOMTASK")


            ' For NC and GC, FnChkApprv decides the new record's state. "0" stamps it as approved
            ' by "Auto" and builds the FAS XML now; any other result leaves it pending with
            ' SendToEdit "Y".
            If strOPRTN = "NC" Or strOPRTN = "GC" Then

                strUNAuthStatus = objUnAuth.FnChkApprv(strUnqID, strMnuID)

                If strUNAuthStatus(0) = "0" Then
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                    FnAssignToDS(dsTranMst, "APPROVE", "Y")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")
                    ' Each Init call must precede its builder, because FnBuildFASRecs and
                    ' FnBuildFASDet write rows from index 0 and assume empty tables.
                    FnInitDSForFAS()
                    strFASHdr = FnBuildFASRecs(dsTranMst, dsTranDet)
                    FnInitFASDS()
                    strFASDet = FnBuildFASDet(dsTranMst, dsTranDet)
                Else
                    ' FnAssignToDS skips empty values. The blank LSTAPPRVDBY and LSTAPPRVDDT here
                    ' only add the columns when missing and keep any values the header already
                    ' holds.
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsTranMst, "APPROVE", "N")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")
                End If
                ' Column names are upper-case here but mixed-case in the builders. DataTable
                ' column lookup falls back to a case-insensitive match, so "CRTDBY" is read back
                ' as CrtdBy.
                FnAssignToDS(dsTranMst, "CRTDBY", strUsrID)
                FnAssignToDS(dsTranMst, "CRTDDT", strLogDtTime)

            ElseIf strOPRTN = "MC" Then

                ' A modification records the modifier and returns the record to pending (Approve
                ' "N", SendToEdit "Y"). No FAS XML is built, so the ledger call below receives
                ' empty FAS strings.
                FnAssignToDS(dsTranMst, "LSTMODBY", strUsrID)
                FnAssignToDS(dsTranMst, "LSTMODDT", strLogDtTime)
                FnAssignToDS(dsTranMst, "APPROVE", "N")
                FnAssignToDS(dsTranMst, "REJECT", "N")
                FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")

            ElseIf strOPRTN = "A" Then

                ' Approval stamps the approver and builds the FAS header and detail XML from the
                ' header and the grid.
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

            'Initializes Dataset
            FnInitializesDS()
            ' The order matters. FnBuildMiscTxnHdrDS sets strIGrp. FnBuildMiscTxnDetDS assigns
            ' serials, TxnIDs and intFinVal and writes them back into dsTranDet. FnBuildHdrDS then
            ' reads strIGrp, intFinVal and the TxnIDs in dsMiscDet.
            strMiscHdr = FnBuildMiscTxnHdrDS(dsTranMst, dsTranDet)
            strMiscDet = FnBuildMiscTxnDetDS(dsTranMst, dsTranDet)
            strLdgrXML = FnBuildHdrDS(dsTranMst, dsTranDet)


            '***********  INSERT **************************
            If strOPRTN = "NC" Or strOPRTN = "GC" Then

                objTxn.FuncBeginTransaction(strUnqID, IsolationLevel.ReadCommitted)
                strTxnFlg = "Y"
                strOprDet = objDAL.FnInsertMiscTran(strUnqID, strMiscHdr, strMiscDet, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)

                If strOprDet(0) = "-1" Then

                    If strOPRTN = "NC" Then
                        ' Attachments are recorded here only for NC; GC inserts skip
                        ' FnInsertOffiNoteAttch.
                        FnInsertOffiNoteAttch(strMiscHdr, strMnuID, AllowOverride)
                    End If
                    ' After the insert the key is rebuilt with the new group ID and FASTxnID in
                    ' dsOM is updated, so the unauthorised record and the reply both carry the
                    ' generated ID. For example, strIGrp "200" with IBTNo "0" gives "0|200|" plus
                    ' the business date.
                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & _
                                 strIGrp & "|" & _
                                 dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                    dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") = strIGrp

                    ' Marking every leg "U" means a later MC save of the returned grid posts these
                    ' legs as updates. FnBuildHdrDS gives inserts only to MI and NI legs.
                    FnAssignToDS(dsTranDet, "GrdRecStatus", "U")
                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    StrErrMsg = strOprDet(1)
                    ' P023 carries the new group ID as its parameter.
                    strMsgs = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs, "")

                    'Calling to Inst_Ledg
                    objILP.ScrXmlCaption = XMLCaption
                    ' The ledger posting gets the per-leg XML, an empty deletion list and the FAS
                    ' XML (empty unless auto-approved), with "MT" as the source. Its status
                    ' replaces strOprDet and so decides commit or rollback.
                    strOprDet = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    ' For GC the draft is deleted once posting succeeds. A failed deletion appends
                    ' P027 and leaves strOprDet(0) as "0", which rolls everything back.
                    If strOPRTN = "GC" And strOprDet(0) = "-1" Then
                        strOprDet = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        If strOprDet(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                        Else
                            strOprDet(1) = StrErrMsg
                        End If
                    ElseIf strOprDet(0) <> "-1" Then
                        StrErrMsg = strOprDet(1)
                    End If
                Else

                    StrErrMsg = strOprDet(1)

                End If

                '***********  MODIFY **************************
            ElseIf strOPRTN = "MC" Then
                ' TranDet_DelRows holds XML rows for legs removed from the grid, without a root
                ' element. The text is wrapped in NewDataSet both for the detail write and for
                ' FnBuildDelXMl, which turns each removed leg into a "WH" ledger block.
                If dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows") = "" Then
                    strDelXML = ""
                    strLdgrDelXML = ""
                Else
                    strDelXML = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows") & "</NewDataSet>"
                    strLdgrDelXML = FnBuildDelXMl(dsTranMst, objTTDepr.FnXMLToDS(strDelXML, ""))
                End If

                objTxn.FuncBeginTransaction(strUnqID, IsolationLevel.ReadCommitted)
                strTxnFlg = "Y"

                strOprDet = objDAL.FnModifyMiscTran(strUnqID, strMiscHdr, strMiscDet, strDelXML, strMnuID, strOPRTN, strLang, Xmlstr)

                'Calling to Inst_Ledg
                If strOprDet(0) = "-1" Then
                    StrErrMsg = strOprDet(1)
                    If strOPRTN = "MC" Then
                        FnInsertOffiNoteAttch(strMiscHdr, strMnuID, AllowOverride)
                    End If
                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    objILP.ScrXmlCaption = XMLCaption
                    strOprDet = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, strLdgrDelXML, strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)

                    If strOprDet(0) <> "-1" Then
                        StrErrMsg = strOprDet(1)
                    End If
                Else
                    StrErrMsg = strOprDet(1)
                End If

                '***********  R **************************
            ElseIf strOPRTN = "R" Then
                ' A rejection first updates the unauthorised entry through FnReject. Only if that
                ' returns "-1" is the transaction marked rejected through FnRejectMiscTran, whose
                ' status then decides the commit. If FnReject fails, strOprDet is never assigned,
                ' so the status check below rolls back.
                objTxn.FuncBeginTransaction(strUnqID, IsolationLevel.ReadCommitted)
                strTxnFlg = "Y"

                strRtnMsg = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)

                If strRtnMsg(0) = "-1" Then

                    strOprDet = objDAL.FnRejectMiscTran(strUnqID, strMiscHdr, strMiscDet, "", strMnuID, strOPRTN, strLang, Xmlstr)

                    StrErrMsg = strOprDet(1)

                End If

                ' ***************     A (Approve)     ***************
            ElseIf strOPRTN = "A" Then
                strDelXML = ""
                strMsgs = ""
                ' UnAuth only aliases objUnAuth, so clearing it afterwards leaves the field
                ' intact.
                UnAuth = objUnAuth
                objTxn.FuncBeginTransaction(strUnqID, IsolationLevel.ReadCommitted)
                strTxnFlg = "Y"


                ' FnApprove's status codes are mapped below. "1" continues with the approval; "2"
                ' appends P014 but counts as success; "3", "4" and "5" append P007, V040 and P008
                ' and end in a rollback.
                strOprDet = UnAuth.FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)


                If strOprDet(0) = "1" Then
                    If strOPRTN = "A" Then
                        FnInsertOffiNoteAttch(strMiscHdr, strMnuID, AllowOverride)
                    End If
                    strOprDet = objDAL.FnApproveMiscTran(strUnqID, strMiscHdr, strMiscDet, strDelXML, strMnuID, strOPRTN, strLang, Xmlstr)

                    If strOprDet(0) = "-1" Then
                        StrErrMsg = strOprDet(1)


                        objILP.ScrXmlCaption = XMLCaption

                        strOprDet = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)

                    End If

                    ' After posting, element 2 of the ledger result, when not "0", is placed into
                    ' the P042 message. The unauthorised entry is then removed, and that removal's
                    ' status chooses P003 or E002 and also decides the commit.
                    If strOprDet(0) = "-1" Then
                        strMsgs = ""
                        If Not strOprDet(2) = "0" Then
                            strMsgs = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strOprDet(2).ToString, objTTDepr.FNReadResource("P042", strLang, "MSG"))
                        End If

                        strOprDet = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If strOprDet(0) = "-1" Then
                            ErrorMsg = "P003"

                        Else
                            ErrorMsg = "E002"
                        End If
                    Else
                        StrErrMsg = strOprDet(1)
                    End If
                ElseIf strOprDet(0) = "2" Then
                    ErrorMsg = "P014"
                    strOprDet(0) = "-1"
                ElseIf strOprDet(0) = "3" Then
                    ErrorMsg = "P007"
                ElseIf strOprDet(0) = "4" Then
                    ErrorMsg = "V040"
                ElseIf strOprDet(0) = "5" Then
                    ErrorMsg = "P008"
                End If

                UnAuth = Nothing

                ' ErrorMsg starts as Nothing, and VB compares Nothing as equal to "", so no
                ' message is added when no code was set.
                If Not ErrorMsg = "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, ErrorMsg, "PROCESS", objTTDepr.FNReadResource(ErrorMsg, strLang, "MSG"), "")
                    If Not strMsgs = "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                    End If
                End If

            End If
            ' For NC, GC and MC, a successful write is queued for authorisation when FnChkApprv
            ' returns "-1". Otherwise the status is forced to "-1" so the commit goes ahead.
            If strOprDet(0) = "-1" And _
               (strOPRTN = "NC" Or strOPRTN = "GC" Or strOPRTN = "MC") Then

                strOprDet = objUnAuth.FnChkApprv(strUnqID, strMnuID)

                If strOprDet(0) = "-1" Then

                    ' The queued XML is the whole current dsOM, so it already holds the generated
                    ' FASTxnID and the updated grid. FnSetUnAuthorize keys it by strScrMVal.
                    strOprDet = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)

                    If strOprDet(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    strOprDet(0) = "-1"
                End If
            End If
            ' The commit covers the master and detail writes, attachments, ledger posting and
            ' unauthorised entry together. In both outcomes the reply is the current dsOM, with
            ' status "-1" or "0".
            If strOprDet(0) = "-1" Then

                objTxn.FuncCommitTransaction(strUnqID)


                strRtnMsg(0) = "-1"
                strRtnMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else

                objTxn.FuncRollbackTransaction(strUnqID)

                strRtnMsg(0) = "0"
                strRtnMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If



            Return strRtnMsg

        Catch ex As Exception   ' Catch

            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try   ' Try-1-

    End Function

    ''' <summary>
    ''' FnBuildMiscTxnHdrDS fills the single MiscTxnHdr row and returns it as XML. It also fixes
    ''' strIGrp: NC and GC draw a new "IGRP" sequence value for the login branch, while MC, A and R
    ''' reuse the header's FASTxnID, so FASTxnID and InsGrpID in the row are equal. Which audit and
    ''' approval columns are copied depends on the tag, and R only sets Reject to "Y".
    ''' </summary>
    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim dr As DataRow
        Dim dsTranOprDet As DataSet
        Dim dsTranKeyFldDet As DataSet
        Dim strQueryStr As String

        'resets the field values in case of Insert to Preserve the field values for Modify & Delete
        Try 'Try-2
            dsTranOprDet = New DataSet
            dsTranKeyFldDet = New DataSet

            ' The row is added before it is filled. dsMiscHdr must have been rebuilt by
            ' FnInitMiscHdrDS, since the With block addresses Rows(0).
            dr = dsMiscHdr.Tables("MiscTxnHdr").NewRow()
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(dr)

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strTxnId = ""
                strIGrp = FnSetAutoNum("IGRP", strBrId)
            ElseIf strOPRTN = "MC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                dsTranKeyFldDet = objDAL.FnFetchKeyDet(strUnqID, dsTranMst.Tables(0).Rows(0)("FASTxnID"))
                strTxnId = ""

                strIGrp = dsTranMst.Tables(0).Rows(0)("FASTxnID")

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

                ' GrdRecStatus "I" marks a header insert and "U" an update; A and R leave it
                ' unset.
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

            strQueryStr = objTTDepr.FnXMLInAttrFrmt(dsMiscHdr)

            Return strQueryStr
        Catch ex As Exception   ' Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' FnBuildMiscTxnDetDS turns each grid leg into a MiscTxnDet row and returns the table as XML.
    ''' It first finds the highest TxnInsGrpSlNo among grid and deleted legs, stores it in intFinVal
    ''' and numbers blank legs upward from there. Blank TxnIDHdr values get a new ID from the
    ''' sequence named by the product type plus "TXN". New serials and IDs are written back into
    ''' dsTranDet, so the grid returned to the screen carries them.
    ''' </summary>
    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String

        Dim intRowIdx As Integer
        Dim strProdID As String
        Dim dr As DataRow
        Dim dsTranOprnType As DataSet
        Dim strTxnType As String
        Dim strOprnID As String
        Dim strQueryStr As String
        Dim strGLHeadId As String
        Dim dsDelRows As DataSet
        Dim dsDelFiltered As DataSet
        Dim intTrnSlNo As Integer

        'resets the field values in case of Insert to Preserve the field values for Modify & Delete
        Try
            dsTranOprnType = New DataSet
            dsDelRows = New DataSet
            dsDelFiltered = New DataSet

            intRowIdx = 0

            ' The scan skips blank serials; for example, serials "1", "" and "3" give 3.
            For intRowIdx = 0 To dsTranDet.Tables(0).Rows.Count - 1
                If Not Trim(dsTranDet.Tables(0).Rows(intRowIdx)("TxnInsGrpSlNo")) = "" Then
                    If CInt(dsTranDet.Tables(0).Rows(intRowIdx)("TxnInsGrpSlNo")) > intTrnSlNo Then
                        intTrnSlNo = dsTranDet.Tables(0).Rows(intRowIdx)("TxnInsGrpSlNo")
                    End If
                End If
            Next
            intRowIdx = 0


            Dim dsBusnsOprtnDet As DataSet
            Dim strPrdType As String

            ' Deleted legs count too, so a removed serial is not reissued. With grid serials 1 and
            ' 3 and a deleted leg 4, the blank leg becomes 5 and intFinVal is 4.
            If Not Trim(dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows")) = "" Then
                dsDelRows = objTTDepr.FnXMLToDS("<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows") & "</NewDataSet>", "")
                For intRowIdx = 0 To dsDelRows.Tables(0).Rows.Count - 1
                    If CInt(dsDelRows.Tables(0).Rows(intRowIdx)("TxnInsGrpSlNo")) > intTrnSlNo Then
                        intTrnSlNo = dsDelRows.Tables(0).Rows(intRowIdx)("TxnInsGrpSlNo")
                    End If
                Next
            End If

            intFinVal = intTrnSlNo

            For intRowIdx = 0 To dsTranDet.Tables(0).Rows.Count - 1


                dr = dsMiscDet.Tables("MiscTxnDet").NewRow()
                dsMiscDet.Tables("MiscTxnDet").Rows.Add(dr)

                strProdID = dsTranDet.Tables(0).Rows(intRowIdx)("PrdID")
                strGLHeadId = dsTranDet.Tables(0).Rows(intRowIdx)("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(intRowIdx)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intRowIdx)("OptnTypeID")

                ' On the first leg a non-blank BOID replaces the looked-up operation ID, but the
                ' MISCTRANCR lookup is still made so its second table can supply the product type.
                ' Later legs use the lookup for their side.
                If intRowIdx = 0 Then

                    If Not Trim(dsTranDet.Tables(0).Rows(intRowIdx)("BOID")) = "" Then

                        strOprnID = dsTranDet.Tables(0).Rows(intRowIdx)("BOID")
                        dsTranOprnType = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strProdID)
                    Else

                        If dsTranDet.Tables(0).Rows(intRowIdx)("TxnType") = "Credit" Then

                            dsTranOprnType = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strProdID)
                            strOprnID = dsTranOprnType.Tables(0).Rows(0)("OprtnId")
                        Else

                            dsTranOprnType = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strProdID)
                            strOprnID = dsTranOprnType.Tables(0).Rows(0)("OprtnId")

                        End If
                    End If

                Else
                    If dsTranDet.Tables(0).Rows(intRowIdx)("TxnType") = "Credit" Then

                        dsTranOprnType = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strProdID)
                        strOprnID = dsTranOprnType.Tables(0).Rows(0)("OprtnId")
                    Else

                        dsTranOprnType = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strProdID)
                        strOprnID = dsTranOprnType.Tables(0).Rows(0)("OprtnId")

                    End If
                End If

                ' Tables(1) of the FnFetchOprId result supplies the product type, which picks the
                ' TxnID sequence below.
                strPrdType = dsTranOprnType.Tables(1).Rows(0)("PrdType")


                ' The business-operation lookup takes product, GL head, "D" or "C", the operation
                ' ID and OptnTypeID. Its first row supplies OptnType and OptnId, so an empty
                ' result throws on the Rows(0) access.
                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, CStr(strProdID), CStr(strGLHeadId), CStr(IIf(strTxnType = "Debit", "D", "C")), strOprnID, strOptnTypeID)


                With dsMiscDet.Tables(0).Rows(intRowIdx)

                    ' Blank serials take the next number; with intTrnSlNo at 4, two blank legs get
                    ' 5 and 6 in grid order.
                    If Trim(dsTranDet.Tables(0).Rows(intRowIdx)("TxnInsGrpSlNo")) = "" Then
                        .Item("TxnInsGrpSlNo") = intTrnSlNo + 1
                        dsTranDet.Tables(0).Rows(intRowIdx)("TxnInsGrpSlNo") = intTrnSlNo + 1
                        intTrnSlNo = intTrnSlNo + 1
                    Else
                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(intRowIdx)("TxnInsGrpSlNo")
                    End If

                    ' New IDs come from FnSetAutoNum with purpose strPrdType & "TXN" for the login
                    ' branch.
                    If Trim(dsTranDet.Tables(0).Rows(intRowIdx)("TxnIDHdr")) = "" Then
                        dsTranDet.Tables(0).Rows(intRowIdx)("TxnIDHdr") = FnSetAutoNum(strPrdType + "TXN", strBrId)
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(intRowIdx)("TxnIDHdr")

                    Else
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(intRowIdx)("TxnIDHdr")
                    End If
                    .Item("BrId") = dsTranDet.Tables(0).Rows(intRowIdx)("BrID")
                    .Item("PrdId") = dsTranDet.Tables(0).Rows(intRowIdx)("PrdID")
                    .Item("AcctId") = dsTranDet.Tables(0).Rows(intRowIdx)("AcctID")
                    .Item("GlHeadId") = dsTranDet.Tables(0).Rows(intRowIdx)("GlHeadID")
                    ' OprType tests for "Credit", while TxnType and TxnAmt below test for "Debit".
                    ' A Debit leg with DrAmt 500 yields TxnType "D" and TxnAmt 500; a Credit leg
                    ' with CrAmt 200 yields "C" and 200.
                    If dsTranDet.Tables(0).Rows(intRowIdx)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                    Else
                        .Item("OprType") = "MISCTRANDR"
                    End If
                    .Item("OprID") = strOprnID
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intRowIdx)("OptnTypeID")
                    .Item("OptnID") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnId")
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(intRowIdx)("TxnType") = "Debit", "D", "C")
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(intRowIdx)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intRowIdx)("DrAmt"), dsTranDet.Tables(0).Rows(intRowIdx)("CrAmt"))
                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(intRowIdx)("TxnCyID")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(intRowIdx)("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intRowIdx)("Narration")
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    ' NC sends every leg as "NI". Other tags pass the grid's own status, which
                    ' FnBuildHdrDS maps to a ledger insert or update.
                    If strOPRTN = "NC" Then
                        .Item("GrdRecStatus") = "NI"
                    Else
                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(intRowIdx)("GrdRecStatus")
                    End If

                End With

            Next

            dsMiscDet.DataSetName = "NewDataSet"
            dsMiscDet.Tables(0).TableName = "MiscTxndet"
            strQueryStr = objTTDepr.FnXMLInAttrFrmt(dsMiscDet)


            Return strQueryStr


        Catch ex As Exception   ' Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' FnBuildHdrDS produces the ledger XML. For each grid leg it serialises one HeaderLdgr row and
    ''' one DetailLdgr row and wraps them as &lt;Ledger&gt;&lt;NewDataSet&gt;header
    ''' detail&lt;/NewDataSet&gt;&lt;/Ledger&gt;, concatenating the blocks. It must run after
    ''' FnBuildMiscTxnDetDS, whose TxnIDs it copies by row position and whose intFinVal seeds its
    ''' counter. It must also run after FnInitializesDS, because it adds a column to a freshly built
    ''' dsOwnDet.
    ''' </summary>
    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim dr As DataRow
        Dim intRowIdx As Integer
        Dim strTxnType As String
        Dim strQueryStr As String
        Dim intHdrSlNo As Integer
        Dim dsCrOprnID As DataSet
        Dim dsDrOprnID As DataSet
        Dim dsCrOprID As DataSet
        Dim dsDrOprID As DataSet
        Dim dsBusnsOprtnDet As DataSet
        Dim intCtr As Integer
        Dim strPrdType As String
        Dim strPrdID As String
        Dim strGLHeadID As String
        Dim strOprID As String

        'resets the field values in case of Insert to Preserve the field values for Modify & Delete
        Try
            intHdrSlNo = 0
            dsCrOprnID = New DataSet
            dsCrOprID = New DataSet
            dsDrOprnID = New DataSet
            dsDrOprID = New DataSet
            dsBusnsOprtnDet = New DataSet

            intCtr = intFinVal

            ' Adding BRDID twice to the same table throws a duplicate-column error, so dsOwnDet
            ' has to be rebuilt by FnInitOwnDetlDS before each call. FnBuildDelXMl then reuses the
            ' column.
            dsOwnDet.Tables("DetailLdgr").Columns.Add("BRDID", Type.GetType("System.String"))

            For intRowIdx = 0 To dsTranDet.Tables(0).Rows.Count - 1

                ' Each iteration adds a row, fills Rows(0) (intHdrSlNo stays 0) and removes it at
                ' the end, so the scratch tables hold a single row while serialising.
                dr = dsOwnHdr.Tables("HeaderLdgr").NewRow()
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(dr)


                ' Both sides' operation IDs and both contra operation IDs are fetched for every
                ' leg, since OprID and ContraOprtnID depend on the leg's side and on BOID. The
                ' product type comes from the credit lookup.
                dsCrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(intRowIdx)("PrdID"))
                dsDrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(intRowIdx)("PrdID"))
                dsCrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsDrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                strPrdType = dsCrOprID.Tables(1).Rows(0)("PrdType")

                With dsOwnHdr.Tables(0).Rows(intHdrSlNo)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(intRowIdx)("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intRowIdx)("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intRowIdx)("AcctID")


                    .Item("OprBrID") = strBrId
                    ' Row intRowIdx of dsMiscDet belongs to leg intRowIdx, because both loops run
                    ' over dsTranDet in the same order.
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(intRowIdx)("TxnID")
                    .Item("FASTxnID") = strIGrp
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    .Item("TTNDAcctlsas") = dsTranDet.Tables(0).Rows(intRowIdx)("TTNDAcctlsas")

                    ' OprID is the leg's BOID when present, otherwise the default operation for
                    ' its side.
                    If dsTranDet.Tables(0).Rows(intRowIdx)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(intRowIdx)("BOID")) = "" Then
                            .Item("OprID") = dsCrOprID.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intRowIdx)("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(intRowIdx)("BOID")) = "" Then
                            .Item("OprID") = dsDrOprID.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intRowIdx)("BOID")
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

                        ' On modification, MI and NI legs are posted as inserts ("I") and all
                        ' others as updates ("U"). CrtdDt and CrtdBy end up as the modifier's
                        ' values for every leg, because they are written again after the If.
                        If dsTranDet.Tables(0).Rows(intRowIdx)("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intRowIdx)("GrdRecStatus") = "NI" Then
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

                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intRowIdx)("TxnCyID")
                    ' HdrUnqID ties the header and detail rows of one block together; leg 3 gets 3
                    ' in both.
                    .Item("HdrUnqID") = intRowIdx + 1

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

                '==============   INSTR BUILD    ===========================

                dsOwnHdr.DataSetName = "NewDataSet"
                ' strQueryStr starts as Nothing, which VB concatenates as an empty string, so the
                ' first block needs no initialisation.
                strQueryStr = strQueryStr & "<Ledger>" & "<NewDataSet>" & WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")

                dr = dsOwnDet.Tables("DetailLdgr").NewRow()
                dsOwnDet.Tables("DetailLdgr").Rows.Add(dr)

                strPrdID = dsTranDet.Tables(0).Rows(intRowIdx)("PrdID")
                strGLHeadID = dsTranDet.Tables(0).Rows(intRowIdx)("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(intRowIdx)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intRowIdx)("OptnTypeID")
                ' The detail row's lookup uses the OprID just decided for the header row, so a
                ' BOID override flows into it.
                strOprID = dsOwnHdr.Tables(0).Rows(intHdrSlNo)("OprID")

                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, CStr(strPrdID), CStr(strGLHeadID), CStr(IIf(strTxnType = "Debit", "D", "C")), strOprID, strOptnTypeID)

                With dsOwnDet.Tables(0).Rows(intHdrSlNo)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intRowIdx)("OptnTypeID")
                    .Item("OptnName") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnName")
                    ' OptnID here is the leg's GL head, whereas FnBuildDelXMl uses the OptnId from
                    ' the lookup.
                    .Item("OptnID") = dsTranDet.Tables(0).Rows(intRowIdx)("GLHeadID")
                    .Item("SetlmntID") = dsBusnsOprtnDet.Tables(1).Rows(0)("SetlmntId")
                    .Item("SetlmntOptnName") = dsBusnsOprtnDet.Tables(1).Rows(0)("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intRowIdx)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intRowIdx)("DrAmt"), dsTranDet.Tables(0).Rows(intRowIdx)("CrAmt"))
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(intRowIdx)("TxnID")
                    .Item("FASTxnID") = strIGrp

                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        .Item("GrdRecStatus") = "I"
                    ElseIf strOPRTN = "MC" Then
                        If dsTranDet.Tables(0).Rows(intRowIdx)("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intRowIdx)("GrdRecStatus") = "NI" Then

                            .Item("GrdRecStatus") = "I"
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If
                    End If

                    .Item("TokenNo") = 0

                    ' BRDID gets a new number from the sequence named by the product type only for
                    ' legs of product type "BRS" that are being inserted (MI or NI). Other legs
                    ' leave it empty.
                    If strPrdType = "BRS" Then
                        If dsTranDet.Tables(0).Rows(intRowIdx)("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intRowIdx)("GrdRecStatus") = "NI" Then
                            .Item("BRDID") = FnSetAutoNum(strPrdType, strBrId)
                        End If
                    End If
                    ' When the first leg carries a BOID, every later leg's ContraOprtnID is that
                    ' BOID, and the first leg points to the opposite side's default operation.
                    ' Without it every leg points to the opposite side's default; for example, a
                    ' Credit leg points to the MISCTRANDR operation.
                    If Not Trim(dsTranDet.Tables(0).Rows(0)("BOID")) = "" Then

                        If Not intRowIdx = 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0)("BOID")
                        Else
                            If strTxnType = "Credit" Then
                                .Item("ContraOprtnID") = (dsDrOprnID.Tables(0).Rows(0)("OprtnId"))
                            Else
                                .Item("ContraOprtnID") = (dsCrOprnID.Tables(0).Rows(0)("OprtnId"))
                            End If
                        End If

                    Else
                        If strTxnType = "Credit" Then
                            .Item("ContraOprtnID") = (dsDrOprnID.Tables(0).Rows(0)("OprtnId"))
                        Else
                            .Item("ContraOprtnID") = (dsCrOprnID.Tables(0).Rows(0)("OprtnId"))
                        End If
                    End If

                    .Item("TxnBrID") = ""
                    .Item("TxnPrdID") = ""
                    .Item("TxnACNo") = ""
                    .Item("TxnJVNo") = ""
                    ' Instrument details from the header (type, number, cheque number and date,
                    ' drawee bank and branch) go only on Debit legs; credit legs get empty
                    ' strings.
                    .Item("InstrTyp") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0)("InstrTyp"), "")
                    .Item("TXTMICRNO") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0)("InstrNo"), "")
                    .Item("TxnChqNo") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0)("ChequeNo"), "")
                    .Item("TxnChqDt") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0)("InstrDt"), "")
                    .Item("TxnDraweeBnk") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0)("DrawnBnk"), "")
                    .Item("TxnDraweeBrn") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0)("DrawnBr"), "")
                    .Item("TxnInFavourof") = ""
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(intRowIdx)("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intRowIdx)("Narration")
                    .Item("HdrUnqID") = intRowIdx + 1
                    ' InsGrpSlNo normally repeats the leg's TxnInsGrpSlNo, which
                    ' FnBuildMiscTxnDetDS filled for blank legs. A serial of exactly one space
                    ' would instead take the next value after intCtr.
                    If dsTranDet.Tables(0).Rows(intRowIdx)("TxnInsGrpSlNo") = " " Then
                        .Item("InsGrpSlNo") = intCtr + 1
                        intCtr = intCtr + 1
                    Else
                        .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intRowIdx)("TxnInsGrpSlNo")
                    End If

                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType
                    .Item("TxnType") = IIf(strTxnType = "Debit", "D", "C")
                End With


                dsOwnDet.DataSetName = "NewDataSet"
                strQueryStr = strQueryStr & WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strQueryStr = strQueryStr & "</NewDataSet></Ledger>"

                ' Removing the rows leaves both scratch tables empty, which keeps Rows(0) valid
                ' for the next leg and for FnBuildDelXMl.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next

            Return strQueryStr
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' FnBuildDelXMl builds ledger blocks in the same &lt;Ledger&gt; format for legs removed from
    ''' the grid on modification, marking header and detail rows "WH". It takes TxnID from each
    ''' deleted leg's TxnIDHdr and FASTxnID from the header, so the deleted rows must carry those
    ''' columns. It runs after FnBuildHdrDS has emptied the scratch tables and added BRDID.
    ''' </summary>
    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim dr As DataRow
        Dim intRowIdx As Integer
        Dim strTxnType As String
        Dim strQueryStr As String
        Dim intHdrSlNo As Integer
        Dim dsCrOprnID As DataSet
        Dim dsDrOprnID As DataSet
        Dim dsCrOprID As DataSet
        Dim dsDrOprID As DataSet
        Dim dsBusnsOprtnDet As DataSet
        Dim dsTranOprnType As DataSet
        Dim strPrdType As String
        Dim strPrdID As String
        Dim strGLHeadID As String
        Dim strOprID As String


        'resets the field values in case of Insert to Preserve the field values for Modify & Delete

        Try 'Try-3
            intHdrSlNo = 0
            dsCrOprnID = New DataSet
            dsCrOprID = New DataSet
            dsDrOprnID = New DataSet
            dsDrOprID = New DataSet
            dsBusnsOprtnDet = New DataSet
            dsTranOprnType = New DataSet


            For intRowIdx = 0 To dsTranDet.Tables(0).Rows.Count - 1

                dr = dsOwnHdr.Tables("HeaderLdgr").NewRow()
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(dr)


                dsCrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(intRowIdx)("PrdID"))
                dsDrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(intRowIdx)("PrdID"))
                dsCrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsDrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                strPrdType = dsCrOprID.Tables(1).Rows(0)("PrdType")
                With dsOwnHdr.Tables(0).Rows(intHdrSlNo)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(intRowIdx)("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intRowIdx)("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intRowIdx)("AcctID")


                    .Item("OprBrID") = strBrId
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intRowIdx)("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""

                    If dsTranDet.Tables(0).Rows(intRowIdx)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(intRowIdx)("BOID")) = "" Then
                            .Item("OprID") = dsCrOprID.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intRowIdx)("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(intRowIdx)("BOID")) = "" Then
                            .Item("OprID") = dsDrOprID.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intRowIdx)("BOID")
                        End If
                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                    ' These blocks leave HdrUnqID and ValueDt empty, unlike the posting blocks.
                    .Item("GrdRecStatus") = "WH"

                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intRowIdx)("TxnCyID")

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
                strQueryStr = strQueryStr & "<Ledger>" & "<NewDataSet>" & WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")


                dr = dsOwnDet.Tables("DetailLdgr").NewRow()
                dsOwnDet.Tables("DetailLdgr").Rows.Add(dr)

                strPrdID = dsTranDet.Tables(0).Rows(intRowIdx)("PrdID")
                strGLHeadID = dsTranDet.Tables(0).Rows(intRowIdx)("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(intRowIdx)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intRowIdx)("OptnTypeID")
                strOprID = dsOwnHdr.Tables(0).Rows(intHdrSlNo)("OprID")
                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, CStr(strPrdID), CStr(strGLHeadID), CStr(IIf(strTxnType = "Debit", "D", "C")), strOprID, strOptnTypeID)

                With dsOwnDet.Tables(0).Rows(intHdrSlNo)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intRowIdx)("OptnTypeID")
                    .Item("OptnName") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnName")
                    ' Unlike FnBuildHdrDS, OptnID here comes from the business-operation lookup.
                    .Item("OptnID") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnId")
                    .Item("SetlmntID") = dsBusnsOprtnDet.Tables(1).Rows(0)("SetlmntId")
                    .Item("SetlmntOptnName") = dsBusnsOprtnDet.Tables(1).Rows(0)("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intRowIdx)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intRowIdx)("DrAmt"), dsTranDet.Tables(0).Rows(intRowIdx)("CrAmt"))
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intRowIdx)("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")
                    .Item("GrdRecStatus") = "WH"
                    .Item("TokenNo") = 0
                    If Not Trim(dsTranDet.Tables(0).Rows(0)("BOID")) = "" Then

                        If Not intRowIdx = 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0)("BOID")
                        Else
                            If strTxnType = "Credit" Then
                                .Item("ContraOprtnID") = (dsDrOprnID.Tables(0).Rows(0)("OprtnId"))
                            Else
                                .Item("ContraOprtnID") = (dsCrOprnID.Tables(0).Rows(0)("OprtnId"))
                            End If
                        End If

                    Else
                        If strTxnType = "Credit" Then
                            .Item("ContraOprtnID") = (dsDrOprnID.Tables(0).Rows(0)("OprtnId"))
                        Else
                            .Item("ContraOprtnID") = (dsCrOprnID.Tables(0).Rows(0)("OprtnId"))
                        End If
                    End If

                    .Item("TxnBrID") = ""
                    .Item("TxnPrdID") = ""
                    .Item("TxnACNo") = ""
                    .Item("TxnJVNo") = ""
                    .Item("InstrTyp") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0)("InstrTyp"), "")
                    .Item("TXTMICRNO") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0)("InstrNo"), "")
                    .Item("TxnChqNo") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0)("ChequeNo"), "")
                    .Item("TxnChqDt") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0)("InstrDt"), "")
                    .Item("TxnDraweeBnk") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0)("DrawnBnk"), "")
                    .Item("TxnDraweeBrn") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0)("DrawnBr"), "")
                    .Item("TxnInFavourof") = ""
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    .Item("ValueDt") = ""
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intRowIdx)("Narration")
                    .Item("HdrUnqID") = ""


                    ' The deleted leg keeps its own serial, which FnBuildMiscTxnDetDS also counted
                    ' so that it is not reissued.
                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intRowIdx)("TxnInsGrpSlNo")
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType

                End With
                dsOwnDet.DataSetName = "NewDataSet"
                strQueryStr = strQueryStr & WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strQueryStr = strQueryStr & "</NewDataSet></Ledger>"

                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next

            Return strQueryStr
        Catch ex As Exception   ' Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' FnFilteredDS returns a new dataset with dsTranDet's schema and only those rows of its first
    ''' table whose TxnType equals strFilterTyp, such as "Debit". The schema is copied through an
    ''' XML schema string, so the result starts empty.
    ''' </summary>
    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet
        Dim arrItems() As Object
        Dim FrRows() As Object
        Dim dsFiltered As DataSet
        Dim CloneDs As DataSet
        Dim intCount As Integer
        Dim dtCopy As DataTable
        Dim dr As DataRow
        dsFiltered = New DataSet
        CloneDs = New DataSet
        dtCopy = New DataTable


        dr = dtCopy.NewRow

        CloneDs = dsTranDet.Copy

        'Create a Dummy Schema from Original
        Dim sSchema As String
        Dim oXmlStrmR As Object
        sSchema = CloneDs.GetXmlSchema().ToString
        oXmlStrmR = New System.IO.StringReader(sSchema)

        dsFiltered.ReadXmlSchema(oXmlStrmR)

        If (CloneDs.Tables(0).DefaultView.Count <> 0) Then
            dtCopy = CloneDs.Tables(0).Copy
        End If


        ' Select takes a DataTable filter expression with the value in single quotes. LoadDataRow
        ' with False adds each match as a new row without accepting changes.
        FrRows = CloneDs.Tables(0).Select("TxnType = '" & strFilterTyp & "'")

        For intCount = 0 To FrRows.Length - 1
            arrItems = FrRows(intCount).ItemArray
            dsFiltered.Tables(0).LoadDataRow(arrItems, False)
        Next

        Return dsFiltered
    End Function

    ''' <summary>
    ''' FnInitializesDS rebuilds the four scratch datasets used by the header, detail and ledger
    ''' builders. FnSetMiscTran calls it once per save, before any of them.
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
    ''' FnInitOwnHdrDS recreates dsOwnHdr with an empty HeaderLdgr table of string columns, which
    ''' FnBuildHdrDS and FnBuildDelXMl fill for the ledger posting.
    ''' </summary>
    Private Function FnInitOwnHdrDS()

        Try


            Dim ColNames As DataColumnCollection
            Dim objCol As Type

            dsOwnHdr = New DataSet
            dsOwnHdr.Tables.Add("Table")
            dsOwnHdr.Tables(0).TableName = "HeaderLdgr"
            ColNames = dsOwnHdr.Tables(0).Columns
            With ColNames
                .Add("BrID", Type.GetType("System.String"))
                .Add("PrdID", Type.GetType("System.String"))
                .Add("AcctID", Type.GetType("System.String"))
                .Add("OprBrID", Type.GetType("System.String"))
                .Add("TxnID", Type.GetType("System.String"))
                .Add("FASTxnID", Type.GetType("System.String"))
                .Add("GrdRecStatus", Type.GetType("System.String"))
                .Add("InsGrpID", Type.GetType("System.String"))
                .Add("JVNo", Type.GetType("System.String"))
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
    ''' FnInitOwnDetlDS recreates dsOwnDet with an empty DetailLdgr table. BRDID is not among its
    ''' columns; FnBuildHdrDS adds it.
    ''' </summary>
    Private Function FnInitOwnDetlDS()

        Dim ColNames As DataColumnCollection

        Try
            dsOwnDet = New DataSet
            Dim objCol As Type
            dsOwnDet.Tables.Add("DetailLdgr")
            ColNames = dsOwnDet.Tables(0).Columns
            With ColNames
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
                ' TokenNo is the only non-string column, and the builders set it to 0.
                .Add("TokenNo", Type.GetType("System.Int32"))
                .Add("ContraOprtnID", Type.GetType("System.String"))
                .Add("TxnBrID", Type.GetType("System.String"))
                .Add("TxnPrdID", Type.GetType("System.String"))
                .Add("TxnACNo", Type.GetType("System.String"))
                .Add("TxnJVNo", Type.GetType("System.String"))
                .Add("InstrTyp", Type.GetType("System.String"))
                .Add("TxnChqNo", Type.GetType("System.String"))
                .Add("TXTMICRNO", Type.GetType("System.String"))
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
    ''' FnInitMiscHdrDS recreates dsMiscHdr with an empty MiscTxnHdr table, the header shape that
    ''' FnBuildMiscTxnHdrDS fills for the DAL writes.
    ''' </summary>
    Private Function FnInitMiscHdrDS()
        Try
            Dim ColNames As DataColumnCollection
            Dim objCol As Type

            dsMiscHdr = New DataSet
            dsMiscHdr.Tables.Add("Table")
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            ColNames = dsMiscHdr.Tables(0).Columns
            With ColNames
                .Add("OprBrID", Type.GetType("System.String"))
                .Add("IBTNo", Type.GetType("System.String"))
                .Add("InsGrpID", Type.GetType("System.String"))
                .Add("BusnDt", Type.GetType("System.String"))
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
    ''' FnInitMiscDetDS recreates dsMiscDet, to which FnBuildMiscTxnDetDS adds one row per grid leg
    ''' in grid order.
    ''' </summary>
    Private Function FnInitMiscDetDS()
        Dim ColNames As DataColumnCollection
        Dim objCol As Type

        Try
            dsMiscDet = New DataSet

            dsMiscDet.Tables.Add("Table")
            dsMiscDet.Tables(0).TableName = "MiscTxnDet"
            ColNames = dsMiscDet.Tables(0).Columns
            With ColNames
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
    ''' FnInitFASDS recreates dsFasDet with one empty FASDet table, which FnBuildFASDet fills with a
    ''' single row.
    ''' </summary>
    Private Function FnInitFASDS()

        Dim ColNames As DataColumnCollection
        Dim objCol As Type

        Try
            dsFasDet = New DataSet

            dsFasDet.Tables.Add("Table")
            dsFasDet.Tables(0).TableName = "FASDet"
            ColNames = dsFasDet.Tables(0).Columns
            With ColNames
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
    ''' FnBuildFASDet fills the one FASDet row with the login branch, header business date, user,
    ''' log date and the header's FASTxnID as it stands when called. In FnSetMiscTran that is before
    ''' FnBuildMiscTxnHdrDS assigns strIGrp. It addresses Rows(0), so FnInitFASDS must run first.
    ''' </summary>
    Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String


        Dim dr As DataRow
        Dim strQueryStr As String
        Dim intRowIdx As Integer

        Try

            dr = dsFasDet.Tables("FASDet").NewRow()
            dsFasDet.Tables("FASDet").Rows.Add(dr)
            With dsFasDet.Tables(0).Rows(0)
                .Item("BrID") = strBrId

                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                .Item("CrtdBy") = strUsrID
                .Item("CrtdDt") = strLogDt
                .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")

            End With
            strQueryStr = objTTDepr.FnXMLInAttrFrmt(dsFasDet)

            Return strQueryStr
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "View"

    ''' <summary>
    ''' FnView routes reads. V and M must pass the key validator and then go to FnFetchDetls; G, U
    ''' and H go to FnFetchHDU. It relies on strOPRTN and strUnqID set by FnFetchFrmDB.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()
        Try

            Dim strRtnMsg(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)


            Select Case strOPRTN

                Case "V", "M"
                    strRtnMsg = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If strRtnMsg(0) = "-1" Then
                        strRtnMsg = FnFetchDetls(XMLStr)
                    End If

                Case "G", "U", "H"

                    strRtnMsg = FnFetchHDU(XMLStr)

            End Select

            Return strRtnMsg
        Catch ex As Exception
            Throw
        End Try

    End Function

#End Region

#Region " Print Vouchers "

    ''' <summary>
    ''' Fnprint builds a voucher report for the current record. It validates the screen unless
    ''' overridden, fetches the report's ordered parameters and resolves each value by its
    ''' ParamSection. It then asks objViewReport for the report URL, stores it in TBLCONTROLDEF.URL
    ''' and adds a P010 receipt message naming FASTxnID. It uses the strUnqID already set by its
    ''' caller.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)

        Dim strReceiptNo As String
        Dim strRptParams(3) As String
        Dim strViewRptUrl As String = ""
        Dim dsAppParams As New DataSet
        Dim dsRptParams As New DataSet
        Dim dsAppTable As New DataSet
        Dim strParamStr() As String
        Dim strParamFldStr() As String
        Dim strParamTblName() As String
        Dim strRtnMsg(2) As String
        Dim strValidateRec(2) As String
        Dim strBrId As String
        Dim intCount As Integer
        Dim strAsWhole(2) As String


        Try 'Try-1

            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            ' strLang is overwritten here from the browser language and keeps that value for the
            ' rest of this instance's life.
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")

            strConn = objBConfg.GetCnStr()
            ' The connection is closed before ViewReport and again in Finally.
            objTxn.FuncCreateConnection(strUnqID, strConn)


            Dim strAppReportId As String
            Dim strAppXmlStr As String

            strAppReportId = "VchrLst"
            strAppXmlStr = objTTDepr.FnDSToXML(dsOM)
            Dim dsAppLs As New DataSet
            ' Column 1, the second column, of TBLCONTROL's first row must hold table XML with at
            ' least two rows, since rows 0 and 1 are both filled below. The table is renamed
            ' TBLCONTROL so that "D" parameters can name it.
            dsAppLs = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)(1), "")

            dsAppLs.Tables(0).TableName = "TBLCONTROL"
            dsAppLs.Tables(0).Columns.Add("VchrDt")
            dsAppLs.Tables(0).Columns.Add("VchrType")
            dsAppLs.Tables(0).Columns.Add("FromDate")
            dsAppLs.Tables(0).Columns.Add("OptionType")
            dsAppLs.Tables(0).Columns.Add("ToDate")
            dsAppLs.Tables(0).Columns.Add("FromNo")
            dsAppLs.Tables(0).Columns.Add("ToNo")

            dsAppLs.Tables(0).Rows(0)("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            dsAppLs.Tables(0).Rows(0)("VchrType") = "JVP"
            dsAppLs.Tables(0).Rows(0)("FromDate") = ""
            dsAppLs.Tables(0).Rows(0)("OptionType") = "ALL"
            dsAppLs.Tables(0).Rows(0)("ToDate") = ""
            dsAppLs.Tables(0).Rows(0)("FromNo") = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            dsAppLs.Tables(0).Rows(0)("ToNo") = ""


            ' Both rows get the same voucher values: business date, type "JVP", option "ALL" and
            ' FromNo equal to FASTxnID.
            dsAppLs.Tables(0).Rows(1)("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            dsAppLs.Tables(0).Rows(1)("VchrType") = "JVP"
            dsAppLs.Tables(0).Rows(1)("FromDate") = ""
            dsAppLs.Tables(0).Rows(1)("OptionType") = "ALL"
            dsAppLs.Tables(0).Rows(1)("ToDate") = ""
            dsAppLs.Tables(0).Rows(1)("FromNo") = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            dsAppLs.Tables(0).Rows(1)("ToNo") = ""


            ' strAppXmlStr holds the full screen XML for this validation and is then reused in the
            ' loop for each parameter's ParamSection.
            If AllowOverride <> "True" Then
                strValidateRec = objbr.FnBrValidation(strMnuID, strAppXmlStr, strOPRTN, strUnqID, strLang, False, "", "", "", "", "")
            Else
                strValidateRec(0) = "-1"
            End If

            ' A validation status equal to 0 returns the validator's array unchanged. Any other
            ' status continues to the report, with element 0 reset to "-1".
            If strValidateRec(0) = 0 Then

            Else

                strValidateRec(0) = "-1"
                strValidateRec = objReports.FnGetParamByOrder(strUnqID, strAppReportId)

                'must come from Report in bxp file
                If strValidateRec(0) = "-1" Then
                    dsAppParams = objTTDepr.FnXMLToDS(strValidateRec(1), "")

                    ReDim strParamStr(dsAppParams.Tables(0).Rows.Count - 1)
                    ReDim strParamFldStr(dsAppParams.Tables(0).Rows.Count - 1)
                    ReDim strParamTblName(dsAppParams.Tables(0).Rows.Count - 1)

                    ' Each parameter becomes "Name=Value". "D" reads the field from the named
                    ' table of dsAppLs through FnGetFldValues, "H" reads the entity variables, "X"
                    ' uses FASTxnID and "V" the stored ParamValue. For example, a "D" parameter
                    ' FromNo on TBLCONTROL with FASTxnID 125 becomes "FromNo=125"; other sections
                    ' leave just the name.
                    For intCount = 0 To dsAppParams.Tables(0).Rows.Count - 1
                        strParamStr(intCount) = dsAppParams.Tables(0).Rows(intCount)("ParameterName")
                        strParamTblName(intCount) = dsAppParams.Tables(0).Rows(intCount)("ParamTblName")
                        strParamFldStr(intCount) = dsAppParams.Tables(0).Rows(intCount)("ParameterField")
                        strAppXmlStr = dsAppParams.Tables(0).Rows(intCount)("ParamSection")

                        If strAppXmlStr = "D" Then
                            strParamStr(intCount) = strParamStr(intCount) & "=" & _
                                                    FnGetFldValues(dsAppLs, strParamTblName(intCount), _
                                                    strParamFldStr(intCount))

                        ElseIf strAppXmlStr = "H" Then

                            strParamStr(intCount) = strParamStr(intCount) & "=" & _
                                                    objBSyGen.FnRtnEntColValue(ColnEntVar, _
                                                    strParamFldStr(intCount))


                        ElseIf strAppXmlStr = "X" Then

                            strParamStr(intCount) = strParamStr(intCount) & "=" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")

                        ElseIf strAppXmlStr = "V" Then

                            strParamStr(intCount) = strParamStr(intCount) + "=" + _
                                                     dsAppParams.Tables(0).Rows(intCount)("ParamValue")

                        End If


                    Next

                    objTxn.FuncCloseConnection(strUnqID)
                    strViewRptUrl = objViewReport.ViewReport(strUnqID, strAppReportId, strUsrID, strParamStr, Nothing, Nothing)


                    strValidateRec(0) = "-1"

                    dsOM.Tables("TBLCONTROLDEF").Rows(0)("URL") = strViewRptUrl

                    strReceiptNo = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID").ToString
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " & strReceiptNo, "")
                    strValidateRec(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    ' When the parameter lookup does not return "-1", V002 is added and the status
                    ' is "0".
                    strValidateRec(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"), "")
                    strValidateRec(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End If

            Return strValidateRec
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' FnGetFldValues returns the row-0 value of FieldName in the first table named TableName,
    ''' substituting the text "Null" for a blank value. With no such table it returns Nothing.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String

        Dim objVal As Object
        Dim intCount As Integer
        Try 'Try-2
            For intCount = 0 To Ds.Tables.Count - 1
                If Ds.Tables(intCount).TableName = TableName Then
                    objVal = Ds.Tables(intCount).Rows(0).Item(FieldName)
                    If Len(Trim(objVal)) = 0 Then
                        objVal = "Null"
                    End If
                    FnGetFldValues = objVal
                    Exit For
                End If
            Next

        Catch ex As Exception
            Throw
        End Try

    End Function

#End Region

#Region "Fetch Function"
    ''' <summary>
    ''' FnFetchDetls loads a saved record for V or M. V copies the stored legs into the grid XML and
    ''' locks the record through FnReturnRecStatusEnt. M reads the pending copy from the
    ''' unauthorised store through FnChkRtnDS, whether or not the main tables found the record. The
    ''' final status is then mapped: "6" gives P009, a failure with element 2 "0" passes element 1
    ''' through, and other failures add P019 for V or V017 for M.
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()

        Dim dsRes As DataSet
        Dim strOprDet(2) As String
        Dim strRtnMsg(2) As String

        Dim strIBTNo As String
        Dim strBusnDt As String
        Dim strFASTxnID As String
        Dim strTxnID As String

        Try 'Try-2

            dsRes = New DataSet


            With objDAL


                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

                strTxnFlg = "Y"

                If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then
                    dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
                End If

                strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")
                strFASTxnID = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
                strBusnDt = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")

                strOprDet = .FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strFASTxnID, strTxnID, strBusnDt, "0")

                If strOprDet(0) = "-1" Then
                    If strOPRTN = "V" Then
                        dsRes = objTTDepr.FnXMLToDS(strOprDet(1), "")
                        dsRes.Tables(0).TableName = "ITEMDET"
                        dsRes.Tables(0).Columns.Remove("FASTxnID")
                        dsRes.Tables(0).Columns.Remove("BusnDt")
                        dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsRes)

                        ' The key matches the one used when the record was queued,
                        ' "IBTNo|FASTxnID|BusnDt".
                        Me.strScrMVal = strIBTNo & "|" & _
                                        strFASTxnID & "|" & _
                                        strBusnDt

                        ' SET LOCK ON Header table...
                        Call objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")

                        strOprDet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                    ElseIf strOPRTN = "M" And strOprDet(0) = "-1" Then


                        Me.strScrMVal = strIBTNo & "|" & _
                                        strFASTxnID & "|" & _
                                        strBusnDt


                        strOprDet = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)

                        If strOprDet(0) = "-1" Then
                            strOprDet = FnChkRtnDS(objTTDepr.FnXMLToDS(strOprDet(1), ""), XMLstr)
                        End If
                    Else
                        ' A successful selection under a tag other than V or M is reported as V038
                        ' with element 2 "0", so the mapping below passes that message XML
                        ' through.
                        strOprDet(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", objTTDepr.FNReadResource("V038", strLang, "MSG"), "")
                        strOprDet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        strOprDet(2) = "0"

                    End If
                ElseIf strOPRTN = "M" And strOprDet(0) = "0" Then

                    ' M also tries the unauthorised store when the main selection returns "0", so
                    ' a record that exists only as a pending entry can still be opened for
                    ' modification.
                    Me.strScrMVal = strIBTNo & "|" & _
                                   strFASTxnID & "|" & _
                                   strBusnDt


                    strOprDet = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)

                    If strOprDet(0) = "-1" Then
                        strOprDet = FnChkRtnDS(objTTDepr.FnXMLToDS(strOprDet(1), ""), XMLstr)
                    End If
                End If

                If strOprDet(0) = "-1" Then
                    strRtnMsg(0) = "-1"
                    strRtnMsg(1) = strOprDet(1)
                ElseIf strOprDet(0) = "6" Then
                    strRtnMsg(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                    strRtnMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    If strOprDet(2) = "0" Then
                        strRtnMsg(0) = "0"
                        strRtnMsg(1) = strOprDet(1)
                    Else
                        strRtnMsg(0) = "0"
                        If strOPRTN = "V" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                        End If
                        strRtnMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If

                Return strRtnMsg

            End With

        Catch ex As Exception   ' Catch
            Throw
        End Try   ' Try-1-

    End Function

    ''' <summary>
    ''' FnFetchHDU loads a saved screen by the TBLCONTROLDEF.HDU_PK_ID key: G from the draft store
    ''' and U from the unauthorised store, both reloaded through FnChkRtnDS. H fetches nothing, and
    ''' an empty key skips the fetch, so both end in the failure branch. Failures append Err012,
    ''' Err013 or Err011 for G, H or U and return the current screen.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Dim strOprDet(2) As String
        Dim strRtnMsg(2) As String
        Dim dtHdr As New DataTable(strTNameHdr)
        Dim dsHdrDet As New DataSet
        Dim dsTxnDet As New DataSet
        Dim dtCntrl As New DataTable("TBLCONTROL")
        Dim dsCntrlDef As New DataTable("TBLCONTROLDEF")
        Dim dtTxnControl As New DataTable("FAS_tDayTrans")


        Try 'Try-1

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strTxnFlg = "Y"

            If strKeyID <> "" Then

                If strOPRTN = "G" Then
                    strOprDet = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If strOprDet(0) = "-1" Then
                        strOprDet = FnChkRtnDS(objTTDepr.FnXMLToDS(strOprDet(1), ""), XMLstr, strOPRTN)
                    End If

                ElseIf strOPRTN = "U" Then

                    strOprDet = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)

                    If strOprDet(0) = "-1" Then
                        strOprDet = FnChkRtnDS(objTTDepr.FnXMLToDS(strOprDet(1), ""), XMLstr, strOPRTN)
                    End If

                ElseIf strOPRTN = "H" Then

                End If
            Else
                strOprDet(0) = "0"
                strOprDet(1) = XMLstr

            End If


            If Not strOprDet(0) = "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error", objTTDepr.FNReadResource("Err012", strLang, "MSG"), "")
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error", objTTDepr.FNReadResource("Err013", strLang, "MSG"), "")
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error", objTTDepr.FNReadResource("Err011", strLang, "MSG"), "")
                End If
                strOprDet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            Return strOprDet

        Catch ex As Exception
            Throw
        End Try

    End Function
#End Region

#Region "UnAuthorize Record"

    ''' <summary>
    ''' FnSetUnAuthorize queues the record in the unauthorised store under strMnuID and strScrMVal.
    ''' When _ParentMnuId is set and the parent has no pending entry, the parent's entry is inserted
    ''' first with _ParentXML, and this screen's entry only if that succeeds. For MC an existing
    ''' pending entry is updated instead, with ModBy and ModDt. Insert failures are normalised to
    ''' "0"; FnUpdateUnAuth's result is returned as it comes.
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Dim strRtnMsg(2) As String
        Dim strUNAuthStatus(2) As String

        Try
            With objUnAuth

                .FuncInitComp()

                ' A "0" from FnFetchFrmUnAuth is taken to mean no pending entry exists. Any other
                ' value means one exists and is updated below.
                If Oprtn = "MC" Then

                    strRtnMsg = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)

                    If strRtnMsg(0) = "0" Then

                        If Not _ParentMnuId = "" Then

                            strRtnMsg = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)

                            If strRtnMsg(0) = "0" Then

                                strRtnMsg = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)

                                If strRtnMsg(0) = "-1" Then

                                    strRtnMsg = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)

                                    If Not strRtnMsg(0) = "-1" Then
                                        strRtnMsg(0) = "0"
                                    End If
                                Else
                                    strRtnMsg(0) = "0"
                                End If
                            Else

                                strRtnMsg = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)

                                If Not strRtnMsg(0) = "-1" Then
                                    strRtnMsg(0) = "0"
                                End If
                            End If

                        Else

                            strRtnMsg = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)

                            If Not strRtnMsg(0) = "-1" Then
                                strRtnMsg(0) = "0"
                            End If
                        End If


                    Else
                        strRtnMsg = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)


                    End If

                Else
                    ' Tags other than MC never update. They insert, preceded by the parent entry
                    ' under the same rules as above.
                    If Not _ParentMnuId = "" Then

                        strRtnMsg = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)

                        If strRtnMsg(0) = "0" Then

                            strRtnMsg = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)

                            If strRtnMsg(0) = "-1" Then

                                strRtnMsg = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)

                                If Not strRtnMsg(0) = "-1" Then
                                    strRtnMsg(0) = "0"
                                End If
                            Else
                                strRtnMsg(0) = "0"
                            End If
                        Else

                            strRtnMsg = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)

                            If Not strRtnMsg(0) = "-1" Then
                                strRtnMsg(0) = "0"
                            End If
                        End If

                    Else

                        strRtnMsg = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)

                        If Not strRtnMsg(0) = "-1" Then
                            strRtnMsg(0) = "0"
                        End If

                    End If



                End If
            End With

            Return strRtnMsg

        Catch
            Throw
        End Try


    End Function

#End Region

#Region "Set DRAFT Record"

    ''' <summary>
    ''' FnSetDraft saves the whole screen XML as a draft in its own transaction. A blank HDU_PK_ID
    ''' inserts a new draft keyed by strScrMVal; otherwise the existing draft is updated. Success
    ''' commits and appends P005, failure rolls back and appends P026, and element 1 is the rebuilt
    ''' screen in both cases.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()

        Try
            Dim strDraftKey As String
            Dim strRtnMsg(2) As String
            Dim strDraftXml As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The draft stores dsOM exactly as parsed, before any field below is set.
            strDraftXml = objTTDepr.FnDSToXML(dsOM)
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & _
                         dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"


            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")

            strDispFld = ""

            'Set Draft
            objTxn.FuncBeginTransaction(strUnqID, IsolationLevel.ReadCommitted)
            strTxnFlg = "Y"

            strDraftKey = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            With objDrafts
                If strDraftKey = "" Then
                    strRtnMsg = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, strDraftXml, strUsrID, strLogDtTime)
                Else
                    strRtnMsg = .FnUpdateDraft(strUnqID, strDraftKey, strDispFld, strDraftXml, strUsrID, strLogDtTime)
                End If
            End With

            If strRtnMsg(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                strRtnMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                strRtnMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            ' The connection is closed here on the normal path. The Finally block of FnSetToDB or
            ' FnLSASMSG closes it again.
            objTxn.FuncCloseConnection(strUnqID)
            Return strRtnMsg

        Catch ex As Exception   ' Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try   ' Try-1-

    End Function

#End Region

#Region "Show Draft"

#End Region

#Region "Return Function"

    ''' <summary>
    ''' FnChkRtnDS replaces dsOM with a stored screen. Cell (0,0) of DS must hold the saved screen
    ''' XML, which is parsed and copied into dsOM with the caller's HDU_PK_ID restored. For M, U and
    ''' H the record status is then set in the entity variables. When the stored XML has no rows the
    ''' status is "0"; when DS itself has no rows the array comes back with Nothing elements.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()

        Dim dsCopy As DataSet
        Dim strXMLStr As String
        Dim strHDUKey As String
        Dim strRtnMsg(2) As String
        ' The caller's XML is parsed outside the Try only to keep its HDU_PK_ID and entity
        ' variables. The stored screen then overwrites dsOM.
        objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

        Try
            dsCopy = New DataSet
            strHDUKey = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then

                    strXMLStr = DS.Tables(0).Rows(0)(0)

                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(strXMLStr, "")
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then

                            dsOM = New DataSet
                            dsOM = DS.Copy()
                            dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strHDUKey

                            strRtnMsg(0) = "-1"

                            ' For U the key passed on is the HDU_PK_ID itself, not the
                            ' "IBTNo|FASTxnID|BusnDt" key.
                            If strOPRTN = "U" Then strScrMVal = strHDUKey
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                ' These calls pass "N","N", unlike the "Y","N" that FnFetchDetls
                                ' passes when viewing, where the existing comment marks a lock.
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If


                            strRtnMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            strRtnMsg(0) = "0"
                            strRtnMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        strRtnMsg(0) = "0"
                        strRtnMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If

            Return strRtnMsg

        Catch
            Throw
        End Try

    End Function

#End Region


#Region "Builds DataSets for FAS Transactions"

    ''' <summary>
    ''' FnInitDSForFAS recreates DsFas with an empty TransactionDetails table. FnBuildFASRecs writes
    ''' row intRowIdx and so needs it empty.
    ''' </summary>
    Private Function FnInitDSForFAS()
        Dim ColNames As DataColumnCollection
        Dim objCol As Type
        Try
            DsFas = New DataSet
            DsFas.Tables.Add("TransactionDetails")
            ColNames = DsFas.Tables(0).Columns
            With ColNames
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

    'below function builds the Transaction Details(Combining the two grids)
    Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim intRowIdx As Integer
        Dim dr As DataRow
        Dim strQueryStr As String

        Try
            ' One TransactionDetails row is written per grid leg, with voucher type "BRV", the
            ' business date as available date, the login-branch currency, InitFrom "FAS" and
            ' IsRvrsl from the header. TxnType is "D" for Debit legs and "C" otherwise, while
            ' DrAmt and CrAmt are both copied as given.
            For intRowIdx = 0 To dsTranDet.Tables(0).Rows.Count - 1
                dr = DsFas.Tables("TransactionDetails").NewRow()
                DsFas.Tables("TransactionDetails").Rows.Add(dr)
                With DsFas.Tables(0).Rows(intRowIdx)
                    .Item("OprtngBrID") = strBrId
                    .Item("VchType") = "BRV"
                    .Item("VchNo") = ""
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intRowIdx)("PrdID")
                    .Item("GLHeadID") = dsTranDet.Tables(0).Rows(intRowIdx)("GLHeadId")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intRowIdx)("AcctID")
                    .Item("AcctBrID") = dsTranDet.Tables(0).Rows(intRowIdx)("BrID")
                    .Item("ValDt") = dsTranDet.Tables(0).Rows(intRowIdx)("ValueDt")
                    .Item("AvalDt") = strBusnsDt
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(intRowIdx)("TxnType") = "Debit", "D", "C")
                    .Item("DrAmt") = dsTranDet.Tables(0).Rows(intRowIdx)("DrAmt")
                    .Item("CrAmt") = dsTranDet.Tables(0).Rows(intRowIdx)("CrAmt")
                    .Item("CyID") = strCyId
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intRowIdx)("Narration")
                    .Item("InitFrom") = "FAS"
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0)("IsRvrsl")

                End With

            Next

            strQueryStr = objTTDepr.FnXMLInAttrFrmt(DsFas)
            Return strQueryStr
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "Set and Generate ID"
    ''' <summary>
    ''' FnGenID returns the Value from the first row of GetNextValue's XML without calling
    ''' SetNextValue afterwards. With no row it returns Nothing.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsNextVal As DataSet
        Dim dsOMTxnID As DataSet
        Dim strNextVal As String

        Try
            dsNextVal = New DataSet
            dsOMTxnID = New DataSet
            With objSeqGen

                dsNextVal = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID), "")

                If dsNextVal.Tables.Count > 0 Then
                    If dsNextVal.Tables(0).Rows.Count > 0 Then
                        strNextVal = dsNextVal.Tables(0).Rows(0)("Value")
                        Return strNextVal
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' FnSetID passes strCurVal to SetNextValue. When the reply's Changed is not "0" it returns the
    ''' reported Value; otherwise it returns strCurVal unchanged.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsNextVal As DataSet
        Dim dsTemp As DataSet
        Dim strNewID As String
        Try
            dsNextVal = New DataSet
            dsTemp = New DataSet

            dsTemp = objTTDepr.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")

            If dsTemp.Tables(0).Rows(0)("Changed") <> "0" Then
                strNewID = dsTemp.Tables(0).Rows(0)("Value")
            Else
                strNewID = strCurVal
            End If
            Return strNewID


        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' FnSetAutoNum draws a number: it reads the sequence's Value, passes it to SetNextValue and
    ''' returns the Value reported back when Changed is "1", else the value read first. It uses the
    ''' shared strUnqID and returns Nothing if the first read has no row.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsNextVal, dsTemp As DataSet
        Dim strNextVal As String

        Try
            dsNextVal = New DataSet
            dsTemp = New DataSet

            With objSeqGen

                ' Retrieves AutoNum
                dsNextVal = objTTDepr.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")

                If dsNextVal.Tables.Count > 0 Then
                    If dsNextVal.Tables(0).Rows.Count > 0 Then
                        strNextVal = dsNextVal.Tables(0).Rows(0)("Value")

                        ' Increments AutoNum
                        dsTemp = objTTDepr.FnXMLToDS(.SetNextValue(strUnqID, strNextVal, strPurpose, "", strBrID), "")

                        'Below If-Else will return the Incremented value
                        If dsTemp.Tables(0).Rows(0)("Changed") = "1" Then
                            Return dsTemp.Tables(0).Rows(0)("Value")
                        Else
                            Return strNextVal
                        End If
                    End If
                End If
            End With

        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "Assign Values to Dataset"

    ''' <summary>
    ''' FnAssignToDS writes ItmVal to column ItmName on every row of Tables(0), first adding a
    ''' string column when no column matches the name, ignoring case. An empty ItmVal writes
    ''' nothing, leaving existing values in place.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Dim intIdx As Integer
        Try

            If Not DSet.Tables(0).Columns.Contains(ItmName) Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If

            For intIdx = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(intIdx)(ItmName) = ItmVal.ToString()
                End If
            Next

        Catch ex As Exception
            Throw
        End Try

    End Function

#End Region

#Region "Set Value for Authorization "

    ''' <summary>
    ''' FnRtnXMLForApprvl builds one HeaderDetail row describing the saved group for approval: menu
    ''' ID as ScrID, login branch, strIGrp, business date, a fixed TxnSrc and the creator. It needs
    ''' strIGrp to have been set by FnBuildMiscTxnHdrDS.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String
        Dim ColNames As DataColumnCollection
        Dim objCol As Type
        Dim dr As DataRow
        Dim strApprvlXML As String
        Dim strMsg() As String

        Try
            dsApproval = New DataSet
            strMsg = New String(2) {}

            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                ColNames = .Tables(0).Columns
                .Tables(0).TableName = "HeaderDetail"
            End With

            With ColNames
                .Add("ScrID", Type.GetType("System.String"))
                .Add("OprtnID", Type.GetType("System.String"))
                .Add("SetlmntID", Type.GetType("System.String"))
                .Add("BrID", Type.GetType("System.String"))
                .Add("UIMapID", Type.GetType("System.String"))
                .Add("InsGrpID", Type.GetType("System.String"))
                .Add("BusnDt", Type.GetType("System.String"))
                .Add("TxnSrc", Type.GetType("System.String"))
                .Add("CrtdDt", Type.GetType("System.String"))
                .Add("CrtdBy", Type.GetType("System.String"))
            End With

            dr = dsApproval.Tables(0).NewRow()
            dsApproval.Tables(0).Rows.Add(dr)
            ' The name set last, NewDataSet, replaces DETAIL and is the one in effect when
            ' FnDSToXML serialises the dataset.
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
            strApprvlXML = objTTDepr.FnDSToXML(dsApproval)

            Return strApprvlXML
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "Task grouping"

    ''' <summary>
    ''' FnSetTaskGrp sets evTASKNAME to "HideKeyFlds" for N and NC and returns the dataset
    ''' unchanged. strSubTaskTag is never assigned, and VB treats its Nothing as an empty string in
    ''' the concatenation.
    ''' </summary>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        Dim strSubTaskTag As String


        Try

            Dim strDetGrd As String = "INT_tMiscTxnDet"

            If strOPRTN = "N" Or strOPRTN = "NC" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", strSubTaskTag & "HideKeyFlds")
            End If


            Return dsOM

        Catch ex As Exception

            Throw

        End Try

    End Function

#End Region

End Class
