' Handles one bulk miscellaneous-transaction screen, posted as a CRV voucher, on the server. Each
' public entry parses the screen XML into the entity collection ColnEntVar and the dataset dsOM,
' copies session values (user, menu, branch, business date, operation tag) into fields, opens a
' connection named by strUnqID and dispatches on the operation tag. Fetch, view, draft, delete and
' print paths read or store records through the data, draft and unauthorised-record layers and
' write the results back into dsOM. The confirm path turns the grid XML into header, detail,
' instant-ledger and FAS payloads, then runs insert, modify, approve or reject calls in one
' transaction that commits only when every step returns "-1". Private helpers rely on fields a
' public entry has already set, and the builders must run in FnSetMiscTran's order because later
' ones read strIGrp, intFinVal and dsMiscDet left by earlier ones.
Imports WELNONO.FAS.BL
Imports WELNONO.FAS.DAL
Imports WELNONOFRW.FRW

Public Class OM_MiscTrans_CRV_bulk

#Region "Variable Declaration"
    Private objAdds As New DAL_Address
    ''' <summary>
    ''' Reads and changes named values such as "evOprtnTag" in the entity collection parsed from the
    ''' screen XML.
    ''' </summary>
    Private objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    ''' <summary>
    ''' Supplies list items for FnRtnListItem and loads record-status values into the entity
    ''' collection for the view, modify and unauthorised fetch paths.
    ''' </summary>
    Private objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Runs key-field and record validation. Each entry copies the schema and caption into it
    ''' before it is used, because those values are set on this class and not on it.
    ''' </summary>
    Private objBL As New BL_MiscTrans_CRV_bulk
    ''' <summary>
    ''' Data layer for the transaction tables. Every call passes strUnqID, so it runs on the
    ''' connection and transaction the current entry opened under that name.
    ''' </summary>
    Private objDAL As New DAL_MiscTrans_CRV_bulk
    ''' <summary>
    ''' Posts, and deletes, instant-ledger entries built from the XML that FnBuildHdrDS and
    ''' FnBuildDelXMl produce.
    ''' </summary>
    Private objILP As New clsInstLdgrPosting

    'Variable For Com Cls
    Private objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    ''' <summary>
    ''' FuncGetXMLString fills ColnEntVar and dsOM from screen XML, FuncSetXMLString serialises them
    ''' back together with StrErrMsg, and FuncAppendMessage adds a coded message to StrErrMsg.
    ''' </summary>
    Private objXMLMsg As New TTXMLMessage.clsXMLMessage
    Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Sequence source used by FnSetAutoNum and its sibling helpers; values are requested by
    ''' purpose and branch.
    ''' </summary>
    Private objSeqGen As New TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' Store for records awaiting authorisation. Entries are keyed by menu id plus strScrMVal,
    ''' except the "U" fetch, which uses the HDU_PK_ID key.
    ''' </summary>
    Private objUnAuth As New TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' String and dataset helper: converts XML to datasets and back and reads message text for a
    ''' message code and language.
    ''' </summary>
    Private objTTDepr As New TTDeveloper.StrManip
    ''' <summary>
    ''' Draft store keyed by the HDU_PK_ID value that travels in TBLCONTROLDEF.
    ''' </summary>
    Private objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    ''' <summary>
    ''' Business-rule validator that Fnprint calls only when the caller does not allow overrides.
    ''' </summary>
    Private objbr As New BRValidation.ClsBRValidation
    Private objViewReport As New OM_Reports.Report
    Private objReports As New DAL_Reports.DAL_Report


    'View the xml passing from base
    Private dsOM As DataSet

    'For Entity Collection
    Private ColnEntVar() As Collection
    Private ColnEntVar1() As Collection

    'Common Variables
    Private strLang As String = "en-US"
    ''' <summary>
    ''' Tracks whether a transaction has been begun. FnSetMiscTran resets it to "N" and sets "Y"
    ''' right after each FuncBeginTransaction, and its Catch rolls back only on "Y".
    ''' </summary>
    Private strTxnFlg As String
    ''' <summary>
    ''' HDU_PK_ID from TBLCONTROLDEF. It names the draft that a "GC" save deletes after a successful
    ''' insert.
    ''' </summary>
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
    ''' User id, menu id and log date-time joined with no separator: "U1", "M7" and "T9" give
    ''' "U1M7T9". It names the connection, the transaction and the sequence calls, so all three
    ''' values must be read before any data call.
    ''' </summary>
    Private strUnqID As String
    ''' <summary>
    ''' Always "INT_tMiscTxnHdr" once set. Entry points set it before dispatching because the
    ''' helpers index dsOM by this field rather than by the literal.
    ''' </summary>
    Private strTNameHdr As String
    Private strTNameDet As String
    Private strBrId As String
    Private strOprBrID As String
    ''' <summary>
    ''' Display text stored with draft and unauthorised entries. Every path that writes those stores
    ''' sets it to "" first.
    ''' </summary>
    Private strDispFld As String
    Private strCyId As String
    ''' <summary>
    ''' Holds the TransactionDetails table for the FAS payload. It is rebuilt by FnInitDSForFAS
    ''' before each FnBuildFASRecs call.
    ''' </summary>
    Private DsFas As New DataSet

    Private strXML As String
    Private XMLCaption As String
    'Variable Declaration For Templete
    Private xmlDoc As New Xml.XmlDocument
    ''' <summary>
    ''' Cleared to "" by FnBuildMiscTxnHdrDS on every tag it handles, so it never carries a screen
    ''' value into the written header.
    ''' </summary>
    Private strTxnId As String
    Private StrVchId As String
    ''' <summary>
    ''' Insert group id. For "NC" and "GC" it is a fresh "IGRP" sequence number; for other tags it
    ''' is the existing FASTxnID. It is written into the header, every ledger row and, after an
    ''' insert, back into dsOM.
    ''' </summary>
    Private strIGrp As String
    Private strBusnsDt As String


    'Business Variables
    Private dsOwnHdr As DataSet
    ''' <summary>
    ''' Scratch dataset for ledger detail. FnBuildHdrDS and FnBuildDelXMl add one row per grid line,
    ''' serialise it and remove it, so the table is empty between lines.
    ''' </summary>
    Private dsOwnDet As DataSet
    ''' <summary>
    ''' Holds the single MiscTxnHdr row built by FnBuildMiscTxnHdrDS; it must be freshly initialised
    ''' because that builder writes only row 0.
    ''' </summary>
    Private dsMiscHdr As DataSet
    ''' <summary>
    ''' Row i matches grid row i of dsTranDet. FnBuildHdrDS reads TxnID from the same index, so
    ''' FnBuildMiscTxnDetDS must fill it first.
    ''' </summary>
    Private dsMiscDet As DataSet
    ''' <summary>
    ''' Holds the single FASDet row built by FnBuildFASDet after FnInitFASDS recreates it.
    ''' </summary>
    Private dsFasDet As DataSet
    Private dsApproval As DataSet
    ''' <summary>
    ''' Highest serial number found before any new ones are assigned. FnBuildMiscTxnDetDS sets it,
    ''' and FnBuildHdrDS starts its own counter from it.
    ''' </summary>
    Private intFinVal As Integer


    'Bulk functionality in MiscTransfer-CRV
    Private strScrMVal As String = ""
    ''' <summary>
    ''' The caller sets the schema and caption; every FuncGetXMLString call passes the schema, and
    ''' the entries copy both into objBL and objILP.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal Value As String)
            XMLSchema = Value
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


    ''' <summary>
    ''' Parent menu context for screens opened from another screen. When ParentMnuId is non-empty,
    ''' FnSetUnAuthorize stores ParentXML under the parent menu before storing this screen's record.
    ''' </summary>
    Private _ParentScrId As String
    Private _ParentMnuId As String
    Private _ParentXML As String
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

#End Region

    ''' <summary>
    ''' Fetch entry. For tag "N" it prepares a new entry from default GL-head values and, when an
    ''' IBT number is given, that IBT's lines. For "V", "M", "H", "G" and "U" it delegates to
    ''' FnView. On success it re-parses the result and, for tags other than "N", loads the record's
    ''' modification status into the entity collection.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strIBTNo As String
            Dim strBusnDt As String
            Dim strGrpID As String
            ' Three-slot result used throughout: slot 0 is "-1" for success or "0" for failure,
            ' slot 1 is the screen XML, and slot 2 is extra data from some calls.
            Dim strArr() As String = New String(2) {}
            Dim strRecStat() As String = New String(2) {}
            Dim DsFetch As New DataSet
            Dim strLookupRtn() As String = New String(2) {}

            'Control shifted into Originating Key
            'Date:03/08/2011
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
            ' Must come after the user, menu and date-time reads; the connection below is created
            ' under this name and closed under it in the Finally block.
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)

            strTNameHdr = "INT_tMiscTxnHdr"

            ' Copied before any objBL call so validation parses the XML with the same schema and
            ' caption.
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' A blank or all-space IBTNo becomes "0", so the "<> "0"" test below and the
            ' strScrMVal key never see a blank value.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"

            End If
            Select Case strOPRTN
                Case "N"
                    dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") = "0"
                    ' Sets the task name for a new entry to "HideKeyFlds" in the entity collection
                    ' returned to the screen.
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds")
                    ' Copies the header's cashamt into the control row's DrAmt.
                    dsOM.Tables("TBLCONTROL").Rows(0)("DrAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("cashamt")

                    ' Looks up default detail values by menu. On "-1", slot 1 holds XML whose
                    ' first row fills the first detail row; on failure the screen is returned
                    ' unchanged with "0".
                    strLookupRtn = objDAL.FnGetGLHead_BVP(strUnqID, strMnuID)
                    If strLookupRtn(0) = "-1" Then
                        DsFetch = objTTDepr.FnXMLToDS(strLookupRtn(1), "")


                        ' Renamed so the following reads can address the table by name.
                        DsFetch.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("TxnType") = DsFetch.Tables("ITEMDET").Rows(0)("TxnType")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("PrdID") = DsFetch.Tables("ITEMDET").Rows(0)("PrdID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("GlHeadID") = DsFetch.Tables("ITEMDET").Rows(0)("GlHeadID")
                        'Code for setting value in optntype
                        'Date:03/10/2011
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("OptnTypeID") = DsFetch.Tables("ITEMDET").Rows(0)("OptiontypeId")
                        'End of code for setting value in optntype
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("AcctID") = DsFetch.Tables("ITEMDET").Rows(0)("AcctID")
                        strArr(0) = "-1"
                        strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        strArr(0) = "0"
                        strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                    ' A non-zero IBTNo means the entry starts from an existing IBT. The result of
                    ' this branch replaces the lookup result above, and if key validation fails
                    ' its own array is what is returned.
                    If dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") <> "0" Then

                        strArr = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                        If strArr(0) = "-1" Then
                            strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")
                            strBusnDt = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                            With objDAL
                                strLookupRtn = .FnIBTMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strIBTNo, strBusnDt)
                                If strLookupRtn(0) = "-1" Then

                                    DsFetch = objTTDepr.FnXMLToDS(strLookupRtn(1), "")
                                    DsFetch.Tables(0).TableName = "ITEMDET"
                                    ' The two header-key columns are dropped so the grid XML
                                    ' carries only line data.
                                    DsFetch.Tables(0).Columns.Remove("FASTxnID")
                                    DsFetch.Tables(0).Columns.Remove("BusnDt")
                                    ' The fetched lines become the grid's data in attribute-format
                                    ' XML.
                                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(DsFetch)
                                    strArr(0) = "-1"
                                    strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                Else
                                    strArr(0) = "0"
                                    strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                End If
                            End With
                        End If
                    Else
                        ' With no IBT the result is forced to "-1", so a failed default lookup
                        ' still yields success.
                        strArr(0) = "-1"
                        strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                Case "V", "M", "H", "G", "U"
                    strArr = FnView(XMLStr)
            End Select
            ' The returned XML is parsed again so dsOM and ColnEntVar hold what FnView or the "N"
            ' branch produced before status values are added.
            If strArr(0) = "-1" Then
                objXMLMsg.FuncGetXMLString(strArr(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                If strOPRTN <> "N" Then
                    ' Uses the FASTxnID now in the reloaded header as the record key for the
                    ' status lookup.
                    strGrpID = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
                    strRecStat = objDAL.FnFetchRecStat(strUnqID, strGrpID, strBrId, strBusnsDt)
                    If strRecStat(0) = "-1" Then
                        DsFetch = objTTDepr.FnXMLToDS(strRecStat(1), "")
                        ' SendToEdit, LstModBy and LstModDt from the status row are placed in the
                        ' entity collection so the screen shows them; a failed status lookup
                        ' leaves them unchanged.
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", DsFetch.Tables(0).Rows(0)("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", DsFetch.Tables(0).Rows(0)("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", DsFetch.Tables(0).Rows(0)("LstModDt"))
                    End If
                End If

                ' Re-serialised so the entity changes above reach the caller.
                strArr(0) = "-1"
                strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            Return strArr
        Catch
            Throw
        Finally
            'Closing connection
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function


    ''' <summary>
    ''' Uses the same session set-up as FnSetToDB. For confirm-type tags it only fetches a reference
    ''' number, without saving; draft and print tags go to FnSetDraft and Fnprint. Tags not listed
    ''' return three Nothing slots.
    ''' </summary>
    Public Function FnLSASMSG(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strArr() As String = New String(2) {}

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
            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"

                    ' Slot 0 takes whatever FnFetchASLSRefNo returns for the header's FASTxnID,
                    ' and slot 1 takes the FASTxnID itself.
                    strArr(0) = objDAL.FnFetchASLSRefNo(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID").ToString, strOprBrID, strBusnsDt)
                    strArr(1) = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID").ToString

                Case "NF", "GF"

                    strArr = FnSetDraft(XMLStr)

                Case "P"

                    strArr = Fnprint(XMLStr, AllowOverride)
            End Select
            Return strArr
        Catch
            Throw
        Finally
            'Closing connection
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Save entry. It sends "NC", "MC", "A", "GC" and "R" to FnConfirm, "NF" and "GF" to
    ''' FnSetDraft, and "P" to Fnprint. Any other tag returns three Nothing slots without touching
    ''' the database.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strArr() As String = New String(2) {}

            'Control shifted into Originating Key
            'Date:03/08/2011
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
            ' Opened here and closed in Finally. The helpers below may also close or reopen it
            ' under the same name.
            objTxn.FuncCreateConnection(strUnqID, strConn)

            strTNameHdr = "INT_tMiscTxnHdr"

            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' Same blank-to-"0" rule as the fetch entry, so every key built from IBTNo during the
            ' save uses "0" rather than blank.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
            End If
            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    strArr = FnConfirm(XMLStr, AllowOverride)
                Case "NF", "GF"

                    strArr = FnSetDraft(XMLStr)

                Case "P"

                    strArr = Fnprint(XMLStr, AllowOverride)

            End Select
            Return strArr
        Catch
            Throw
        Finally
            'Closing connection
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Delete entry for tag "D". Inside one transaction it removes the unauthorised entry, the
    ''' transaction master and, for an approved record, its instant-ledger entries. The inner Catch
    ''' rolls back before rethrowing and the outer Finally closes the connection.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strArr() As String
            strArr = New String(2) {}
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
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUnqID, strConn)
                ' Begun for every tag, but only the "D" case below reaches a commit or rollback.
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                objBL.ScrXmlCaption = XMLCaption
                objBL.ScrXmlSchema = XMLSchema
                ' Record key IBTNo|FASTxnID|BusnDt: IBTNo "0" and FASTxnID "1001" give "0|1001|"
                ' followed by the business date. It must match the key the record was stored under
                ' in the unauthorised store.
                strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & _
                    dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
                strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                strDispFld = ""


                Select Case strOPRTN
                    Case "D"
                        ' Checks whether the transaction has been approved. The "-1" path deletes
                        ' the unauthorised entry, the master and the ledger entries; the other
                        ' path allows deletion only when the record is in send-to-edit mode.
                        strArr(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strOprBrID, strBusnsDt)

                        If strArr(0) = "-1" Then

                            ' Each step runs only if the previous one returned "-1", so the first
                            ' failure leaves a non "-1" value that causes the rollback below.
                            strArr = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If strArr(0) = "-1" Then

                                strArr = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                                If strArr(0) = "-1" Then
                                    'Delete instant ledger entry
                                    strArr = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), "", "Y")
                                    If strArr(0) = "-1" Then
                                        ' P002 is appended only when all three deletions succeed;
                                        ' slot 1 is rebuilt from dsOM before returning.
                                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                        strArr(1) = StrErrMsg
                                    Else
                                        ' The ledger layer's text becomes the message, and "0"
                                        ' forces the rollback.
                                        StrErrMsg = strArr(1)
                                        strArr(0) = "0"
                                    End If

                                End If
                            End If

                        Else
                            'Check whether the record is in send to edit mode or not
                            strArr(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strOprBrID, strBusnsDt)

                            If strArr(0) = "-1" Then
                                ' An unapproved record in send-to-edit mode has no ledger entries
                                ' to remove, so only the unauthorised entry and the master are
                                ' deleted.
                                strArr = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                                If strArr(0) = "-1" Then
                                    strArr = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                                    If strArr(0) = "-1" Then
                                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                    Else
                                        StrErrMsg = strArr(1)
                                        strArr(0) = "0"
                                    End If
                                End If
                            Else
                                ' Not deletable: V099 is appended and slot 0 keeps the check's non
                                ' "-1" value, so the transaction rolls back.
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"), "")
                            End If
                        End If
                        ' Commits only when the whole chain for the chosen path returned "-1".
                        If strArr(0) = "-1" Then
                            objTxn.FuncCommitTransaction(strUnqID)
                        Else
                            objTxn.FuncRollbackTransaction(strUnqID)
                        End If
                End Select
                ' Whatever the outcome, the returned XML is the current screen plus every message
                ' collected in StrErrMsg.
                strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Return strArr
            Catch ex As Exception
                ' Undoes any partial deletion before the exception reaches the caller; the outer
                ' Finally then closes the connection.
                objTxn.FuncRollbackTransaction(strUnqID)
                Throw
            End Try

        Finally
            'Closing connection
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' UI event hook. It ignores Ctrl and EventName, opens no connection, reads only the operation
    ''' tag, lets FnSetTaskGrp set the task name for "N" and "NC", and always returns "-1" with the
    ''' re-serialised screen.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()


        Dim DsFetch As New DataSet
        Dim strDisField As String
        Dim strHK As String
        Dim str As String()
        Dim strArr() As String
        Try
            strArr = New String(2) {}
            str = New String(2) {}

            DsFetch = New DataSet
            strArr(0) = "-1"
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            dsOM = FnSetTaskGrp(dsOM)
            strArr(0) = "-1"
            strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            FnCallFrmUIEvent = strArr
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Fills defaults on a fresh page from the session entities: detail branch, currency and value
    ''' date, header business date and the control row's operator branch. It uses literal table
    ''' names because strTNameHdr may not be set yet.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strErr() As String = New String(2) {}
            ' A new dataset is created so nothing from an earlier request on this instance leaks
            ' into the page.
            dsOM = New DataSet

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            ' Only the first detail row and first header row are filled, so the page XML must
            ' contain at least one row in each.
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("TxnCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("ValueDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            'Set branch id in branchid disabled control
            dsOM.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

            strErr(0) = "-1"
            strErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strErr
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns list items for a drop-down as XML. The purpose value is passed straight to the list
    ''' provider, and the Select cases do nothing. The returned dataset replaces dsOM, so this
    ''' instance holds list data until the next parse.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Try
            Dim EvData As Collection
            Dim CtrlData As New Collection
            EvData = New Collection

            dsOM = New DataSet

            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' Built but no connection is opened here under this name.
            strUnqID = strUsrID & strMnuID & strLogDtTime


            Select Case purpose
                Case "TSKTY"
                    'can be used when building separate xs and u
                Case "CY"
                    'can be used when building separate xs and u
            End Select
            ' Empty event and control collections are passed, so the provider sees only the
            ' purpose code.
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, EvData, CtrlData)

            Return objTTDepr.FnDSToXML(dsOM)
        Catch
            Throw
        End Try
    End Function
    'Methods TO Insert data INTO DB
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            ' Starts at "-1" so "A" and "R", which skip record validation, go straight to
            ' FnSetMiscTran.
            Dim strArr(2) As String
            strArr(0) = "-1"


            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                ' Only new, modified and draft-confirmed entries are validated; the validator
                ' receives the original screen XML.
                strArr = objBL.FnRecordValdtion(strUnqID, XMLStr)
            End If

            ' Any result other than "0" counts as passed, including "-1".
            If strArr(0) <> "0" Then
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                    strArr = FnSetMiscTran(XMLStr, AllowOverride)
                End If
            End If
            Return strArr
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Core save routine. It builds every payload from dsOM and then, inside one ReadCommitted
    ''' transaction, writes the transaction, posts the instant ledger and updates the unauthorised
    ''' store according to strOPRTN. Slot 0 is "-1" only when every step for the tag succeeded and
    ''' the transaction was committed; otherwise it is "0" after a rollback. Slot 1 is always the
    ''' re-serialised screen with the collected messages.
    ''' </summary>
    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean)
        Dim strUnAuthStatus() As String
        Dim strArr() As String = New String(2) {}
        Dim strDelXML, strLdgrDelXML As String
        Dim strFasRecs, strFasDet As String
        Dim dsTranMst As DataSet
        Dim strMiscDet, strLdgrXML, strSndToEdt, strMiscHdr As String
        Dim strArrMsg() As String
        Dim strErrMsgID As String
        Dim dsTranDet As DataSet

        Try
            ' Reset before any transaction exists, so an exception during building does not
            ' trigger a rollback.
            strTxnFlg = "N"

            dsTranMst = New DataSet
            dsTranDet = New DataSet
            ' Fresh arrays. A path that never assigns strArr, such as a failed reject, leaves slot
            ' 0 as Nothing, which does not equal "-1" and so leads to a rollback.
            strArr = New String(2) {}
            strArrMsg = New String(2) {}
            strUnAuthStatus = New String(2) {}
            strFasRecs = ""
            strFasDet = ""

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Draft or unauthorised key; a "GC" save deletes the draft under it after a successful
            ' insert.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            strTxnId = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            StrVchId = ""

            ' Pre-save key from the screen's FASTxnID; for "NC" and "GC" it is rebuilt after the
            ' insert using the new group id.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & _
                       dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""

            ' dsTranMst keeps only the header table once the four screen tables below are
            ' removed. Every builder reads the header as dsTranMst.Tables(0), so the header must
            ' be the table left at index 0.
            dsTranMst = dsOM.Copy
            ' dsTranDet holds the grid's detail lines. The builders write assigned serial numbers
            ' and transaction ids back into its rows. That is why it is serialised back into
            ' TranDet_GrdXml after a successful insert or modify: the screen then carries those
            ' ids.
            dsTranDet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml"), "")
            dsTranMst.Tables.Remove("INT_tMiscTxnDet")
            dsTranMst.Tables.Remove("TBLCONTROLDEF")
            dsTranMst.Tables.Remove("TBLCONTROL")
            dsTranMst.Tables.Remove("TBLOMTASK")


            ' For "NC" and "GC", FnChkApprv decides whether authorisation is needed. "0" means
            ' none is needed, so the entry is approved automatically and the FAS payloads are
            ' built now; otherwise it waits for approval and the FAS strings stay "".
            If strOPRTN = "NC" Or strOPRTN = "GC" Then

                strUnAuthStatus = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strUnAuthStatus(0) = "0" Then
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                    FnAssignToDS(dsTranMst, "APPROVE", "Y")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")
                    'Inserting in FAS Tables.
                    'Date:27-SEP-2011
                    FnInitDSForFAS()
                    ' DsFas was recreated just above because FnBuildFASRecs writes rows by loop
                    ' index and would break on rows left from an earlier save.
                    strFasRecs = FnBuildFASRecs(dsTranMst, dsTranDet)
                    'Initializing datasets used
                    FnInitFASDS()
                    ' FASTxnID is copied from dsTranMst, which keeps the value the screen sent;
                    ' the group id assigned later is not written back into dsTranMst.
                    strFasDet = FnBuildFASDet(dsTranMst, dsTranDet)


                Else
                    ' FnAssignToDS skips empty values, so these two calls only add the columns and
                    ' leave the row values untouched.
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsTranMst, "APPROVE", "N")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")

                End If
                ' Creator stamps are set for both new-entry branches.
                FnAssignToDS(dsTranMst, "CRTDBY", strUsrID)
                FnAssignToDS(dsTranMst, "CRTDDT", strLogDtTime)

            ElseIf strOPRTN = "MC" Then
                ' Modify stamps the modifier and returns the record to pending approval with
                ' send-to-edit "Y".
                FnAssignToDS(dsTranMst, "LSTMODBY", strUsrID)
                FnAssignToDS(dsTranMst, "LSTMODDT", strLogDtTime)

                FnAssignToDS(dsTranMst, "APPROVE", "N")
                FnAssignToDS(dsTranMst, "REJECT", "N")
                FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")


            ElseIf strOPRTN = "A" Then

                ' Approval stamps the current user as approver and builds the FAS payloads that
                ' the ledger posting sends.
                FnAssignToDS(dsTranMst, "APPROVE", "Y")
                FnAssignToDS(dsTranMst, "REJECT", "N")
                FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")
                FnAssignToDS(dsTranMst, "LSTAPPRVDBY", strUsrID)
                FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                'Inserting in FAS Tables.
                'Date:27-SEP-2011
                FnInitDSForFAS()
                strFasRecs = FnBuildFASRecs(dsTranMst, dsTranDet)
                'Initializing datasets used
                FnInitFASDS()
                strFasDet = FnBuildFASDet(dsTranMst, dsTranDet)

            End If


            ' Recreates the header, detail and both ledger datasets. The builders write row 0 or
            ' rows by index, and FnBuildHdrDS adds a BRDID column that a second add would reject.
            FnInitializesDS()
            ' Sets strIGrp, which the detail and ledger builders read.
            strMiscHdr = FnBuildMiscTxnHdrDS(dsTranMst, dsTranDet)
            ' Also sets intFinVal and writes new serials and TxnIDs into dsTranDet and dsMiscDet,
            ' which FnBuildHdrDS needs.
            strMiscDet = FnBuildMiscTxnDetDS(dsTranMst, dsTranDet)
            ' The three results are passed by position. strMiscHdr carries the MiscTxnHdr XML,
            ' strMiscDet the MiscTxnDet XML, and strLdgrXML the instant-ledger XML.
            strLdgrXML = FnBuildHdrDS(dsTranMst, dsTranDet)

            ' Insert path. The master rows are written first; on success the new group id is
            ' written into the screen, then the ledger is posted, then a "GC" draft is deleted.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                strArr = objDAL.FnInsertMiscTran(strUnqID, strMiscHdr, strMiscDet, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)
                If strArr(0) = "-1" Then
                    ' The key is rebuilt with the new group id: IBTNo "0" and group "1001" give
                    ' "0|1001|" followed by the business date. FnSetUnAuthorize stores the entry
                    ' under this key.
                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & _
                        strIGrp & "|" & _
                        dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                    dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") = strIGrp
                    ' Every grid row is marked "U" so that a later save of the same screen treats
                    ' the lines as existing.
                    FnAssignToDS(dsTranDet, "GrdRecStatus", "U")
                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    StrErrMsg = strArr(1)
                    'phase 2 changes
                    strMsgs = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, "MSG"))
                    ' P023 carries the new group id as its parameter.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs, "")
                    objILP.ScrXmlCaption = XMLCaption
                    ' No deletion XML is sent for an insert; the FAS strings are "" when the entry
                    ' awaits authorisation.
                    strArr = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFasRecs, strFasDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    ' A "GC" save removes its draft only after the insert and the posting have
                    ' succeeded. A failed draft delete appends P027 and leaves "0", so the whole
                    ' save rolls back.
                    If strOPRTN = "GC" And strArr(0) = "-1" Then
                        'Delete Draft Records.
                        'Date:03/09/2011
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
                ' TranDet_DelRows holds the grid rows removed on screen as XML fragments with no
                ' root element. They are wrapped in NewDataSet before parsing, and an empty value
                ' means nothing was removed.
                If dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows") = "" Then
                    strDelXML = ""
                    strLdgrDelXML = ""

                Else
                    strDelXML = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows") & "</NewDataSet>"
                    strLdgrDelXML = FnBuildDelXMl(dsTranMst, objTTDepr.FnXMLToDS(strDelXML, ""))
                End If
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ' The raw removed rows in strDelXML go to the master modify. Their ledger form in
                ' strLdgrDelXML, with rows flagged "WH", goes to ledger posting.
                strArr = objDAL.FnModifyMiscTran(strUnqID, strMiscHdr, strMiscDet, strDelXML, strMnuID, strOPRTN, strLang, Xmlstr)
                If strArr(0) = "-1" Then
                    StrErrMsg = strArr(1)
                    ' The grid XML is refreshed so the screen receives the serials and TxnIDs the
                    ' detail builder assigned to new lines.
                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    objILP.ScrXmlCaption = XMLCaption
                    strArr = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, strLdgrDelXML, strFasRecs, strFasDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    If strArr(0) <> "-1" Then StrErrMsg = strArr(1)
                Else
                    StrErrMsg = strArr(1)
                End If

            ElseIf strOPRTN = "R" Then
                ' Reject clears the unauthorised entry first and updates the master only when that
                ' succeeds; no ledger posting takes place.
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                strArrMsg = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If strArrMsg(0) = "-1" Then
                    strArr = objDAL.FnRejectMiscTran(strUnqID, strMiscHdr, strMiscDet, "", strMnuID, strOPRTN, strLang, Xmlstr)
                    StrErrMsg = strArr(1)
                End If
            ElseIf strOPRTN = "A" Then
                strMsgs = ""

                strDelXML = ""
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ' FnApprove codes: "1" lets approval proceed, "2" is treated as success with P014,
                ' and "3", "4" and "5" select P007, V040 and P008 and leave a non "-1" status that
                ' causes a rollback.
                strArr = objUnAuth.FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)
                'Checking the result of approve function and insert corresponding record
                If strArr(0) = "1" Then
                    ' The master is approved, and on "-1" the ledger is posted with the FAS
                    ' payloads built earlier in this call.
                    strArr = objDAL.FnApproveMiscTran(strUnqID, strMiscHdr, strMiscDet, strDelXML, strMnuID, strOPRTN, strLang, Xmlstr)
                    If strArr(0) = "-1" Then
                        StrErrMsg = strArr(1)
                        objILP.ScrXmlCaption = XMLCaption
                        strArr = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFasRecs, strFasDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    End If
                    'Auto Auth and Insufficient Balance
                    If strOPRTN = "A" And strArr(0) = "-1" Then
                        Dim strPreAdvID As String
                        ' The header's preadvpay value is passed on as the pre-advance id.
                        strPreAdvID = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("preadvpay")
                        ' The pre-advance call runs after a successful ledger posting and its result
                        ' replaces strArr, so its outcome is what the checks below see.
                        strArr = objDAL.FnPreAdvancePayement(strUnqID, strMiscHdr, strMiscDet, strOPRTN, strPreAdvID)
                    End If
                    If strArr(0) = "-1" Then
                        strMsgs = ""
                        ' A third slot other than "0" becomes the parameter of message P042, which
                        ' is appended after the main message.
                        If strArr(2) <> "0" Then
                            strMsgs = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strArr(2).ToString, objTTDepr.FNReadResource("P042", strLang, "MSG"))
                        End If
                        ' The unauthorised entry is removed once the approval is complete. Its
                        ' status drives the commit, and it selects P003 on success or E002 on
                        ' failure.
                        strArr = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If strArr(0) = "-1" Then
                            strErrMsgID = "P003"
                        Else
                            strErrMsgID = "E002"
                        End If
                    Else
                        StrErrMsg = strArr(1)
                    End If

                ElseIf strArr(0) = "2" Then
                    ' Code "2" is reported with P014 but still commits, because the status is set
                    ' to "-1".
                    strErrMsgID = "P014"
                    strArr(0) = "-1"
                ElseIf strArr(0) = "3" Then
                    strErrMsgID = "P007"
                ElseIf strArr(0) = "4" Then
                    strErrMsgID = "V040"
                ElseIf strArr(0) = "5" Then
                    strErrMsgID = "P008"

                End If
                ' When no code was chosen, strErrMsgID is Nothing, which Visual Basic treats as
                ' equal to "", so nothing is appended.
                If strErrMsgID <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strErrMsgID, "PROCESS", objTTDepr.FNReadResource(strErrMsgID, strLang, "MSG"), "")
                    If strMsgs <> "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                    End If
                End If
            End If


            ' After a successful new or modified entry, FnChkApprv is asked again. "-1" means
            ' authorisation is required, so the screen is stored in the unauthorised store; any
            ' other result is treated as success without storing.
            If strArr(0) = "-1" And (strOPRTN = "NC" Or strOPRTN = "GC" Or strOPRTN = "MC") Then
                strArr = objUnAuth.FnChkApprv(strUnqID, strMnuID)

                If strArr(0) = "-1" Then
                    ' Serialises dsOM as it now stands, including the new group id and the
                    ' refreshed grid XML, so a later "U" fetch restores the saved state.
                    strArr = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)
                    If strArr(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    strArr(0) = "-1"
                End If
            End If

            ' The single commit point for every tag; slot 0 of the returned array mirrors this
            ' decision.
            If strArr(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)

                strArrMsg(0) = "-1"
                strArrMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)

                strArrMsg(0) = "0"

                strArrMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            End If

            Return strArrMsg
        Catch
            ' Rolls back only if a transaction was begun, since the flag is set right after each
            ' FuncBeginTransaction.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Fills the single MiscTxnHdr row and returns it as attribute-format XML. It also fixes
    ''' strIGrp, which the detail and ledger builders read, so it must run first of the three.
    ''' </summary>
    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String

        Try
            Dim dCpy As New DataSet
            Dim dsKeyDet As New DataSet
            Dim drMiscTH As DataRow
            ' Assumes dsMiscHdr was just recreated. A second call without that adds another row,
            ' while the With block below writes only row 0.
            drMiscTH = dsMiscHdr.Tables("MiscTxnHdr").NewRow
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(drMiscTH)
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strTxnId = ""
                ' New group id from the per-branch "IGRP" sequence; FnSetAutoNum both reads and
                ' reserves the value.
                strIGrp = FnSetAutoNum("IGRP", strBrId)
            ElseIf strOPRTN = "MC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                dsKeyDet = objDAL.FnFetchKeyDet(strUnqID, dsTranMst.Tables(0).Rows(0)("FASTxnID"))
                strTxnId = ""
                ' Modify, approve and reject keep the record's existing group id.
                strIGrp = dsTranMst.Tables(0).Rows(0)("FASTxnID")
            End If
            With dsMiscHdr.Tables(0).Rows(0)
                .Item("OprBrID") = strBrId
                .Item("IBTNo") = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")
                .Item("InsGrpID") = strIGrp
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0)("IsRvrsl")
                .Item("JVNo") = ""
                ' The group id is written as both FASTxnID and InsGrpID.
                .Item("FASTxnID") = strIGrp
                .Item("TxnID") = ""
                ' Status columns depend on the tag: "I" marks a new header and "U" a modified one,
                ' while approve and reject set no GrdRecStatus.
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
                    ' Reject sets only this flag; the other status columns stay empty.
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
    ''' Builds one MiscTxnDet row per grid row and returns them as attribute-format XML. Along the
    ''' way it gives blank lines a serial number and a transaction id, and writes both back into
    ''' dsTranDet so the grid and the ledger builder see the same values.
    ''' </summary>
    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim dsDelRows As New DataSet
            Dim drMiscT As DataRow
            Dim dsBusnsOprtnDet As New DataSet
            Dim strOprID As String
            Dim strTxnType As String
            Dim strPrdType As String
            Dim strPrdID As String
            Dim strGLHeadID As String
            Dim dsOpID As New DataSet
            Dim index As Integer

            Dim intLastSlNo As Integer = 0
            For index = 0 To dsTranDet.Tables(0).Rows.Count - 1
                ' Blank serials are skipped; non-blank ones are converted with CInt, so they must
                ' be numeric.
                If Trim(dsTranDet.Tables(0).Rows(index)("TxnInsGrpSlNo")) <> "" Then
                    If CInt(dsTranDet.Tables(0).Rows(index)("TxnInsGrpSlNo")) > intLastSlNo Then
                        intLastSlNo = dsTranDet.Tables(0).Rows(index)("TxnInsGrpSlNo")
                    End If
                End If
            Next
            index = 0
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows")) <> "" Then
                dsDelRows = objTTDepr.FnXMLToDS("<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows") & "</NewDataSet>", "")
                For index = 0 To dsDelRows.Tables(0).Rows.Count - 1
                    If CInt(dsDelRows.Tables(0).Rows(index)("TxnInsGrpSlNo")) > intLastSlNo Then
                        intLastSlNo = dsDelRows.Tables(0).Rows(index)("TxnInsGrpSlNo")
                    End If
                Next
            End If

            ' Saved before new serials are handed out; FnBuildHdrDS starts its own counter from
            ' here.
            intFinVal = intLastSlNo

            For index = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drMiscT = dsMiscDet.Tables("MiscTxnDet").NewRow
                dsMiscDet.Tables("MiscTxnDet").Rows.Add(drMiscT)
                strPrdID = dsTranDet.Tables(0).Rows(index)("PrdID")
                strGLHeadID = dsTranDet.Tables(0).Rows(index)("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(index)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(index)("OptnTypeID")
                ' The first row uses its BOID as the operation id when one is given, but still
                ' looks up the credit operation for the product so that PrdType can be read below.
                ' All other rows ignore BOID.
                If index = 0 Then
                    If Trim(dsTranDet.Tables(0).Rows(index)("BOID")) <> "" Then
                        strOprID = dsTranDet.Tables(0).Rows(index)("BOID")
                        dsOpID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                    Else
                        ' The operation type follows TxnType: "Credit" selects MISCTRANCR and any
                        ' other value is handled as debit.
                        If dsTranDet.Tables(0).Rows(index)("TxnType") = "Credit" Then
                            dsOpID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                            strOprID = dsOpID.Tables(0).Rows(0)("OprtnId")
                        Else
                            dsOpID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
                            strOprID = dsOpID.Tables(0).Rows(0)("OprtnId")
                        End If
                    End If
                Else
                    If dsTranDet.Tables(0).Rows(index)("TxnType") = "Credit" Then
                        dsOpID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                        strOprID = dsOpID.Tables(0).Rows(0)("OprtnId")
                    Else
                        dsOpID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
                        strOprID = dsOpID.Tables(0).Rows(0)("OprtnId")
                    End If
                End If


                ' Product type from the lookup's second table; it also names the sequence used for
                ' new transaction ids.
                strPrdType = dsOpID.Tables(1).Rows(0)("PrdType")
                ' Option details are looked up by product, GL head, direction, operation id and
                ' option type; row 0 of the first table supplies OptnType and OptnId.
                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGLHeadID, IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)

                ' The row just added has the same index as the grid row, because dsMiscDet started
                ' empty and gains one row per iteration.
                With dsMiscDet.Tables(0).Rows(index)
                    ' A blank serial takes the next number, stored in both datasets: with the
                    ' counter at 4, the row gets 5 and the counter becomes 5.
                    If Trim(dsTranDet.Tables(0).Rows(index)("TxnInsGrpSlNo")) = "" Then
                        .Item("TxnInsGrpSlNo") = intLastSlNo + 1
                        dsTranDet.Tables(0).Rows(index)("TxnInsGrpSlNo") = intLastSlNo + 1
                        intLastSlNo = intLastSlNo + 1
                    Else
                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(index)("TxnInsGrpSlNo")
                    End If
                    ' A blank TxnIDHdr gets a new id from the sequence whose purpose is the
                    ' product type followed by "TXN", so type "P" uses "PTXN". The id is written
                    ' back so the saved grid XML keeps it.
                    If Trim(dsTranDet.Tables(0).Rows(index)("TxnIDHdr")) = "" Then
                        dsTranDet.Tables(0).Rows(index)("TxnIDHdr") = FnSetAutoNum(strPrdType & "TXN", strBrId)
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(index)("TxnIDHdr")
                    Else
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(index)("TxnIDHdr")
                    End If

                    .Item("BrId") = dsTranDet.Tables(0).Rows(index)("BrID")
                    .Item("PrdId") = dsTranDet.Tables(0).Rows(index)("PrdID")
                    .Item("AcctId") = dsTranDet.Tables(0).Rows(index)("AcctID")
                    .Item("GlHeadId") = dsTranDet.Tables(0).Rows(index)("GlHeadID")
                    If dsTranDet.Tables(0).Rows(index)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                    Else : .Item("OprType") = "MISCTRANDR"
                    End If
                    .Item("OprID") = strOprID
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(index)("OptnTypeID")
                    .Item("OptnID") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnId")
                    ' "Debit" maps to "D" and anything else to "C". The amount comes from DrAmt
                    ' for debits and from CrAmt otherwise.
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(index)("TxnType") = "Debit", "D", "C")
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(index)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(index)("DrAmt"), dsTranDet.Tables(0).Rows(index)("CrAmt"))
                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(index)("TxnCyID")

                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(index)("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(index)("Narration")
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    .Item("EMICHG") = dsTranDet.Tables(0).Rows(index)("CBOEMI")

                    'For AOD transaction.
                    If strOPRTN = "NC" Then
                        ' New entries mark every line "NI"; other tags pass on the grid's own
                        ' status, and the ledger builder treats "MI" and "NI" as new lines.
                        .Item("GrdRecStatus") = "NI"
                    Else
                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(index)("GrdRecStatus")
                    End If
                End With
            Next
            dsMiscDet.DataSetName = "NewDataSet"
            ' The table is renamed "MiscTxndet" before serialising, so the XML elements carry this
            ' spelling.
            dsMiscDet.Tables(0).TableName = "MiscTxndet"
            FnBuildMiscTxnDetDS = objTTDepr.FnXMLInAttrFrmt(dsMiscDet)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the instant-ledger XML. For each grid row it appends one Ledger element holding a
    ''' HeaderLdgr row and a DetailLdgr row, so two lines give two Ledger elements one after the
    ''' other. It reads strIGrp, intFinVal and the TxnIDs in dsMiscDet, so it runs after both master
    ''' builders.
    ''' </summary>
    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String

        Try
            Dim dsBusnsOprtnDet As New DataSet
            Dim drOwnlHdr As DataRow
            Dim drOwnlDet As DataRow
            Dim dsCrOprID As New DataSet
            Dim dsDrOprID As New DataSet
            Dim dsCrOprnID As New DataSet
            Dim dsDrOprnID As New DataSet
            Dim strPrdID As String
            Dim strGLHeadID As String
            ' intLastSlNo starts at the highest serial found by FnBuildMiscTxnDetDS. This method
            ' needs a freshly initialised dsOwnDet, because it adds the BRDID column and a second
            ' add would throw.
            Dim intLastSlNo As Integer = intFinVal
            Dim strOprID As String
            Dim strTxnType As String
            Dim loopvar As Integer
            Dim strLdgr As String
            Dim strLdgrXML As String

            'Adding column in dataset
            dsOwnDet.Tables("DetailLdgr").Columns.Add("BRDID", System.Type.GetType("System.String"))
            ' The header and detail tables are emptied at the end of each pass, so every pass
            ' works on row 0.
            For loopvar = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drOwnlHdr = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drOwnlHdr)

                ' Four lookups per line: the product's credit and debit operation ids, and the
                ' generic credit and debit operation ids used for the contra entry.
                dsCrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(loopvar)("PrdID"))
                dsDrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(loopvar)("PrdID"))
                dsCrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsDrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                ' The ledger type comes from the credit lookup whatever the line's direction; it
                ' fills Ldgr and drives the "BRS" test below.
                strLdgr = dsCrOprID.Tables(1).Rows(0)("PrdType")

                With dsOwnHdr.Tables(0).Rows(0)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(loopvar)("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(loopvar)("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(loopvar)("AcctID")
                    .Item("OprBrID") = strBrId

                    'Filling TxnID in Instant Ledger with Det TxnID
                    'Date:20_AUG_2011
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(loopvar)("TxnID")
                    .Item("FASTxnID") = strIGrp
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    ' Copied straight from the grid row.
                    .Item("TTNDAcctlsas") = dsTranDet.Tables(0).Rows(loopvar)("TTNDAcctlsas")

                    ' OprID is the line's BOID when given, otherwise the product operation for the
                    ' line's direction.
                    If dsTranDet.Tables(0).Rows(loopvar)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(loopvar)("BOID")) = "" Then
                            .Item("OprID") = dsCrOprID.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(loopvar)("BOID")
                        End If

                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(loopvar)("BOID")) = "" Then
                            .Item("OprID") = dsDrOprID.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(loopvar)("BOID")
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
                        ' On modify, lines flagged "MI" or "NI" are posted as inserts and the rest
                        ' as updates. The lines after this block then set CrtdDt and CrtdBy to the
                        ' modifier stamps for every line.
                        If dsTranDet.Tables(0).Rows(loopvar)("GrdRecStatus") = "MI" Or _
                                dsTranDet.Tables(0).Rows(loopvar)("GrdRecStatus") = "NI" Then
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

                        ' On approval the approver's stamps serve as the creation stamps of the
                        ' ledger header.
                        .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0)("LstApprvdDt")
                        .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0)("LstApprvdBy")
                        .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0)("LstApprvdDt")
                        .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0)("LstApprvdBy")
                    End If
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(loopvar)("TxnCyID")
                    ' One-based line number shared by the header and detail of the same Ledger
                    ' element, linking the two.
                    .Item("HdrUnqID") = loopvar + 1
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("FrmIDH") = "N"
                    .Item("Ldgr") = strLdgr
                    .Item("TxnSrc") = "M"
                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"
                End With
                dsOwnHdr.DataSetName = "NewDataSet"
                ' GetTagValue takes the inner content of the serialised NewDataSet. The new
                ' NewDataSet element stays open until the detail row is appended and closed after
                ' the detail block.
                strLdgrXML &= "<Ledger><NewDataSet>" & TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")
                drOwnlDet = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drOwnlDet)

                strPrdID = dsTranDet.Tables(0).Rows(loopvar)("PrdID")
                strGLHeadID = dsTranDet.Tables(0).Rows(loopvar)("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(loopvar)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(loopvar)("OptnTypeID")
                ' Reads the operation id just chosen for the header, so the header and detail
                ' agree on it.
                strOprID = dsOwnHdr.Tables(0).Rows(0)("OprID")
                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGLHeadID, IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)

                With dsOwnDet.Tables(0).Rows(0)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(loopvar)("OptnTypeID")
                    .Item("OptnName") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnName")
                    ' OptnID takes the line's GL head id here, while OptnType and OptnName come
                    ' from the lookup.
                    .Item("OptnID") = dsTranDet.Tables(0).Rows(loopvar)("GLHeadID")
                    ' Settlement id and name come from the lookup's second table, which must have
                    ' a row.
                    .Item("SetlmntID") = dsBusnsOprtnDet.Tables(1).Rows(0)("SetlmntId")
                    .Item("SetlmntOptnName") = dsBusnsOprtnDet.Tables(1).Rows(0)("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(loopvar)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(loopvar)("DrAmt"), dsTranDet.Tables(0).Rows(loopvar)("CrAmt"))
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(loopvar)("TxnID")
                    .Item("FASTxnID") = strIGrp

                    ' Approve and reject set no GrdRecStatus on the detail row.
                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        .Item("GrdRecStatus") = "I"
                    ElseIf strOPRTN = "MC" Then
                        If dsTranDet.Tables(0).Rows(loopvar)("GrdRecStatus") = "MI" Or _
                            dsTranDet.Tables(0).Rows(loopvar)("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If
                    End If
                    .Item("TokenNo") = 0

                    ' For a "BRS" ledger, lines whose grid status is "MI" or "NI" get a BRDID from
                    ' the sequence named by the ledger type; other lines leave it empty.
                    If strLdgr = "BRS" Then
                        If dsTranDet.Tables(0).Rows(loopvar)("GrdRecStatus") = "MI" Or _
                               dsTranDet.Tables(0).Rows(loopvar)("GrdRecStatus") = "NI" Then
                            .Item("BRDID") = FnSetAutoNum(strLdgr, strBrId)
                        End If
                    End If
                    ' Contra operation: when the first grid line has a BOID, every later line uses
                    ' that BOID; otherwise, and always for the first line, a credit takes the
                    ' generic debit operation and a debit the generic credit one.
                    If Trim(dsTranDet.Tables(0).Rows(0)("BOID")) <> "" Then
                        If loopvar <> 0 Then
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

                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(loopvar)("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(loopvar)("Narration")
                    .Item("HdrUnqID") = loopvar + 1
                    ' A serial of a single space takes the next number after intLastSlNo; any other
                    ' value is copied.
                    If dsTranDet.Tables(0).Rows(loopvar)("TxnInsGrpSlNo") = " " Then
                        .Item("InsGrpSlNo") = intLastSlNo + 1
                        intLastSlNo = intLastSlNo + 1
                    Else
                        .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(loopvar)("TxnInsGrpSlNo")
                    End If

                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strLdgr
                    .Item("TxnType") = IIf(strTxnType = "Debit", "D", "C")

                End With
                dsOwnDet.DataSetName = "NewDataSet"
                strLdgrXML &= TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strLdgrXML &= "</NewDataSet></Ledger>"
                ' Removing both rows leaves the tables empty for the next line, which again writes
                ' row 0.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next
            FnBuildHdrDS = strLdgrXML
        Catch ex As Exception
            Throw
        End Try
        Return FnBuildHdrDS

    End Function

    ''' <summary>
    ''' Builds ledger XML for grid lines removed during a modify, in the same shape as FnBuildHdrDS.
    ''' Every header and detail row is flagged "WH", ids and serials come from the removed line
    ''' itself, and HdrUnqID and ValueDt are empty. It reuses dsOwnHdr and dsOwnDet, which
    ''' FnBuildHdrDS leaves empty but with the BRDID column, and that column is left unfilled here.
    ''' </summary>
    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String

        Try

            Dim dsBusnsOprtnDet As New DataSet
            Dim drOwnlHdr As DataRow
            Dim drOwnlDet As DataRow
            Dim dCpy As New DataSet
            Dim dsCrOprID As New DataSet
            Dim dsDrOprID As New DataSet
            Dim dsCrOprnID As New DataSet
            Dim dsDrOprnID As New DataSet
            Dim strPrdID As String
            Dim strGLHeadID As String
            Dim strOprID As String
            Dim strTxnType As String
            Dim loopvar As Integer
            Dim strLdgr As String
            Dim strLdgrDelXML As String

            ' One Ledger element per removed line, in the order the removed rows appear.
            For loopvar = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drOwnlHdr = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drOwnlHdr)

                dsCrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(loopvar)("PrdID"))
                dsDrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(loopvar)("PrdID"))
                dsCrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsDrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                strLdgr = dsCrOprID.Tables(1).Rows(0)("PrdType")

                With dsOwnHdr.Tables(0).Rows(0)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(loopvar)("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(loopvar)("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(loopvar)("AcctID")
                    .Item("OprBrID") = strBrId
                    ' The removed line's own transaction id is used, since it was assigned when
                    ' the line was first saved.
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(loopvar)("TxnIDHdr")
                    ' FASTxnID comes from the master while InsGrpID comes from strIGrp; on modify
                    ' both hold the record's existing group id.
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    If dsTranDet.Tables(0).Rows(loopvar)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(loopvar)("BOID")) = "" Then
                            .Item("OprID") = dsCrOprID.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(loopvar)("BOID")
                        End If

                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(loopvar)("BOID")) = "" Then
                            .Item("OprID") = dsDrOprID.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(loopvar)("BOID")
                        End If

                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                    ' "WH" marks every header and detail row of this XML, whatever the line's
                    ' earlier status.
                    .Item("GrdRecStatus") = "WH"


                    .Item("CyFK") = dsTranDet.Tables(0).Rows(loopvar)("TxnCyID")
                    .Item("HdrUnqID") = ""
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strLdgr
                    .Item("TxnSrc") = "M"
                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"
                End With
                dsOwnHdr.DataSetName = "NewDataSet"
                strLdgrDelXML &= "<Ledger><NewDataSet>" & TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")
                drOwnlDet = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drOwnlDet)

                strPrdID = dsTranDet.Tables(0).Rows(loopvar)("PrdID")
                strGLHeadID = dsTranDet.Tables(0).Rows(loopvar)("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(loopvar)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(loopvar)("OptnTypeID")
                strOprID = dsOwnHdr.Tables(0).Rows(0)("OprID")
                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGLHeadID, IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)

                With dsOwnDet.Tables(0).Rows(0)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(loopvar)("OptnTypeID")
                    .Item("OptnName") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnName")
                    ' Unlike the insert builder, OptnID here comes from the option lookup rather
                    ' than from the GL head.
                    .Item("OptnID") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnId")
                    .Item("SetlmntID") = dsBusnsOprtnDet.Tables(1).Rows(0)("SetlmntId")
                    .Item("SetlmntOptnName") = dsBusnsOprtnDet.Tables(1).Rows(0)("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(loopvar)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(loopvar)("DrAmt"), dsTranDet.Tables(0).Rows(loopvar)("CrAmt"))
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(loopvar)("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")

                    .Item("GrdRecStatus") = "WH"
                    .Item("TokenNo") = 0

                    ' Same contra rule as FnBuildHdrDS, applied to the first removed line's BOID.
                    If Trim(dsTranDet.Tables(0).Rows(0)("BOID")) <> "" Then
                        If loopvar <> 0 Then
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
                    .Item("Narration") = dsTranDet.Tables(0).Rows(loopvar)("Narration")
                    .Item("HdrUnqID") = ""
                    ' The removed line keeps its original serial, which is why the detail builder
                    ' counted removed serials when choosing new ones.
                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(loopvar)("TxnInsGrpSlNo")
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strLdgr

                End With
                dsOwnDet.DataSetName = "NewDataSet"
                strLdgrDelXML &= TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strLdgrDelXML &= "</NewDataSet></Ledger>"
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next
            FnBuildDelXMl = strLdgrDelXML

        Catch ex As Exception
            Throw
        End Try
        Return FnBuildDelXMl

    End Function


    ''' <summary>
    ''' Returns a dataset with the same schema as dsTranDet that holds only the rows whose TxnType
    ''' equals strFilterTyp, for example "Credit". The filter value is placed between single quotes
    ''' in the Select expression.
    ''' </summary>
    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet
        Dim insertArr() As Object
        Dim dsFiltered As New DataSet
        Dim dsCopy As New DataSet
        Dim dtTrnsSchema As New DataTable
        Dim drResult() As Object
        Dim drnew As DataRow = dtTrnsSchema.NewRow
        dsCopy = dsTranDet.Copy()
        Dim objSchemaReader As Object
        ' Reading the copied schema gives the result the same table and column layout before any
        ' rows are loaded.
        objSchemaReader = New System.IO.StringReader(dsCopy.GetXmlSchema().ToString())
        dsFiltered.ReadXmlSchema(objSchemaReader)
        If (dsCopy.Tables(0).DefaultView.Count <> 0) Then
            dtTrnsSchema = dsCopy.Tables(0).Copy
        End If
        drResult = dsCopy.Tables(0).Select("TxnType = '" & strFilterTyp & "'")
        For i As Integer = 0 To drResult.Length - 1
            insertArr = drResult(i).ItemArray
            ' LoadDataRow with False leaves the loaded rows unaccepted, so they count as added
            ' rows.
            dsFiltered.Tables(0).LoadDataRow(insertArr, False)
        Next
        Return dsFiltered
    End Function
    ''' <summary>
    ''' Recreates the header, detail and both ledger datasets in one call; FnSetMiscTran runs it
    ''' right before the three master and ledger builders.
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
    ''' Defines the HeaderLdgr layout, all string columns. Each name must match an Item assignment
    ''' in the ledger builders, because assigning to a column not defined here throws.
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
                'Insert group id added in fas table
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
    ''' Defines the DetailLdgr layout. TokenNo is the only integer column, and BRDID is added later
    ''' by FnBuildHdrDS rather than here.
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
    ''' Defines the MiscTxnHdr layout written by FnBuildMiscTxnHdrDS. Columns the builder never sets
    ''' for a tag stay empty in the row.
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
    ''' Defines the MiscTxnDet layout filled by FnBuildMiscTxnDetDS, one row per grid line.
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
                .Add("EMICHG", System.Type.GetType("System.String"))
                'For AOD transaction.
                .Add("GrdRecStatus", System.Type.GetType("System.String"))
            End With

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Recreates the FASDet table; FnSetMiscTran calls it right before FnBuildFASDet because that
    ''' builder writes row 0.
    ''' </summary>
    Private Function FnInitFASDS()
        Try
            dsFasDet = New DataSet
            dsFasDet.Tables.Add("Table")
            dsFasDet.Tables(0).TableName = "FASDet"

            Dim CLnFasDet As DataColumnCollection
            CLnFasDet = dsFasDet.Tables(0).Columns
            With CLnFasDet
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
    ''' Builds a single FASDet row from the session branch, user and log date plus the header's
    ''' business date and FASTxnID, and returns it as attribute-format XML.
    ''' </summary>
    Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim dAmt() As Double
        Dim drMD As DataRow
        Try

            drMD = dsFasDet.Tables("FASDet").NewRow
            dsFasDet.Tables("FASDet").Rows.Add(drMD)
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
    ''' Dispatches view-type fetches: "V" and "M" validate the key and then read the record, while
    ''' "G", "U" and "H" read stored screens. Other tags return three Nothing slots. It relies on
    ''' the session fields FnFetchFrmDB set.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()
        Try
            Dim StrArr() As String = New String(2) {}
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            Select Case strOPRTN
                Case "V", "M"
                    ' Details are fetched only when key validation returns "-1"; otherwise the
                    ' validator's array goes back unchanged.
                    StrArr = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If StrArr(0) = "-1" Then

                        StrArr = FnFetchDetls(XMLStr)
                    End If
                Case "G", "U", "H"
                    StrArr = FnFetchHDU(XMLStr)

            End Select
            Return StrArr
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Prepares the parameters of the "VchrLst" report for this transaction, asks the report
    ''' service for its URL and places it in TBLCONTROLDEF.URL. Unless overrides are allowed,
    ''' business-rule validation runs first.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
        Dim strRepName As String
        Dim strReceiptNo As String
        Dim ReportUrl As String
        Dim Ds As DataSet
        Dim DsOC As DataSet
        Dim dsParam As DataSet
        Dim strArrParamName() As String
        Dim strArrParamTblName() As String
        Dim strArrParamField() As String
        Dim strArrbr() As String = New String(2) {}
        Dim strType As String
        Dim strArrRpt(3) As String
        Dim StrArrID(2) As String
        Dim strBrchId As String
        ReportUrl = ""
        Ds = New DataSet
        DsOC = New DataSet
        dsParam = New DataSet
        Dim strArrsts() As String = New String(2) {}

        Try

            'To pick the report parameters
            'date 06/06/2011

            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            ' Replaces the instance language with the browser language, so later messages from
            ' this instance use it too.
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strBrchId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")

            strConn = objBConfg.GetCnStr
            ' strUnqID is not rebuilt here; it is the value the calling entry built.
            objTxn.FuncCreateConnection(strUnqID, strConn)

            strRepName = "VchrLst"
            Dim strXML1 As String = objTTDepr.FnDSToXML(dsOM)
            Dim ObjDs As New DataSet
            ' Column 1 of the control row is read by position as XML. It must parse into a table
            ' with at least two rows, because rows 0 and 1 are both written below.
            ObjDs = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)(1), "")

            ObjDs.Tables(0).TableName = "TBLCONTROL"

            ObjDs.Tables(0).Columns.Add("VchrDt")

            ObjDs.Tables(0).Columns.Add("VchrType")
            ObjDs.Tables(0).Columns.Add("FromDate")
            ObjDs.Tables(0).Columns.Add("OptionType")
            ObjDs.Tables(0).Columns.Add("ToDate")
            ObjDs.Tables(0).Columns.Add("FromNo")
            ObjDs.Tables(0).Columns.Add("ToNo")

            ObjDs.Tables(0).Rows(0)("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            ObjDs.Tables(0).Rows(0)("VchrType") = "JVP"
            ObjDs.Tables(0).Rows(0)("FromDate") = ""
            ObjDs.Tables(0).Rows(0)("OptionType") = "ALL"
            ObjDs.Tables(0).Rows(0)("ToDate") = ""
            ObjDs.Tables(0).Rows(0)("FromNo") = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            ObjDs.Tables(0).Rows(0)("ToNo") = ""


            ObjDs.Tables(0).Rows(1)("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            ObjDs.Tables(0).Rows(1)("VchrType") = "JVP"
            ObjDs.Tables(0).Rows(1)("FromDate") = ""
            ObjDs.Tables(0).Rows(1)("OptionType") = "ALL"
            ObjDs.Tables(0).Rows(1)("ToDate") = ""
            ObjDs.Tables(0).Rows(1)("FromNo") = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")

            ObjDs.Tables(0).Rows(1)("ToNo") = ""
            ' CBool("True") is True, so validation runs only when AllowOverride is False; with an
            ' override, slot 0 is set to "-1" and the report is built directly.
            If (AllowOverride <> CBool("True")) Then
                strArrbr = objbr.FnBrValidation(strMnuID, strXML1, strOPRTN, strUnqID, strLang, False, "", "", "", "", "")
            Else
                strArrbr(0) = "-1"
            End If

            ' A validation result of "0" returns the validator's array as it is; any other value
            ' goes on to build the report.
            If strArrbr(0) = 0 Then

            Else
                strArrbr(0) = "-1"
                strArrbr = objReports.FnGetParamByOrder(strUnqID, strRepName)
                If strArrbr(0) = "-1" Then
                    Ds = objTTDepr.FnXMLToDS(strArrbr(1), "")

                    ' One parameter slot per row of the report's parameter list.
                    ReDim strArrParamName(Ds.Tables(0).Rows.Count - 1)
                    ReDim strArrParamField(Ds.Tables(0).Rows.Count - 1)
                    ReDim strArrParamTblName(Ds.Tables(0).Rows.Count - 1)
                    For index As Integer = 0 To Ds.Tables(0).Rows.Count - 1
                        strArrParamName(index) = Ds.Tables(0).Rows(index)("ParameterName")
                        strArrParamTblName(index) = Ds.Tables(0).Rows(index)("ParamTblName")
                        strArrParamField(index) = Ds.Tables(0).Rows(index)("ParameterField")
                        ' Parameter sections: "D" reads a field from the control data, "H" an
                        ' entity value, "V" the stored ParamValue, and "X" the voucher number.
                        ' Each name becomes "name=value".
                        strType = Ds.Tables(0).Rows(index)("ParamSection")
                        If strType = "D" Then
                            ' Takes the field from ObjDs, whose only table is named TBLCONTROL, so
                            ' a different ParamTblName yields Nothing and an empty value. With
                            ' section "X" and FASTxnID "1001", a parameter named "P1" becomes
                            ' "P1=1001".
                            strArrParamName(index) += "=" & FnGetFldValues(ObjDs, strArrParamTblName(index), strArrParamField(index))
                        ElseIf strType = "H" Then
                            strArrParamName(index) += "=" & objBSyGen.FnRtnEntColValue(ColnEntVar, strArrParamField(index))
                        ElseIf strType = "X" Then
                            strArrParamName(index) += "=" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
                        ElseIf strType = "V" Then
                            strArrParamName(index) = strArrParamName(index) + "=" + Ds.Tables(0).Rows(index)("ParamValue")
                        End If
                    Next
                    ' Closed before the report call; the Finally block closes the same name again.
                    objTxn.FuncCloseConnection(strUnqID)
                    ReportUrl = objViewReport.ViewReport(strUnqID, strRepName, strUsrID, strArrParamName, Nothing, Nothing)

                    strArrbr(0) = "-1"
                    dsOM.Tables("TBLCONTROLDEF").Rows(0)("URL") = ReportUrl
                    'Date:23_July_2012
                    strReceiptNo = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID").ToString
                    ' P010 uses literal text built from the FASTxnID rather than resource text.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " & strReceiptNo, "")
                    strArrbr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    strArrbr(0) = "0"
                    ' When no parameters are found for the report, V002 is appended and "0" is
                    ' returned.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"), "")
                    strArrbr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)


                End If

            End If

            Return strArrbr
        Finally
            objTxn.FuncCloseConnection(strUnqID)


        End Try

    End Function
    ''' <summary>
    ''' Returns row 0 of the named field from the first table whose name matches. A blank or
    ''' all-space value becomes the literal "Null", and when no table matches the result is Nothing.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String

        Dim fldValue As Object
        Try
            For c As Integer = 0 To Ds.Tables.Count - 1
                If Ds.Tables(c).TableName = TableName Then
                    fldValue = Ds.Tables(c).Rows(0)(FieldName)
                    If Len(Trim(fldValue)) = 0 Then
                        fldValue = "Null"
                    End If
                    Return fldValue

                End If
            Next

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Reads a record for view or modify. "V" loads the stored lines into the grid and sets
    ''' record-status entities. "M" restores the pending screen from the unauthorised store whether
    ''' or not the master select found the record. The final block maps the outcome to a status and
    ''' message.
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        Dim StrArr() As String
        Dim StrArrTxn() As String
        Dim strBusnDt, StrIBTNo, StrGrpID, StrHK As String
        Dim dsFetch As DataSet
        Dim objScrDAL As DAL_MiscTrans_CRV_bulk

        Try
            StrArr = New String(2) {}
            StrArrTxn = New String(2) {}
            dsFetch = New DataSet
            ' objScrDAL is the same instance as objDAL, not a separate one.
            objScrDAL = objDAL

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strTxnFlg = "Y"
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
            End If
            ' Reads the values again after the blank-to-"0" step, so the key below always has a
            ' numeric IBT part.
            StrIBTNo = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")
            StrGrpID = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            strBusnDt = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            StrArrTxn = objScrDAL.FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, StrGrpID, StrHK, strBusnDt, "0")
            If StrArrTxn(0) = "-1" Then
                If strOPRTN = "V" Then
                    dsFetch = objTTDepr.FnXMLToDS(StrArrTxn(1), "")
                    dsFetch.Tables(0).TableName = "ITEMDET"
                    ' The header-key columns are dropped before the lines become grid XML, as in
                    ' the IBT fetch.
                    dsFetch.Tables(0).Columns.Remove("FASTxnID")
                    dsFetch.Tables(0).Columns.Remove("BusnDt")
                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsFetch)
                    ' Key IBTNo|FASTxnID|BusnDt, the same form the save path used when it stored
                    ' the record.
                    strScrMVal = StrIBTNo & "|" & StrGrpID & "|" & strBusnDt
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                    StrArrTxn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                ElseIf (strOPRTN = "M" And StrArrTxn(0) = "-1") Then

                    strScrMVal = StrIBTNo & "|" & StrGrpID & "|" & strBusnDt
                    ' For "M" the unauthorised entry holds the full pending screen; FnChkRtnDS
                    ' parses it and replaces dsOM.
                    StrArrTxn = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)

                    If StrArrTxn(0) = "-1" Then
                        StrArrTxn = FnChkRtnDS(objTTDepr.FnXMLToDS(StrArrTxn(1), ""), XMLstr, "")
                    End If

                Else
                    StrArrTxn(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", objTTDepr.FNReadResource("V038", strLang, "MSG"), "")
                    StrArrTxn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    StrArrTxn(2) = "0"
                End If
            ElseIf (strOPRTN = "M" And StrArrTxn(0) = "0") Then
                strScrMVal = StrIBTNo & "|" & StrGrpID & "|" & strBusnDt
                StrArrTxn = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)

                If StrArrTxn(0) = "-1" Then
                    StrArrTxn = FnChkRtnDS(objTTDepr.FnXMLToDS(StrArrTxn(1), ""), XMLstr, "")
                End If
            End If
            ' Outcome mapping: "-1" passes the XML through; "6" adds P009; a third slot of "0"
            ' returns the XML with failure and no new message; anything else adds P019 for view or
            ' V017 for modify.
            If StrArrTxn(0) = "-1" Then
                StrArr(0) = "-1"
                StrArr(1) = StrArrTxn(1)


            ElseIf StrArrTxn(0) = "6" Then
                StrArr(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                StrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            ElseIf StrArrTxn(2) = "0" Then
                StrArr(0) = "0"
                StrArr(1) = StrArrTxn(1)
            Else
                StrArr(0) = "0"
                If strOPRTN = "V" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                End If
                StrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return StrArr
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Restores a stored screen by the HDU_PK_ID key: "G" from drafts and "U" from the unauthorised
    ''' store. "H" fetches nothing and so always ends with Err013. Any failure appends the tag's
    ''' error message and rebuilds slot 1 from dsOM.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Dim StrArr() As String
        Dim StrArrTxn() As String
        Dim dTblHdr As DataTable
        Dim dTblCtrl As DataTable
        Dim dTblCtrlDef As DataTable
        Dim dTblGLBal As DataTable
        Dim dsCBSData As DataSet
        Dim dsGLBal As DataSet

        Try
            StrArr = New String(2) {}
            StrArrTxn = New String(2) {}
            dsCBSData = New DataSet
            dsGLBal = New DataSet
            dTblHdr = New DataTable(strTNameHdr)
            dTblCtrl = New DataTable("TBLCONTROL")
            dTblCtrlDef = New DataTable("TBLCONTROLDEF")
            dTblGLBal = New DataTable("FAS_tDayTrans")

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strTxnFlg = "Y"
            ' With no key, slot 0 is "0", and the block below adds the error message and replaces
            ' slot 1.
            If strKeyID <> "" Then
                Select Case strOPRTN
                    Case "G"
                        StrArr = objDrafts.FnGetDraft(strUnqID, strKeyID)
                        If StrArr(0) = "-1" Then
                            StrArr = FnChkRtnDS(objTTDepr.FnXMLToDS(StrArr(1), ""), XMLstr, strOPRTN)
                        End If
                    Case "U"
                        StrArr = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                        If StrArr(0) = "-1" Then
                            StrArr = FnChkRtnDS(objTTDepr.FnXMLToDS(StrArr(1), ""), XMLstr, strOPRTN)
                        End If
                    ' Leaves StrArr with Nothing slots, which the test below treats as failure.
                    Case "H"
                End Select

            Else
                StrArr(0) = "0"
                StrArr(1) = XMLstr
            End If

            If StrArr(0) <> "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error", objTTDepr.FNReadResource("Err012", strLang, "MSG"), "")
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error", objTTDepr.FNReadResource("Err013", strLang, "MSG"), "")
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error", objTTDepr.FNReadResource("Err011", strLang, "MSG"), "")
                End If
                StrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If


            Return StrArr
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Stores or updates the screen XML in the unauthorised store under strScrMVal. For "MC" an
    ''' existing entry under the own menu is updated; otherwise a new entry is inserted. When a
    ''' parent menu id is set and the parent has no entry yet, ParentXML is stored under the parent
    ''' menu first and the own entry only if that succeeds. Any failed insert is reported as "0".
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Try
            Dim strArrMsg() As String
            Dim strArr() As String = New String(2) {}
            strArrMsg = New String(2) {}

            With objUnAuth
                ' Called before any store operation on every path.
                .FuncInitComp()
                If Oprtn = "MC" Then
                    strArrMsg = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    ' "0" means no pending entry exists for this key under the own menu, so an
                    ' insert is needed instead of an update.
                    If strArrMsg(0) = "0" Then
                        If _ParentMnuId <> "" Then
                            strArrMsg = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If strArrMsg(0) = "0" Then
                                strArrMsg = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                                If strArrMsg(0) = "-1" Then
                                    strArrMsg = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                    If strArrMsg(0) <> "-1" Then
                                        strArrMsg(0) = "0"
                                    End If
                                Else
                                    strArrMsg(0) = "0"
                                End If
                            Else
                                strArrMsg = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If strArrMsg(0) <> "-1" Then
                                    strArrMsg(0) = "0"
                                End If
                            End If
                        Else
                            strArrMsg = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If strArrMsg(0) <> "-1" Then
                                strArrMsg(0) = "0"
                            End If
                        End If
                    Else
                        ' Updates the existing entry and records the modifier and date passed in;
                        ' the caller passes strLogDtTime and strUsrID for them.
                        strArrMsg = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                    End If
                    'Editing Delete Grid Records.
                    'Date:05-SEP-2011
                Else
                    ' New-entry path for "NC" and "GC", using the same parent-first rule as the
                    ' modify path.
                    If _ParentMnuId <> "" Then
                        strArrMsg = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If strArrMsg(0) = "0" Then
                            strArrMsg = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                            If strArrMsg(0) = "-1" Then
                                strArrMsg = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If strArrMsg(0) <> "-1" Then
                                    strArrMsg(0) = "0"
                                End If
                            Else
                                strArrMsg(0) = "0"
                            End If
                        Else
                            strArrMsg = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If strArrMsg(0) <> "-1" Then
                                strArrMsg(0) = "0"
                            End If
                        End If
                    Else
                        strArrMsg = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If strArrMsg(0) <> "-1" Then
                            strArrMsg(0) = "0"
                        End If
                    End If
                End If
            End With

            Return strArrMsg
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Saves the whole screen as a draft in its own transaction: it inserts when HDU_PK_ID is empty
    ''' and updates that draft otherwise. On success it commits and adds P005; on failure it rolls
    ''' back and adds P026.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        Dim StrArr() As String
        Dim strDraftXML As String
        Dim strDraftID As String
        Try
            StrArr = New String(2) {}

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The complete dsOM is stored, so a later "G" fetch restores every table of the
            ' screen.
            strDraftXML = objTTDepr.FnDSToXML(dsOM)
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & _
                dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"
            strDraftID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            With objDrafts
                If strDraftID = "" Then
                    StrArr = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, strDraftXML, strUsrID, strLogDtTime)
                Else
                    StrArr = .FnUpdateDraft(strUnqID, strDraftID, strDispFld, strDraftXML, strUsrID, strLogDtTime)
                End If
            End With

            If StrArr(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                StrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                StrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            ' Closed here after the commit or rollback; the calling entry's Finally closes the
            ' same name again.
            objTxn.FuncCloseConnection(strUnqID)
            Return StrArr
        Catch
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Restores a stored screen: the first cell of DS holds the saved screen XML, which replaces
    ''' dsOM. The current request's HDU_PK_ID is kept so the screen still points at the stored
    ''' entry. When DS or the parsed XML has no rows, the result is "0" or three Nothing slots.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Dim dsFetch As DataSet

        Try
            dsFetch = New DataSet
            Dim strKeyID As String
            Dim StrArr() As String = New String(2) {}
            ' Parses the caller's XML first so the key can be read from the current screen before
            ' dsOM is replaced.
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            Dim strXML As String

            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    strXML = DS.Tables(0).Rows(0)(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(strXML, "")
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy
                            'Making changed xml structure compatible
                            dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strKeyID
                            StrArr(0) = "-1"
                            ' For "U" the record key becomes the unauthorised entry's id rather
                            ' than the IBT|group|date form.
                            If strOPRTN = "U" Then strScrMVal = strKeyID
                            ' Record-status entities are loaded for "M", "U" and "H" but not for a
                            ' draft restore under "G".
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If
                            StrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            StrArr(0) = "0"
                            StrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        StrArr(0) = "0"
                        StrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                End If
            End If
            Return StrArr
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Recreates the TransactionDetails table for the FAS payload, all string columns;
    ''' FnBuildFASRecs writes rows by loop index, so it must follow this call.
    ''' </summary>
    Private Function FnInitDSForFAS()
        Try
            DsFas = New DataSet
            DsFas.Tables.Add("TransactionDetails")
            Dim ColF As DataColumnCollection
            ColF = DsFas.Tables(0).Columns

            With ColF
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
    ''' Builds one TransactionDetails row per grid line, with voucher type "CRV", an empty voucher
    ''' number, the business date as available date and the branch currency for every line, and
    ''' returns the table as attribute-format XML.
    ''' </summary>
    Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim dAmt() As Double
        Dim drMD As DataRow
        Try
            For loopvar As Integer = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drMD = DsFas.Tables("TransactionDetails").NewRow
                DsFas.Tables("TransactionDetails").Rows.Add(drMD)
                With DsFas.Tables(0).Rows(loopvar)
                    .Item("OprtngBrID") = strBrId
                    .Item("VchType") = "CRV"
                    .Item("VchNo") = ""
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(loopvar)("PrdID")
                    .Item("GLHeadID") = dsTranDet.Tables(0).Rows(loopvar)("GlHeadId")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(loopvar)("AcctID")
                    .Item("AcctBrID") = dsTranDet.Tables(0).Rows(loopvar)("BrID")

                    .Item("ValDt") = dsTranDet.Tables(0).Rows(loopvar)("ValueDt")
                    .Item("AvalDt") = strBusnsDt
                    ' "Debit" maps to "D" and any other value to "C"; both amount columns are
                    ' copied as they are.
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(loopvar)("TxnType") = "Debit", "D", "C")
                    .Item("DrAmt") = dsTranDet.Tables(0).Rows(loopvar)("DrAmt")
                    .Item("CrAmt") = dsTranDet.Tables(0).Rows(loopvar)("CrAmt")
                    .Item("CyID") = strCyId
                    .Item("Narration") = dsTranDet.Tables(0).Rows(loopvar)("Narration")
                    .Item("InitFrom") = "FAS"
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0)("IsRvrsl")
                End With
            Next
            FnBuildFASRecs = objTTDepr.FnXMLInAttrFrmt(DsFas)
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the next sequence value for a purpose and branch without reserving it; when the
    ''' sequence returns no rows the result is Nothing.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim GenDs As DataSet
        Dim SeqDs As DataSet
        Dim rtn_GenId As String
        Try
            GenDs = New DataSet
            SeqDs = New DataSet
            'Added for sequence creator security on 201106
            With objSeqGen
                GenDs = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID), "")
                If GenDs.Tables.Count > 0 Then
                    If GenDs.Tables(0).Rows.Count > 0 Then
                        rtn_GenId = GenDs.Tables(0).Rows(0)("Value")
                        FnGenID = rtn_GenId
                        Exit Function
                    End If
                End If
            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reserves strCurVal in the sequence. When the service reports a change, its own value is
    ''' returned instead of strCurVal.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim GenDs As New DataSet
            Dim SeqDs As New DataSet
            Dim ret_SetId As String
            'Added for sequence creator security on 201106
            SeqDs = objTTDepr.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
            If SeqDs.Tables(0).Rows(0)("Changed") <> "0" Then
                ret_SetId = SeqDs.Tables(0).Rows(0)("Value")
            Else
                ret_SetId = strCurVal
            End If
            Return ret_SetId
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Gets the next sequence value and then reserves it. If the reservation reports Changed "1",
    ''' the value it returns is used instead: a fetched "1001" that comes back changed to "1002"
    ''' yields "1002". An empty result returns Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim GenDs As New DataSet
            Dim SeqDs As New DataSet
            Dim strSeqID As String
            'Added for sequence creator security on 201106
            GenDs = objTTDepr.FnXMLToDS(objSeqGen.GetNextValue(strUnqID, strPurpose, strBrID), "")
            If GenDs.Tables.Count > 0 Then
                If GenDs.Tables(0).Rows.Count > 0 Then
                    strSeqID = GenDs.Tables(0).Rows(0)("Value")
                    'Added for sequence creator security on 201106
                    SeqDs = objTTDepr.FnXMLToDS(objSeqGen.SetNextValue(strUnqID, strSeqID, strPurpose, "", strBrID), "")
                    If SeqDs.Tables(0).Rows(0)("Changed") = "1" Then
                        Return SeqDs.Tables(0).Rows(0)("Value")
                    Else
                        Return strSeqID
                    End If
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds the column to the first table when it is missing and writes the value into every row,
    ''' but only when the value is non-empty. An empty value therefore only ensures the column
    ''' exists.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim row As Integer
            If Not DSet.Tables(0).Columns.Contains(ItmName) Then DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            For row = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then DSet.Tables(0).Rows(row)(ItmName) = ItmVal.ToString
            Next
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds approval XML with one HeaderDetail row from the session menu, branch, group id,
    ''' business date and user, with a fixed transaction-source text and empty operation, settlement
    ''' and UI-map ids.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String
        Dim ColAppLst As DataColumnCollection
        Dim drAppDet As DataRow
        Dim straApp() As String
        Try
            dsApproval = New DataSet
            straApp = New String(2) {}
            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                ColAppLst = .Tables(0).Columns
                .Tables(0).TableName = "HeaderDetail"
            End With
            With ColAppLst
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
            drAppDet = dsApproval.Tables(0).NewRow
            dsApproval.Tables(0).Rows.Add(drAppDet)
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


        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sets the task name for "N" and "NC" and returns the dataset unchanged. The parameter and the
    ''' local strTNameDet hide the fields of the same names.
    ''' </summary>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        Dim STaskGrpID As String
        Try
            Dim strTNameDet As String
            strTNameDet = "INT_tMiscTxnDet"

            If strOPRTN = "N" Or strOPRTN = "NC" Then
                ' STaskGrpID is never assigned, so Nothing & "HideKeyFlds" gives "HideKeyFlds",
                ' the same value FnFetchFrmDB sets for a new entry.
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", STaskGrpID & "HideKeyFlds")
            End If
            Return dsOM
        Catch
            Throw
        End Try
    End Function

End Class
