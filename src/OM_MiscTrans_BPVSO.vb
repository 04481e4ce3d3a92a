' Serves a miscellaneous-transaction screen. The fetch, save and delete entry points parse the
' incoming XML into the shared dataset dsOM and the collection ColnEntVar, open a connection keyed
' by user, menu and timestamp, and branch on the operation tag. On most paths they return a string
' array with the status in slot 0 ("-1" for success) and the rebuilt message XML in slot 1.
' Confirmation runs FnSetToDB, FnConfirm and FnSetMiscTran, which reset the working datasets and
' then call the header, detail and ledger builders in that order, because each builder reads
' fields the earlier one set. Writes run in one serializable transaction, committed only when the
' final status is "-1".
Imports System.Xml
Imports System.Data.SqlClient
Imports WELNONO.FAS.BL
Imports WELNONO.FAS.DAL
Imports TTDataAccess.FRW
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.BRValidation

''' <summary>
''' One instance holds the state of one request at a time. Every entry point overwrites the shared
''' fields below, and the helpers read those fields instead of their parameters, so calls on the
''' same instance must not overlap.
''' </summary>
Public Class OM_MiscTrans_BPVSO
    Dim objAdds As New DAL_Address
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' The business-layer validator. Its schema and caption are refreshed from this class before
    ''' each use, and it runs the key-field and record validations.
    ''' </summary>
    Dim objBL As New BL_MiscTrans_BPVSO
    Dim objDAL As New DAL_MiscTrans_BPVSO
    ''' <summary>
    ''' Instruction-ledger poster. Its caption is set from this class just before each
    ''' FnInsertInstLdgrEntry call in FnSetMiscTran.
    ''' </summary>
    Dim objILP As New clsInstLdgrPosting


    ''' <summary>
    ''' Connection and transaction registry. Every create, begin, commit, rollback and close call in
    ''' this class passes strUnqID as the key, so all steps of one request share one connection.
    ''' </summary>
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    ''' <summary>
    ''' FuncGetXMLString fills ColnEntVar, dsOM and StrErrMsg from a message. FuncSetXMLString does
    ''' the reverse and carries the accumulated StrErrMsg entries back to the screen.
    ''' </summary>
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Sequence source behind FnSetAutoNum, FnGenID and FnSetID. Group ids, TxnIDs and BRDIDs are
    ''' drawn through it.
    ''' </summary>
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' Store of records awaiting authorization, addressed by menu id and the screen key strScrMVal
    ''' or by HDU_PK_ID.
    ''' </summary>
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' Draft store addressed by HDU_PK_ID, used for the NF and GF saves and the G reload.
    ''' </summary>
    Dim objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objbr As New WELNONO.BRValidation.ClsBRValidation

    Dim objViewReport As New WELNONO.OM_Reports.Report
    Dim objReports As New WELNONO.DAL_Reports.DAL_Report
    ''' <summary>
    ''' The parsed screen message. The code reads its TBLCONTROL, TBLCONTROLDEF, INT_tMiscTxnHdr and
    ''' INT_tMiscTxnDet tables at row 0. It is refilled by nearly every method, and FnChkRtnDS
    ''' replaces it wholesale.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' Session entity variables, read with FnRtnEntColValue and written with FnChngEntColValues.
    ''' They travel back to the screen inside the rebuilt message.
    ''' </summary>
    Dim ColnEntVar(), ColnEntVar1() As Collection
    ''' <summary>
    ''' Starts as "en-US". Only Fnprint overwrites it, from the browser language, and the new value
    ''' then stays for later calls on this instance.
    ''' </summary>
    Dim strLang As String = "en-US"
    ''' <summary>
    ''' strTxnFlg becomes "Y" once a transaction is begun, so Catch blocks roll back only what was
    ''' started. strKeyID holds HDU_PK_ID, the draft or pending-record key.
    ''' </summary>
    Dim strTxnFlg, strKeyID, strConn, StrErrMsg, XMLSchema, strMsgs As String
    ''' <summary>
    ''' strUnqID is the user, menu and timestamp concatenation, used as the connection and
    ''' transaction key. strTNameHdr is always "INT_tMiscTxnHdr" once an entry point has run.
    ''' </summary>
    Dim strScrID, strUsrID, strOPRTN, strMnuID, strOptnTypeID, strLogDt, strLogDtTime, strUnqID, strTNameHdr As String
    Dim strTNameDet, strBrId, strOprBrID, strDispFld, strCyId As String
    ''' <summary>
    ''' TransactionDetails dataset recreated by FnInitDSForFAS and filled by FnBuildFASRecs.
    ''' </summary>
    Dim DsFas As New DataSet
    Dim strXML, XMLCaption As String
    Dim xmlDoc As New Xml.XmlDocument
    Dim strTxnId, StrVchId As String
    ''' <summary>
    ''' strIGrp is the instruction group id set by FnBuildMiscTxnHdrDS: a new sequence value for NC
    ''' and GC, the existing FASTxnID otherwise. The ledger builders and FnSetMiscTran read it
    ''' afterwards.
    ''' </summary>
    Dim strIGrp, strBusnsDt As String
    ''' <summary>
    ''' Ledger working sets holding at most one HeaderLdgr row and one DetailLdgr row at a time
    ''' while the ledger XML is built.
    ''' </summary>
    Dim dsOwnHdr, dsOwnDet As DataSet
    ''' <summary>
    ''' Working datasets for the header, detail, FAS detail and approval XML. Each is recreated by
    ''' its initializer before it is filled.
    ''' </summary>
    Dim dsMiscHdr, dsMiscDet, dsFasDet, dsApproval As DataSet
    ''' <summary>
    ''' The highest line serial found before new serials are handed out. It is set by
    ''' FnBuildMiscTxnDetDS and read by FnBuildHdrDS.
    ''' </summary>
    Dim intFinVal As Integer
    ''' <summary>
    ''' Screen key "IBTNo|FASTxnID|BusnDt" identifying a record in the pending-authorization and
    ''' draft stores. For tag U, FnChkRtnDS replaces it with the HDU_PK_ID.
    ''' </summary>
    Dim strScrMVal As String = ""
    ''' <summary>
    ''' The schema handed to every FuncGetXMLString call and copied to the business-layer object
    ''' before validation.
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
    ''' The caption copied to the validator and to the ledger poster before they run.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return XMLCaption
        End Get
        Set(ByVal value As String)
            XMLCaption = value
        End Set
    End Property
    ''' <summary>
    ''' When a parent menu id is set, FnSetUnAuthorize also files a pending record for the parent
    ''' menu holding ParentXML, ahead of this screen's own record.
    ''' </summary>
    Private _ParentScrId, _ParentMnuId, _ParentXML As String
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
    ''' Fetch entry point for "N" (new entry) and the view-type tags V, M, H, G and U. For "N" it
    ''' prefills the first detail line from the menu's default GL head and, when an IBT number is
    ''' given, loads that transfer's lines into the grid XML. The other tags go through FnView. The
    ''' connection opened here is closed in Finally on every path.
    ''' </summary>
    Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try

            Dim StrResponse(2) As String
            Dim StrResult(2), StrArr(2) As String
            Dim dsTrans As New DataSet
            ' Parsing refills the shared dsOM, ColnEntVar and StrErrMsg. The session values read
            ' below stay on the instance and are used by the helpers this call reaches.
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
            ' No separator is used: user "U1", menu "M9" and timestamp "T" give "U1M9T". The same
            ' value must reach every objTxn and DAL call of this request so that they share one
            ' connection.
            strUnqID = strUsrID & strMnuID & strLogDtTime

            strConn = objBConfg.GetCnStr

            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = Me.XMLCaption
            objBL.ScrXmlSchema = Me.XMLSchema
            ' A blank IBT number is stored as "0", so later tests only need to compare against
            ' "0". FnLSASMSG, FnSetToDB and FnFetchDetls repeat this normalization.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
            End If
            Select Case strOPRTN
                Case "N"
                    ' A new entry starts with FASTxnID "0". The real group id is assigned only at
                    ' confirmation, by FnBuildMiscTxnHdrDS. The task name set next tells the
                    ' screen which fields to hide.
                    dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") = "0"
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds")
                    ' The header's cash amount is copied into the control row's credit amount
                    ' before the default head is looked up.
                    dsOM.Tables("TBLCONTROL").Rows(0)("CrAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("cashamt")
                    ' FnGetGLHead_BVP returns "-1" and an XML row set when the menu has a default
                    ' head. Its first row fills the first detail line's transaction type, product,
                    ' GL head, option type and account. Any other status leaves the detail as
                    ' received and reports "0".
                    StrResult = objDAL.FnGetGLHead_BVP(strUnqID, strMnuID)
                    If StrResult(0) = "-1" Then
                        dsTrans = objTTDepr.FnXMLToDS(StrResult(1), "")
                        dsTrans.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("TxnType") = dsTrans.Tables("ITEMDET").Rows(0)("TxnType")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("PrdID") = dsTrans.Tables("ITEMDET").Rows(0)("PrdID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("GlHeadID") = dsTrans.Tables("ITEMDET").Rows(0)("GlHeadID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("OptnTypeID") = dsTrans.Tables("ITEMDET").Rows(0)("OptiontypeId")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("AcctID") = dsTrans.Tables("ITEMDET").Rows(0)("AcctID")
                        StrResponse(0) = "-1"
                        StrResponse(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        StrResponse(0) = "0"
                        StrResponse(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                    ' When an IBT number is present, the result built above is replaced. Key
                    ' fields are validated against the original request XML, and on success the
                    ' lines of that transfer for the header's business date are loaded. If
                    ' validation fails, its own response is returned as it came.
                    If dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") <> "0" Then
                        StrResponse = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                        If StrResponse(0) = "-1" Then
                            Dim strIBTNo, strBusnDt As String
                            strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")
                            strBusnDt = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                            With objDAL
                                StrArr = .FnIBTMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strIBTNo, strBusnDt)
                                If StrArr(0) = "-1" Then
                                    dsTrans = objTTDepr.FnXMLToDS(StrArr(1), "")
                                    dsTrans.Tables(0).TableName = "ITEMDET"
                                    ' The header-level FASTxnID and BusnDt columns are dropped
                                    ' from each line. The lines are then stored as
                                    ' attribute-format XML in TranDet_GrdXml, the field
                                    ' FnSetMiscTran later reads back as the grid.
                                    dsTrans.Tables(0).Columns.Remove("FASTxnID")
                                    dsTrans.Tables(0).Columns.Remove("BusnDt")
                                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsTrans)
                                    StrResponse(0) = "-1"
                                    StrResponse(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                                Else
                                    StrResponse(0) = "0"
                                    StrResponse(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                End If
                            End With
                        End If

                    Else
                        ' Without an IBT number, the "N" path ends with "-1" even when no default
                        ' GL head was found above.
                        StrResponse(0) = "-1"
                        StrResponse(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                ' These tags rely on strOPRTN and strUnqID set above, because FnView and its
                ' helpers read the fields rather than the message.
                Case "V", "M", "H", "G", "U"
                    StrResponse = Me.FnView(XMLStr)
            End Select
            ' A successful response is parsed back, so dsOM and the entity variables reflect what
            ' the helpers produced before the final message is rebuilt. A tag matching no case
            ' leaves slot 0 empty, which skips this block and returns the array with no message.
            If StrResponse(0) = "-1" Then
                objXMLMsg.FuncGetXMLString(StrResponse(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                If strOPRTN <> "N" Then
                    Dim ds As New DataSet
                    ' FnFetchRecStat is keyed by the header FASTxnID and the session branch and
                    ' business date. Its first row supplies SendToEdit, LstModBy and LstModDt. A
                    ' non-"-1" status leaves the entity variables untouched.
                    StrArr = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strBrId, strBusnsDt)
                    If StrArr(0) = "-1" Then
                        ds = objTTDepr.FnXMLToDS(StrArr(1), "")
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", ds.Tables(0).Rows(0)("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", ds.Tables(0).Rows(0)("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", ds.Tables(0).Rows(0)("LstModDt"))
                    End If
                End If
                StrResponse(0) = "-1"
                StrResponse(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            End If
            Return StrResponse
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Accepts the same confirm, draft and print tags as FnSetToDB. For NC, MC, A, GC and R it only
    ''' looks up a reference through FnFetchASLSRefNo and writes nothing: slot 0 holds that lookup's
    ''' return value and slot 1 the header FASTxnID, not message XML. NF and GF save a draft and P
    ''' prints, through the same calls FnSetToDB makes.
    ''' </summary>
    Public Function FnLSASMSG(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try

            Dim StrResponse(2) As String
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
            objBL.ScrXmlCaption = Me.XMLCaption
            objBL.ScrXmlSchema = Me.XMLSchema
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
            End If
            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"

                    ' The lookup's return value is passed through as the status, so callers
                    ' receive whatever FnFetchASLSRefNo returns rather than only "-1" or "0".
                    StrResponse(0) = objDAL.FnFetchASLSRefNo(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID").ToString, strOprBrID, strBusnsDt)
                    StrResponse(1) = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID").ToString

                Case "NF", "GF"
                    StrResponse = FnSetDraft(XMLStr)
                Case "P"
                    StrResponse = Me.Fnprint(XMLStr, AllowOverride)

            End Select
            Return StrResponse
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Save entry point. It routes NC, MC, A, GC and R through FnConfirm, NF and GF to FnSetDraft,
    ''' and P to Fnprint. Those helpers read the fields set here, such as strUnqID, strOprBrID,
    ''' strBusnsDt and strMnuID, so this setup must run first. Any other tag returns an array whose
    ''' slots are all empty.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try

            Dim StrResponse(2) As String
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
            objBL.ScrXmlCaption = Me.XMLCaption
            objBL.ScrXmlSchema = Me.XMLSchema
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
            End If
            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    StrResponse = FnConfirm(XMLStr, AllowOverride)
                Case "NF", "GF"
                    StrResponse = FnSetDraft(XMLStr)
                Case "P"
                    StrResponse = Me.Fnprint(XMLStr, AllowOverride)
            End Select
            Return StrResponse
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Delete entry point; only tag "D" acts. A serializable transaction starts before the checks,
    ''' so the pending-record, master and ledger deletions commit or roll back together. If
    ''' FnMiscTxnApprvdChk returns "-1", pending records, master rows and instruction-ledger entries
    ''' are removed. Otherwise, if FnMiscTxnSendToEditChk returns "-1", only pending records and
    ''' master rows go. If neither does, V099 is added and nothing is deleted.
    ''' </summary>
    Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim StrResponse(2) As String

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
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Serializable)
            objBL.ScrXmlCaption = Me.XMLCaption
            objBL.ScrXmlSchema = Me.XMLSchema
            ' Example: IBT "0" and transaction "125" give "0|125|" followed by the business date.
            ' Pending records are deleted by this exact string, so the format must match the one
            ' built when the record was saved.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""
            Select Case strOPRTN
                Case "D"
                    ' The check's return value becomes the status directly. "-1" selects the
                    ' branch that also removes the instruction-ledger entries.
                    StrResponse(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strOprBrID, strBusnsDt)
                    If StrResponse(0) = "-1" Then
                        StrResponse = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If StrResponse(0) = "-1" Then
                            StrResponse = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                            If StrResponse(0) = "-1" Then
                                ' FASTxnID is converted with CInt, so a non-numeric id raises an
                                ' exception. The Catch block then rolls back the whole deletion.
                                StrResponse = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, CInt(dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")), "", "Y")
                                If StrResponse(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                    StrResponse(1) = StrErrMsg
                                Else
                                    ' A failed ledger deletion puts its error text into the
                                    ' message and forces status "0". The master and pending-record
                                    ' deletions above are then rolled back too.
                                    StrErrMsg = StrResponse(1)
                                    StrResponse(0) = "0"
                                End If
                            End If
                        End If
                    Else
                        StrResponse(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strOprBrID, strBusnsDt)
                        If StrResponse(0) = "-1" Then
                            StrResponse = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If StrResponse(0) = "-1" Then
                                StrResponse = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                                If StrResponse(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                Else
                                    StrErrMsg = StrResponse(1)
                                    StrResponse(0) = "0"


                                End If
                            End If
                        Else
                            ' The status keeps the check's non-"-1" value, so the transaction is
                            ' rolled back below even though nothing was changed.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"), "")
                        End If
                    End If
                    If StrResponse(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
            End Select

            ' Slot 1 is always rebuilt from dsOM and the accumulated messages, so any text placed
            ' there above is replaced by the full message XML.
            StrResponse(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return StrResponse
        Catch ex As Exception
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Handles screen events without looking at Ctrl or EventName. It re-parses the message,
    ''' applies FnSetTaskGrp for the current tag, and returns "-1" with the rebuilt XML. No
    ''' connection is opened.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim StrResponse(2), StrResult(2) As String
            Dim dsData As New DataSet
            StrResponse(0) = "-1"
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            dsOM = FnSetTaskGrp(dsOM)

            StrResponse(0) = "-1"
            StrResponse(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return StrResponse


        Catch ex As Exception
            Throw
        Finally

        End Try

    End Function
    ''' <summary>
    ''' Prepares a blank screen with no database access. It replaces dsOM and seeds the first detail
    ''' line's branch, currency and value date, the header business date, and the control row's
    ''' operating branch from session entity variables. The value date and the business date both
    ''' take evBusnsDt.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try

            Dim StrResponse(2) As String
            Dim dsData As DataSet
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("TxnCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("ValueDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            StrResponse(0) = "-1"
            StrResponse(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return StrResponse
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Returns list-box items as dataset XML. The Select on purpose takes no action, so purpose
    ''' goes straight to the shared list lookup with empty name and item collections. dsOM is
    ''' replaced by the lookup result.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Try
            Dim CtlName As New Collection
            Dim lstItem As New Collection
            Dim dsTmp As DataSet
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
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, lstItem, CtlName)
            Return objTTDepr.FnDSToXML(dsOM)
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Record validation runs only for NC, MC and GC; for A and R slot 0 keeps its "-1" start
    ''' value. Only a validation status of exactly "0" stops the save, so any other value lets
    ''' FnSetMiscTran run. When validation stops the save, its own response goes back to the caller.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim StrResponse(2) As String
            StrResponse(0) = "-1"
            If (strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC") Then
                StrResponse = objBL.FnRecordValdtion(strUnqID, XMLStr)
            End If
            If StrResponse(0) <> "0" Then
                If (strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Or strOPRTN = "A" Or strOPRTN = "R") Then
                    StrResponse = FnSetMiscTran(XMLStr, AllowOverride)
                End If
            End If
            Return StrResponse
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Performs the new, modify, approve and reject writes. It copies the header, stamps approval
    ''' and audit columns for the tag, and builds the FAS, header, detail and ledger XML. Inside one
    ''' serializable transaction it then calls the DAL and the ledger poster and manages pending
    ''' authorization records. It commits only when the final status is "-1" and returns "-1" or "0"
    ''' with the message XML.
    ''' </summary>
    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean)
        Try
            strTxnFlg = "N"
            Dim strFASHdr As String
            Dim dsTxnMst, dsGrd, dsTranDet As DataSet
            Dim StrResponse(2), strResult(), strArrVal(2) As String
            Dim strDelXml, strLdgrDelXML, strApprvDelXML, strMsgCode, strFASDet, strUnqTxnId, strRefTxnId As String
            Dim blnAgri As Boolean
            Dim StrCrtdUserId As String
            dsTxnMst = New DataSet
            dsGrd = New DataSet
            strArrVal = New String(2) {}
            strResult = New String(2) {}
            Dim strBoId, strRecModStatus As String
            strFASHdr = ""
            strFASDet = ""
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' For GC this key identifies the draft that is deleted after a successful insert.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strTxnId = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            StrVchId = ""
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""
            ' The copy keeps only the header after the detail, control and task tables are
            ' removed. The builders read FASTxnID, BusnDt, IsRvrsl and the stamps from its first
            ' table at row 0, and FnAssignToDS writes its stamps into that same table.
            dsTxnMst = dsOM.Copy
            ' The grid rows, parsed from TranDet_GrdXml, form the dsTranDet that every builder
            ' iterates, one row per line.
            dsGrd = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml"), "")
            dsTxnMst.Tables.Remove("INT_tMiscTxnDet")
            dsTxnMst.Tables.Remove("TBLCONTROLDEF")
            dsTxnMst.Tables.Remove("TBLCONTROL")
            dsTxnMst.Tables.Remove("TBLOMTASK")

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' A FnChkApprv result of "0" means no authorization is needed. The record is
                ' stamped approved by "Auto" and FAS records are built. Any other value leaves the
                ' record awaiting approval with no FAS records, so strFASHdr and strFASDet stay
                ' "".
                StrResponse = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If StrResponse(0) = "0" Then
                    FnAssignToDS(dsTxnMst, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsTxnMst, "LSTAPPRVDDT", strLogDtTime)
                    FnAssignToDS(dsTxnMst, "APPROVE", "Y")
                    FnAssignToDS(dsTxnMst, "REJECT", "N")
                    FnAssignToDS(dsTxnMst, "SENDTOEDIT", "N")
                    ' Each initializer must precede its builder, because the builders append rows
                    ' to the dataset the initializer creates.
                    FnInitDSForFAS()
                    strFASHdr = FnBuildFASRecs(dsTxnMst, dsGrd)
                    FnInitFASDS()
                    strFASDet = FnBuildFASDet(dsTxnMst, dsGrd)
                Else
                    ' FnAssignToDS skips empty values, so these two calls only make sure the
                    ' columns exist. Any approver values already present in the header copy
                    ' remain.
                    FnAssignToDS(dsTxnMst, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsTxnMst, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsTxnMst, "APPROVE", "N")
                    FnAssignToDS(dsTxnMst, "REJECT", "N")
                    FnAssignToDS(dsTxnMst, "SENDTOEDIT", "Y")
                End If
                FnAssignToDS(dsTxnMst, "CRTDBY", strUsrID)
                FnAssignToDS(dsTxnMst, "CRTDDT", strLogDtTime)
            ElseIf strOPRTN = "MC" Then
                ' A modification resets approval: Approve becomes "N" and SendToEdit "Y", with the
                ' editor and time stored as the last-modified stamps.
                FnAssignToDS(dsTxnMst, "LSTMODBY", strUsrID)
                FnAssignToDS(dsTxnMst, "LSTMODDT", strLogDtTime)
                FnAssignToDS(dsTxnMst, "APPROVE", "N")
                FnAssignToDS(dsTxnMst, "REJECT", "N")
                FnAssignToDS(dsTxnMst, "SENDTOEDIT", "Y")
            ElseIf strOPRTN = "A" Then
                ' Approval stamps the approving user and time and builds the FAS records, so
                ' postings can accompany the approval.
                FnAssignToDS(dsTxnMst, "APPROVE", "Y")
                FnAssignToDS(dsTxnMst, "REJECT", "N")
                FnAssignToDS(dsTxnMst, "SENDTOEDIT", "N")
                FnAssignToDS(dsTxnMst, "LSTAPPRVDBY", strUsrID)
                FnAssignToDS(dsTxnMst, "LSTAPPRVDDT", strLogDtTime)
                FnInitDSForFAS()
                strFASHdr = FnBuildFASRecs(dsTxnMst, dsGrd)
                FnInitFASDS()
                strFASDet = FnBuildFASDet(dsTxnMst, dsGrd)
            End If

            ' The working datasets are recreated and then filled in a fixed order. The header
            ' builder sets strIGrp, and the detail builder assigns serials and TxnIDs and sets
            ' intFinVal. The ledger builder reads dsMiscDet rows, intFinVal and strIGrp by row
            ' index, so it cannot run before the other two.
            FnInitializesDS()
            Dim strMiscDet, strLdgrXML, strMiscHdr As String
            strMiscHdr = FnBuildMiscTxnHdrDS(dsTxnMst, dsGrd)
            strMiscDet = FnBuildMiscTxnDetDS(dsTxnMst, dsGrd)
            strLdgrXML = FnBuildHdrDS(dsTxnMst, dsGrd)
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' The builders' sequence calls happen before this point, while no transaction is
                ' yet open on the key.
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Serializable)
                strTxnFlg = "Y"
                strArrVal = objDAL.FnInsertMiscTran(strUnqID, strMiscHdr, strMiscDet, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)
                ' After a successful insert, the new group id becomes the screen's FASTxnID and
                ' part of strScrMVal, and every grid row is marked "U". The grid, now carrying its
                ' serials and TxnIDs, is written back to TranDet_GrdXml, so the returned screen
                ' shows the saved record. P023 takes the group id as its parameter.
                If strArrVal(0) = "-1" Then
                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & strIGrp & "|" & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                    dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") = strIGrp
                    FnAssignToDS(dsGrd, "GrdRecStatus", "U")
                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsGrd)
                    StrErrMsg = strArrVal(1)
                    strMsgs = clsXMLMessage.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs, "")
                    objILP.ScrXmlCaption = Me.XMLCaption
                    ' The ledger poster receives the ledger blocks, no delete blocks, and the FAS
                    ' XML, which is empty when approval is pending.
                    strArrVal = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    ' A GC save also deletes its draft. A "0" from the draft deletion adds P027
                    ' and leaves status "0", which rolls back the whole save. Otherwise the
                    ' message slot is set to the collected messages.
                    If strOPRTN = "GC" And strArrVal(0) = "-1" Then
                        strArrVal = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        If strArrVal(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")

                        Else
                            strArrVal(1) = StrErrMsg
                        End If
                    ElseIf strArrVal(0) <> "-1" Then
                        StrErrMsg = strArrVal(1)
                    End If
                Else
                    StrErrMsg = strArrVal(1)
                End If
            ElseIf strOPRTN = "MC" Then
                ' TranDet_DelRows holds the removed grid rows as bare row elements. They are
                ' wrapped in NewDataSet so they can be parsed, and FnBuildDelXMl turns the same
                ' rows into "WH" ledger blocks. An empty value means no row was removed.
                If dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows") = "" Then
                    strDelXml = ""
                    strLdgrDelXML = ""
                Else
                    strDelXml = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows") & "</NewDataSet>"
                    strLdgrDelXML = FnBuildDelXMl(dsTxnMst, objTTDepr.FnXMLToDS(strDelXml, ""))
                End If
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Serializable)
                strTxnFlg = "Y"

                ' The DAL receives the deleted-rows XML along with the rebuilt header and lines.
                ' The ledger poster then gets both the new ledger blocks and the delete blocks.
                strArrVal = objDAL.FnModifyMiscTran(strUnqID, strMiscHdr, strMiscDet, strDelXml, strMnuID, strOPRTN, strLang, Xmlstr)
                If strArrVal(0) = "-1" Then
                    StrErrMsg = strArrVal(1)
                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsGrd)

                    objILP.ScrXmlCaption = Me.XMLCaption
                    strArrVal = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, strLdgrDelXML, strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    If strArrVal(0) <> "-1" Then
                        StrErrMsg = strArrVal(1)
                    End If

                Else
                    StrErrMsg = strArrVal(1)
                End If


            ElseIf strOPRTN = "R" Then
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Serializable)
                strTxnFlg = "Y"
                ' Reject first clears the pending record found by strScrMVal, and the master is
                ' updated only on "-1". If FnReject fails, strArrVal keeps its empty first slot,
                ' which is not "-1", so the transaction rolls back with no message added.
                strResult = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If strResult(0) = "-1" Then
                    strArrVal = objDAL.FnRejectMiscTran(strUnqID, strMiscHdr, strMiscDet, "", strMnuID, strOPRTN, strLang, Xmlstr)
                    StrErrMsg = strArrVal(1)
                End If

            ElseIf strOPRTN = "A" Then
                strMsgs = ""
                strApprvDelXML = ""
                With objUnAuth
                    objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Serializable)
                    strTxnFlg = "Y"
                    ' FnApprove's status chooses the path. "1" approves the master, posts the
                    ' ledger and deletes the pending record. "2" adds P014 and is forced to "-1",
                    ' so the transaction commits. "3", "4" and "5" add P007, V040 or P008 and roll
                    ' back.
                    strArrVal = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)
                    If strArrVal(0) = "1" Then
                        strArrVal = objDAL.FnApproveMiscTran(strUnqID, strMiscHdr, strMiscDet, strApprvDelXML, strMnuID, strOPRTN, strLang, Xmlstr)
                        If strArrVal(0) = "-1" Then
                            StrErrMsg = strArrVal(1)
                            objILP.ScrXmlCaption = Me.XMLCaption
                            strArrVal = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                        End If
                        If strArrVal(0) = "-1" Then
                            strMsgs = ""
                            ' A third slot other than "0" from the ledger poster becomes the
                            ' parameter of P042, which is appended after the status message.
                            If strArrVal(2) <> "0" Then
                                strMsgs = clsXMLMessage.FnAssgnMsgParam(strArrVal(2).ToString, objTTDepr.FNReadResource("P042", strLang, "MSG"))
                            End If
                            ' The pending record is deleted last, and its status becomes the final
                            ' status. A failure here adds E002 and rolls back the approval and the
                            ' postings.
                            strArrVal = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                            If strArrVal(0) = "-1" Then
                                strMsgCode = "P003"
                            Else
                                strMsgCode = "E002"
                            End If
                        Else
                            StrErrMsg = strArrVal(1)
                        End If
                    ElseIf strArrVal(0) = "2" Then
                        strMsgCode = "P014"
                        strArrVal(0) = "-1"
                    ElseIf strArrVal(0) = "3" Then
                        strMsgCode = "P007"
                    ElseIf strArrVal(0) = "4" Then
                        strMsgCode = "V040"
                    ElseIf strArrVal(0) = "5" Then
                        strMsgCode = "P008"
                    End If
                End With
                ' In VB an unassigned strMsgCode compares equal to "". When FnApprove returns "1"
                ' but the DAL or ledger step fails, no status message is added here and the
                ' error text from that step is kept.
                If strMsgCode <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgCode, "PROCESS", objTTDepr.FNReadResource(strMsgCode, strLang, "MSG"), "")
                    If strMsgs <> "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                    End If
                End If
            End If

            ' After a successful new or modified save, FnChkApprv decides whether a pending
            ' authorization record is written. On "-1" the full message XML is filed through
            ' FnSetUnAuthorize, and a "0" from it adds E002 and rolls back. When no authorization
            ' is needed, the status is reset to "-1" so the save commits.
            If strArrVal(0) = "-1" And (strOPRTN = "NC" Or strOPRTN = "GC" Or strOPRTN = "MC") Then
                strArrVal = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strArrVal(0) = "-1" Then
                    strArrVal = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)
                    If strArrVal(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    strArrVal(0) = "-1"
                End If
            End If

            ' R and A also end here, with their status taken from the reject or approve branch
            ' above.
            If strArrVal(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)

                strResult(0) = "-1"
                strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                strResult(0) = "0"
                strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strResult
        Catch ex As Exception
            ' Exceptions raised by the builders occur before any transaction is begun, which is
            ' why the flag is checked.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the single-row MiscTxnHdr XML. For NC and GC the group id comes from the "IGRP"
    ''' sequence of the session branch; for MC, A and R the header's FASTxnID is reused. strIGrp,
    ''' set here, becomes both InsGrpID and FASTxnID of the row.
    ''' </summary>
    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim dr As DataRow
            Dim dsTmp, dsFetchTxn As New DataSet
            Dim strMiscHdr As String
            dr = dsMiscHdr.Tables("MiscTxnHdr").NewRow
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(dr)

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strTxnId = ""
                strIGrp = FnSetAutoNum("IGRP", strBrId)
            ElseIf strOPRTN = "MC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                dsFetchTxn = objDAL.FnFetchKeyDet(strUnqID, dsTranMst.Tables(0).Rows(0)("FASTxnID"))
                strTxnId = ""
                strIGrp = dsTranMst.Tables(0).Rows(0)("FASTxnID")
            End If


            With dsMiscHdr.Tables(0).Rows(0)
                .Item("OprBrID") = strBrId
                .Item("IBTNo") = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")
                .Item("InsGrpID") = strIGrp
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                .Item("TXTtrBrID") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TXTtrBrID")
                .Item("TXTTrnACNo") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TXTTrnACNo")
                .Item("TXTCHQSlNo") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TXTCHQSlNo")
                .Item("TXTCHQNo") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TXTCHQNo")
                .Item("TTDCHQDt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TTDCHQDt")
                .Item("TXTInFavour") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TXTInFavour")
                .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0)("IsRvrsl")
                .Item("JVNo") = ""
                .Item("FASTxnID") = strIGrp
                .Item("TxnID") = ""
                ' Which audit columns are written depends on the tag. NC and GC copy creation and
                ' approval stamps and mark the row "I". MC copies modification stamps and marks it
                ' "U". A copies approval stamps, and R sets only Reject to "Y". Columns not
                ' written stay unset.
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
            strMiscHdr = objTTDepr.FnXMLInAttrFrmt(dsMiscHdr)
            Return strMiscHdr
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds one MiscTxnDet row per grid line. Rows are added in grid order, so row index
    ''' intRow matches between dsMiscDet and the grid.
    ''' </summary>
    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try

            Dim drMiscDet As DataRow
            Dim strMiscDet, strPrdType As String
            Dim dsOprId, dsBusnsDetls, dsDelRows As New DataSet
            Dim intMaxSlNo, intRow, lnI As Integer
            Dim strPrdID, strGLHeadID, strOprId, strOptn, strTxnType, strOptnTyp As String
            intMaxSlNo = 0
            ' Before new lines are numbered, intMaxSlNo becomes the highest TxnInsGrpSlNo among
            ' the grid rows and the deleted rows. New lines then number upward from there, so
            ' a number held by a deleted line is never given out again. Example: grid serials
            ' 1, 3 and blank, plus deleted serial 4, give intMaxSlNo 4, and the blank line gets 5.
            For intRow = 0 To dsTranDet.Tables(0).Rows.Count - 1
                If Trim(dsTranDet.Tables(0).Rows(intRow)("TxnInsGrpSlNo")) <> "" Then
                    If CInt(dsTranDet.Tables(0).Rows(intRow)("TxnInsGrpSlNo")) > intMaxSlNo Then
                        intMaxSlNo = dsTranDet.Tables(0).Rows(intRow)("TxnInsGrpSlNo")
                    End If
                End If
            Next
            lnI = 0
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows")) <> "" Then
                dsDelRows = objTTDepr.FnXMLToDS("<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows") & "</NewDataSet>", "")
                For intRow = 0 To dsDelRows.Tables(0).Rows.Count - 1
                    If CInt(dsDelRows.Tables(0).Rows(intRow)("TxnInsGrpSlNo")) > intMaxSlNo Then
                        intMaxSlNo = dsDelRows.Tables(0).Rows(intRow)("TxnInsGrpSlNo")

                    End If
                Next
            End If
            ' Recorded before any new serial is handed out, so FnBuildHdrDS can count from the
            ' same starting point.
            intFinVal = intMaxSlNo
            For intRow = 0 To dsTranDet.Tables(0).Rows.Count - 1

                drMiscDet = dsMiscDet.Tables("MiscTxnDet").NewRow

                dsMiscDet.Tables("MiscTxnDet").Rows.Add(drMiscDet)
                strPrdID = dsTranDet.Tables(0).Rows(intRow)("PrdID")
                strGLHeadID = dsTranDet.Tables(0).Rows(intRow)("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(intRow)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intRow)("OptnTypeID")
                ' BOID is looked at only on the first line. When present, it becomes the operation
                ' id and the credit lookup serves only for the product type. Every other line, and
                ' a first line without BOID, takes the operation id from the credit or debit
                ' lookup chosen by TxnType.
                If intRow = 0 Then
                    If Trim(dsTranDet.Tables(0).Rows(intRow)("BOID")) <> "" Then
                        strOprId = dsTranDet.Tables(0).Rows(intRow)("BOID")
                        dsOprId = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                    Else
                        If dsTranDet.Tables(0).Rows(intRow)("TxnType") = "Credit" Then
                            dsOprId = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                            strOprId = dsOprId.Tables(0).Rows(0)("OprtnId")
                        Else
                            dsOprId = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
                            strOprId = dsOprId.Tables(0).Rows(0)("OprtnId")
                        End If
                    End If
                Else
                    If dsTranDet.Tables(0).Rows(intRow)("TxnType") = "Credit" Then
                        dsOprId = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                        strOprId = dsOprId.Tables(0).Rows(0)("OprtnId")
                    Else
                        dsOprId = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
                        strOprId = dsOprId.Tables(0).Rows(0)("OprtnId")
                    End If
                End If
                ' The product type in the lookup's second table names the sequence for new TxnIDs:
                ' product type "X" draws from the "XTXN" sequence of the session branch.
                strPrdType = dsOprId.Tables(1).Rows(0)("PrdType")
                ' The lookup uses the product, GL head, side ("D" for "Debit", otherwise "C"),
                ' operation id and option type. Its first row supplies OptnType and OptnId.
                dsBusnsDetls = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGLHeadID, IIf(strTxnType = "Debit", "D", "C"), strOprId, strOptnTypeID)
                With dsMiscDet.Tables(0).Rows(intRow)
                    ' A new serial is written both to the line and back into the grid row, and a
                    ' new TxnID likewise into the grid's TxnIDHdr. The saved grid XML and the
                    ' ledger builder therefore see the same numbers.
                    If Trim(dsTranDet.Tables(0).Rows(intRow)("TxnInsGrpSlNo")) = "" Then
                        .Item("TxnInsGrpSlNo") = intMaxSlNo + 1
                        dsTranDet.Tables(0).Rows(intRow)("TxnInsGrpSlNo") = intMaxSlNo + 1
                        intMaxSlNo = intMaxSlNo + 1
                    Else
                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(intRow)("TxnInsGrpSlNo")
                    End If
                    If Trim(dsTranDet.Tables(0).Rows(intRow)("TxnIDHdr")) = "" Then
                        dsTranDet.Tables(0).Rows(intRow)("TxnIDHdr") = FnSetAutoNum(strPrdType & "TXN", strBrId)
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(intRow)("TxnIDHdr")
                    Else
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(intRow)("TxnIDHdr")
                    End If
                    .Item("BrId") = dsTranDet.Tables(0).Rows(intRow)("BrID")
                    .Item("PrdId") = dsTranDet.Tables(0).Rows(intRow)("PrdID")
                    .Item("AcctId") = dsTranDet.Tables(0).Rows(intRow)("AcctID")
                    .Item("GlHeadId") = dsTranDet.Tables(0).Rows(intRow)("GlHeadID")
                    ' Any TxnType other than "Credit" is posted as the debit operation. TxnType
                    ' and TxnAmt test for "Debit" instead. For example, a "Debit" line with DrAmt
                    ' 500 and CrAmt 0 gives TxnType "D" and TxnAmt 500.
                    If dsTranDet.Tables(0).Rows(intRow)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                    Else
                        .Item("OprType") = "MISCTRANDR"
                    End If
                    .Item("OprID") = strOprId
                    .Item("OptnType") = dsBusnsDetls.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intRow)("OptnTypeID")
                    .Item("OptnID") = dsBusnsDetls.Tables(0).Rows(0)("OptnId")
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(intRow)("TxnType") = "Debit", "D", "C")
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(intRow)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intRow)("DrAmt"), dsTranDet.Tables(0).Rows(intRow)("CrAmt"))
                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(intRow)("TxnCyID")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(intRow)("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intRow)("Narration")
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    ' NC lines are all marked "NI". For the other tags, the grid's own status
                    ' passes through unchanged.
                    If strOPRTN = "NC" Then
                        .Item("GrdRecStatus") = "NI"
                    Else
                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(intRow)("GrdRecStatus")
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
    ''' <summary>
    ''' Builds the instruction-ledger XML: one Ledger block per grid line, each holding one
    ''' HeaderLdgr row and one DetailLdgr row. The row at index 0 is filled, serialized, appended
    ''' and then removed, so lnHdr stays 0. It reads strIGrp, intFinVal and dsMiscDet TxnIDs, so it
    ''' runs after the other builders. With no grid rows it returns Nothing.
    ''' </summary>
    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim DrHdr, DrDet As DataRow
            Dim strLdgrXML As String
            Dim DsPrd, dsCrOprnID, dsDrOprnID, dsCr, dsDr, dsBusnsDtls As New DataSet
            Dim intRow, lnHdr, intInsSlNo As Integer
            Dim StrAcct, StrOptn, strOprId, strTyp, strPrd As String
            lnHdr = 0
            dsBusnsDtls = New DataSet
            dsCr = New DataSet
            dsDr = New DataSet
            DsPrd = New DataSet
            intInsSlNo = intFinVal
            ' BRDID is added on every call. This works only because FnInitializesDS recreates
            ' dsOwnDet before each confirmation; adding the same column name twice to one table
            ' throws.
            dsOwnDet.Tables("DetailLdgr").Columns.Add("BRDID", System.Type.GetType("System.String"))
            For intRow = 0 To dsTranDet.Tables(0).Rows.Count - 1
                DrHdr = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(DrHdr)

                ' Four lookups run per line: credit and debit operation ids for the line's
                ' product, and generic credit and debit operation ids used for contra entries. The
                ' product type used for Ldgr comes from the credit lookup only.
                dsCr = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(intRow)("PrdID"))
                dsDr = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(intRow)("PrdID"))
                dsCrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsDrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                Dim StrPrdTyp, StrPrdID, strGLHead, StrParName, StrOprIDS, strTxnType As String

                StrPrdTyp = dsCr.Tables(1).Rows(0)("PrdType")
                With dsOwnHdr.Tables(0).Rows(lnHdr)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(intRow)("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intRow)("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intRow)("AcctID")
                    .Item("OprBrID") = strBrId
                    ' The TxnID is taken from dsMiscDet at the same index, which relies on the
                    ' detail builder having added its lines in grid order.
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(intRow)("TxnID")
                    .Item("FASTxnID") = strIGrp
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    .Item("TTNDAcctlsas") = dsTranDet.Tables(0).Rows(intRow)("TTNDAcctlsas")
                    ' OprID is the line's own BOID when present, otherwise the product operation
                    ' id for its side. Unlike the detail builder, BOID is honoured on every line
                    ' here.
                    If dsTranDet.Tables(0).Rows(intRow)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(intRow)("BOID")) = "" Then
                            .Item("OprID") = dsCr.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intRow)("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(intRow)("BOID")) = "" Then
                            .Item("OprID") = dsDr.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intRow)("BOID")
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
                        ' For MC, rows marked "MI" or "NI" are posted as inserts ("I") and all
                        ' others as updates ("U"). For every row, CrtdDt and CrtdBy end up holding
                        ' the modification stamps, because the assignments after the If apply to
                        ' both branches.
                        If dsTranDet.Tables(0).Rows(intRow)("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intRow)("GrdRecStatus") = "NI" Then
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
                        ' On approval, the ledger header's creation stamps take the approver and
                        ' the approval time.
                        .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0)("LstApprvdDt")
                        .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0)("LstApprvdBy")

                        .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0)("LstApprvdDt")
                        .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0)("LstApprvdBy")
                    End If
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intRow)("TxnCyID")
                    ' The same number ties the header and detail rows of a block: the third grid
                    ' line gives 3 in both.
                    .Item("HdrUnqID") = intRow + 1
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("FrmIDH") = "N"
                    .Item("Ldgr") = StrPrdTyp
                    .Item("TxnSrc") = "M" 'Miscellaneous
                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"
                End With

                dsOwnHdr.DataSetName = "NewDataSet"

                ' strLdgrXML starts unassigned, and VB's & treats Nothing as an empty string. The
                ' result is a run of <Ledger><NewDataSet>header, detail</NewDataSet></Ledger>
                ' blocks, one per grid line.
                strLdgrXML = strLdgrXML & "<Ledger><NewDataSet>" & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")

                'Add DrCr Detail
                DrDet = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(DrDet)

                strPrd = dsTranDet.Tables(0).Rows(intRow)("PrdID")
                strGLHead = dsTranDet.Tables(0).Rows(intRow)("GLHeadID")
                strTyp = dsTranDet.Tables(0).Rows(intRow)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intRow)("OptnTypeID")
                strOprId = dsOwnHdr.Tables(0).Rows(lnHdr)("OprID")
                dsBusnsDtls = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrd, strGLHead, IIf(strTyp = "Debit", "D", "C"), strOprId, strOptnTypeID)
                With dsOwnDet.Tables(0).Rows(lnHdr)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsBusnsDtls.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intRow)("OptnTypeID")
                    .Item("OptnName") = dsBusnsDtls.Tables(0).Rows(0)("OptnName")
                    ' OptnID here is the line's GL head id, whereas the delete builder takes
                    ' OptnId from the business operation lookup.
                    .Item("OptnID") = dsTranDet.Tables(0).Rows(intRow)("GLHeadID")
                    .Item("SetlmntID") = dsBusnsDtls.Tables(1).Rows(0)("SetlmntId")
                    .Item("SetlmntOptnName") = dsBusnsDtls.Tables(1).Rows(0)("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intRow)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intRow)("DrAmt"), dsTranDet.Tables(0).Rows(intRow)("CrAmt"))
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(intRow)("TxnID")
                    .Item("FASTxnID") = strIGrp

                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        .Item("GrdRecStatus") = "I"
                    ElseIf strOPRTN = "MC" Then
                        If dsTranDet.Tables(0).Rows(intRow)("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intRow)("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If
                    End If
                    .Item("TokenNo") = 0
                    ' For product type "BRS", a line whose grid status is "MI" or "NI" gets a
                    ' BRDID from the "BRS" sequence; others leave BRDID unset. For NC the grid
                    ' status comes straight from the screen, since the detail builder writes "NI"
                    ' only into dsMiscDet.
                    If StrPrdTyp = "BRS" Then
                        If dsTranDet.Tables(0).Rows(intRow)("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intRow)("GrdRecStatus") = "NI" Then
                            .Item("BRDID") = FnSetAutoNum(StrPrdTyp, strBrId)
                        End If
                    End If
                    If Trim(dsTranDet.Tables(0).Rows(0)("BOID")) <> "" Then
                        If intRow <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0)("BOID")
                        Else
                            If strTyp = "Credit" Then
                                .Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0)("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0)("OprtnId")
                            End If
                        End If
                    Else
                        If strTyp = "Credit" Then
                            .Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0)("OprtnId")
                        End If
                    End If
                    .Item("TxnBrID") = ""
                    .Item("TxnPrdID") = ""
                    .Item("TxnACNo") = ""
                    .Item("TxnJVNo") = ""
                    .Item("TXTtrBrID") = dsTranMst.Tables(0).Rows(0)("TXTtrBrID")
                    .Item("TXTTrnACNo") = dsTranMst.Tables(0).Rows(0)("TXTTrnACNo")
                    .Item("TXTCHQSlNo") = dsTranMst.Tables(0).Rows(0)("TXTCHQSlNo")
                    .Item("TXTCHQNo") = dsTranMst.Tables(0).Rows(0)("TXTCHQNo")
                    .Item("TTDCHQDt") = dsTranMst.Tables(0).Rows(0)("TTDCHQDt")
                    .Item("TXTInFavour") = dsTranMst.Tables(0).Rows(0)("TXTInFavour")
                    .Item("TxnChqNo") = ""
                    .Item("TxnChqDt") = ""
                    .Item("TxnDraweeBnk") = ""
                    .Item("TxnDraweeBrn") = ""
                    .Item("TxnInFavourof") = ""
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(intRow)("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intRow)("Narration")
                    .Item("HdrUnqID") = intRow + 1
                    ' A serial of exactly one space takes the next number after intFinVal. Any
                    ' other value, including the serials the detail builder filled in, is used as
                    ' it stands.
                    If dsTranDet.Tables(0).Rows(intRow)("TxnInsGrpSlNo") = " " Then
                        .Item("InsGrpSlNo") = intInsSlNo + 1
                        intInsSlNo = intInsSlNo + 1
                    Else
                        .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intRow)("TxnInsGrpSlNo")
                    End If
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = StrPrdTyp
                    .Item("TxnType") = IIf(strTyp = "Debit", "D", "C")

                End With
                dsOwnDet.DataSetName = "NewDataSet"
                ' The detail row's inner XML is added inside the same NewDataSet as the header
                ' row, and then the block is closed.
                strLdgrXML = strLdgrXML & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strLdgrXML = strLdgrXML & "</NewDataSet></Ledger>"
                ' Removing the only row of each table lets the next line reuse index 0.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next
            Return strLdgrXML

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds ledger blocks for grid rows removed during a modification, in the same shape as
    ''' FnBuildHdrDS but with status "WH" on both rows. The rows keep their stored TxnIDHdr and
    ''' serial and the header's FASTxnID; HdrUnqID and ValueDt are blank. It reuses dsOwnHdr and
    ''' dsOwnDet, which FnBuildHdrDS leaves empty. It returns Nothing when there are no rows.
    ''' </summary>
    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim DrHdr, DrDet As DataRow
            Dim strLdgrDelXML, strTxnType, strTxnIdHdr As String
            Dim dsCr, dsTmpDt, dsDr As New DataSet
            Dim DsPrd, dsCrOprnID, dsDrOprnID, dsBusnsDtls As New DataSet
            Dim intRow, lnHdr, intInsSlNo As Integer
            Dim StrAcct, StrOptn As String
            lnHdr = 0
            dsCr = New DataSet
            dsDr = New DataSet
            dsBusnsDtls = New DataSet
            DsPrd = New DataSet

            For intRow = 0 To dsTranDet.Tables(0).Rows.Count - 1
                DrHdr = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(DrHdr)

                dsCr = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(intRow)("PrdID"))
                dsDr = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(intRow)("PrdID"))
                dsCrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsDrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                Dim StrPrdTyp, StrPrdID, strGLHead, StrParName, StrOprIDS As String

                StrPrdTyp = dsCr.Tables(1).Rows(0)("PrdType")
                With dsOwnHdr.Tables(0).Rows(lnHdr)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(intRow)("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intRow)("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intRow)("AcctID")
                    .Item("OprBrID") = strBrId
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intRow)("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    If dsTranDet.Tables(0).Rows(intRow)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(intRow)("BOID")) = "" Then
                            .Item("OprID") = dsCr.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intRow)("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(intRow)("BOID")) = "" Then
                            .Item("OprID") = dsDr.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intRow)("BOID")
                        End If
                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                    .Item("GrdRecStatus") = "WH"
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intRow)("TxnCyID")
                    .Item("HdrUnqID") = ""
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = StrPrdTyp
                    .Item("TxnSrc") = "M" 'Miscellaneous
                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"
                End With

                dsOwnHdr.DataSetName = "NewDataSet"

                strLdgrDelXML = strLdgrDelXML & "<Ledger><NewDataSet>" & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")

                'Add DrCr Detail
                DrDet = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(DrDet)

                Dim strPrd, strTyp, stroprId As String
                strPrd = dsTranDet.Tables(0).Rows(intRow)("PrdID")
                strGLHead = dsTranDet.Tables(0).Rows(intRow)("GLHeadID")
                strTyp = dsTranDet.Tables(0).Rows(intRow)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intRow)("OptnTypeID")

                stroprId = dsOwnHdr.Tables(0).Rows(lnHdr)("OprID")
                dsBusnsDtls = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrd, strGLHead, IIf(strTyp = "Debit", "D", "C"), stroprId, strOptnTypeID)
                With dsOwnDet.Tables(0).Rows(lnHdr)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsBusnsDtls.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intRow)("OptnTypeID")
                    .Item("OptnName") = dsBusnsDtls.Tables(0).Rows(0)("OptnName")
                    .Item("OptnID") = dsBusnsDtls.Tables(0).Rows(0)("OptnId")
                    .Item("SetlmntID") = dsBusnsDtls.Tables(1).Rows(0)("SetlmntId")
                    .Item("SetlmntOptnName") = dsBusnsDtls.Tables(1).Rows(0)("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intRow)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intRow)("DrAmt"), dsTranDet.Tables(0).Rows(intRow)("CrAmt"))
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intRow)("TxnIDHdr")

                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")

                    .Item("GrdRecStatus") = "WH"

                    .Item("TokenNo") = 0
                    ' Contra ids follow the FnBuildHdrDS rule but are keyed on the BOID of the
                    ' first deleted row, not the first grid line.
                    If Trim(dsTranDet.Tables(0).Rows(0)("BOID")) <> "" Then
                        If intRow <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0)("BOID")
                        Else
                            If strTyp = "Credit" Then
                                .Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0)("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0)("OprtnId")
                            End If
                        End If
                    Else
                        If strTyp = "Credit" Then
                            .Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0)("OprtnId")
                        End If
                    End If
                    .Item("TxnBrID") = ""
                    .Item("TxnPrdID") = ""
                    .Item("TxnACNo") = ""
                    .Item("TxnJVNo") = ""

                    .Item("TXTtrBrID") = dsTranMst.Tables(0).Rows(0)("TXTtrBrID")
                    .Item("TXTTrnACNo") = dsTranMst.Tables(0).Rows(0)("TXTTrnACNo")
                    .Item("TXTCHQSlNo") = dsTranMst.Tables(0).Rows(0)("TXTCHQSlNo")
                    .Item("TXTCHQNo") = dsTranMst.Tables(0).Rows(0)("TXTCHQNo")
                    .Item("TTDCHQDt") = dsTranMst.Tables(0).Rows(0)("TTDCHQDt")
                    .Item("TXTInFavour") = dsTranMst.Tables(0).Rows(0)("TXTInFavour")
                    .Item("TxnChqNo") = ""
                    .Item("TxnChqDt") = ""
                    .Item("TxnDraweeBnk") = ""
                    .Item("TxnDraweeBrn") = ""
                    .Item("TxnInFavourof") = ""
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    .Item("ValueDt") = ""
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intRow)("Narration")
                    .Item("HdrUnqID") = ""
                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intRow)("TxnInsGrpSlNo")
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = StrPrdTyp

                End With
                dsOwnDet.DataSetName = "NewDataSet"
                strLdgrDelXML = strLdgrDelXML & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strLdgrDelXML = strLdgrDelXML & "</NewDataSet></Ledger>"
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next
            Return strLdgrDelXML

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns a dataset with the first table's schema holding only the rows whose TxnType equals
    ''' strFilterTyp, for example "Credit". The schema is copied through an XML schema round trip.
    ''' Rows are loaded with LoadDataRow without accepting changes, and the filter value is placed
    ''' between single quotes in the Select expression.
    ''' </summary>
    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet
        Dim row1 As Object()
        Dim dsTmp, dsG As New DataSet
        Dim dtTmp As New DataTable
        Dim itemArray As Object()
        Dim objStr As String
        Dim objNewStr As Object
        Dim intdel As Integer
        Dim dr As DataRow = dtTmp.NewRow()

        dsG = dsTranDet.Copy
        objStr = dsG.GetXmlSchema().ToString()
        objNewStr = New System.IO.StringReader(objStr)
        dsTmp.ReadXmlSchema(objNewStr)
        If dsG.Tables(0).DefaultView.Count <> 0 Then
            dtTmp = dsG.Tables(0).Copy
        End If

        row1 = dsG.Tables(0).Select("TxnType = '" & strFilterTyp & "'")
        For intdel = 0 To row1.Length - 1
            itemArray = row1(intdel).ItemArray
            dsTmp.Tables(0).LoadDataRow(itemArray, False)
        Next

        Return dsTmp
    End Function
    ''' <summary>
    ''' Recreates the header, detail and both ledger working datasets, so each confirmation starts
    ''' from empty tables. It must run before the builders that add rows to them.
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
    ''' Creates the HeaderLdgr table with string columns only. The ledger builders add and remove
    ''' one row per line.
    ''' </summary>
    Private Function FnInitOwnHdrDS()
        Try
            With dsOwnHdr
                dsOwnHdr = New DataSet
                dsOwnHdr.Tables.Add("Table")
                dsOwnHdr.Tables(0).TableName = "HeaderLdgr"
            End With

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
                .Add("TXTtrBrID", System.Type.GetType("System.String"))
                .Add("TXTTrnACNo", System.Type.GetType("System.String"))
                .Add("TXTCHQSlNo", System.Type.GetType("System.String"))
                .Add("TXTCHQNo", System.Type.GetType("System.String"))
                .Add("TTDCHQDt", System.Type.GetType("System.String"))
                .Add("TXTInFavour", System.Type.GetType("System.String"))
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
    ''' Creates the DetailLdgr table. TokenNo is its only Int32 column, and BRDID is added later by
    ''' FnBuildHdrDS.
    ''' </summary>
    Private Function FnInitOwnDetlDS()
        Try
            With dsOwnDet
                dsOwnDet = New DataSet
                dsOwnDet.Tables.Add("DetailLdgr")
            End With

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
                .Add("TxnChqNo", System.Type.GetType("System.String"))
                .Add("TXTtrBrID", System.Type.GetType("System.String"))
                .Add("TXTTrnACNo", System.Type.GetType("System.String"))
                .Add("TXTCHQSlNo", System.Type.GetType("System.String"))
                .Add("TXTCHQNo", System.Type.GetType("System.String"))
                .Add("TTDCHQDt", System.Type.GetType("System.String"))
                .Add("TXTInFavour", System.Type.GetType("System.String"))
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
    ''' Creates the MiscTxnHdr layout, which FnBuildMiscTxnHdrDS fills with a single row.
    ''' </summary>
    Private Function FnInitMiscHdrDS()
        Try
            With dsMiscHdr
                dsMiscHdr = New DataSet
                dsMiscHdr.Tables.Add("Table")
                dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            End With

            With dsMiscHdr.Tables(0).Columns
                .Add("OprBrID", System.Type.GetType("System.String"))
                .Add("IBTNo", System.Type.GetType("System.String"))
                .Add("InsGrpID", System.Type.GetType("System.String"))
                .Add("BusnDt", System.Type.GetType("System.String"))
                .Add("TXTtrBrID", System.Type.GetType("System.String"))
                .Add("TXTTrnACNo", System.Type.GetType("System.String"))
                .Add("TXTCHQSlNo", System.Type.GetType("System.String"))
                .Add("TXTCHQNo", System.Type.GetType("System.String"))
                .Add("TTDCHQDt", System.Type.GetType("System.String"))
                .Add("TXTInFavour", System.Type.GetType("System.String"))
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
    ''' Creates the MiscTxnDet layout, to which the detail builder adds one row per grid line.
    ''' </summary>
    Private Function FnInitMiscDetDS()
        Try
            With dsMiscDet
                dsMiscDet = New DataSet
                dsMiscDet.Tables.Add("Table")
                dsMiscDet.Tables(0).TableName = "MiscTxnDet"
            End With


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
    ''' Creates the one-table FASDet layout that FnBuildFASDet fills.
    ''' </summary>
    Private Function FnInitFASDS()
        Try
            With dsFasDet
                dsFasDet = New DataSet
                dsFasDet.Tables.Add("Table")
                dsFasDet.Tables(0).TableName = "FASDet"
            End With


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
    ''' Builds a single FASDet row from the session branch, user and log date and the header's
    ''' BusnDt and FASTxnID. For NC and GC it runs before the header builder draws the group id, so
    ''' FASTxnID carries whatever the screen header held at that point.
    ''' </summary>
    Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim dr As DataRow
            Dim curBal(), TotBal As Double
            Dim j, x, y As Integer
            dr = dsFasDet.Tables("FASDet").NewRow
            dsFasDet.Tables("FASDet").Rows.Add(dr)
            With dsFasDet.Tables(0).Rows(0)
                .Item("BrID") = strBrId
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                .Item("CrtdBy") = strUsrID
                .Item("CrtdDt") = strLogDt
                .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")
            End With
            Dim strFASDet As String
            strFASDet = objTTDepr.FnXMLInAttrFrmt(dsFasDet)
            Return strFASDet
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Routes view-type tags. V and M validate key fields and then load details through
    ''' FnFetchDetls; G, U and H load a saved copy through FnFetchHDU. strOPRTN and strUnqID must
    ''' already be set by the caller, and any other tag returns empty slots.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()
        Try
            Dim StrResponse(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case strOPRTN
                Case "V", "M"
                    StrResponse = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If StrResponse(0) = "-1" Then
                        StrResponse = FnFetchDetls(XMLStr)
                    End If

                Case "G", "U", "H"
                    StrResponse = FnFetchHDU(XMLStr)

            End Select
            Return StrResponse
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Prints the voucher-list report for the current transaction. Unless the override is set,
    ''' business-rule validation runs first, and a result of 0 is returned as it came. Otherwise the
    ''' report parameters are resolved, the connection is closed, the report is generated, and its
    ''' URL is placed in TBLCONTROLDEF. strUnqID is not recomputed here; it comes from the calling
    ''' entry point.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
        Dim StrSql, strReceiptNo, StrRVersion, strRVType, strAgniPath, strReportName, strVchNo, strBRNID, strJVID As String
        Dim strArrDet(3), StrResponse(2) As String
        Dim arrParamVal(), arrNm() As String
        Dim dsData As New DataSet
        Dim ds As New DataSet
        Dim strValue, strRepName, arrFileds, arrParams(), arrParamsTbl() As String
        Dim strbr(2) As String
        Dim strXmlDS, strOprtn As String
        Dim dsVchr As New DataSet
        Dim dsRptParams As New DataSet
        Dim StrArrPrnt(2), outArray(2), strBrnCd As String
        Dim intParam As Integer
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            ' Reading evUsrBrwLang overwrites the shared strLang, so later messages from this
            ' instance use the browser language instead of "en-US".
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strBRNID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strReportName = "VchrLst"

            strXmlDS = objTTDepr.FnDSToXML(dsOM)

            Dim dsCriteria As DataSet = New DataSet
            ' Item(1) selects the control row's second column by position. Reordering the
            ' TBLCONTROL columns changes which XML is parsed here.
            dsCriteria = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item(1), "")
            dsCriteria.Tables(0).TableName = "TBLCONTROL"

            dsCriteria.Tables(0).Columns.Add("VchrDt")
            dsCriteria.Tables(0).Columns.Add("VchrType")
            dsCriteria.Tables(0).Columns.Add("FromDate")
            dsCriteria.Tables(0).Columns.Add("OptionType")
            dsCriteria.Tables(0).Columns.Add("ToDate")
            dsCriteria.Tables(0).Columns.Add("FromNo")
            dsCriteria.Tables(0).Columns.Add("ToNo")

            dsCriteria.Tables(0).Rows(0)("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            dsCriteria.Tables(0).Rows(0)("VchrType") = "JVP"
            dsCriteria.Tables(0).Rows(0)("FromDate") = ""
            dsCriteria.Tables(0).Rows(0)("OptionType") = "ALL"
            dsCriteria.Tables(0).Rows(0)("ToDate") = ""
            dsCriteria.Tables(0).Rows(0)("FromNo") = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            dsCriteria.Tables(0).Rows(0)("ToNo") = ""


            ' The second criteria row gets the same values as the first. Criteria XML that yields
            ' only one row raises an exception here.
            dsCriteria.Tables(0).Rows(1)("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            dsCriteria.Tables(0).Rows(1)("VchrType") = "JVP"
            dsCriteria.Tables(0).Rows(1)("FromDate") = ""
            dsCriteria.Tables(0).Rows(1)("OptionType") = "ALL"
            dsCriteria.Tables(0).Rows(1)("ToDate") = ""
            dsCriteria.Tables(0).Rows(1)("FromNo") = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            dsCriteria.Tables(0).Rows(1)("ToNo") = ""


            ' AllowOverride is compared with the string "True". False therefore runs
            ' FnBrValidation, while True marks the print as already validated.
            If AllowOverride <> "True" Then
                StrArrPrnt = objbr.FnBrValidation(strMnuID, strXmlDS, strOPRTN, strUnqID, strLang, False, "", "", "", "", "")
            Else
                StrArrPrnt(0) = "-1"
            End If
            If StrArrPrnt(0) = 0 Then

            Else
                ' This status is replaced right away by the result of the parameter lookup.
                StrArrPrnt(0) = "-1"
                ' Report parameters come back in order, and ParamSection picks the source: "D"
                ' a field of dsCriteria, "H" an entity variable, "V" the fixed ParamValue. Each
                ' becomes a "name=value" entry.
                StrArrPrnt = objReports.FnGetParamByOrder(strUnqID, strReportName)
                If StrArrPrnt(0) = "-1" Then
                    dsRptParams = objTTDepr.FnXMLToDS(StrArrPrnt(1), "")
                    ReDim arrNm(dsRptParams.Tables(0).Rows.Count - 1)
                    ReDim arrParams(dsRptParams.Tables(0).Rows.Count - 1)
                    ReDim arrParamsTbl(dsRptParams.Tables(0).Rows.Count - 1)

                    For intParam = 0 To dsRptParams.Tables(0).Rows.Count - 1
                        arrNm(intParam) = dsRptParams.Tables(0).Rows(intParam)("ParameterName")
                        arrParamsTbl(intParam) = dsRptParams.Tables(0).Rows(intParam)("ParamTblName")
                        arrParams(intParam) = dsRptParams.Tables(0).Rows(intParam)("ParameterField")
                        strOprtn = dsRptParams.Tables(0).Rows(intParam)("ParamSection")
                        ' The "X" section takes the header's FASTxnID. A section letter outside D,
                        ' H, X and V leaves the entry as the bare parameter name.
                        If strOprtn = "D" Then
                            arrNm(intParam) = arrNm(intParam) & "=" & FnGetFldValues(dsCriteria, arrParamsTbl(intParam), arrParams(intParam))
                        ElseIf strOprtn = "H" Then
                            arrNm(intParam) = arrNm(intParam) & "=" & objBSyGen.FnRtnEntColValue(ColnEntVar, arrParams(intParam))
                        ElseIf strOprtn = "X" Then
                            arrNm(intParam) = arrNm(intParam) & "=" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
                        ElseIf strOprtn = "V" Then
                            arrNm(intParam) = arrNm(intParam) + "=" + dsRptParams.Tables(0).Rows(intParam)("ParamValue")
                        End If
                    Next
                    ' The connection is closed before the report is generated, and the Finally
                    ' block closes it again under the same key.
                    objTxn.FuncCloseConnection(strUnqID)
                    ' ViewReport receives the "name=value" entries and returns the report
                    ' location, which becomes the URL in TBLCONTROLDEF.
                    strReportName = objViewReport.ViewReport(strUnqID, strReportName, strUsrID, arrNm, Nothing, Nothing)
                    StrArrPrnt(0) = "-1"
                    dsOM.Tables("TBLCONTROLDEF").Rows(0)("URL") = strReportName
                    strReceiptNo = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID").ToString
                    ' P010 reads "Receipt Number " followed by the header's FASTxnID.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " & strReceiptNo, "")
                    StrArrPrnt(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    StrArrPrnt(0) = "0"
                    ' A failed parameter lookup adds V002 and returns "0", and no report is
                    ' generated.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"), "")
                    StrArrPrnt(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                End If

            End If
            Return StrArrPrnt

        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    ''' <summary>
    ''' Returns FieldName from the first row of the table named TableName. A blank or
    ''' whitespace-only value becomes the text "Null", so an empty FromDate yields the parameter
    ''' text "name=Null". When no table has that name, the function returns Nothing.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Dim strValue
        Dim intDel As Integer
        Try
            For intDel = 0 To Ds.Tables.Count - 1
                If Ds.Tables(intDel).TableName = TableName Then
                    strValue = Ds.Tables(intDel).Rows(0).Item(FieldName)
                    If Len(Trim(strValue)) = 0 Then
                        strValue = "Null"
                    End If
                    Return strValue
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Loads a stored transaction for V or M. V turns the selected lines into grid XML and loads
    ''' the record-status entity variables. M, whether or not the selection found the record, reads
    ''' the pending authorization copy by strScrMVal and restores the screen through FnChkRtnDS.
    ''' Statuses then map to messages: "6" gives P009, a third slot of "0" passes through, and other
    ''' failures add P019 (V) or V017.
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        Dim StrResponse(2), StrReult(2) As String
        Dim strSelTxnID As String
        Dim dsTrans, dsHdu As New DataSet
        Dim strInwDtls As String()
        Dim strIBTNo, strFASTxnID, strBusnDt As String
        Try
            With objDAL
                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strTxnFlg = "Y"
                If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
                strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")
                strFASTxnID = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
                strBusnDt = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                StrReult = .FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strFASTxnID, strSelTxnID, strBusnDt, "0")

                If StrReult(0) = "-1" Then
                    If strOPRTN = "V" Then
                        dsTrans = objTTDepr.FnXMLToDS(StrReult(1), "")
                        dsTrans.Tables(0).TableName = "ITEMDET"
                        dsTrans.Tables(0).Columns.Remove("FASTxnID")
                        dsTrans.Tables(0).Columns.Remove("BusnDt")
                        dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsTrans)
                        strScrMVal = strIBTNo & "|" & strFASTxnID & "|" & strBusnDt
                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                        StrReult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    ElseIf strOPRTN = "M" And StrReult(0) = "-1" Then
                        strScrMVal = strIBTNo & "|" & strFASTxnID & "|" & strBusnDt
                        StrReult = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If StrReult(0) = "-1" Then
                            StrReult = FnChkRtnDS(objTTDepr.FnXMLToDS(StrReult(1), ""), XMLstr, "")
                        End If
                    Else
                        ' A successful selection under any tag but V or M is reported as V038,
                        ' with status "0" and third slot "0". The final block therefore passes
                        ' that message through.
                        StrReult(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", objTTDepr.FNReadResource("V038", strLang, "MSG"), "")
                        StrReult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        StrReult(2) = "0"
                    End If
                Else

                    ' When the main selection returns "0" under M, the pending authorization copy
                    ' is tried instead, so M can still load a record from that store.
                    If strOPRTN = "M" And StrReult(0) = "0" Then
                        strScrMVal = strIBTNo & "|" & strFASTxnID & "|" & strBusnDt
                        StrReult = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If StrReult(0) = "-1" Then
                            StrReult = FnChkRtnDS(objTTDepr.FnXMLToDS(StrReult(1), ""), XMLstr, "")
                        End If
                    End If
                End If
                If StrReult(0) = "-1" Then
                    StrResponse(0) = "-1"
                    StrResponse(1) = StrReult(1)
                ElseIf StrReult(0) = "6" Then
                    StrResponse(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                    StrResponse(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                ElseIf StrReult(2) = "0" Then
                    StrResponse(0) = "0"
                    StrResponse(1) = StrReult(1)
                Else
                    StrResponse(0) = "0"
                    If strOPRTN = "V" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                    End If
                    StrResponse(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                End If
            End With
            Return StrResponse
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Loads a saved copy of the screen by HDU_PK_ID. G reads a draft and U a pending authorization
    ''' record, and both restore dsOM through FnChkRtnDS. H reads nothing, so its status stays
    ''' empty. A blank key gives status "0". Every non-"-1" result then adds Err012, Err013 or
    ''' Err011 for G, H or U and rebuilds the message.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Try
            Dim StrRes(2), StrHdu(2), strParam, strDelRow, strGrdXml, strPrdItmDet, strSrchBranch, strSrchDaytrs, strChrgXml As String
            Dim dsHdu, dsDatas As New DataSet
            Dim dtHdr As New DataTable(strTNameHdr)
            Dim dtBfr As New DataTable("TBLCONTROL")
            Dim dtTxn As New DataTable("TBLCONTROLDEF")
            Dim dtDayTxn As New DataTable("FAS_tDayTrans")

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strTxnFlg = "Y"
            If strKeyID <> "" Then
                If strOPRTN = "G" Then
                    StrHdu = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If StrHdu(0) = "-1" Then
                        StrHdu = FnChkRtnDS(objTTDepr.FnXMLToDS(StrHdu(1), ""), XMLstr, strOPRTN)
                    End If

                ElseIf strOPRTN = "U" Then
                    StrHdu = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If StrHdu(0) = "-1" Then
                        StrHdu = FnChkRtnDS(objTTDepr.FnXMLToDS(StrHdu(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "H" Then

                End If
            Else
                StrHdu(0) = "0"
                StrHdu(1) = XMLstr

            End If

            If StrHdu(0) <> "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error", objTTDepr.FNReadResource("Err012", strLang, "MSG"), "")
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error", objTTDepr.FNReadResource("Err013", strLang, "MSG"), "")
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error", objTTDepr.FNReadResource("Err011", strLang, "MSG"), "")
                End If
                StrHdu(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return StrHdu
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Files the full message XML as a pending authorization record keyed by menu and strScrMVal.
    ''' For MC, a fetch status other than "0" updates the existing record with the editor and time;
    ''' otherwise a new record is inserted. With a parent menu set and no parent record under the
    ''' same key, a parent record holding ParentXML is inserted first, and the child only after it
    ''' succeeds. Insert failures are returned as "0".
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Try
            Dim StrResponse(2), StrResult(2) As String
            With objUnAuth
                .FuncInitComp()
                If Oprtn = "MC" Then
                    StrResult = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    If StrResult(0) = "0" Then
                        If _ParentMnuId <> "" Then
                            StrResult = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If StrResult(0) = "0" Then
                                StrResult = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                                If StrResult(0) = "-1" Then
                                    StrResult = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                    If StrResult(0) <> "-1" Then
                                        StrResult(0) = "0"
                                    End If
                                Else
                                    StrResult(0) = "0"
                                End If
                            Else
                                StrResult = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If StrResult(0) <> "-1" Then
                                    StrResult(0) = "0"
                                End If
                            End If
                        Else
                            StrResult = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If StrResult(0) <> "-1" Then
                                StrResult(0) = "0"
                            End If
                        End If
                    Else
                        StrResult = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                    End If
                Else
                    If _ParentMnuId <> "" Then
                        StrResult = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If StrResult(0) = "0" Then
                            StrResult = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                            If StrResult(0) = "-1" Then
                                StrResult = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If StrResult(0) <> "-1" Then
                                    StrResult(0) = "0"
                                End If
                            Else
                                StrResult(0) = "0"
                            End If
                        Else
                            StrResult = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If StrResult(0) <> "-1" Then
                                StrResult(0) = "0"
                            End If
                        End If
                    Else
                        StrResult = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If StrResult(0) <> "-1" Then
                            StrResult(0) = "0"
                        End If
                    End If
                End If
            End With
            Return StrResult
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Saves the screen as a draft in its own serializable transaction. A blank HDU_PK_ID inserts a
    ''' new draft keyed by menu and strScrMVal; otherwise the draft with that key is updated with
    ''' the full dsOM XML. Success commits and adds P005, and failure rolls back and adds P026. The
    ''' connection is closed here on the normal path and again by the caller's Finally block.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        Dim strDraftKey, strXmlDraft As String
        Dim StrResse(2) As String
        Try
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strXmlDraft = objTTDepr.FnDSToXML(dsOM)
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Serializable)
            strTxnFlg = "Y"
            strDraftKey = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            With objDrafts
                If strDraftKey = "" Then
                    StrResse = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, strXmlDraft, strUsrID, strLogDtTime)
                Else
                    StrResse = .FnUpdateDraft(strUnqID, strDraftKey, strDispFld, strXmlDraft, strUsrID, strLogDtTime)
                End If
            End With
            If StrResse(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                StrResse(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                StrResse(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            objTxn.FuncCloseConnection(strUnqID)
            Return StrResse
        Catch ex As Exception
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Restores the screen from a stored record. The first column of the first row in DS is a
    ''' complete saved screen XML, which replaces dsOM wholesale. For U, strScrMVal becomes the key,
    ''' and for M, U and H the record-status entity variables are reloaded. If DS has no table or no
    ''' row, every result slot stays empty, which callers treat as not "-1".
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Dim StrStore As String
        Dim dsHdu As New DataSet
        Dim StrXml, strDrftKeyId As String
        Dim i As Integer
        Dim strReXml As String()
        Try
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ReDim strReXml(2)
            strDrftKeyId = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    StrStore = DS.Tables(0).Rows(0)(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(StrStore, "")
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy
                            ' The current key is carried into the restored data, so a later GC
                            ' save deletes the draft the screen was opened from.
                            dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strDrftKeyId
                            strReXml(0) = "-1"
                            If strOPRTN = "U" Then strScrMVal = strDrftKeyId
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If
                            strReXml(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                        Else
                            strReXml(0) = "0"
                            strReXml(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                        End If
                    Else
                        strReXml(0) = "0"
                        strReXml(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                    End If
                End If
            End If
            Return strReXml
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Creates the TransactionDetails table in DsFas. It must run before FnBuildFASRecs, which
    ''' appends rows to it.
    ''' </summary>
    Private Function FnInitDSForFAS() As Object
        Try
            Dim Dr As DataRow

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
    ''' Builds one FAS row per grid line with voucher type "BPVSO". It copies both DrAmt and CrAmt
    ''' and maps "Debit" to "D" and anything else to "C". The availability date and currency come
    ''' from the session business date and branch currency rather than from the line, and IsRvrsl
    ''' comes from the header.
    ''' </summary>
    Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim strFASHdr As String
            Dim drFASRec As DataRow
            Dim curBal(), TotBal As Double
            Dim j, x, y As Integer
            For x = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drFASRec = DsFas.Tables("TransactionDetails").NewRow
                DsFas.Tables("TransactionDetails").Rows.Add(drFASRec)
                With DsFas.Tables(0).Rows(x)
                    .Item("OprtngBrID") = strBrId
                    .Item("VchType") = "BPVSO"
                    .Item("VchNo") = ""
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(x)("PrdID")
                    .Item("GLHeadID") = dsTranDet.Tables(0).Rows(x)("GLHeadId")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(x)("AcctID")
                    .Item("AcctBrID") = dsTranDet.Tables(0).Rows(x)("BrID")
                    .Item("ValDt") = dsTranDet.Tables(0).Rows(x)("ValueDt")
                    .Item("AvalDt") = strBusnsDt
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(x)("TxnType") = "Debit", "D", "C")
                    .Item("DrAmt") = dsTranDet.Tables(0).Rows(x)("DrAmt")
                    .Item("CrAmt") = dsTranDet.Tables(0).Rows(x)("CrAmt")
                    .Item("CyID") = strCyId
                    .Item("Narration") = dsTranDet.Tables(0).Rows(x)("Narration")
                    .Item("InitFrom") = "FAS"
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0)("IsRvrsl")

                End With
            Next

            strFASHdr = objTTDepr.FnXMLInAttrFrmt(DsFas)
            Return strFASHdr
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Returns the next value of the sequence for the given key, purpose and branch without calling
    ''' SetNextValue. It returns Nothing when the reply has no row.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try

            Dim dsTmp, dsSeq As New DataSet
            Dim IDValue As String

            With objSeqGen
                dsTmp = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID), "")
                If dsTmp.Tables.Count > 0 Then
                    If dsTmp.Tables(0).Rows.Count > 0 Then
                        IDValue = dsTmp.Tables(0).Rows(0)("Value")
                        Return IDValue
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Offers strCurVal to the sequence through SetNextValue. When the reply's Changed flag is not
    ''' "0" the sequence's own Value is returned; otherwise the proposed value is returned.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsTmp, dsID As New DataSet
            Dim IDValue As String

            With objSeqGen
                dsID = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
                If dsID.Tables(0).Rows(0)("Changed") <> "0" Then
                    IDValue = dsID.Tables(0).Rows(0)("Value")
                Else
                    IDValue = strCurVal
                End If
                Return IDValue
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' GetNextValue proposes a value and SetNextValue records it; if the reply's Changed flag is
    ''' "1", its Value wins. For example, proposal "41" with reply Changed "1" and Value "42" yields
    ''' "42", and with Changed "0" it yields "41". It uses the shared strUnqID as the key and
    ''' returns Nothing when the first reply has no row.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsTmp, dsID As New DataSet
            Dim IDValue As String

            With objSeqGen
                dsTmp = objTTDepr.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsTmp.Tables.Count > 0 Then
                    If dsTmp.Tables(0).Rows.Count > 0 Then
                        IDValue = dsTmp.Tables(0).Rows(0)("Value")
                        dsID = objTTDepr.FnXMLToDS(.SetNextValue(strUnqID, IDValue, strPurpose, "", strBrID), "")
                        If dsID.Tables(0).Rows(0)("Changed") = "1" Then
                            Return dsID.Tables(0).Rows(0)("Value")
                        Else
                            Return IDValue
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Sets column ItmName to ItmVal on every row of the dataset's first table, adding it as a
    ''' string column when missing. An empty ItmVal writes nothing, so this routine can create a
    ''' column but never clear a value.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim lnI As Integer
            If DSet.Tables(0).Columns.Contains(ItmName) = False Then
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If
            For lnI = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(lnI)(ItmName) = ItmVal.ToString
                End If
            Next

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds a one-row HeaderDetail XML with the menu id as ScrID, the branch, group id, business
    ''' date, creation stamps and a fixed source label. OprtnID, SetlmntID and UIMapID are blank and
    ''' the cheque fields are left unset. The dataset is renamed NewDataSet before it is serialized.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String
        Try
            Dim dr As DataRow
            Dim StrXml As String
            Dim strArrVal(2) As String
            dsApproval = New DataSet
            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                Dim dc As DataColumnCollection = .Tables(0).Columns
                .Tables(0).TableName = "HeaderDetail"
                With dc
                    .Add("ScrID", System.Type.GetType("System.String"))
                    .Add("OprtnID", System.Type.GetType("System.String"))
                    .Add("SetlmntID", System.Type.GetType("System.String"))
                    .Add("BrID", System.Type.GetType("System.String"))
                    .Add("UIMapID", System.Type.GetType("System.String"))
                    .Add("InsGrpID", System.Type.GetType("System.String"))
                    .Add("BusnDt", System.Type.GetType("System.String"))
                    .Add("TXTtrBrID", System.Type.GetType("System.String"))
                    .Add("TXTTrnACNo", System.Type.GetType("System.String"))
                    .Add("TXTCHQSlNo", System.Type.GetType("System.String"))
                    .Add("TXTCHQNo", System.Type.GetType("System.String"))
                    .Add("TTDCHQDt", System.Type.GetType("System.String"))
                    .Add("TXTInFavour", System.Type.GetType("System.String"))
                    .Add("TxnSrc", System.Type.GetType("System.String"))
                    .Add("CrtdDt", System.Type.GetType("System.String"))
                    .Add("CrtdBy", System.Type.GetType("System.String"))
                End With
            End With

            dr = dsApproval.Tables(0).NewRow
            dsApproval.Tables(0).Rows.Add(dr)
            With dsApproval
                .DataSetName = "NewDataSet"
            End With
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
            StrXml = objTTDepr.FnDSToXML(dsApproval)
            Return StrXml
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' For tags N and NC, sets the task-name entity variable to strControlNm &amp; "HideKeyFlds".
    ''' strControlNm is never assigned and &amp; treats Nothing as empty text, so the value is
    ''' "HideKeyFlds". The dataset parameter is returned unchanged.
    ''' </summary>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        Dim strControlNm As String
        Try
            Dim strTbNm As String
            strTbNm = "INT_tMiscTxnDet"
            If strOPRTN = "N" Or strOPRTN = "NC" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", strControlNm & "HideKeyFlds")
            End If

            Return dsOM
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
