Imports WELNONO.FAS.BL
Imports WELNONO.FAS.DAL
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONO.BRValidation
Imports WELNONO.OM_Reports
Imports WELNONO.DAL_Reports


Public Class OM_MiscTrans_BRVSO


    ''' <summary>
    ''' Helper objects are created once per instance and reused by every call. Each public entry
    ''' point overwrites the shared fields declared below, and the private helpers read those
    ''' fields, so calls on one instance must not overlap.
    ''' </summary>
    Dim objAdds As New DAL_Address
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objBL As New WELNONO.FAS.BL.BL_MiscTrans_BRVSO
    Dim objDAL As New WELNONO.FAS.DAL.DAL_MiscTrans_BRVSO
    Dim objILP As New WELNONO.FAS.OM.clsInstLdgrPosting
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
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
    ''' Holds the screen dataset parsed from the request XML, with tables such as TBLCONTROL,
    ''' TBLCONTROLDEF, INT_tMiscTxnHdr and INT_tMiscTxnDet. Nearly every method re-parses the
    ''' request into it and serializes it back for the response.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' Carries the request's entity variables (evUsrId, evMnuId, evBusnsDt and the like).
    ''' FuncGetXMLString fills it, FnChngEntColValues edits it, and FuncSetXMLString writes it back
    ''' into the response together with dsOM.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim ColnEntVar1() As Collection
    ''' <summary>
    ''' Language used to read resource messages. It stays "en-US" until Fnprint replaces it with
    ''' evUsrBrwLang, and later calls on the same instance keep that replaced value.
    ''' </summary>
    Dim strLang As String = "en-US"
    ''' <summary>
    ''' Set to "Y" once a database transaction has begun. The Catch blocks of FnSetMiscTran and
    ''' FnSetDraft roll back only when it is "Y".
    ''' </summary>
    Dim strTxnFlg As String
    ''' <summary>
    ''' Holds HDU_PK_ID from TBLCONTROLDEF, the key of a stored draft or unauthorized record. A
    ''' blank value means the screen was not loaded from such a record.
    ''' </summary>
    Dim strKeyID As String
    Dim strConn As String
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
    ''' Per-request key built from user, menu and timestamp. Every connection, transaction, sequence
    ''' and DAL call is addressed by it, so an entry point must set it before any private helper
    ''' runs.
    ''' </summary>
    Dim strUnqID As String
    ''' <summary>
    ''' Name of the header table in dsOM. Each entry point that reaches the save or fetch helpers
    ''' sets it to INT_tMiscTxnHdr.
    ''' </summary>
    Dim strTNameHdr As String
    Dim strTNameDet As String
    Dim strBrId As String
    Dim strOprBrID As String
    Dim strDispFld As String
    Dim strCyId As String
    ''' <summary>
    ''' Posting rows in a TransactionDetails table, filled by FnBuildFASRecs after FnInitDSForFAS
    ''' has recreated the dataset.
    ''' </summary>
    Dim DsFas As New DataSet
    Dim strXML As String
    Dim XMLCaption As String
    Dim xmlDoc As New Xml.XmlDocument
    Dim strTxnId As String
    Dim StrVchId As String
    ''' <summary>
    ''' Instrument group id of the transaction being saved. FnBuildMiscTxnHdrDS sets it; the detail,
    ''' ledger and approval builders and FnSetMiscTran read it afterwards.
    ''' </summary>
    Dim strIGrp As String
    Dim strBusnsDt As String
    ''' <summary>
    ''' Ledger header and detail work datasets, recreated by FnInitializesDS. FnBuildHdrDS and
    ''' FnBuildDelXMl add one row at a time, serialize it and then remove it.
    ''' </summary>
    Dim dsOwnHdr As DataSet
    Dim dsOwnDet As DataSet
    ''' <summary>
    ''' Misc transaction header and detail datasets sent to the insert, modify, approve and reject
    ''' DAL calls. dsMiscDet rows stay in grid order, so FnBuildHdrDS can read each TxnID by the
    ''' same row index.
    ''' </summary>
    Dim dsMiscHdr As DataSet
    Dim dsMiscDet As DataSet
    ''' <summary>
    ''' dsFasDet is the one-row FASDet dataset built by FnInitFASDS and FnBuildFASDet. dsApproval is
    ''' built by FnRtnXMLForApprvl.
    ''' </summary>
    Dim dsFasDet As DataSet
    Dim dsApproval As DataSet

    ''' <summary>
    ''' Highest TxnInsGrpSlNo found by FnBuildMiscTxnDetDS across grid rows and deleted rows.
    ''' FnBuildHdrDS uses it as the starting point for serial numbers.
    ''' </summary>
    Dim intFinVal As Integer
    ''' <summary>
    ''' Record key of the form IBTNo|FASTxnID|BusnDt, used to address the unauthorized and draft
    ''' stores. For example, IBTNo "0", FASTxnID "1045" and BusnDt "D1" give "0|1045|D1".
    ''' </summary>
    Dim strScrMVal As String = ""
    ''' <summary>
    ''' Read only by FnSetUnAuthorize. When _ParentMnuId is not blank, an unauthorized entry for the
    ''' parent menu is created from _ParentXML if none exists yet.
    ''' </summary>
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String

    ''' <summary>
    ''' The schema is passed to every FuncGetXMLString call in this class and is copied to objBL at
    ''' each entry point.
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
    ''' The caption is copied to objBL at each entry point and to objILP before each ledger insert.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return XMLCaption
        End Get
        Set(ByVal Value As String)
            XMLCaption = Value
        End Set
    End Property
    ''' <summary>
    ''' Only stored and returned; no method in this class reads _ParentScrId.
    ''' </summary>
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property
    ''' <summary>
    ''' Together with ParentXML, this feeds the parent-menu branch of FnSetUnAuthorize.
    ''' </summary>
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
    ''' Loads the screen for tag N, or for one of the fetch tags V, M, H, G and U. It returns three
    ''' slots: slot 0 is "-1" on success and slot 1 holds the response XML. The connection opened
    ''' here under strUnqID is closed in Finally, whether the call returns or throws.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim IBTNo As String
        Dim BusnDt As String
        ' New String(2) {} creates three slots, indices 0 to 2. Every result array in this class
        ' has this shape, and a slot that is never set holds Nothing.
        Dim strRtnMsg() As String = New String(2) {}
        Dim dsTxnDet As New DataSet
        Dim strRtnDS() As String = New String(2) {}
        Dim strGrdXml As String
        Dim strGLHeadDet() As String = New String(2) {}
        Dim strRecStat() As String = New String(2) {}
        Try
            ' Parses the request into ColnEntVar and dsOM. StrErrMsg collects any parser messages
            ' and is carried into every later serialization.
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

            ' For example, user "u1", menu "m7" and timestamp "T9" give "u1m7T9". The same string
            ' names the connection opened next and closed in Finally.
            strUnqID = strUsrID + strMnuID + strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTNameHdr = "INT_tMiscTxnHdr"

            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' A blank IBTNo becomes "0", so the later test against "0" and the key strings always
            ' see a value.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
            End If
            ' Any tag not listed leaves strRtnMsg with three Nothing slots, which are returned
            ' unchanged because Nothing never equals "-1".
            Select Case strOPRTN
                Case "N"
                    ' A new entry starts with FASTxnID "0", whatever the request carried.
                    dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") = "0"
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds")
                    ' The debit amount on the control row starts as the header's InstrAmt.
                    dsOM.Tables("TBLCONTROL").Rows(0)("DrAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("InstrAmt")
                    ' Looks up a default GL head for the menu. On "-1", slot 1 is XML whose first
                    ' row seeds the first detail row.
                    strGLHeadDet = objDAL.FnGetGLHead_BVP(strUnqID, strMnuID)
                    If strGLHeadDet(0) = "-1" Then
                        dsTxnDet = objTTDepr.FnXMLToDS(strGLHeadDet(1), "")
                        dsTxnDet.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("TxnType") = dsTxnDet.Tables("ITEMDET").Rows(0)("TxnType")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("PrdID") = dsTxnDet.Tables("ITEMDET").Rows(0)("PrdID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("GlHeadID") = dsTxnDet.Tables("ITEMDET").Rows(0)("GlHeadID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("AcctID") = dsTxnDet.Tables("ITEMDET").Rows(0)("AcctID")
                        ' The source column is named OptiontypeId and the target column
                        ' OptnTypeID.
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("OptnTypeID") = dsTxnDet.Tables("ITEMDET").Rows(0)("OptiontypeId")
                        strRtnMsg(0) = "-1"
                        strRtnMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        ' Without a default GL head the status is "0", so the re-parse further
                        ' down is skipped and this XML is returned as built.
                        strRtnMsg(0) = "0"
                        strRtnMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                    ' When an IBTNo is present, the key-field check replaces the result of the GL
                    ' head step. On success, the transaction rows for that IBTNo and business date
                    ' are loaded into the grid.
                    If dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") <> "0" Then
                        strRtnMsg = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                        If strRtnMsg(0) = "-1" Then
                            IBTNo = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")
                            BusnDt = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                            strRtnDS = objDAL.FnIBTMiscTran_Sel(strUnqID, strOPRTN, strMnuID, IBTNo, BusnDt)
                            If strRtnDS(0) = "-1" Then
                                dsTxnDet = objTTDepr.FnXMLToDS(strRtnDS(1), "")
                                dsTxnDet.Tables(0).TableName = "ITEMDET"
                                ' FASTxnID and BusnDt are removed from each grid row; the header
                                ' table still holds both values.
                                dsTxnDet.Tables(0).Columns.Remove("FASTxnID")
                                dsTxnDet.Tables(0).Columns.Remove("BusnDt")
                                ' Grid rows are stored in TranDet_GrdXml as attribute-format XML,
                                ' the form that FnSetMiscTran later parses.
                                dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsTxnDet)
                                strRtnMsg(0) = "-1"
                                strRtnMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Else
                                ' When no rows are found, the status is "0" and the current screen
                                ' is returned.
                                strRtnMsg(0) = "0"
                                strRtnMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            End If
                        End If
                    Else
                        ' With IBTNo "0" there is nothing to look up, so the status is success.
                        strRtnMsg(0) = "-1"
                        strRtnMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                Case "V", "M", "H", "G", "U"
                    ' FnView re-parses XMLStr and branches again on the same strOPRTN.
                    strRtnMsg = FnView(XMLStr)
            End Select
            ' On success, the returned XML is parsed back so that dsOM and ColnEntVar match what
            ' the helper produced. Fetch tags then get record-status fields added.
            If strRtnMsg(0) = "-1" Then
                objXMLMsg.FuncGetXMLString(strRtnMsg(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                If strOPRTN <> "N" Then
                    Dim dsRecStatus As New DataSet
                    ' The status is looked up by FASTxnID, branch and business date. Its
                    ' SendToEdit, LstModBy and LstModDt go into evRecModifiedStatus, evModifiedBy
                    ' and evModifiedDate. If the lookup fails, those entity variables keep their
                    ' current values.
                    strRecStat = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strBrId, strBusnsDt)
                    If strRecStat(0) = "-1" Then
                        dsRecStatus = objTTDepr.FnXMLToDS(strRecStat(1), "")
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecStatus.Tables(0).Rows(0)("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecStatus.Tables(0).Rows(0)("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecStatus.Tables(0).Rows(0)("LstModDt"))
                    End If
                End If
                ' Slot 1 is rebuilt so the response carries the entity changes made above.
                strRtnMsg(0) = "-1"
                strRtnMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strRtnMsg
        Catch
            Throw
        Finally
            ' Runs on success and on exception alike, closing the connection opened above.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Prepares the request the same way as FnSetToDB, but for NC, MC, A, GC and R it saves
    ''' nothing. Slot 0 gets the value from FnFetchASLSRefNo and slot 1 the header's FASTxnID, so
    ''' slot 0 here is data, not a status. NF and GF save a draft, and P prints.
    ''' </summary>
    Public Function FnLSASMSG(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim strASLSDCRefNumber As String
        Dim BusnDt As String
        Dim strRtnMsg() As String = New String(2) {}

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
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
            End If
            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    ' The lookup is keyed by FASTxnID, the operating branch from evBrID and the
                    ' business date.
                    strRtnMsg(0) = objDAL.FnFetchASLSRefNo(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID").ToString(), strOprBrID, strBusnsDt)
                    strRtnMsg(1) = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID").ToString()
                Case "NF", "GF"
                    ' FnSetDraft opens and ends its own transaction and also closes the
                    ' connection; Finally closes it again.
                    strRtnMsg = FnSetDraft(XMLStr)
                Case "P"
                    ' Fnprint reuses the strUnqID built above.
                    strRtnMsg = Fnprint(XMLStr, AllowOverride)
            End Select
            Return strRtnMsg
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Entry point for saving. It reads the request, opens the connection and dispatches by tag.
    ''' The helpers begin, commit and roll back their own transactions; this method only closes the
    ''' connection.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim strASLSDCRefNumber As String
        Dim BusnDt As String
        Dim strRtnMsg() As String = New String(2) {}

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

            ' Same key recipe as FnFetchFrmDB. The helpers reuse strUnqID, so this must run before
            ' FnConfirm, FnSetDraft or Fnprint.
            strUnqID = strUsrID + strMnuID + strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTNameHdr = "INT_tMiscTxnHdr"

            ' objBL validates using the screen's caption and schema.
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
            End If
            ' Any tag not listed returns three Nothing slots.
            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    ' NC, MC, A, GC and R are validated and then saved by FnConfirm.
                    strRtnMsg = FnConfirm(XMLStr, AllowOverride)
                Case "NF", "GF"
                    strRtnMsg = FnSetDraft(XMLStr)
                Case "P"
                    strRtnMsg = Fnprint(XMLStr, AllowOverride)
            End Select
            Return strRtnMsg
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Deletes a transaction for tag D inside one transaction opened here. It commits only when the
    ''' final status is "-1" and rolls back otherwise or on exception; the connection is always
    ''' closed.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strRtnMsg As String()
        Try
            strRtnMsg = New String(2) {}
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

            strUnqID = strUsrID + strMnuID + strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' A single read-committed transaction covers the unauthorized-record, master and
            ' ledger deletes, so they succeed or fail together.
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.TTReadCommited)
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' The key uses the same IBTNo|FASTxnID|BusnDt form that FnSetMiscTran and FnSetDraft
            ' use when they store records.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal &= dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""
            Select Case strOPRTN
                Case "D"
                    ' The approved check returns a single string, which becomes slot 0. "-1" takes
                    ' the approved path, which also removes the instrument ledger entries.
                    strRtnMsg(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strOprBrID, strBusnsDt)
                    If strRtnMsg(0) = "-1" Then
                        ' Each delete runs only if the previous call returned "-1". A failure
                        ' leaves that call's array in strRtnMsg, and its slot 0 then triggers the
                        ' rollback.
                        strRtnMsg = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If strRtnMsg(0) = "-1" Then
                            strRtnMsg = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                            If strRtnMsg(0) = "-1" Then
                                ' Ledger entries are matched by FASTxnID converted to Integer. A
                                ' non-numeric FASTxnID throws here, and the Catch rolls back.
                                strRtnMsg = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, CInt(dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")), "", "Y")
                                If strRtnMsg(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                    strRtnMsg(1) = StrErrMsg
                                Else
                                    ' On a ledger failure its message becomes StrErrMsg and the
                                    ' status is forced to "0", so the transaction is rolled back.
                                    StrErrMsg = strRtnMsg(1)
                                    strRtnMsg(0) = "0"
                                End If
                            End If
                        End If
                    Else
                        ' A record that is not approved may be deleted only if it was sent to
                        ' edit. No ledger entries are removed on this path.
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
                            ' A record that is neither approved nor sent to edit gets V099
                            ' appended. Slot 0 keeps the check's value, which is not "-1", so the
                            ' rollback below runs.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"), "")
                        End If
                    End If
                    ' This is the single decision point: "-1" commits all deletes, and any other
                    ' value rolls them back.
                    If strRtnMsg(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
            End Select
            ' Slot 1 is replaced by the full response XML carrying StrErrMsg, so any message a
            ' branch set reaches the caller through it.
            strRtnMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strRtnMsg
        Catch ex As Exception
            ' Rolling back before rethrowing leaves no partial delete behind.
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Handles UI events without opening a connection. Ctrl and EventName are not read, so every
    ''' event re-parses the request, sets the task name for N and NC through FnSetTaskGrp, and
    ''' returns success.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strAediFetch() As String
        Dim strFasDet() As String
        Try
            Dim strBRDep As String
            Dim strRtnMsg() As String = New String(2) {}
            Dim dsCoaDetl As New DataSet
            strRtnMsg(0) = "-1"
            Dim ToDate As String
            Dim FrmDate As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            ' strOPRTN is read first because FnSetTaskGrp branches on it.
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
    ''' Seeds defaults for a blank screen from entity variables without touching the database, and
    ''' returns success with the seeded XML.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strRtnMsg() As String
        Dim UserLang As String
        Dim ComponentID As String
        Dim dsReport As DataSet
        Try
            strRtnMsg = New String(2) {}
            ' A fresh dataset ensures no table survives from an earlier call on this instance.
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The detail branch, header business date, detail currency and value date all come
            ' from the request context: evBrId, evBusnsDt and evBrCyId.
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("TxnCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("ValueDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

            ' The operating branch comes from evBrID, which is read separately from evBrId.
            dsOM.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strRtnMsg(0) = "-1"
            strRtnMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strRtnMsg
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns the list for purpose as an XML string, not as an array. No connection is opened
    ''' here; the list call receives strUnqID and empty key and list collections.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Dim keycol As New Collection
        Dim lstCol As New Collection
        Try
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Dim strData As String
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strUnqID = strUsrID + strMnuID + strLogDtTime

            ' Both listed purposes have empty branches, so every purpose value goes to
            ' FnRtnListItem unchanged.
            Select Case purpose
                Case "TSKTY"
                Case "CY"
            End Select
            ' dsOM is replaced by the list dataset, so the screen dataset parsed from the request
            ' is gone after this call.
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, lstCol, keycol)
            strData = objTTDepr.FnDSToXML(dsOM)
            Return strData
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Validates and then saves. NC, MC and GC run record validation first; A and R skip it because
    ''' slot 0 starts as "-1".
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim strRtnMsg() As String = New String(2) {}
        Dim strRtnVal As String = "-1"
        Try
            strRtnMsg(0) = "-1"
            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                strRtnMsg = objBL.FnRecordValdtion(strUnqID, XMLStr)
            End If
            ' Only an explicit "0" blocks the save. Any other validation status goes on to
            ' FnSetMiscTran, whose result replaces the validation result.
            If strRtnMsg(0) <> "0" Then
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                    strRtnMsg = FnSetMiscTran(XMLStr, AllowOverride)
                End If
            End If
            Return strRtnMsg
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds and stores a misc transaction for NC, GC, MC, A or R. It copies the header, sets
    ''' status columns per tag, and builds posting XML when the record is auto-approved or approved.
    ''' It then builds header, detail and ledger XML, begins a transaction and calls the DAL and
    ''' ledger posting. Records that need approval are queued as unauthorized; the method commits on
    ''' "-1" or rolls back and returns the status with the response XML.
    ''' </summary>
    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean)
        Dim strMiscTxnHdr As String
        Dim strMiscTxnDet As String
        Dim BusnDt As String
        Dim strLdgrXML As String
        Dim strFASHdr As String = ""
        Dim strMiscHdr As String
        Dim strFASDet As String = ""
        Dim strUnAuthCode As String


        Dim dsTranDet As New DataSet
        Dim dsTranMst As New DataSet
        Dim strRtnMsg() As String = New String(2) {}
        Dim strRtnArr() As String = New String(2) {}
        Dim strApprveRtnArr() As String = New String(2) {}
        Dim strCrtdDt As String
        Dim strArray As String
        Dim strArr() As String = New String(2) {}

        Dim strDelXml As String
        Dim strLdgrDelXML As String



        Try
            ' Stays "N" until a transaction begins, so an exception while building XML does not
            ' trigger a rollback.
            strTxnFlg = "N"
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Draft or unauthorized key; GC uses it to delete the draft after saving.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strTxnId = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            StrVchId = ""
            ' The key uses the IBTNo|FASTxnID|BusnDt form. NC and GC rebuild it after the insert
            ' with the new id.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal &= dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""
            ' Header copy: the detail, control and task tables are removed below. The builders
            ' read Tables(0).Rows(0) of what remains as the header, so the header table must be
            ' the first table left.
            dsTranMst = dsOM.Copy
            ' Grid rows come from TranDet_GrdXml. The builders index them in the same order as
            ' dsMiscDet and the ledger rows.
            dsTranDet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml"), "")
            dsTranMst.Tables.Remove("INT_tMiscTxnDet")
            dsTranMst.Tables.Remove("TBLCONTROLDEF")
            dsTranMst.Tables.Remove("TBLCONTROL")
            dsTranMst.Tables.Remove("TBLOMTASK")
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' Approval check. "0" means no approval step: the record is saved as approved by
                ' "Auto" and posting XML is built now. Any other value saves it pending with
                ' SendToEdit "Y".
                strRtnArr = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strRtnArr(0) = "0" Then

                    ' FnAssignToDS adds missing columns. ADO.NET looks up columns by name ignoring
                    ' case, so a value set as LSTAPPRVDBY here is read as LstApprvdBy by the
                    ' builders.
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                    FnAssignToDS(dsTranMst, "APPROVE", "Y")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")
                    ' Each posting dataset is recreated just before its builder, because both
                    ' builders add rows by index starting at 0.
                    Call FnInitDSForFAS()
                    strFASHdr = FnBuildFASRecs(dsTranMst, dsTranDet)
                    Call FnInitFASDS()
                    strFASDet = FnBuildFASDet(dsTranMst, dsTranDet)


                Else
                    ' A blank value adds the column but writes nothing, since FnAssignToDS skips
                    ' blank values. The rows keep DBNull.
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsTranMst, "APPROVE", "N")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")

                End If
                ' Creator and creation time are set for both NC and GC, whether approved or
                ' pending.
                FnAssignToDS(dsTranMst, "CRTDBY", strUsrID)
                FnAssignToDS(dsTranMst, "CRTDDT", strLogDtTime)

            ElseIf strOPRTN = "MC" Then
                ' MC records the modifier and returns the record to pending. No posting XML is
                ' built, so strFASHdr and strFASDet stay "".
                FnAssignToDS(dsTranMst, "LSTMODBY", strUsrID)
                FnAssignToDS(dsTranMst, "LSTMODDT", strLogDtTime)
                FnAssignToDS(dsTranMst, "APPROVE", "N")
                FnAssignToDS(dsTranMst, "REJECT", "N")
                FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")

            ElseIf strOPRTN = "A" Then
                ' For A, the current user becomes the approver and posting XML is built.
                FnAssignToDS(dsTranMst, "APPROVE", "Y")
                FnAssignToDS(dsTranMst, "REJECT", "N")
                FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")
                FnAssignToDS(dsTranMst, "LSTAPPRVDBY", strUsrID)
                FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)

                Call FnInitDSForFAS()
                strFASHdr = FnBuildFASRecs(dsTranMst, dsTranDet)
                Call FnInitFASDS()
                strFASDet = FnBuildFASDet(dsTranMst, dsTranDet)


            End If
            ' Recreates the four builder datasets. This must come before the builders, and
            ' FnBuildHdrDS adds a BRDID column that would already exist if the datasets were
            ' reused.
            Call FnInitializesDS()

            ' Order matters. The header builder sets strIGrp. The detail builder assigns serials
            ' and TxnIDs, writes them into dsTranDet and sets intFinVal. The ledger builder then
            ' reads all of these.
            strMiscHdr = FnBuildMiscTxnHdrDS(dsTranMst, dsTranDet)
            strMiscTxnDet = FnBuildMiscTxnDetDS(dsTranMst, dsTranDet)
            strLdgrXML = FnBuildHdrDS(dsTranMst, dsTranDet)

            ' Each branch begins the transaction just before its first write and sets the flag so
            ' the Catch will roll back.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.TTReadCommited)
                strTxnFlg = "Y"
                ' Inserts the header and detail XML. On "-1", slot 1 holds messages that become
                ' StrErrMsg.
                strArr = objDAL.FnInsertMiscTran(strUnqID, strMiscHdr, strMiscTxnDet, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)
                If strArr(0) = "-1" Then
                    ' The key is rebuilt with the new strIGrp, which is also written back as
                    ' FASTxnID so the response shows the saved id.
                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & strIGrp & "|" & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                    dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") = strIGrp
                    ' Every grid row is marked "U", so the grid returned to the screen treats the
                    ' rows as stored.
                    FnAssignToDS(dsTranDet, "GrdRecStatus", "U")
                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    StrErrMsg = strArr(1)
                    ' The P023 message text gets strIGrp inserted as its parameter.
                    strMsgs = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs, "")

                    objILP.ScrXmlCaption = XMLCaption
                    ' Ledger posting with source "MT" and the posting strings, which are empty
                    ' when the record is pending. New records send no delete XML.
                    strArr = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    ' GC only: after posting succeeds, the draft the screen was loaded from is
                    ' deleted. A "0" from that delete appends P027 and leaves slot 0 "0", so
                    ' everything is rolled back.
                    If strOPRTN = "GC" And strArr(0) = "-1" Then
                        strArr = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        If strArr(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                        Else
                            strArr(1) = StrErrMsg
                        End If
                    ElseIf strArr(0) <> "-1" Then
                        StrErrMsg = strArr(1)
                    End If
                Else
                    StrErrMsg = strArr(1)
                End If

            ElseIf strOPRTN = "MC" Then
                ' TranDet_DelRows holds row elements without a root. Wrapped in NewDataSet, they
                ' parse into a dataset that FnBuildDelXMl turns into ledger delete XML.
                If dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows") = "" Then
                    strDelXml = ""
                    strLdgrDelXML = ""
                Else
                    strDelXml = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows") & "</NewDataSet>"
                    strLdgrDelXML = FnBuildDelXMl(dsTranMst, objTTDepr.FnXMLToDS(strDelXml, ""))
                End If
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.TTReadCommited)
                strTxnFlg = "Y"
                ' The raw delete XML goes to the DAL and the ledger delete XML goes to posting.
                ' Both are "" when no rows were removed.
                strArr = objDAL.FnModifyMiscTran(strUnqID, strMiscHdr, strMiscTxnDet, strDelXml, strMnuID, strOPRTN, strLang, Xmlstr)
                If strArr(0) = "-1" Then
                    StrErrMsg = strArr(1)
                    ' Stores the grid with the serials and TxnIDs filled in by the detail builder.
                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    objILP.ScrXmlCaption = XMLCaption
                    strArr = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, strLdgrDelXML, strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    If strArr(0) <> "-1" Then
                        StrErrMsg = strArr(1)
                    End If
                Else
                    StrErrMsg = strArr(1)
                End If
            ElseIf strOPRTN = "R" Then
                ' For R, the record is rejected in the unauthorized store first, and the misc
                ' reject runs only if that returns "-1". Otherwise strArr keeps its empty slots
                ' and the final check rolls back.
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.TTReadCommited)
                strTxnFlg = "Y"
                strApprveRtnArr = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If strApprveRtnArr(0) = "-1" Then
                    strArr = objDAL.FnRejectMiscTran(strUnqID, strMiscHdr, strMiscTxnDet, "", strMnuID, strOPRTN, strLang, Xmlstr)
                    StrErrMsg = strArr(1)
                End If
            ElseIf strOPRTN = "A" Then
                ' strMsgs and strDelXml are cleared here. strUnAuthCode selects the message added
                ' after the With block.
                strMsgs = ""
                strDelXml = ""
                With objUnAuth
                    objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.TTReadCommited)
                    strTxnFlg = "Y"
                    ' FnApprove works on the unauthorized record keyed by strScrMVal. Its status
                    ' is one of the codes "1" to "5" handled below.
                    strArr = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)

                    ' Code "1": approve the misc transaction, then post the ledger, each step
                    ' running only after "-1" from the one before.
                    If strArr(0) = "1" Then
                        strArr = objDAL.FnApproveMiscTran(strUnqID, strMiscHdr, strMiscTxnDet, strDelXml, strMnuID, strOPRTN, strLang, Xmlstr)
                        If strArr(0) = "-1" Then
                            StrErrMsg = strArr(1)
                            objILP.ScrXmlCaption = XMLCaption
                            strArr = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                        End If
                        If strArr(0) = "-1" Then
                            strMsgs = ""
                            ' When the third slot of the posting result is not "0", it becomes the
                            ' parameter of an extra P042 message.
                            If strArr(2) <> "0" Then
                                strMsgs = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strArr(2).ToString, objTTDepr.FNReadResource("P042", strLang, "MSG"))
                            End If
                            ' After a successful approval the unauthorized entry is removed. Its
                            ' status replaces strArr and so decides the commit, with P003 or E002
                            ' appended.
                            strArr = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                            If strArr(0) = "-1" Then
                                strUnAuthCode = "P003"
                            Else
                                strUnAuthCode = "E002"
                            End If
                        Else
                            StrErrMsg = strArr(1)
                        End If
                    ElseIf strArr(0) = "2" Then
                        ' Code "2" adds P014 and is turned into "-1", so the transaction commits
                        ' without posting.
                        strUnAuthCode = "P014"
                        strArr(0) = "-1"
                    ElseIf strArr(0) = "3" Then
                        ' Codes "3", "4" and "5" add their messages but keep a status other than
                        ' "-1", so the transaction is rolled back.
                        strUnAuthCode = "P007"
                    ElseIf strArr(0) = "4" Then
                        strUnAuthCode = "V040"
                    ElseIf strArr(0) = "5" Then
                        strUnAuthCode = "P008"
                    End If
                End With
                ' In VB an unset String compares equal to "", so when no code was chosen no
                ' message is appended.
                If strUnAuthCode <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strUnAuthCode, "PROCESS", objTTDepr.FNReadResource(strUnAuthCode, strLang, "MSG"), "")
                    If strMsgs <> "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                    End If
                End If
            End If
            ' After a successful NC, GC or MC, the approval check runs again. "-1" stores the
            ' whole screen XML as an unauthorized record. Any other value means nothing needs
            ' queuing, and the status is set to "-1".
            If strArr(0) = "-1" And (strOPRTN = "NC" Or strOPRTN = "GC" Or strOPRTN = "MC") Then
                strArr = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strArr(0) = "-1" Then
                    ' Positional arguments put strLogDtTime into ModDt and strUsrID into ModBy;
                    ' those are used only when an existing MC entry is updated.
                    strArr = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)
                    ' FnSetUnAuthorize turns failed inserts into "0", which is what this test
                    ' catches.
                    If strArr(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    strArr(0) = "-1"
                End If
            End If
            ' One commit or rollback covers every write for the tag. The response is rebuilt from
            ' dsOM and StrErrMsg either way, with the status in slot 0.
            If strArr(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                strApprveRtnArr(0) = "-1"
                strApprveRtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                strApprveRtnArr(0) = "0"
                strApprveRtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strApprveRtnArr

        Catch
            ' Rolls back only if a transaction was begun, then rethrows.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds the one-row MiscTxnHdr XML for the DAL and fixes strIGrp. NC and GC take a new IGRP
    ''' sequence value; MC, A and R reuse the existing FASTxnID. FnInitMiscHdrDS must have run
    ''' first.
    ''' </summary>
    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim dsHdr As DataSet
        Dim strMiscHdr As String
        Try
            Dim itmRw As DataRow
            Dim dsKeyDet As DataSet
            Dim strFASTxnId As String
            Dim dsFasTxndet As DataSet
            dsFasTxndet = New DataSet
            dsKeyDet = New DataSet
            itmRw = dsMiscHdr.Tables("MiscTxnHdr").NewRow
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(itmRw)
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strTxnId = ""
                ' The value comes from the IGRP sequence for branch strBrId through FnSetAutoNum.
                ' This happens before FnSetMiscTran begins its transaction.
                strIGrp = FnSetAutoNum("IGRP", strBrId)
            ElseIf strOPRTN = "MC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                dsKeyDet = objDAL.FnFetchKeyDet(strUnqID, dsTranMst.Tables(0).Rows(0)("FASTxnID"))
                strTxnId = ""
                strIGrp = dsTranMst.Tables(0).Rows(0)("FASTxnID")
            End If
            ' InsGrpID and FASTxnID both take strIGrp, so a transaction's id equals its group id.
            With dsMiscHdr.Tables(0).Rows(0)
                .Item("OprBrID") = strBrId
                .Item("IBTNo") = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")
                .Item("InsGrpID") = strIGrp
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0)("IsRvrsl")
                .Item("JVNo") = ""
                .Item("FASTxnID") = strIGrp
                .Item("TxnID") = ""

                ' Status columns per tag. NC and GC copy creation and approval data and mark the
                ' row "I"; MC copies modification data and marks it "U"; A copies approval data; R
                ' only sets Reject "Y". Any column a tag does not set stays DBNull.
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
            ' The output is attribute-format XML under NewDataSet, with element MiscTxnHdr.
            strMiscHdr = objTTDepr.FnXMLInAttrFrmt(dsMiscHdr)
            Return strMiscHdr
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds one MiscTxnDet row per grid row, assigning missing serials and TxnIDs. It writes
    ''' those values back into dsTranDet, so the ledger builder and the returned grid see the same
    ''' numbers.
    ''' </summary>
    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim itmRw As DataRow
        Dim dsBusnsOprtnDet As DataSet
        Dim dsNewTxnID As DataSet
        Dim dsNewOprdet As DataSet
        Dim dsDelRows As DataSet
        Dim intTxnInsGrpSlNo As Integer
        Dim intCounter As Integer
        Dim intDelDspDetCnt As Integer
        Dim intDelDspDet As Integer
        Dim intRowIdx As Integer
        Dim strAcctId As String
        Dim strGLHeadId As String
        Dim strPrdID As String
        Dim strTxnId As String
        Dim strTxnType As String
        Dim strOprId As String
        Dim strPrdTyp As String
        Dim strMiscDet As String
        Try
            dsDelRows = New DataSet
            dsNewOprdet = New DataSet
            dsBusnsOprtnDet = New DataSet
            ' First pass finds the highest serial among grid rows. Blank serials are skipped; a
            ' non-numeric serial makes CInt throw.
            intTxnInsGrpSlNo = 0
            For intRowIdx = 0 To dsTranDet.Tables(0).Rows.Count - 1
                If Trim(dsTranDet.Tables(0).Rows(intRowIdx)("TxnInsGrpSlNo")) <> "" Then
                    If CInt(dsTranDet.Tables(0).Rows(intRowIdx)("TxnInsGrpSlNo")) > intTxnInsGrpSlNo Then
                        intTxnInsGrpSlNo = dsTranDet.Tables(0).Rows(intRowIdx)("TxnInsGrpSlNo")
                    End If
                End If
            Next
            intRowIdx = 0
            ' Deleted rows count too, so a new row never reuses the serial of a row removed in
            ' this edit. For example, grid serials 1 and 3, one blank row and a deleted row 4 give
            ' a maximum of 4, so the blank row gets 5.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows")) <> "" Then
                dsDelRows = objTTDepr.FnXMLToDS("<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows") & "</NewDataSet>", "")
                For intRowIdx = 0 To dsDelRows.Tables(0).Rows.Count - 1
                    If CInt(dsDelRows.Tables(0).Rows(intRowIdx)("TxnInsGrpSlNo")) > intTxnInsGrpSlNo Then
                        intTxnInsGrpSlNo = dsDelRows.Tables(0).Rows(intRowIdx)("TxnInsGrpSlNo")
                    End If
                Next
            End If
            ' Saved as the starting serial for FnBuildHdrDS.
            intFinVal = intTxnInsGrpSlNo
            For intCounter = 0 To dsTranDet.Tables(0).Rows.Count - 1
                itmRw = dsMiscDet.Tables("MiscTxnDet").NewRow
                dsMiscDet.Tables("MiscTxnDet").Rows.Add(itmRw)
                strPrdID = dsTranDet.Tables(0).Rows(intCounter)("PrdID")
                strGLHeadId = dsTranDet.Tables(0).Rows(intCounter)("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(intCounter)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intCounter)("OptnTypeID")
                ' If the first row has a BOID, that BOID is its operation id. The credit lookup
                ' still runs, because its second table supplies PrdType.
                If intCounter = 0 Then
                    If Trim(dsTranDet.Tables(0).Rows(intCounter)("BOID")) <> "" Then
                        strOprId = dsTranDet.Tables(0).Rows(intCounter)("BOID")
                        dsNewOprdet = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                    Else
                        ' Otherwise the operation id is the first row of the MISCTRANCR or
                        ' MISCTRANDR lookup for the product, chosen by TxnType.
                        If dsTranDet.Tables(0).Rows(intCounter)("TxnType") = "Credit" Then
                            dsNewOprdet = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                            strOprId = dsNewOprdet.Tables(0).Rows(0)("OprtnId")
                        Else
                            dsNewOprdet = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
                            strOprId = dsNewOprdet.Tables(0).Rows(0)("OprtnId")
                        End If
                    End If
                Else
                    If dsTranDet.Tables(0).Rows(intCounter)("TxnType") = "Credit" Then
                        dsNewOprdet = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                        strOprId = dsNewOprdet.Tables(0).Rows(0)("OprtnId")
                    Else
                        dsNewOprdet = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
                        strOprId = dsNewOprdet.Tables(0).Rows(0)("OprtnId")
                    End If
                End If
                ' PrdType comes from the second table of the lookup and drives the TxnID sequence
                ' name below.
                strPrdTyp = dsNewOprdet.Tables(1).Rows(0)("PrdType")
                ' Business-operation lookup by product, GL head, D or C, operation id and option
                ' type id. Its first row supplies OptnType and OptnId.
                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGLHeadId, IIf(strTxnType = "Debit", "D", "C"), strOprId, strOptnTypeID)
                With dsMiscDet.Tables(0).Rows(intCounter)
                    ' A blank serial gets the next number after the running maximum, written to
                    ' both the output row and the grid row.
                    If Trim(dsTranDet.Tables(0).Rows(intCounter)("TxnInsGrpSlNo")) = "" Then
                        .Item("TxnInsGrpSlNo") = intTxnInsGrpSlNo + 1
                        dsTranDet.Tables(0).Rows(intCounter)("TxnInsGrpSlNo") = intTxnInsGrpSlNo + 1
                        intTxnInsGrpSlNo = intTxnInsGrpSlNo + 1
                    Else
                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(intCounter)("TxnInsGrpSlNo")
                    End If
                    If Trim(dsTranDet.Tables(0).Rows(intCounter)("TxnIDHdr")) = "" Then
                        ' A new TxnID comes from the sequence named PrdType plus "TXN", per branch
                        ' strBrId. For example, PrdType "BRS" uses purpose "BRSTXN".
                        dsTranDet.Tables(0).Rows(intCounter)("TxnIDHdr") = FnSetAutoNum(strPrdTyp + "TXN", strBrId)
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(intCounter)("TxnIDHdr")
                    Else
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(intCounter)("TxnIDHdr")
                    End If
                    .Item("BrId") = dsTranDet.Tables(0).Rows(intCounter)("BrID")
                    .Item("PrdId") = dsTranDet.Tables(0).Rows(intCounter)("PrdID")
                    .Item("AcctId") = dsTranDet.Tables(0).Rows(intCounter)("AcctID")
                    .Item("GlHeadId") = dsTranDet.Tables(0).Rows(intCounter)("GlHeadID")


                    If dsTranDet.Tables(0).Rows(intCounter)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                    Else
                        .Item("OprType") = "MISCTRANDR"
                    End If
                    .Item("OprID") = strOprId
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intCounter)("OptnTypeID")
                    .Item("OptnID") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnId")
                    ' Only the exact text "Debit" maps to D and DrAmt. Any other TxnType gives C
                    ' and CrAmt.
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(intCounter)("TxnType") = "Debit", "D", "C")
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(intCounter)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intCounter)("DrAmt"), dsTranDet.Tables(0).Rows(intCounter)("CrAmt"))
                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(intCounter)("TxnCyID")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(intCounter)("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intCounter)("Narration")
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    ' NC marks every row "NI"; other tags pass each grid row's own status through.
                    If strOPRTN = "NC" Then
                        .Item("GrdRecStatus") = "NI"
                    Else
                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(intCounter)("GrdRecStatus")
                    End If
                End With
            Next
            ' The table is renamed MiscTxndet for the serialized XML.
            dsMiscDet.DataSetName = "NewDataSet"
            dsMiscDet.Tables(0).TableName = "MiscTxndet"

            strMiscDet = objTTDepr.FnXMLInAttrFrmt(dsMiscDet)
            Return strMiscDet
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds ledger XML with one Ledger element per grid row, each wrapping a single HeaderLdgr
    ''' row and a single DetailLdgr row in NewDataSet. For example, two grid rows give two Ledger
    ''' elements: header 1 with detail 1, then header 2 with detail 2. It reads strIGrp, intFinVal
    ''' and the dsMiscDet TxnIDs, so it must run after the misc header and detail builders.
    ''' </summary>
    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim itmRw As DataRow
        Dim ItmRw1 As DataRow
        Dim strRtnStr As String
        Dim strHdrOprID As String
        Dim intCounter As Integer
        Dim intInsGrpSlNo As Integer
        Dim intUnqIDCounter As Integer
        Dim dsBusnsOprtnDet As DataSet
        Dim dsSrc As DataSet
        Dim dsCrOprID As DataSet
        Dim dsCrOprnID As DataSet
        Dim strPrdID As String
        Dim strAcctID As String
        Dim strOptnID As String
        Dim strGlHeadID As String
        Dim strPrdType As String
        Dim strTxnType As String
        Try
            intUnqIDCounter = 0
            Dim dsDrOprnID As New DataSet
            Dim dsDrOprID As New DataSet
            dsDrOprID = New DataSet
            dsDrOprnID = New DataSet
            dsCrOprID = New DataSet
            dsCrOprnID = New DataSet

            ' Starting serial for rows whose serial is a single space.
            intInsGrpSlNo = intFinVal
            ' Added to each fresh dsOwnDet. Calling this builder twice without FnInitializesDS in
            ' between would add BRDID again and throw.
            dsOwnDet.Tables("DetailLdgr").Columns.Add("BRDID", System.Type.GetType("System.String"))
            ' intUnqIDCounter stays 0. Each pass adds a row at index 0, serializes it and removes
            ' it, so the work tables hold at most one row at a time.
            For intCounter = 0 To dsTranDet.Tables(0).Rows.Count - 1
                itmRw = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(itmRw)
                ' Fetched per row: the product's credit and debit operation ids and the generic
                ' MISCTRANCR and MISCTRANDR operation ids. PrdType from the credit lookup becomes
                ' Ldgr.
                dsCrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(intCounter)("PrdID"))
                dsDrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(intCounter)("PrdID"))
                dsCrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsDrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                strPrdType = dsCrOprID.Tables(1).Rows(0)("PrdType")

                With dsOwnHdr.Tables(0).Rows(intUnqIDCounter)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(intCounter)("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intCounter)("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intCounter)("AcctID")
                    .Item("OprBrID") = strBrId
                    ' TxnID comes from the dsMiscDet row at the same index, which
                    ' FnBuildMiscTxnDetDS filled.
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(intCounter)("TxnID")
                    .Item("FASTxnID") = strIGrp
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    .Item("TTNDAcctlsas") = dsTranDet.Tables(0).Rows(intCounter)("TTNDAcctlsas")

                    ' OprID is the row's BOID when present; otherwise it is the product's
                    ' operation id for the row's direction.
                    If dsTranDet.Tables(0).Rows(intCounter)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If (Trim(dsTranDet.Tables(0).Rows(intCounter)("BOID")) = "") Then
                            .Item("OprID") = dsCrOprID.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intCounter)("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If (Trim(dsTranDet.Tables(0).Rows(intCounter)("BOID")) = "") Then
                            .Item("OprID") = dsDrOprID.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intCounter)("BOID")
                        End If
                    End If

                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0)("IsRvrsl")

                    ' NC and GC copy creation and approval data; MC and A use the modifier or
                    ' approver as creator.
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
                        ' For MC, rows with status MI or NI become inserts ("I") and the rest
                        ' become updates ("U").
                        If dsTranDet.Tables(0).Rows(intCounter)("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intCounter)("GrdRecStatus") = "NI" Then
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
                    ' The currency comes from the row's TxnCyID.
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intCounter)("TxnCyID")
                    ' HdrUnqID is the 1-based grid position, set on both the header and the detail
                    ' row to pair them.
                    .Item("HdrUnqID") = intCounter + 1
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
                ' GetTagValue takes the inner content of NewDataSet from the serialized header, so
                ' only the row element is appended. The detail row is appended inside the same
                ' wrapper further down.
                strRtnStr = strRtnStr + "<Ledger>" & "<NewDataSet>" + WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")
                ItmRw1 = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(ItmRw1)
                strPrdID = dsTranDet.Tables(0).Rows(intCounter)("PrdID")
                strGlHeadID = dsTranDet.Tables(0).Rows(intCounter)("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(intCounter)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intCounter)("OptnTypeID")
                ' The detail lookup uses the OprID just chosen for the header row.
                strHdrOprID = dsOwnHdr.Tables(0).Rows(intUnqIDCounter)("OprID")

                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGlHeadID, IIf(strTxnType = "Debit", "D", "C"), strHdrOprID, strOptnTypeID)
                With dsOwnDet.Tables(0).Rows(intUnqIDCounter)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intCounter)("OptnTypeID")
                    .Item("OptnName") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnName")
                    ' Here OptnID is the grid's GLHeadID, whereas FnBuildDelXMl takes it from the
                    ' business-operation lookup.
                    .Item("OptnID") = dsTranDet.Tables(0).Rows(intCounter)("GLHeadID")
                    ' Settlement id and name come from the second table of the lookup.
                    .Item("SetlmntID") = dsBusnsOprtnDet.Tables(1).Rows(0)("SetlmntId")
                    .Item("SetlmntOptnName") = dsBusnsOprtnDet.Tables(1).Rows(0)("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intCounter)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intCounter)("DrAmt"), dsTranDet.Tables(0).Rows(intCounter)("CrAmt"))
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(intCounter)("TxnID")
                    .Item("FASTxnID") = strIGrp
                    ' Detail status follows the same rule as the header: "I" for NC and GC; for
                    ' MC, "I" for MI or NI rows and "U" otherwise.
                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        .Item("GrdRecStatus") = "I"
                    ElseIf strOPRTN = "MC" Then
                        If dsTranDet.Tables(0).Rows(intCounter)("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intCounter)("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If
                    End If
                    .Item("TokenNo") = 0
                    ' New rows (MI or NI) of product type BRS get a BRDID from the BRS sequence;
                    ' other rows leave it DBNull.
                    If strPrdType = "BRS" Then
                        If dsTranDet.Tables(0).Rows(intCounter)("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intCounter)("GrdRecStatus") = "NI" Then
                            .Item("BRDID") = FnSetAutoNum(strPrdType, strBrId)
                        End If
                    End If
                    ' Contra operation: if the first grid row has a BOID, every later row uses
                    ' that BOID. The first row, and every row when there is no BOID, uses the
                    ' generic id of the opposite direction. For example, a credit first row with
                    ' BOID B9 followed by a debit row gives row 1 the MISCTRANDR id and row 2 B9.
                    If Trim(dsTranDet.Tables(0).Rows(0)("BOID")) <> "" Then
                        If intCounter <> 0 Then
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
                    ' Instrument type, number, cheque, date and drawee data from the header apply
                    ' only to debit rows; credit rows get "".
                    .Item("InstrTyp") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0)("InstrTyp"), "")
                    .Item("TXTMICRNO") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0)("InstrNo"), "")
                    .Item("TxnChqNo") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0)("ChequeNo"), "")
                    .Item("TxnChqDt") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0)("InstrDt"), "")
                    .Item("TxnDraweeBnk") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0)("DrawnBnk"), "")
                    .Item("TxnDraweeBrn") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0)("DrawnBr"), "")
                    .Item("TxnInFavourof") = ""
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(intCounter)("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intCounter)("Narration")
                    .Item("HdrUnqID") = intCounter + 1
                    ' Serials that were blank after trimming have already been filled by
                    ' FnBuildMiscTxnDetDS, which runs first. Otherwise the row's stored serial is
                    ' copied.
                    If dsTranDet.Tables(0).Rows(intCounter)("TxnInsGrpSlNo") = " " Then
                        .Item("InsGrpSlNo") = intInsGrpSlNo + 1
                        intInsGrpSlNo = intInsGrpSlNo + 1
                    Else
                        .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intCounter)("TxnInsGrpSlNo")
                    End If
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType
                    .Item("TxnType") = IIf(strTxnType = "Debit", "D", "C")
                End With
                dsOwnDet.DataSetName = "NewDataSet"
                strRtnStr = strRtnStr + WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                ' Closes this row's wrapper and Ledger element before the next row starts a new
                ' one.
                strRtnStr = strRtnStr + "</NewDataSet>" + "</Ledger>"
                ' Removing the rows frees index 0 for the next pass.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next
            FnBuildHdrDS = strRtnStr
            Return FnBuildHdrDS
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds the same Ledger layout as FnBuildHdrDS, but for rows deleted in an MC edit, with
    ''' status WH on header and detail. TxnID, serial and amounts come from the deleted rows
    ''' themselves, and FASTxnID from the header copy. Creation data, approval data, HdrUnqID and
    ''' ValueDt are left empty. It reuses the dsOwnHdr and dsOwnDet that FnBuildHdrDS emptied.
    ''' </summary>
    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim itmRw As DataRow
        Dim ItmRw1 As DataRow
        Dim strRtnStr As String
        Dim strHdrOprID As String
        Dim intCounter As Integer
        Dim intUnqIDCounter As Integer
        Dim dsBusnsOprtnDet As DataSet
        Dim dsSrc As DataSet
        Dim dsCrOprID As DataSet
        Dim dsCrOprnID As DataSet
        Dim strPrdID As String
        Dim strAcctID As String
        Dim strOptnID As String
        Dim strGlHeadID As String
        Dim strPrdType As String
        Dim strTxnType As String
        Try
            intUnqIDCounter = 0
            Dim dsDrOprnID As New DataSet
            Dim dsDrOprID As New DataSet
            dsDrOprID = New DataSet
            dsDrOprnID = New DataSet
            dsCrOprID = New DataSet
            dsCrOprnID = New DataSet
            dsBusnsOprtnDet = New DataSet
            For intCounter = 0 To dsTranDet.Tables(0).Rows.Count - 1
                itmRw = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(itmRw)
                dsCrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(intCounter)("PrdID"))
                dsDrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(intCounter)("PrdID"))
                dsCrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsDrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                strPrdType = dsCrOprID.Tables(1).Rows(0)("PrdType")
                With dsOwnHdr.Tables(0).Rows(intUnqIDCounter)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(intCounter)("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intCounter)("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intCounter)("AcctID")
                    .Item("OprBrID") = strBrId
                    ' Deleted rows carry TxnIDHdr, the TxnID assigned when they were saved.
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intCounter)("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    If dsTranDet.Tables(0).Rows(intCounter)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If (Trim(dsTranDet.Tables(0).Rows(intCounter)("BOID")) = "") Then
                            .Item("OprID") = dsCrOprID.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intCounter)("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If (Trim(dsTranDet.Tables(0).Rows(intCounter)("BOID")) = "") Then
                            .Item("OprID") = dsDrOprID.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intCounter)("BOID")
                        End If
                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                    .Item("GrdRecStatus") = "WH"
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intCounter)("TxnCyID")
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
                strRtnStr = strRtnStr + "<Ledger>" & "<NewDataSet>" + WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")
                ItmRw1 = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(ItmRw1)
                strPrdID = dsTranDet.Tables(0).Rows(intCounter)("PrdID")
                strGlHeadID = dsTranDet.Tables(0).Rows(intCounter)("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(intCounter)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intCounter)("OptnTypeID")
                strHdrOprID = dsOwnHdr.Tables(0).Rows(intUnqIDCounter)("OprID")

                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGlHeadID, IIf(strTxnType = "Debit", "D", "C"), strHdrOprID, strOptnTypeID)
                With dsOwnDet.Tables(0).Rows(intUnqIDCounter)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intCounter)("OptnTypeID")
                    .Item("OptnName") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnName")
                    ' Unlike FnBuildHdrDS, OptnID here comes from the business-operation lookup.
                    .Item("OptnID") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnId")
                    .Item("SetlmntID") = dsBusnsOprtnDet.Tables(1).Rows(0)("SetlmntId")
                    .Item("SetlmntOptnName") = dsBusnsOprtnDet.Tables(1).Rows(0)("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intCounter)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intCounter)("DrAmt"), dsTranDet.Tables(0).Rows(intCounter)("CrAmt"))
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intCounter)("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")
                    .Item("GrdRecStatus") = "WH"
                    .Item("TokenNo") = 0
                    If Trim(dsTranDet.Tables(0).Rows(0)("BOID")) <> "" Then
                        If intCounter <> 0 Then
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
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intCounter)("Narration")
                    .Item("HdrUnqID") = ""
                    ' The serial is taken from the deleted row as stored; no new numbers are
                    ' assigned here.
                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intCounter)("TxnInsGrpSlNo")
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType
                End With
                dsOwnDet.DataSetName = "NewDataSet"
                strRtnStr = strRtnStr + WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strRtnStr = strRtnStr + "</NewDataSet>" + "</Ledger>"
                ' Rows are removed after serialization, exactly as in FnBuildHdrDS.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next
            FnBuildDelXMl = strRtnStr
            Return FnBuildDelXMl
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns a dataset with the same schema as dsTranDet, holding only rows whose TxnType equals
    ''' strFilterTyp. The schema is cloned through its XSD text.
    ''' </summary>
    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet
        Dim arrItems() As Object
        Dim dsFiltered As New DataSet
        Dim dsTranCopy As New DataSet
        Dim dtbTemp As New DataTable
        Dim drrow As DataRow
        Dim intCounter As Integer
        Dim arrRows() As Object
        drrow = dtbTemp.NewRow
        dsTranCopy = dsTranDet.Copy
        Dim xsd As String
        Dim sr
        xsd = dsTranCopy.GetXmlSchema.ToString
        sr = New System.IO.StringReader(xsd)
        dsFiltered.ReadXmlSchema(sr)
        If dsTranCopy.Tables(0).DefaultView.Count <> 0 Then
            dtbTemp = dsTranCopy.Tables(0).Copy
        End If
        ' The filter value is placed between single quotes in the Select expression.
        arrRows = dsTranCopy.Tables(0).Select("TxnType = " & "'" & strFilterTyp & "'")
        For intCounter = 0 To arrRows.Length - 1
            arrItems = arrRows(intCounter).ItemArray
            ' LoadDataRow with False adds each matched row in the Added state, without accepting
            ' changes.
            dsFiltered.Tables(0).LoadDataRow(arrItems, False)
        Next
        Return dsFiltered
    End Function
    ''' <summary>
    ''' Recreates the misc header, misc detail, ledger header and ledger detail datasets.
    ''' FnSetMiscTran calls it before each build.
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
    ''' Empty HeaderLdgr table, created as "Table" and then renamed because the builders look it up
    ''' by that name. Every column is a string, so ids, dates and flags are held as text.
    ''' </summary>
    Private Function FnInitOwnHdrDS()
        Try
            dsOwnHdr = New DataSet
            dsOwnHdr.Tables.Add("Table")
            dsOwnHdr.Tables(0).TableName = "HeaderLdgr"
            With dsOwnHdr.Tables(0).Columns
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
    ''' Empty DetailLdgr table. TokenNo is the only Int32 column and the rest are strings;
    ''' FnBuildHdrDS adds BRDID later.
    ''' </summary>
    Private Function FnInitOwnDetlDS()
        Try

            dsOwnDet = New DataSet
            dsOwnDet.Tables.Add("DetailLdgr")

            With dsOwnDet.Tables(0).Columns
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
                .Add("InstrTyp", System.Type.GetType("System.String"))
                .Add("TxnChqNo", System.Type.GetType("System.String"))
                .Add("TXTMICRNO", System.Type.GetType("System.String"))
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
    ''' Empty MiscTxnHdr table. FnBuildMiscTxnHdrDS never fills ApprvdDt or ApprvdBy, so both stay
    ''' DBNull.
    ''' </summary>
    Private Function FnInitMiscHdrDS()
        Try
            dsMiscHdr = New DataSet
            dsMiscHdr.Tables.Add("Table")
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            With dsMiscHdr.Tables(0).Columns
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
    ''' Empty MiscTxnDet table with string columns, filled row by row in grid order by
    ''' FnBuildMiscTxnDetDS.
    ''' </summary>
    Private Function FnInitMiscDetDS()
        Try
            dsMiscDet = New DataSet
            dsMiscDet.Tables.Add("Table")
            dsMiscDet.Tables(0).TableName = "MiscTxnDet"
            With dsMiscDet.Tables(0).Columns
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
    ''' One-table FASDet dataset. It must be recreated before each FnBuildFASDet call, because that
    ''' builder writes to row 0 of the row it adds.
    ''' </summary>
    Private Function FnInitFASDS()
        Try
            dsFasDet = New DataSet
            dsFasDet.Tables.Add("Table")
            dsFasDet.Tables(0).TableName = "FASDet"
            With dsFasDet.Tables(0).Columns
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
    ''' Builds one FASDet row from branch strBrId, the header's business date and FASTxnID, the
    ''' current user, and strLogDt, returned as attribute-format XML.
    ''' </summary>
    Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim itmRw As DataRow
        Dim intCounter As Integer
        Dim strAvailDt() As Double
        Try
            itmRw = dsFasDet.Tables("FASDet").NewRow
            dsFasDet.Tables("FASDet").Rows.Add(itmRw)
            Dim strFASDet As String
            With dsFasDet.Tables(0).Rows(0)
                .Item("BrID") = strBrId
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                .Item("CrtdBy") = strUsrID
                ' Uses strLogDt, not the strLogDtTime used elsewhere for creation times.
                .Item("CrtdDt") = strLogDt
                .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")
            End With
            strFASDet = objTTDepr.FnXMLInAttrFrmt(dsFasDet)
            Return strFASDet
        Catch
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Re-parses XMLStr and dispatches. V and M validate key fields and then load through
    ''' FnFetchDetls; G, U and H load by stored key through FnFetchHDU. It relies on strOPRTN and
    ''' strUnqID set by FnFetchFrmDB.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()
        Try
            Dim strRtnMsg() As String = New String(2) {}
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
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Produces the report for component VchrLst for the current transaction. It builds a parameter
    ''' dataset and runs business-rule validation unless AllowOverride is set. Report parameters are
    ''' turned into name=value strings, and the URL returned by ViewReport is stored in
    ''' TBLCONTROLDEF.URL. It uses the strUnqID left by the calling entry point.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
        Dim strScrdId As String
        Dim strMnuTrnCd As String
        Dim strReportName As String
        Dim strFieldName() As String
        Dim FrmNo As String
        Dim ToNo As String
        Dim strBrCy As String
        Dim strRecPrdID As String
        Dim strRecPrdType As String
        Dim strRecBrID As String
        Dim dsRoleDet As DataSet
        Dim dsrptdet As DataSet
        Dim strAcctNo As String
        Dim strPrdID As String
        Dim strPrnBrID As String
        Dim strReportPrd As String
        Dim strReceiptNo As String
        Dim strTxnId As String
        Dim StrTotalAmt As String
        Dim StrInWordAmt As String
        Dim strC_AC1 As String
        Dim strGLHeadId1 As String
        Dim strSI As String
        Dim strPrdType As String
        Dim strBrNm As String
        Dim strBrBnk As String
        Dim strBrAdd As String
        Dim strFmlyNm As String
        Dim strTxnType As String
        Dim strChrgGLHID As String
        Dim strBofGLHID As String
        Dim strJVNo As String
        Dim dsTxnSlip As DataSet
        Dim strUserName As String
        Dim strBankName As String
        Dim strArrFlds() As String
        Dim StrCtrlVal As String
        Dim rowCnt As Integer
        Dim ArrFlds() As String
        Dim strIBTNo As String
        Dim strBrFromName As String
        Dim strBrToName As String
        Dim strMiscNo As String
        Dim strFASTxnID As String
        Dim strBusDt As String
        Dim strErrMessage As String = ""
        Dim dsReport As New DataSet
        Dim dsSelectParam As New DataSet
        Dim ArrParams() As String
        Dim ParamTables() As String
        Dim ParamFields() As String
        Dim ParamSection() As String
        Dim strRptURL As String
        Dim strParamvalue() As String

        Dim strValidationRtnDS() As String = New String(2) {}
        Dim strValidationMsg() As String = New String(3) {}

        Dim strGetParamByOrder() As String = New String(2) {}
        Dim strRtnMsg() As String = New String(2) {}



        Dim dsOverRide As New DataSet

        strReportName = ""
        dsReport = New DataSet
        dsSelectParam = New DataSet
        dsTxnSlip = New DataSet
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            ' Overwrites the shared language for this call and for later calls on this instance.
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strPrnBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr
            ' Reopens a connection under the existing strUnqID. It is closed before ViewReport and
            ' again in Finally.
            objTxn.FuncCreateConnection(strUnqID, strConn)
            Dim componentID As String = "VchrLst"
            Dim paraDetail As String = objTTDepr.FnDSToXML(dsOM)

            Dim dsVchrLst As New DataSet
            ' The second column of the TBLCONTROL row must hold XML that parses to at least two
            ' rows, since rows 0 and 1 are filled below; with fewer rows, indexing row 1 throws.
            dsVchrLst = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item(1), "")
            dsVchrLst.Tables(0).TableName = "TBLCONTROL"
            ' Untyped columns that hold the fixed selection: type JVP, option ALL, FASTxnID as the
            ' start number, and no date range or end number.
            dsVchrLst.Tables(0).Columns.Add("VchrDt")
            dsVchrLst.Tables(0).Columns.Add("VchrType")
            dsVchrLst.Tables(0).Columns.Add("FromDate")
            dsVchrLst.Tables(0).Columns.Add("OptionType")
            dsVchrLst.Tables(0).Columns.Add("ToDate")
            dsVchrLst.Tables(0).Columns.Add("FromNo")
            dsVchrLst.Tables(0).Columns.Add("ToNo")
            dsVchrLst.Tables(0).Rows(0).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            dsVchrLst.Tables(0).Rows(0).Item("VchrType") = "JVP"
            dsVchrLst.Tables(0).Rows(0).Item("FromDate") = ""
            dsVchrLst.Tables(0).Rows(0).Item("OptionType") = "ALL"
            dsVchrLst.Tables(0).Rows(0).Item("ToDate") = ""
            dsVchrLst.Tables(0).Rows(0).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            dsVchrLst.Tables(0).Rows(0).Item("ToNo") = ""

            ' The second row gets the same values as the first.
            dsVchrLst.Tables(0).Rows(1).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            dsVchrLst.Tables(0).Rows(1).Item("VchrType") = "JVP"
            dsVchrLst.Tables(0).Rows(1).Item("FromDate") = ""
            dsVchrLst.Tables(0).Rows(1).Item("OptionType") = "ALL"
            dsVchrLst.Tables(0).Rows(1).Item("ToDate") = ""
            dsVchrLst.Tables(0).Rows(1).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            dsVchrLst.Tables(0).Rows(1).Item("ToNo") = ""

            ' When AllowOverride is False, dsOM as XML goes to business-rule validation. When
            ' True, validation is treated as passed.
            If AllowOverride <> "True" Then
                strValidationMsg = objbr.FnBrValidation(strMnuID, paraDetail, strOPRTN, strUnqID, strLang, False, "", "", "", "", "")
            Else
                strValidationMsg(0) = "-1"
            End If
            ' A validation status of "0" returns the validation result as is, without a report.
            If strValidationMsg(0) = 0 Then
            Else
                strValidationMsg(0) = "-1"
                ' Fetches the parameter definitions for VchrLst: one row per report parameter,
                ' with name, table, field, section and fixed value.
                strValidationMsg = objReports.FnGetParamByOrder(strUnqID, componentID)
                If strValidationMsg(0) = "-1" Then
                    dsReport = objTTDepr.FnXMLToDS(strValidationMsg(1), "")
                    ' The three arrays are sized to one entry per parameter row.
                    ReDim ArrParams(dsReport.Tables(0).Rows.Count - 1)
                    ReDim ParamFields(dsReport.Tables(0).Rows.Count - 1)
                    ReDim ParamTables(dsReport.Tables(0).Rows.Count - 1)
                    Dim intIndex As Integer
                    For intIndex = 0 To (dsReport.Tables(0).Rows.Count - 1)
                        ArrParams(intIndex) = dsReport.Tables(0).Rows(intIndex).Item("ParameterName")
                        ParamTables(intIndex) = dsReport.Tables(0).Rows(intIndex).Item("ParamTblName")
                        ParamFields(intIndex) = dsReport.Tables(0).Rows(intIndex).Item("ParameterField")
                        ' paraDetail, which held dsOM XML for validation, now holds the section
                        ' letter.
                        paraDetail = dsReport.Tables(0).Rows(intIndex).Item("ParamSection")
                        ' The section letter picks the value source. D reads dsVchrLst by table
                        ' and field; H reads the entity variable named by the field; X uses the
                        ' header FASTxnID; V uses the row's ParamValue. For example, name "pNo"
                        ' with section X and FASTxnID 1045 gives "pNo=1045". Any other section
                        ' leaves just the bare name.
                        If paraDetail = "D" Then
                            ArrParams(intIndex) = ArrParams(intIndex) & "=" & FnGetFldValues(dsVchrLst, ParamTables(intIndex), ParamFields(intIndex))
                        ElseIf paraDetail = "H" Then
                            ArrParams(intIndex) = ArrParams(intIndex) & "=" & objBSyGen.FnRtnEntColValue(ColnEntVar, ParamFields(intIndex))
                        ElseIf paraDetail = "X" Then
                            ArrParams(intIndex) = ArrParams(intIndex) & "=" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
                        ElseIf paraDetail = "V" Then
                            ArrParams(intIndex) = ArrParams(intIndex) + "=" + dsReport.Tables(0).Rows(intIndex).Item("ParamValue")
                        End If
                    Next
                    objTxn.FuncCloseConnection(strUnqID)
                    ' ViewReport receives strUnqID after the connection has been closed.
                    strRptURL = objViewReport.ViewReport(strUnqID, componentID, strUsrID, ArrParams, Nothing, Nothing)
                    strValidationMsg(0) = "-1"
                    ' The report URL goes back to the screen in TBLCONTROLDEF.
                    dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("URL") = strRptURL
                    strReceiptNo = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString
                    ' Appends a P010 message reading "Receipt Number " followed by the FASTxnID.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " + strReceiptNo, "")
                    strValidationMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    ' Without parameter definitions, V002 is appended and the status is "0".
                    strValidationMsg(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"), "")
                    strValidationMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End If
            Return strValidationMsg
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Returns the named field from row 0 of the first table whose name matches. A blank value
    ''' becomes the literal text "Null". If no table matches, the function returns Nothing. In
    ''' Fnprint, the only renamed table is TBLCONTROL.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Dim fldVal As Object
        Dim TIndx As Integer
        Try
            For TIndx = 0 To Ds.Tables.Count - 1
                If Ds.Tables(TIndx).TableName = TableName Then
                    fldVal = Ds.Tables(TIndx).Rows(0).Item(FieldName)
                    If Len(Trim(fldVal)) = 0 Then
                        fldVal = "Null"
                    End If
                    FnGetFldValues = fldVal
                    Exit For
                End If
            Next
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Loads a transaction for V or M. V reads the stored transaction into the grid; M reads the
    ''' pending copy from the unauthorized store, and tries that store even when the transaction
    ''' itself was not found. Final statuses: "-1" is success, "6" gives P009, slot 2 "0" passes
    ''' slot 1 through, and anything else gives P019 for V or V017 otherwise.
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        Dim dsGrd As DataSet
        Dim Row As DataRow
        Dim dsTmp As DataSet
        Dim IBTNo As String
        Dim BusnDt As String
        Dim strReturn() As String = New String(2) {}
        Dim strCountReturn() As String = New String(2) {}
        Dim strFASTxnID As String
        Dim dtVouchr As DataTable
        Dim strGrdxml As String
        Dim strRtnXML As String
        Try
            dsGrd = New DataSet
            dsTmp = New DataSet
            With objDAL
                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strTxnFlg = "Y"
                If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
                End If
                IBTNo = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                strFASTxnID = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
                BusnDt = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                ' Selects the transaction by FASTxnID and business date, with the menu and tag.
                strReturn = .FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strFASTxnID, strRtnXML, BusnDt, "0")
                If strReturn(0) = "-1" Then
                    ' For V, the selected rows become the grid, without their FASTxnID and BusnDt
                    ' columns.
                    If strOPRTN = "V" Then
                        dsGrd = objTTDepr.FnXMLToDS(strReturn(1), "")
                        dsGrd.Tables(0).TableName = "ITEMDET"
                        dsGrd.Tables(0).Columns.Remove("FASTxnID")
                        dsGrd.Tables(0).Columns.Remove("BusnDt")
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsGrd)
                        ' strScrMVal is set first because FnReturnRecStatusEnt receives it along
                        ' with ColnEntVar. Slot 1 is serialized afterwards, so any entity changes
                        ' it makes are included.
                        strScrMVal = IBTNo & "|" & strFASTxnID & "|" & BusnDt
                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                        strReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                    ElseIf strOPRTN = "M" And strReturn(0) = "-1" Then
                        ' For M, the stored pending copy under this key replaces the screen
                        ' through FnChkRtnDS.
                        strScrMVal = IBTNo & "|" & strFASTxnID & "|" & BusnDt
                        strReturn = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If strReturn(0) = "-1" Then
                            strReturn = FnChkRtnDS(objTTDepr.FnXMLToDS(strReturn(1), ""), XMLstr, "")
                        End If
                    Else
                        ' Any other tag after a successful selection gets V038 and slot 2 "0"; the
                        ' mapping below returns that with status "0".
                        strReturn(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", objTTDepr.FNReadResource("V038", strLang, "MSG"), "")
                        strReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        strReturn(2) = "0"
                    End If
                ElseIf strOPRTN = "M" And strReturn(0) = "0" Then
                    ' Not found for M: the record may exist only as an unauthorized entry, so it
                    ' is looked up there.
                    strScrMVal = IBTNo & "|" & strFASTxnID & "|" & BusnDt
                    strReturn = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If strReturn(0) = "-1" Then
                        strReturn = FnChkRtnDS(objTTDepr.FnXMLToDS(strReturn(1), ""), XMLstr, "")
                    End If
                End If
                ' Maps the helper status onto the returned pair. Only "-1" passes through as
                ' success.
                If strReturn(0) = "-1" Then
                    strCountReturn(0) = "-1"
                    strCountReturn(1) = strReturn(1)
                ElseIf strReturn(0) = "6" Then
                    strCountReturn(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                    strCountReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                ElseIf strReturn(2) = "0" Then
                    strCountReturn(0) = "0"
                    strCountReturn(1) = strReturn(1)
                Else
                    strCountReturn(0) = "0"
                    ' V gets P019 and M gets V017.
                    If strOPRTN = "V" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                    End If
                    strCountReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
                Return strCountReturn
            End With
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Loads a screen by HDU_PK_ID: G from drafts, U from the unauthorized store, both rebuilt
    ''' through FnChkRtnDS. H does no lookup, so its status is never "-1" and it always ends with
    ''' Err013. A blank key returns "0" with the request XML.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Dim dsHDU As DataSet
        Dim Row As DataRow
        Dim dsTmp As DataSet
        Dim TxnID As String
        Dim Nar As String
        Dim strInsGrpID As String
        Dim IBTNo As String
        Dim BusnDt As String
        Dim strReturn() As String = New String(2) {}
        Dim strCountReturn() As String = New String(2) {}
        Dim strRtnXML As String
        Try
            dsHDU = New DataSet
            dsTmp = New DataSet

            Dim dtMiscHdr As New DataTable(strTNameHdr)
            Dim dtTBLCONTROL As New DataTable("TBLCONTROL")
            Dim dtTBLCONTROLDEF As New DataTable("TBLCONTROLDEF")
            Dim dtJInward As New DataTable("FAS_tDayTrans")

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The key is read again from the request; strKeyID is shared with FnSetMiscTran.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strTxnFlg = "Y"
            If strKeyID <> "" Then
                If strOPRTN = "G" Then
                    strReturn = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If strReturn(0) = "-1" Then
                        strReturn = FnChkRtnDS(objTTDepr.FnXMLToDS(strReturn(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    strReturn = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If strReturn(0) = "-1" Then
                        strReturn = FnChkRtnDS(objTTDepr.FnXMLToDS(strReturn(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "H" Then
                End If
            Else
                strReturn(0) = "0"
                strReturn(1) = XMLstr
            End If
            ' Any status other than "-1" appends the tag's error message and replaces slot 1 with
            ' the current screen XML.
            If strReturn(0) <> "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error", objTTDepr.FNReadResource("Err012", strLang, "MSG"), "")
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error", objTTDepr.FNReadResource("Err013", strLang, "MSG"), "")
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error", objTTDepr.FNReadResource("Err011", strLang, "MSG"), "")
                End If
                strReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strReturn
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Stores Xmlstr as an unauthorized record keyed by menu and strScrMVal. MC updates an existing
    ''' entry or inserts one if none exists; other tags always insert. When _ParentMnuId is set and
    ''' the parent menu has no entry, the parent entry is inserted first from _ParentXML, and the
    ''' child insert runs only if that succeeds. Failed inserts come back as "0"; a failed update
    ''' returns the update's own status.
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, _
                                ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", _
                                Optional ByVal ModBy As String = "") As String()
        Try
            Dim strRtnMsg() As String = New String(2) {}
            Dim StrNewVal() As String = New String(2) {}
            Dim strOldVal() As String = New String(2) {}

            With objUnAuth
                ' The component is reset before any fetch or insert.
                .FuncInitComp()
                If Oprtn = "MC" Then
                    strOldVal = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    ' A "0" from the fetch means no entry exists for this menu and key.
                    If strOldVal(0) = "0" Then
                        If _ParentMnuId <> "" Then
                            strOldVal = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            ' The parent entry is created only when the parent has none; otherwise
                            ' just the child entry is inserted.
                            If strOldVal(0) = "0" Then
                                strRtnMsg = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                                If strRtnMsg(0) = "-1" Then
                                    strRtnMsg = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                    If strRtnMsg(0) <> "-1" Then
                                        strRtnMsg(0) = "0"
                                    End If
                                Else
                                    strRtnMsg(0) = "0"
                                End If
                            Else
                                strRtnMsg = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If strRtnMsg(0) <> "-1" Then
                                    strRtnMsg(0) = "0"
                                End If
                            End If
                        Else
                            strRtnMsg = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If strRtnMsg(0) <> "-1" Then
                                strRtnMsg(0) = "0"
                            End If
                        End If
                    Else
                        ' An existing entry is updated, with ModBy and ModDt from the caller.
                        strRtnMsg = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                    End If
                Else
                    ' Non-MC tags follow the same parent rule, then insert.
                    If _ParentMnuId <> "" Then
                        strOldVal = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If strOldVal(0) = "0" Then
                            strRtnMsg = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                            If strRtnMsg(0) = "-1" Then
                                strRtnMsg = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If strRtnMsg(0) <> "-1" Then
                                    strRtnMsg(0) = "0"
                                End If
                            Else
                                strRtnMsg(0) = "0"
                            End If
                        Else
                            strRtnMsg = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If strRtnMsg(0) <> "-1" Then
                                strRtnMsg(0) = "0"
                            End If
                        End If
                    Else
                        strRtnMsg = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If strRtnMsg(0) <> "-1" Then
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
    ''' <summary>
    ''' Saves the whole screen dataset as a draft in its own transaction. A blank HDU_PK_ID inserts
    ''' a new draft; otherwise the draft with that key is updated. It commits with P005 or rolls
    ''' back with P026, then closes the connection itself; the caller's Finally closes it again.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        Dim strRtnMsg() As String = New String(2) {}
        Dim strKeyID As String
        Dim objDraft As WELNONOFRW.FRW.TTDraft.DAL_Draft
        Try
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Dim ResultXML As String
            ResultXML = objTTDepr.FnDSToXML(dsOM)
            ' The IBTNo|FASTxnID|BusnDt key is stored with a new draft.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal &= dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.TTReadCommited)
            strTxnFlg = "Y"
            ' A blank key means the screen was not loaded from a draft.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            With objDrafts
                If strKeyID = "" Then
                    strRtnMsg = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, ResultXML, strUsrID, strLogDtTime)
                Else
                    strRtnMsg = .FnUpdateDraft(strUnqID, strKeyID, strDispFld, ResultXML, strUsrID, strLogDtTime)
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
            ' The connection is closed here on the normal path only; on an exception it is left to
            ' the caller's Finally.
            objTxn.FuncCloseConnection(strUnqID)
            Return strRtnMsg
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Turns a stored record into the screen. The first cell of DS's first row holds the XML of a
    ''' full screen dataset, which replaces dsOM. The request's HDU_PK_ID is kept, and for M, U and
    ''' H, FnReturnRecStatusEnt runs. Oprtn is not read; the tag comes from strOPRTN. If DS has no
    ''' table or no row, three empty slots are returned.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Dim ResultDs As DataSet
        Dim strRtn() As String
        Try
            ResultDs = New DataSet
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The key is captured from the request before dsOM is replaced.
            Dim HDUPK As String = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            Dim XMl As String
            strRtn = New String(2) {}
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    XMl = DS.Tables(0).Rows(0).Item(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(XMl, "")
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy
                            ' HDU_PK_ID from the request overwrites the value saved inside the
                            ' stored XML.
                            dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = HDUPK
                            strRtn(0) = "-1"
                            ' For U, the record key used for status is the HDU key itself.
                            If strOPRTN = "U" Then strScrMVal = HDUPK
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If
                            strRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            strRtn(0) = "0"
                            strRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        strRtn(0) = "0"
                        strRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If
            Return strRtn
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Empty TransactionDetails table with string columns. FnBuildFASRecs fills it by index, so it
    ''' must be recreated before each build.
    ''' </summary>
    Private Function FnInitDSForFAS()
        Try
            DsFas = New DataSet
            DsFas.Tables.Add("TransactionDetails")

            With DsFas.Tables(0).Columns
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
    ''' Builds one TransactionDetails row per grid row: voucher type BRVSO, D or C from TxnType,
    ''' both DrAmt and CrAmt copied, and InitFrom "FAS". The rows are returned as attribute-format
    ''' XML for the ledger posting call.
    ''' </summary>
    Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim itmRw As DataRow
        Dim intCounter As Integer
        Dim strAvailDt() As Double
        Try
            Dim strFASHdr As String
            For intCounter = 0 To dsTranDet.Tables(0).Rows.Count - 1
                itmRw = DsFas.Tables("TransactionDetails").NewRow
                DsFas.Tables("TransactionDetails").Rows.Add(itmRw)
                With DsFas.Tables(0).Rows(intCounter)
                    .Item("OprtngBrID") = strBrId
                    .Item("VchType") = "BRVSO"
                    .Item("VchNo") = ""
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intCounter)("PrdID")
                    .Item("GLHeadID") = dsTranDet.Tables(0).Rows(intCounter)("GLHeadId")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intCounter)("AcctID")
                    .Item("AcctBrID") = dsTranDet.Tables(0).Rows(intCounter)("BrID")
                    .Item("ValDt") = dsTranDet.Tables(0).Rows(intCounter)("ValueDt")
                    ' The availability date is the request's business date, not a date from the
                    ' row.
                    .Item("AvalDt") = strBusnsDt
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(intCounter)("TxnType") = "Debit", "D", "C")
                    .Item("DrAmt") = dsTranDet.Tables(0).Rows(intCounter)("DrAmt")
                    .Item("CrAmt") = dsTranDet.Tables(0).Rows(intCounter)("CrAmt")
                    ' Currency is the branch currency strCyId rather than the row's TxnCyID.
                    .Item("CyID") = strCyId
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intCounter)("Narration")
                    .Item("InitFrom") = "FAS"
                    ' Every row takes IsRvrsl from the header.
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0)("IsRvrsl")
                End With
            Next
            strFASHdr = objTTDepr.FnXMLInAttrFrmt(DsFas)
            Return strFASHdr
        Catch
            Throw
        End Try
    End Function

    ''~~~AutoNumberGeneration~~~
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strBranchID As String)

        ' Returns the Value from the first row of GetNextValue for the purpose and branch; it does
        ' not call SetNextValue. With no row, it falls through and returns Nothing.
        Try
            Dim dsSeq As New DataSet
            Dim dsNewSeq As New DataSet
            Dim strNewVal As String
            With objSeqGen
                dsSeq = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBranchID), "")
                If dsSeq.Tables.Count > 0 Then
                    If dsSeq.Tables(0).Rows.Count > 0 Then
                        strNewVal = dsSeq.Tables(0).Rows(0)("Value")
                        FnGenID = strNewVal
                        Exit Function
                    End If
                End If
            End With
            Return FnGenID
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Passes strCurVal to SetNextValue. When Changed is not "0", the returned Value is used;
    ''' otherwise strCurVal is returned.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBranchID As String)
        Try

            Dim dsSetSeq As New DataSet
            Dim strRetVal As String
            Dim strOldVal As String
            Dim dsSeq As New DataSet
            With objSeqGen
                dsSetSeq = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBranchID), "")
                If dsSetSeq.Tables(0).Rows(0)("Changed") <> "0" Then
                    strRetVal = dsSetSeq.Tables(0).Rows(0)("Value")
                Else
                    strRetVal = strCurVal
                End If
            End With
            Return strRetVal
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Reads the next sequence value for strPurpose and branch, then passes it to SetNextValue.
    ''' Changed "1" returns the new Value; anything else returns the value read. For example, a read
    ''' of "17" with Changed "1" and Value "18" returns "18", while Changed "0" returns "17". With
    ''' no row read, it returns Nothing. It uses strUnqID, so an entry point must have set it.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBranchID As String)
        Try

            Dim dsSeq As New DataSet
            Dim dsNewSeq As New DataSet
            Dim strNewVal As String
            Dim strOldVal As String
            With objSeqGen
                dsSeq = objTTDepr.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBranchID), "")
                If dsSeq.Tables.Count > 0 Then
                    If dsSeq.Tables(0).Rows.Count > 0 Then
                        strOldVal = dsSeq.Tables(0).Rows(0)("Value")
                        dsNewSeq = objTTDepr.FnXMLToDS(.SetNextValue(strUnqID, strOldVal, strPurpose, "", strBranchID), "")
                        If dsNewSeq.Tables(0).Rows(0)("Changed") = "1" Then
                            FnSetAutoNum = dsNewSeq.Tables(0).Rows(0)("Value")
                        Else
                            FnSetAutoNum = strOldVal
                        End If
                        Exit Function
                    End If
                End If
            End With
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Sets ItmName on every row of DSet's first table, adding it as a string column if absent. A
    ''' blank ItmVal adds the column but changes no row; for example, APPROVE "" on a new column
    ''' leaves DBNull in each row.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim intRows As Integer
            Dim intRowIdx As Integer
            ' Contains ignores case, so "CRTDBY" matches an existing CrtdBy column.
            If Not DSet.Tables(0).Columns.Contains(ItmName) Then
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If
            For intRowIdx = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(intRowIdx).Item(ItmName) = ItmVal.ToString
                End If
            Next intRowIdx
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds one HeaderDetail row for approval: menu id as ScrID, branch, strIGrp, business date,
    ''' a fixed TxnSrc text, strLogDt and the user. It is returned as XML under NewDataSet.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String
        Try
            Dim newRow As DataRow
            Dim StrNewXML As String
            Dim strRtnMsg() As String
            dsApproval = New DataSet
            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                With .Tables(0).Columns
                    dsApproval.Tables(0).TableName = "HeaderDetail"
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
            End With
            strRtnMsg = New String(2) {}
            newRow = dsApproval.Tables(0).NewRow
            dsApproval.Tables(0).Rows.Add(newRow)
            ' The DataSetName "DETAIL" set above is replaced here before serialization.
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
            StrNewXML = objTTDepr.FnDSToXML(dsApproval)
            Return StrNewXML
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' For N and NC, sets evTASKNAME. strTaskGrp is never assigned, so Nothing &amp; "HideKeyFlds"
    ''' yields "HideKeyFlds". The dataset parameter shadows the field dsOM and is returned
    ''' unchanged.
    ''' </summary>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        Dim strTaskGrp As String
        Try
            Dim strTableName As String = "INT_tMiscTxnDet"
            If strOPRTN = "N" Or strOPRTN = "NC" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", strTaskGrp & "HideKeyFlds")
            End If
            Return dsOM
        Catch ex As Exception
            Throw
        End Try
    End Function


End Class
