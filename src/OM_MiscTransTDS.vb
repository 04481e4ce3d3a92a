' Handles one screen for miscellaneous transactions that post "TDS Credit" and "MISCTRANDR"
' operations: it fetches, saves, deletes, drafts and prints them. Each public entry point parses
' the request XML into the shared dataset dsOM and the entity collection ColnEntVar. It copies
' session values into class fields, opens a connection keyed by strUnqID and branches on the
' operation tag. Results come back as a string array: element 0 is the status ("-1" means success,
' "0" failure) and element 1 is the rebuilt screen XML. On the confirm path, FnSetToDB calls
' FnConfirm, which calls FnSetMiscTran. FnSetMiscTran fills class-level datasets through the
' builder methods in a fixed order, then writes header, detail, ledger and unauthorised entries
' inside one transaction.
Imports System.Xml
Imports System.IO
Imports WELNONO.FAS.BL
Imports DAL_FAS
Imports WELNONOFRW.FRW.TTSeqCreator
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.FAS
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONO.FAS.DAL
Imports WELNONO.ERRHandler
Imports System.Security.Cryptography
Imports WELNONO.WELNONOGEN
Imports WELNONO.DAL_WELNONO

Imports WELNONO.OM_Reports
Imports WELNONO.DAL_Reports
Imports WELNONO.BRValidation

Partial Public Class OM_MiscTransTDS

#Region "Globle Variables declarations..."
    ''' <summary>
    ''' Helper objects are created once per instance and reused by every call on it. The same
    ''' instance therefore keeps data-access state, such as the connection keyed by strUnqID,
    ''' between the open in an entry point and the close in its Finally block.
    ''' </summary>
    Dim objAdds As New DAL_Address
    Dim objBSyGen As New clsWELNONOGEN
    Dim objDALBSy As New clsWELNONO
    Dim objBL As New BL_MiscTrans
    Dim objDAL As New DAL_MiscTrans
    Private objILP As New clsInstLdgrPosting
    Dim objTxn As New DAComCon
    Dim objXMLMsg As New clsXMLMessage
    Dim objBConfg As New CBS_Config
    Dim objSeqGen As New DAComCon_SeqCreator
    Dim objUnAuth As New TTUnAuthorized
    Dim objTTDepr As New StrManip
    Dim objDrafts As New DAL_Draft
    Dim objbr As New ClsBRValidation
    Dim objViewReport As New Report
    Dim objReports As New DAL_Report
    ''' <summary>
    ''' dsOM holds the current screen state. Each FuncGetXMLString call replaces it with the parsed
    ''' request, and FuncSetXMLString serializes it back, so any change a method makes to dsOM
    ''' before that serialization reaches the caller's response.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' ColnEntVar holds the "ev..." entity values parsed from the request. FnRtnEntColValue reads
    ''' them and FnChngEntColValues changes them, and they are written back into the response XML
    ''' together with dsOM.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim ColnEntVar1() As Collection

    ''' <summary>
    ''' The default language is used for resource messages. Fnprint overwrites it from evUsrBrwLang,
    ''' so later calls on the same instance keep that language.
    ''' </summary>
    Dim strLang As String = "en-US"
    ''' <summary>
    ''' strTxnFlg is set to "Y" right after a transaction is begun, so catch blocks roll back only
    ''' when this call actually opened one. FnSetMiscTran resets it to "N" at its start.
    ''' </summary>
    Dim strTxnFlg As String

    ''' <summary>
    ''' strKeyID holds the HDU_PK_ID key from TBLCONTROLDEF. FnFetchHDU uses it to load a draft or
    ''' an unauthorised copy, and the "GC" path uses it to delete the draft after posting.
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
    ''' strUnqID is the user ID, menu ID and request date-time joined without separators. For
    ''' example, "U1", "M5" and "T9" give "U1M5T9". Every connection, transaction and data-access
    ''' call in one request is keyed by this value.
    ''' </summary>
    Dim strUnqID As String
    ''' <summary>
    ''' The public entry points set strTNameHdr to "INT_tMiscTxnHdr", and the private methods index
    ''' dsOM with it. A private method reached without an entry point having set it would index with
    ''' Nothing.
    ''' </summary>
    Dim strTNameHdr As String
    Dim strTNameDet As String
    Dim strBrId As String
    Dim strOprBrID As String
    Dim strDispFld As String
    Dim strCyId As String
    Dim DsFas As New DataSet
    Dim strXML As String
    Dim XMLCaption As String
    Dim xmlDoc As New XmlDocument
    Dim strTxnId As String
    Dim StrVchId As String
    ''' <summary>
    ''' strIGrp is the instruction group number shared by header, detail and ledger rows. For "NC"
    ''' and "GC" it comes from the "IGRP" sequence; for "MC", "A" and "R" it is the existing
    ''' FASTxnID. After an insert it is written back into FASTxnID.
    ''' </summary>
    Dim strIGrp As String
    Dim strBusnsDt As String
    ''' <summary>
    ''' FnInitializesDS rebuilds these working datasets before each save. The builders append rows
    ''' to them, and the ledger builders remove their rows again after each block.
    ''' </summary>
    Dim dsOwnHdr As DataSet
    Dim dsOwnDet As DataSet
    Dim dsMiscHdr As DataSet
    Dim dsMiscDet As DataSet
    Dim dsFasDet As DataSet
    Dim dsApproval As DataSet
    ''' <summary>
    ''' intFinVal is the highest detail serial number found in the grid and in the deleted rows
    ''' before new numbers are handed out. FnBuildHdrDS starts its own line counter from it.
    ''' </summary>
    Dim intFinVal As Integer
    ''' <summary>
    ''' strScrMVal is the record key in the form "IBTNo|FASTxnID|BusnDt". For example, IBTNo "0",
    ''' FASTxnID "125" and BusnDt "D" give "0|125|D". Unauthorised, approval and reject calls use it
    ''' to find the pending copy of a record.
    ''' </summary>
    Dim strScrMVal As String = ""
#End Region
    Public Property ScrXmlSchema() As String
        Get
            Return (XMLSchema)
        End Get
        Set(ByVal value As String)
            XMLSchema = value
        End Set
    End Property
    Public Property ScrXmlCaption() As String
        Get
            Return (XMLCaption)
        End Get
        Set(ByVal value As String)
            XMLCaption = value
        End Set
    End Property
    Dim _ParentScrId As String
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
    ''' <summary>
    ''' When _ParentMnuId is not empty, FnSetUnAuthorize first makes sure an unauthorised entry
    ''' exists under this parent menu, stored with _ParentXML, before it writes the entry for the
    ''' current menu.
    ''' </summary>
    Dim _ParentMnuId As String
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property
    ''' <summary>
    ''' _ParentXML is the XML stored with the parent menu's unauthorised entry when FnSetUnAuthorize
    ''' has to create that entry.
    ''' </summary>
    Dim _ParentXML As String
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property
#Region "Enter or Pick Query based fields From DB"
    ''' <summary>
    ''' Loads data for a screen. For a new entry ("N") it prefills the first detail row and, if an
    ''' IBT number is given, loads that IBT's rows into the grid. View-type tags go to FnView. After
    ''' a successful load for any tag except "N", it copies the record's modification status into
    ''' the entity values. The connection opened here is closed in Finally, even when an exception
    ''' propagates.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try
            Dim strIBTNo As String
            Dim strBusnDt As String

            Dim FlrArr(2) As String
            Dim ArrRecStat(2) As String
            Dim ArrIBTRst(2) As String
            Dim DetArr(2) As String

            Dim dsItemDet As DataSet

            dsItemDet = New DataSet

            ' Parsing first replaces dsOM and ColnEntVar, so the field reads below come from this
            ' request and not from a previous call on the instance.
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
            ' Connection key built from user, menu and request time; see the field strUnqID.
            strUnqID = strUsrID + strMnuID + strLogDtTime

            'Initiate TTxns
            strConn = objBConfg.GetCnStr
            ' The connection must exist before any data-access call below, because each call
            ' passes strUnqID to find it.
            objTxn.FuncCreateConnection(strUnqID, strConn)

            strTNameHdr = "INT_tMiscTxnHdr"

            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            ' A blank IBT number is stored as "0", so the later test against "0" treats a missing
            ' number and an explicit zero the same way.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If

            Select Case strOPRTN
                Case "N"
                    ' A new record starts with FASTxnID "0", and evTASKNAME is set to
                    ' "HideKeyFlds" for the screen.
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = "0"
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds")
                    ' FnGetGLHead_BVP returns default product data for the menu. On "-1", the
                    ' first returned row fills TxnType, PrdID and GlHeadID of the first detail
                    ' row. On any other status the screen is returned unchanged with status "0".
                    DetArr = objDAL.FnGetGLHead_BVP(strUnqID, strMnuID)
                    If DetArr(0) = "-1" Then
                        dsItemDet = objTTDepr.FnXMLToDS(DetArr(1))
                        dsItemDet.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnType") = dsItemDet.Tables("ITEMDET").Rows(0).Item("TxnType")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("PrdID") = dsItemDet.Tables("ITEMDET").Rows(0).Item("PrdID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("GlHeadID") = dsItemDet.Tables("ITEMDET").Rows(0).Item("GlHeadID")
                        FlrArr(0) = "-1"
                        FlrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        FlrArr(0) = "0"
                        FlrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                    ' With an IBT number, key-field validation runs and then FnIBTMiscTran_Sel
                    ' loads the IBT rows into the grid XML. FlrArr is overwritten here, but the
                    ' prefilled first detail row stays in dsOM and is serialized again.
                    If dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") <> "0" Then
                        FlrArr = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                        If FlrArr(0) = "-1" Then

                            strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                            strBusnDt = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")

                            With objDAL
                                ArrIBTRst = .FnIBTMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strIBTNo, strBusnDt)
                                If ArrIBTRst(0) = "-1" Then
                                    dsItemDet = objTTDepr.FnXMLToDS(ArrIBTRst(1))
                                    dsItemDet.Tables(0).TableName = "ITEMDET"
                                    ' FASTxnID and BusnDt are removed from the grid rows because
                                    ' they belong to the header, not to each detail line.
                                    dsItemDet.Tables(0).Columns.Remove("FASTxnID")
                                    dsItemDet.Tables(0).Columns.Remove("BusnDt")
                                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsItemDet)
                                    FlrArr(0) = "-1"
                                    FlrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                Else
                                    FlrArr(0) = "0"
                                    FlrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                End If
                            End With
                        End If
                    Else
                        ' Without an IBT number the prefilled screen is returned with status "-1",
                        ' even when the default product lookup failed.
                        FlrArr(0) = "-1"
                        FlrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                ' Any other tag leaves FlrArr with Nothing elements, and the method returns that
                ' array.
                Case "V", "M", "H", "G", "U"
                    FlrArr = FnView(XMLStr)
            End Select

            ' On success, the returned XML is parsed again so dsOM holds the fetched record before
            ' its status is looked up by FASTxnID.
            If FlrArr(0) = "-1" Then
                objXMLMsg.FuncGetXMLString(FlrArr(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)

                If strOPRTN <> "N" Then
                    Dim dsRecStat As New DataSet

                    ' FnFetchRecStat returns SendToEdit, LstModBy and LstModDt, which are copied
                    ' into entity values for the screen. If it does not return "-1", those entity
                    ' values keep what the request sent.
                    ArrRecStat = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strBrId, strBusnsDt)
                    If ArrRecStat(0) = "-1" Then
                        dsRecStat = objTTDepr.FnXMLToDS(ArrRecStat(1))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecStat.Tables(0).Rows(0).Item("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecStat.Tables(0).Rows(0).Item("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecStat.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                End If

                FlrArr(0) = "-1"
                FlrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return FlrArr
        Catch ex As Exception
            Throw
        Finally
            ' Runs on success, on failure and when an exception is rethrown.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

#Region "FnSetToDB:Function is used to call Sub functions."


    ''' <summary>
    ''' Uses the same setup as FnSetToDB. For confirm-type tags, though, it writes nothing: element
    ''' 0 becomes the reference that FnFetchASLSRefNo returns for the current FASTxnID, and element
    ''' 1 becomes that FASTxnID. Draft and print tags are passed on as in FnSetToDB.
    ''' </summary>
    Public Function FnLSASMSG(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

        Try
            Dim FlrArr(2) As String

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

            'Initiate TTxns
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)

            strTNameHdr = "INT_tMiscTxnHdr"

            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If

            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    ' The reference value is placed in the status slot, so callers read element 0
                    ' as the reference, not as "-1" or "0".
                    FlrArr(0) = objDAL.FnFetchASLSRefNo(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString, strOprBrID, strBusnsDt)
                    FlrArr(1) = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString
                Case "NF", "GF"
                    FlrArr = FnSetDraft(XMLStr)
                Case "P" : FlrArr = Fnprint(XMLStr, AllowOverride)

            End Select

            Return FlrArr

        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    ''' <summary>
    ''' Entry point for saving. Confirm-type tags ("NC", "MC", "A", "GC", "R") go through validation
    ''' and FnSetMiscTran, "NF" and "GF" save a draft, and "P" prints. The transaction is opened
    ''' further down; this method only creates and closes the connection.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

        Try
            Dim FlrArr(2) As String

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

            'Initiate TTxns
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)

            strTNameHdr = "INT_tMiscTxnHdr"

            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If

            ' An unmatched tag returns an array whose elements are Nothing.
            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    FlrArr = FnConfirm(XMLStr, AllowOverride)

                Case "NF", "GF"
                    FlrArr = FnSetDraft(XMLStr)

                Case "P" : FlrArr = Fnprint(XMLStr, AllowOverride)
            End Select

            Return FlrArr

        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Deletes a transaction inside a transaction begun here. Which steps run depends on
    ''' FnMiscTxnApprvdChk. On "-1", unauthorised entries, the master record and the ledger entries
    ''' are removed. Otherwise FnMiscTxnSendToEditChk must return "-1", and only the unauthorised
    ''' entries and the master record are removed.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try
            Dim FlrArr(2) As String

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

            'Initiate TTxns
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' The transaction begins before any delete, so every removal below commits or rolls
            ' back as one unit.
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)

            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            ' The key is built before deleting because FnDelUnAuthRecs finds the pending entries
            ' by "IBTNo|FASTxnID|BusnDt".
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""

            Select Case strOPRTN
                Case "D"
                    ' The result of this check is stored directly as the status, so a "-1" here
                    ' also counts as success for the commit test, unless a later step overwrites
                    ' it.
                    FlrArr(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
                    If FlrArr(0) = "-1" Then
                        FlrArr = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If FlrArr(0) = "-1" Then
                            FlrArr = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                            If FlrArr(0) = "-1" Then
                                ' FASTxnID is converted with CInt. A non-numeric value throws, and
                                ' the catch block then rolls back the whole delete.
                                FlrArr = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, CInt(dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")), "", "Y")
                                If FlrArr(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"))
                                    FlrArr(1) = StrErrMsg
                                Else
                                    ' On a ledger failure, the returned error text becomes the
                                    ' message and the status is forced to "0", so the transaction
                                    ' is rolled back below.
                                    StrErrMsg = FlrArr(1)
                                    FlrArr(0) = "0"
                                End If
                            End If
                        End If
                    Else
                        ' When the first check does not return "-1", deletion runs only if the
                        ' record passes FnMiscTxnSendToEditChk. Otherwise V099 is appended and the
                        ' status stays as returned.
                        FlrArr(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
                        If FlrArr(0) = "-1" Then
                            FlrArr = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If FlrArr(0) = "-1" Then
                                FlrArr = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                                If FlrArr(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"))
                                Else
                                    StrErrMsg = FlrArr(1)
                                    FlrArr(0) = "0"
                                End If
                            End If
                        Else
                            ' FlrArr(0) keeps the non-"-1" check result here, which leads to a
                            ' rollback below even though nothing was deleted.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"))
                        End If
                    End If

                    ' The final status decides commit or rollback. A failing step at any depth
                    ' leaves FlrArr(0) different from "-1".
                    If FlrArr(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
            End Select

            ' The screen XML and the messages are rebuilt whatever the outcome, so the caller gets
            ' the message list in element 1.
            FlrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return FlrArr

        Catch ex As Exception
            ' A rollback comes before the rethrow. The connection is still closed in Finally.
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

#End Region

#Region "Function used to call user user events "
    ''' <summary>
    ''' Handles a UI event. It parses the request, updates the task-name entity through
    ''' FnSetTaskGrp, and returns the screen with status "-1". It opens no connection and touches no
    ''' data.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Dim dsTranDet As DataSet
        Dim strTxnNo As String
        Dim strBusnDt As String

        Dim dsTmp As DataSet

        Try
            Dim DetArr(2) As String
            Dim FlrArr(2) As String
            dsTmp = New DataSet

            FlrArr(0) = "-1"
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

            ' FnSetTaskGrp receives dsOM and returns the same dataset, so only the entity values
            ' can change.
            dsOM = FnSetTaskGrp(dsOM)

            FlrArr(0) = "-1"
            FlrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return FlrArr
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function
#End Region

#Region " Enter or Pick Query based fields From DB"
    ''' <summary>
    ''' Prepares a blank screen. A fresh dsOM is parsed from the request, and the first header,
    ''' detail and control rows get the session branch, business date, branch currency and operating
    ''' branch. No data access takes place.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try
            Dim FlrArr(2) As String

            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            ' Detail BrId is filled from "evBrId" and TBLCONTROL OprBrID from "evBrID", two
            ' separate entity lookups.
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("ValueDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

            FlrArr(0) = "-1"
            FlrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return FlrArr
        Catch ex As Exception
            Throw
        End Try

    End Function
#End Region

#Region "DropDownList Items From DB"
    ''' <summary>
    ''' Returns the items of a drop-down list as XML. The purpose code is passed to FnRtnListItem
    ''' with empty filter and value collections.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String

        Try
            Dim ColVal As New Collection
            Dim colFltr As New Collection

            dsOM = New DataSet

            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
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

            ' The list dataset replaces dsOM, so until the next parse the instance's screen
            ' dataset is this list, not a screen.
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, colFltr, ColVal)

            Return (objTTDepr.FnDSToXML(dsOM))

        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region " Confirm "

    ''' <summary>
    ''' Validates and then saves. For "NC", "MC" and "GC", FnRecordValdtion must not return "0". "A"
    ''' and "R" skip validation because the status starts at "-1". If validation fails, its result
    ''' is returned unchanged.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

        Try

            Dim FlrArr(2) As String

            FlrArr(0) = "-1"
            ' The validator receives the raw request XML, not dsOM, so it sees the screen exactly
            ' as submitted.
            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                FlrArr = objBL.FnRecordValdtion(strUnqID, XMLStr)
            End If
            ' Only a status of exactly "0" blocks the save; any other validation status lets
            ' FnSetMiscTran run.
            If FlrArr(0) <> "0" Then
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                    FlrArr = FnSetMiscTran(XMLStr, AllowOverride)

                End If
            End If

            Return FlrArr
        Catch ex As Exception
            Throw
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Saves the transaction for "NC", "GC", "MC", "A" and "R". It stamps approval and audit
    ''' columns on a header copy, builds FAS, header, detail and ledger XML, then begins a
    ''' transaction and calls the data layer for the tag. New and modified records also get an
    ''' unauthorised entry when approval is required. Commit or rollback follows from the final
    ''' status, and the result holds that status and the rebuilt screen.
    ''' </summary>
    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean)

        Dim strFASHdr As String
        Dim dsTranDet As DataSet
        Dim dsTranMst As DataSet
        Dim strDelXML As String
        Dim strLdgrDelXML As String
        Dim strMiscHdr As String
        Dim strMiscDet As String
        Dim strLdgrXML As String
        Dim strFASDet As String
        Dim RstErrArr() As String
        Dim strAlrtMsg As String
        Dim FlrArr() As String
        Dim ChkApprvArr() As String

        Try
            ' strTxnFlg starts at "N", so an exception thrown before a transaction begins does not
            ' trigger a rollback in the catch block.
            strTxnFlg = "N"
            dsTranMst = New DataSet
            dsTranDet = New DataSet
            FlrArr = New String(2) {}
            RstErrArr = New String(2) {}
            ChkApprvArr = New String(2) {}
            strFASHdr = ""
            strFASDet = ""

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            ' strKeyID is read here so the "GC" branch can delete the draft it came from after
            ' posting.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnId = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            StrVchId = ""
            ' The key uses the FASTxnID from the screen. For "NC" and "GC" it is rebuilt after the
            ' insert, once the new group number is known.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""

            ' dsTranMst is a copy of the screen data reduced to the header table. Later code reads it
            ' as dsTranMst.Tables(0), so the header must be the only table left after these removals.
            ' dsTranDet is parsed separately from the grid XML.
            dsTranMst = dsOM.Copy()
            ' The grid XML holds one row per transaction line, and all builders walk its table 0
            ' in row order.
            dsTranDet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml"))
            ' DataTableCollection.Remove throws when a named table is missing, so the request must
            ' contain all four tables.
            dsTranMst.Tables.Remove("INT_tMiscTxnDet")
            dsTranMst.Tables.Remove("TBLCONTROLDEF")
            dsTranMst.Tables.Remove("TBLCONTROL")
            dsTranMst.Tables.Remove("TBLOMTASK")

            If strOPRTN = "NC" Or strOPRTN = "GC" Then

                ' A status of "0" from FnChkApprv marks the record as approved at once, with
                ' approver "Auto", and builds the FAS voucher XML now. Any other status leaves it
                ' pending with SendToEdit "Y" and no FAS XML, so strFASHdr and strFASDet stay "".
                ChkApprvArr = objUnAuth.FnChkApprv(strUnqID, strMnuID)

                If ChkApprvArr(0) = "0" Then
                    ' Column lookups in a DataTable ignore case when names are unique, so
                    ' "LSTAPPRVDBY" set here is what the builders later read as "LstApprvdBy".
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                    FnAssignToDS(dsTranMst, "APPROVE", "Y")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")

                    FnInitDSForFAS()
                    strFASHdr = FnBuildFASRecs(dsTranMst, dsTranDet)
                    FnInitFASDS()
                    strFASDet = FnBuildFASDet(dsTranMst, dsTranDet)
                Else
                    ' FnAssignToDS skips empty values, so these two calls only make sure the
                    ' columns exist. Whatever the screen sent for them is kept.
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsTranMst, "APPROVE", "N")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")
                End If
                FnAssignToDS(dsTranMst, "CRTDBY", strUsrID)
                FnAssignToDS(dsTranMst, "CRTDDT", strLogDtTime)

            ElseIf strOPRTN = "MC" Then


                ' A modification only restamps modifier, flags and SendToEdit "Y". No FAS XML is
                ' built, so the ledger call receives empty FAS strings.
                FnAssignToDS(dsTranMst, "LSTMODBY", strUsrID)
                FnAssignToDS(dsTranMst, "LSTMODDT", strLogDtTime)
                FnAssignToDS(dsTranMst, "APPROVE", "N")
                FnAssignToDS(dsTranMst, "REJECT", "N")
                FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")

            ElseIf strOPRTN = "A" Then

                ' Approval stamps the current user and time and builds the FAS records, as the
                ' auto-approved "NC" and "GC" path does.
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

            ' Resets the header, detail and ledger datasets. The builders index rows from 0 and
            ' FnBuildHdrDS adds a BRDID column, so a second build on stale datasets would mix rows
            ' or fail on the duplicate column.
            FnInitializesDS()
            ' strMiscHdr receives the MiscTxnHdr XML and strMiscDet the MiscTxnDet XML. The DAL
            ' insert, modify, approve and reject calls take them in that order. strLdgrXML is the
            ' concatenated Ledger blocks for the ledger posting.
            strMiscHdr = FnBuildMiscTxnHdrDS(dsTranMst, dsTranDet)
            ' Must run before FnBuildHdrDS. It sets intFinVal, fills dsMiscDet TxnIDs that the
            ' ledger rows copy by index, and writes TxnInsGrpSlNo and TxnIDHdr back into
            ' dsTranDet.
            strMiscDet = FnBuildMiscTxnDetDS(dsTranMst, dsTranDet)
            strLdgrXML = FnBuildHdrDS(dsTranMst, dsTranDet)

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' The transaction begins only after the builders. Sequence numbers drawn by
                ' FnSetAutoNum during the builds are requested before this point.
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ' On "-1", element 1 holds the message text from the data layer, which becomes the
                ' start of StrErrMsg below.
                FlrArr = objDAL.FnInsertMiscTran(strUnqID, strMiscHdr, strMiscDet, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)
                If FlrArr(0) = "-1" Then

                    If strOPRTN = "NC" Then
                        FnInsertOffiNoteAttch(strMiscHdr, strMnuID, AllowOverride)
                    End If

                    ' Rebuilt with the new strIGrp, so the unauthorised entry written later is
                    ' keyed by the saved record's number.
                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & strIGrp & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")

                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = strIGrp
                    ' Grid rows are marked "U", so if the returned screen is saved again with
                    ' "MC", FnBuildHdrDS treats them as updates rather than inserts ("MI" or
                    ' "NI").
                    FnAssignToDS(dsTranDet, "GrdRecStatus", "U")
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)

                    StrErrMsg = FlrArr(1)
                    strMsgs = clsXMLMessage.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs)


                    objILP.ScrXmlCaption = XMLCaption
                    ' Posts the ledger blocks with no delete XML. strFASHdr and strFASDet are ""
                    ' unless the record was auto-approved above.
                    FlrArr = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride)

                    ' For a draft-based entry ("GC"), the draft is deleted only after a successful
                    ' posting. A "0" from FnDeleteDraft appends P027 and leaves status "0", so the
                    ' whole insert is rolled back.
                    If strOPRTN = "GC" And FlrArr(0) = "-1" Then
                        FlrArr = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        If FlrArr(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"))
                        Else
                            FlrArr(1) = StrErrMsg
                        End If

                    ElseIf FlrArr(0) <> "-1" Then
                        StrErrMsg = FlrArr(1)
                    End If

                Else
                    StrErrMsg = FlrArr(1)
                End If

            ElseIf strOPRTN = "MC" Then
                ' TranDet_DelRows holds row elements without a root. Wrapping them in NewDataSet
                ' makes them parseable, and FnBuildDelXMl turns them into "WH" ledger blocks. With
                ' no deleted rows, both delete strings are "".
                If dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") = "" Then
                    strDelXML = ""
                    strLdgrDelXML = ""
                Else
                    strDelXML = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") & "</NewDataSet>"
                    strLdgrDelXML = FnBuildDelXMl(dsTranMst, objTTDepr.FnXMLToDS(strDelXML))
                End If
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ' The raw delete rows go to the data layer alongside the header and detail XML.
                ' The ledger version goes to FnInsertInstLdgrEntry below.
                FlrArr = objDAL.FnModifyMiscTran(strUnqID, strMiscHdr, strMiscDet, strDelXML, strMnuID, strOPRTN, strLang, Xmlstr)
                If FlrArr(0) = "-1" Then

                    StrErrMsg = FlrArr(1)
                    If strOPRTN = "MC" Then
                        FnInsertOffiNoteAttch(strMiscHdr, strMnuID, AllowOverride)
                    End If
                    ' The grid returned to the screen now carries the serial numbers and TxnIDs
                    ' that FnBuildMiscTxnDetDS assigned to new rows.
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    objILP.ScrXmlCaption = XMLCaption
                    FlrArr = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, strLdgrDelXML, strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride)

                    If FlrArr(0) <> "-1" Then
                        StrErrMsg = FlrArr(1)
                    End If
                Else
                    StrErrMsg = FlrArr(1)
                End If

            ElseIf strOPRTN = "R" Then

                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ' The unauthorised record is rejected first; the transaction reject runs only if
                ' that returns "-1". Otherwise FlrArr keeps its Nothing elements, and the status
                ' test below rolls back.
                RstErrArr = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If RstErrArr(0) = "-1" Then
                    FlrArr = objDAL.FnRejectMiscTran(strUnqID, strMiscHdr, strMiscDet, "", strMnuID, strOPRTN, strLang, Xmlstr)
                    StrErrMsg = FlrArr(1)
                End If

            ElseIf strOPRTN = "A" Then
                strMsgs = ""

                strDelXML = ""
                With objUnAuth

                    objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    strTxnFlg = "Y"
                    ' FnApprove status codes: "1" continues with the approval writes. "2" appends
                    ' P014 and counts as success. "3", "4" and "5" append P007, V040 and P008 and
                    ' end in a rollback. Any other code appends nothing and ends in a rollback.
                    FlrArr = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)

                    If FlrArr(0) = "1" Then

                        If strOPRTN = "A" Then
                            FnInsertOffiNoteAttch(strMiscHdr, strMnuID, AllowOverride)
                        End If

                        FlrArr = objDAL.FnApproveMiscTran(strUnqID, strMiscHdr, strMiscDet, strDelXML, strMnuID, strOPRTN, strLang, Xmlstr)

                        If FlrArr(0) = "-1" Then
                            StrErrMsg = FlrArr(1)
                            objILP.ScrXmlCaption = XMLCaption
                            FlrArr = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride)
                        End If

                        If FlrArr(0) = "-1" Then
                            strMsgs = ""
                            ' A value in element 2 other than "0" is added to the P042 message as
                            ' its parameter, and that message is appended after the main alert.
                            If FlrArr(2) <> "0" Then
                                strMsgs = clsXMLMessage.FnAssgnMsgParam(FlrArr(2).ToString, objTTDepr.FNReadResource("P042", strLang, "MSG"))
                            End If

                            ' Removing the unauthorised entry decides the final status: "-1" gives
                            ' P003 and a commit, any other value gives E002 and a rollback.
                            FlrArr = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)

                            If FlrArr(0) = "-1" Then
                                strAlrtMsg = "P003"
                            Else : strAlrtMsg = "E002"
                            End If
                        Else
                            StrErrMsg = FlrArr(1)
                        End If

                    ElseIf FlrArr(0) = "2" Then
                        ' Status "2" is forced to "-1" so the transaction commits with the P014
                        ' message.
                        strAlrtMsg = "P014"
                        FlrArr(0) = "-1"
                    ElseIf FlrArr(0) = "3" Then
                        strAlrtMsg = "P007"
                    ElseIf FlrArr(0) = "4" Then
                        strAlrtMsg = "V040"
                    ElseIf FlrArr(0) = "5" Then
                        strAlrtMsg = "P008"
                    End If

                End With

                If strAlrtMsg <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strAlrtMsg, "PROCESS", objTTDepr.FNReadResource(strAlrtMsg, strLang, "MSG"))
                    If strMsgs <> "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs)
                    End If

                End If
            End If

            ' After a successful new or modified save, approval is checked again. A "-1" writes an
            ' unauthorised entry holding the full screen; any other result counts as success with
            ' no entry. This matches the auto-approval test at the start.
            If FlrArr(0) = "-1" And (strOPRTN = "NC" Or strOPRTN = "GC" Or strOPRTN = "MC") Then

                FlrArr = objUnAuth.FnChkApprv(strUnqID, strMnuID)

                If FlrArr(0) = "-1" Then
                    ' dsOM is serialized after the new FASTxnID and grid were written into it, so
                    ' the pending entry stores the saved state. The two trailing arguments land in
                    ' ModDt and ModBy.
                    FlrArr = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)
                    If FlrArr(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"))
                    End If

                Else : FlrArr(0) = "-1"
                End If
            End If

            ' RstErrArr is reused as the result. Its second element is the rebuilt screen with all
            ' appended messages, whether the save committed or not.
            If FlrArr(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                RstErrArr(0) = "-1"
                RstErrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                RstErrArr(0) = "0"
                RstErrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If


            Return RstErrArr
        Catch ex As Exception
            ' Rolls back only if this call began a transaction; the exception is then rethrown to
            ' the entry point, which closes the connection.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try


    End Function


#Region "Function FnBuildMiscTxnHdrDS  is used to set remmitance Header DS"

    ''' <summary>
    ''' Fills the single MiscTxnHdr row and returns it as attribute-format XML. For "NC" and "GC" it
    ''' draws a new group number from the "IGRP" sequence for the branch; for "MC", "A" and "R" the
    ''' existing FASTxnID is reused. The value goes into both InsGrpID and FASTxnID.
    ''' </summary>
    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String

        Try

            Dim drMiscHdr As DataRow
            Dim DsTmpParam1 As New DataSet
            Dim dsKeyDet As New DataSet

            drMiscHdr = dsMiscHdr.Tables("MiscTxnHdr").NewRow
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(drMiscHdr)

            ' strIGrp is set here and read by FnBuildHdrDS, FnBuildDelXMl and FnSetMiscTran, so
            ' this builder must run first.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strTxnId = ""
                strIGrp = FnSetAutoNum("IGRP", strBrId)

            ElseIf strOPRTN = "MC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                dsKeyDet = objDAL.FnFetchKeyDet(strUnqID, dsTranMst.Tables(0).Rows(0).Item("FASTxnID"))
                strTxnId = ""
                strIGrp = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")

            End If

            ' dsMiscHdr holds one table, so Tables(0) is the MiscTxnHdr table the row was just
            ' added to.
            With dsMiscHdr.Tables(0).Rows(0)
                .Item("OprBrID") = strBrId
                .Item("IBTNo") = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                .Item("InsGrpID") = strIGrp
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")
                .Item("JVNo") = ""
                .Item("FASTxnID") = strIGrp
                .Item("TxnID") = ""
                .Item("Attach") = dsTranMst.Tables(0).Rows(0).Item("Attach")

                ' Each tag fills only its own audit and flag columns; the rest stay DBNull in the
                ' serialized row. New rows get GrdRecStatus "I" and modified rows "U".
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
                    ' A reject sets only Reject to "Y" on top of the common columns.
                    .Item("Reject") = "Y"
                End If
            End With

            ' FnXMLInAttrFrmt serializes under the dataset and table names set here, so the data
            ' layer receives a NewDataSet root with MiscTxnHdr rows.
            dsMiscHdr.DataSetName = "NewDataSet"
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            FnBuildMiscTxnHdrDS = objTTDepr.FnXMLInAttrFrmt(dsMiscHdr)

        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region
    ''' <summary>
    ''' Builds one MiscTxnDet row per grid row and returns the rows as XML. It looks up the
    ''' operation ID and product type for each row and assigns missing serial numbers and
    ''' transaction IDs, writing both back into dsTranDet for later builders. It also sets
    ''' intFinVal, which FnBuildHdrDS reads.
    ''' </summary>
    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try

            Dim dsBusnsOprtnDet As New DataSet
            Dim dsOprtn As New DataSet
            Dim drMiscDet As DataRow
            Dim strPrdType As String
            Dim i As Integer
            Dim X As Integer
            Dim intMaxSlNo As Integer
            Dim dsDelRows As New DataSet
            Dim strTxnType As String
            Dim strProductID As String
            Dim strGlHead As String
            Dim strOprtnID As String

            ' Serial numbering starts above the highest number found in the grid and in the
            ' deleted rows. For example, grid serials "1", "3" and "" plus a deleted "4" give a
            ' maximum of 4, so the blank row gets 5 and intFinVal is 4.
            intMaxSlNo = 0
            For X = 0 To dsTranDet.Tables(0).Rows.Count - 1
                If Trim(dsTranDet.Tables(0).Rows(X).Item("TxnInsGrpSlNo")) <> "" Then
                    If CInt(dsTranDet.Tables(0).Rows(X).Item("TxnInsGrpSlNo")) > intMaxSlNo Then intMaxSlNo = CInt(dsTranDet.Tables(0).Rows(X).Item("TxnInsGrpSlNo"))
                End If
            Next
            X = 0
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows")) <> "" Then

                dsDelRows = objTTDepr.FnXMLToDS("<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") & "</NewDataSet>")

                For X = 0 To dsDelRows.Tables(0).Rows.Count - 1
                    If CInt(dsDelRows.Tables(0).Rows(X).Item("TxnInsGrpSlNo")) > intMaxSlNo Then intMaxSlNo = CInt(dsDelRows.Tables(0).Rows(X).Item("TxnInsGrpSlNo"))
                Next
            End If
            ' intFinVal is captured before new numbers are handed out, so it marks where
            ' FnBuildHdrDS's own counter starts.
            intFinVal = intMaxSlNo
            For i = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drMiscDet = dsMiscDet.Tables("MiscTxnDet").NewRow
                dsMiscDet.Tables("MiscTxnDet").Rows.Add(drMiscDet)
                strProductID = dsTranDet.Tables(0).Rows(i).Item("PrdID")
                strGlHead = dsTranDet.Tables(0).Rows(i).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(i).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(i).Item("OptnTypeID")

                ' For the first row only, a non-blank BOID is used as the operation ID, and the
                ' "TDS Credit" lookup supplies just the product type. Later rows always take the
                ' operation ID from the lookup by TxnType.
                If i = 0 Then
                    If Trim(dsTranDet.Tables(0).Rows(i).Item("BOID")) <> "" Then
                        strOprtnID = dsTranDet.Tables(0).Rows(i).Item("BOID")
                        dsOprtn = objDAL.FnFetchOprId(strUnqID, "TDS Credit", strProductID)
                    ElseIf dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Credit" Then
                        dsOprtn = objDAL.FnFetchOprId(strUnqID, "TDS Credit", strProductID)
                        strOprtnID = dsOprtn.Tables(0).Rows(0).Item("OprtnId")

                    Else
                        dsOprtn = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strProductID)
                        strOprtnID = dsOprtn.Tables(0).Rows(0).Item("OprtnId")
                    End If
                Else
                    If dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Credit" Then
                        dsOprtn = objDAL.FnFetchOprId(strUnqID, "TDS Credit", strProductID)
                        strOprtnID = dsOprtn.Tables(0).Rows(0).Item("OprtnId")
                    Else
                        dsOprtn = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strProductID)
                        strOprtnID = dsOprtn.Tables(0).Rows(0).Item("OprtnId")
                    End If
                End If

                ' Table 1 of the operation lookup carries the product type, which selects the
                ' transaction-ID sequence below.
                strPrdType = dsOprtn.Tables(1).Rows(0).Item("PrdType")
                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strProductID, strGlHead, IIf(strTxnType = "Debit", "D", "C"), strOprtnID, strOptnTypeID)

                ' The detail table is fresh and gains exactly one row per iteration, so row i here
                ' matches grid row i.
                With dsMiscDet.Tables(0).Rows(i)

                    ' A blank serial gets the next number, and the counter advances so two blank
                    ' rows get consecutive values, for example 5 and 6.
                    If Trim(dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")) = "" Then
                        .Item("TxnInsGrpSlNo") = intMaxSlNo + 1
                        dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo") = intMaxSlNo + 1
                        intMaxSlNo = intMaxSlNo + 1
                    Else
                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")
                    End If
                    ' A blank TxnIDHdr gets a number from the sequence named by the product type
                    ' plus "TXN". For product type "XY" the purpose is "XYTXN". The value goes
                    ' into both the grid and the detail row.
                    If Trim(dsTranDet.Tables(0).Rows(i).Item("TxnIDHdr")) = "" Then
                        dsTranDet.Tables(0).Rows(i).Item("TxnIDHdr") = FnSetAutoNum(strPrdType + "TXN", strBrId)
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(i).Item("TxnIDHdr")
                    Else
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(i).Item("TxnIDHdr")
                    End If

                    .Item("BrId") = dsTranDet.Tables(0).Rows(i).Item("BrID")
                    .Item("PrdId") = dsTranDet.Tables(0).Rows(i).Item("PrdID")
                    .Item("AcctId") = dsTranDet.Tables(0).Rows(i).Item("AcctID")
                    .Item("GlHeadId") = dsTranDet.Tables(0).Rows(i).Item("GlHeadID")

                    ' Any TxnType other than "Credit" is posted as a "MISCTRANDR" operation.
                    If dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "TDS Credit"
                    Else
                        .Item("OprType") = "MISCTRANDR"
                    End If
                    .Item("OprID") = strOprtnID
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(i).Item("OptnTypeID")
                    .Item("OptnID") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnId")
                    ' Type and amount follow TxnType: "Debit" gives "D" with DrAmt, anything else
                    ' gives "C" with CrAmt.
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Debit", "D", "C")
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(i).Item("DrAmt"), dsTranDet.Tables(0).Rows(i).Item("CrAmt"))
                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(i).Item("TxnCyID")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(i).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(i).Item("Narration")
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""

                    ' For "NC" every row is flagged "NI" (new insert). Other tags pass the grid's
                    ' own flag through, which FnBuildHdrDS then maps to "I" or "U".
                    If strOPRTN = "NC" Then
                        .Item("GrdRecStatus") = "NI"
                    Else
                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(i).Item("GrdRecStatus")
                    End If

                End With

            Next
            ' The table is serialized under the name "MiscTxndet", with a lowercase d.
            dsMiscDet.DataSetName = "NewDataSet"
            dsMiscDet.Tables(0).TableName = "MiscTxndet"
            FnBuildMiscTxnDetDS = objTTDepr.FnXMLInAttrFrmt(dsMiscDet)
        Catch ex As Exception
            Throw
        End Try
    End Function
#Region "Function FnBuildHdrDS  is used to set remmitance Header DS"

    ''' <summary>
    ''' Builds one Ledger block per grid row and joins them into a single string. Each block is
    ''' "&lt;Ledger&gt;&lt;NewDataSet&gt;" plus the header row XML and the detail row XML, then
    ''' "&lt;/NewDataSet&gt;&lt;/Ledger&gt;". The single-row header and detail tables are emptied
    ''' after each block, so each block holds only its own row pair.
    ''' </summary>
    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String

        Try
            Dim dsBusnsOprtnDet As DataSet
            Dim drLdgrDet As DataRow
            Dim drLdgrHdr As DataRow
            Dim strOprID As String
            Dim dsCrOprID As DataSet
            Dim dsDrOprID As DataSet
            Dim dsCrOprnID As DataSet
            Dim dsDrOprnID As DataSet
            Dim Flag As Integer
            Dim lineNo As Integer
            Dim strPrdID As String
            Dim strGlHeadDet As String
            Dim strTxnType As String
            Dim strPrdType As String

            Flag = 0

            dsDrOprID = New DataSet
            dsCrOprID = New DataSet
            dsCrOprnID = New DataSet
            dsDrOprnID = New DataSet
            dsBusnsOprtnDet = New DataSet
            Dim strLdgrXML As String
            Dim strResult As String

            ' lineNo continues from the highest serial found by FnBuildMiscTxnDetDS.
            lineNo = intFinVal
            ' BRDID is added to the detail table here rather than in FnInitOwnDetlDS. Adding it a
            ' second time throws, which is why FnInitializesDS must run before each build.
            dsOwnDet.Tables("DetailLdgr").Columns.Add("BRDID", Type.GetType("System.String"))
            Dim iValue As Integer
            For iValue = 0 To dsTranDet.Tables(0).Rows.Count - 1


                drLdgrHdr = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drLdgrHdr)
                ' All four operation lookups run for every row whatever its TxnType. The product
                ' type is taken from the credit lookup's second table.
                dsCrOprID = objDAL.FnFetchOprId(strUnqID, "TDS Credit", dsTranDet.Tables(0).Rows(iValue).Item("PrdID"))
                dsDrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(iValue).Item("PrdID"))
                dsCrOprnID = objDAL.FnFetchOprnId(strUnqID, "TDS Credit")
                dsDrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                strPrdType = dsCrOprID.Tables(1).Rows(0).Item("PrdType")

                With drLdgrHdr
                    .Item("BrID") = dsTranDet.Tables(0).Rows(iValue).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(iValue).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(iValue).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    ' TxnID is copied from dsMiscDet at the same index, so FnBuildMiscTxnDetDS
                    ' must already have filled it.
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(iValue).Item("TxnID")
                    .Item("FASTxnID") = strIGrp
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    .Item("TTNDAcctlsas") = dsTranDet.Tables(0).Rows(iValue).Item("TTNDAcctlsas")
                    If dsTranDet.Tables(0).Rows(iValue).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "TDS Credit"

                        ' Here each row's own BOID overrides the looked-up operation ID, whereas
                        ' FnBuildMiscTxnDetDS honours BOID only for the first row.
                        If Trim(dsTranDet.Tables(0).Rows(iValue).Item("BOID")) = "" Then
                            .Item("OprID") = dsCrOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(iValue).Item("BOID")
                        End If

                    Else
                        .Item("OprType") = "MISCTRANDR"

                        If Trim(dsTranDet.Tables(0).Rows(iValue).Item("BOID")) = "" Then
                            .Item("OprID") = dsDrOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(iValue).Item("BOID")
                        End If
                    End If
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
                        ' For a modification, grid flags "MI" and "NI" make the ledger row an
                        ' insert ("I"), and any other flag an update ("U").
                        If (dsTranDet.Tables(0).Rows(iValue).Item("GrdRecStatus") = "MI") Or (dsTranDet.Tables(0).Rows(iValue).Item("GrdRecStatus") = "NI") Then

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
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(iValue).Item("TxnCyID")
                    ' HdrUnqID links the header row to its detail row inside the block; row 0 gets
                    ' 1, row 1 gets 2, and so on.
                    .Item("HdrUnqID") = (iValue + 1)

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

                ' GetTagValue strips the NewDataSet wrapper from the serialized header, so the
                ' header and detail rows share one NewDataSet element opened here and closed after
                ' the detail.
                strLdgrXML = strLdgrXML + "<Ledger>" + "<NewDataSet>" + clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")

                drLdgrDet = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drLdgrDet)
                strPrdID = dsTranDet.Tables(0).Rows(iValue).Item("PrdID")
                strGlHeadDet = dsTranDet.Tables(0).Rows(iValue).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(iValue).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(iValue).Item("OptnTypeID")
                ' The detail's business-operation lookup uses the operation ID just chosen for the
                ' header, including a BOID override.
                strOprID = drLdgrHdr.Item("OprID")

                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGlHeadDet, IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)
                With drLdgrDet
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(iValue).Item("OptnTypeID")
                    .Item("OptnName") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnName")
                    ' OptnID in the ledger detail is the row's GL head ID, not the OptnId returned
                    ' by the business-operation lookup.
                    .Item("OptnID") = dsTranDet.Tables(0).Rows(iValue).Item("GLHeadID")
                    .Item("SetlmntID") = dsBusnsOprtnDet.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsBusnsOprtnDet.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(iValue).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(iValue).Item("DrAmt"), dsTranDet.Tables(0).Rows(iValue).Item("CrAmt"))
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(iValue).Item("TxnID")

                    .Item("FASTxnID") = strIGrp
                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        .Item("GrdRecStatus") = "I"
                    ElseIf strOPRTN = "MC" Then
                        If dsTranDet.Tables(0).Rows(iValue).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(iValue).Item("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If
                    End If
                    .Item("TokenNo") = 0
                    ' For product type "BRS", inserted rows ("MI" or "NI") draw a BRDID from the
                    ' sequence named by the product type. Other rows leave it empty.
                    If strPrdType = "BRS" Then
                        If dsTranDet.Tables(0).Rows(iValue).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(iValue).Item("GrdRecStatus") = "NI" Then
                            .Item("BRDID") = FnSetAutoNum(strPrdType, strBrId)
                        End If
                    End If
                    ' Contra operation: when the first grid row has a BOID, every later row takes
                    ' that BOID as its contra. The first row, and all rows when there is no BOID,
                    ' take the opposite side's operation ID, so a credit row gets the "MISCTRANDR"
                    ' ID and a debit row the "TDS Credit" ID.
                    If Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "" Then
                        If iValue <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")

                        ElseIf strTxnType = "Credit" Then
                            .Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0).Item("OprtnId")
                        End If
                    ElseIf strTxnType = "Credit" Then
                        .Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0).Item("OprtnId")
                    Else
                        .Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0).Item("OprtnId")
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
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(iValue).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(iValue).Item("Narration")
                    .Item("HdrUnqID") = (iValue + 1)
                    ' Only a value of exactly one space takes the next line number. Any other
                    ' value, including the serials FnBuildMiscTxnDetDS wrote into the grid, is
                    ' copied unchanged.
                    If dsTranDet.Tables(0).Rows(iValue).Item("TxnInsGrpSlNo") = " " Then
                        .Item("InsGrpSlNo") = lineNo + 1
                        lineNo = lineNo + 1
                    Else
                        .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(iValue).Item("TxnInsGrpSlNo")
                    End If
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType
                    .Item("TxnType") = IIf(strTxnType = "Debit", "D", "C")

                End With
                dsOwnDet.DataSetName = "NewDataSet"
                strLdgrXML = strLdgrXML + clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strLdgrXML = strLdgrXML + "</NewDataSet>" + "</Ledger>"
                ' Removing the single rows means the next iteration serializes only its own header
                ' and detail row.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
                Flag = Flag + 1
            Next
            ' With no detail rows, strLdgrXML is never assigned and the function returns Nothing rather
            ' than an empty string.
            strResult = strLdgrXML
            FnBuildHdrDS = strResult
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Builds the ledger blocks for rows deleted from the grid, in the same shape as FnBuildHdrDS.
    ''' Header and detail carry GrdRecStatus "WH", TxnID comes from each deleted row's TxnIDHdr, and
    ''' FASTxnID comes from the header. Value date and HdrUnqID are left blank, and no BRDID is
    ''' assigned.
    ''' </summary>
    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String

        Try

            Dim dsBusnsOprtnDet As DataSet
            Dim drLdgrDet As DataRow
            Dim drLdgrHdr As DataRow
            Dim strOprID As String
            Dim dsTemp As DataSet
            Dim dsCrOprID As DataSet
            Dim dsDrOprID As DataSet
            Dim dsCrOprnID As DataSet
            Dim dsDrOprnID As DataSet
            Dim Flag As Integer
            Dim strPrdID As String
            Dim strGlHeadDet As String
            Dim strTxnType As String
            Dim strPrdType As String

            Flag = 0

            dsTemp = New DataSet
            dsDrOprID = New DataSet
            dsCrOprID = New DataSet
            dsCrOprnID = New DataSet
            dsDrOprnID = New DataSet
            dsBusnsOprtnDet = New DataSet
            Dim strLdgrDelXML As String
            Dim strResult As String

            ' Runs after FnBuildHdrDS in the same save, on the header and detail tables that
            ' builder left empty.
            For iValue As Integer = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drLdgrHdr = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drLdgrHdr)
                dsCrOprID = objDAL.FnFetchOprId(strUnqID, "TDS Credit", dsTranDet.Tables(0).Rows(iValue).Item("PrdID"))
                dsDrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(iValue).Item("PrdID"))
                dsCrOprnID = objDAL.FnFetchOprnId(strUnqID, "TDS Credit")
                dsDrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                strPrdType = dsCrOprID.Tables(1).Rows(0).Item("PrdType")


                With drLdgrHdr
                    .Item("BrID") = dsTranDet.Tables(0).Rows(iValue).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(iValue).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(iValue).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    ' The deleted row XML supplies its stored TxnIDHdr, so the ledger entries to
                    ' withdraw are matched by their original transaction ID.
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(iValue).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""

                    If dsTranDet.Tables(0).Rows(iValue).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "TDS Credit"

                        If Trim(dsTranDet.Tables(0).Rows(iValue).Item("BOID")) = "" Then
                            .Item("OprID") = dsCrOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(iValue).Item("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"

                        If Trim(dsTranDet.Tables(0).Rows(iValue).Item("BOID")) = "" Then
                            .Item("OprID") = dsDrOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(iValue).Item("BOID")
                        End If
                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                    .Item("GrdRecStatus") = "WH"
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(iValue).Item("TxnCyID")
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

                strLdgrDelXML = strLdgrDelXML + "<Ledger>" + "<NewDataSet>" + clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")

                ' The detail table already holds the BRDID column added by FnBuildHdrDS, and here
                ' it is left empty.
                drLdgrDet = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drLdgrDet)
                strPrdID = dsTranDet.Tables(0).Rows(iValue).Item("PrdID")
                strGlHeadDet = dsTranDet.Tables(0).Rows(iValue).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(iValue).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(iValue).Item("OptnTypeID")
                strOprID = drLdgrHdr.Item("OprID")

                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGlHeadDet, IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)
                With drLdgrDet

                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(iValue).Item("OptnTypeID")
                    .Item("OptnName") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnName")
                    ' Unlike FnBuildHdrDS, OptnID here comes from the business-operation lookup.
                    .Item("OptnID") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnId")
                    .Item("SetlmntID") = dsBusnsOprtnDet.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsBusnsOprtnDet.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(iValue).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(iValue).Item("DrAmt"), dsTranDet.Tables(0).Rows(iValue).Item("CrAmt"))
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(iValue).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("GrdRecStatus") = "WH"
                    .Item("TokenNo") = 0

                    If Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "" Then
                        If iValue <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        ElseIf strTxnType = "Credit" Then
                            .Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0).Item("OprtnId")
                        End If
                    ElseIf strTxnType = "Credit" Then
                        .Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0).Item("OprtnId")
                    Else
                        .Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0).Item("OprtnId")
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
                    .Item("Narration") = dsTranDet.Tables(0).Rows(iValue).Item("Narration")
                    .Item("HdrUnqID") = ""
                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(iValue).Item("TxnInsGrpSlNo")
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType

                End With
                dsOwnDet.DataSetName = "NewDataSet"
                strLdgrDelXML = strLdgrDelXML + clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strLdgrDelXML = strLdgrDelXML + "</NewDataSet>" + "</Ledger>"
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
                Flag = Flag + 1

            Next
            strResult = strLdgrDelXML
            FnBuildDelXMl = strResult
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns a dataset with the same schema as dsTranDet holding only the rows whose TxnType
    ''' equals the given value, in their original order.
    ''' </summary>
    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet

        Dim objarr() As Object

        Dim dsTmp As New DataSet
        Dim dsTmp1 As New DataSet

        Dim dtClnResMsg1 As New DataTable
        Dim drClnResMsg1 As DataRow

        Dim dvRowsCRNR() As Object
        Dim stringReader As Object

        drClnResMsg1 = dtClnResMsg1.NewRow
        dsTmp1 = dsTranDet.Copy
        Dim strXmlSchema As String = dsTmp1.GetXmlSchema.ToString()
        stringReader = New System.IO.StringReader(strXmlSchema)
        ' Reading the schema alone gives dsTmp the same tables and columns but no rows.
        dsTmp.ReadXmlSchema(stringReader)
        If dsTmp1.Tables(0).DefaultView.Count <> 0 Then
            dtClnResMsg1 = dsTmp1.Tables(0).Copy()
        End If
        dvRowsCRNR = dsTmp1.Tables(0).Select("TxnType = '" + strFilterTyp + "'")
        For i As Integer = 0 To dvRowsCRNR.Length - 1
            objarr = dvRowsCRNR(i).ItemArray
            ' LoadDataRow with acceptChanges False adds each row in the Added state; with no
            ' primary key defined it appends rather than updates.
            dsTmp.Tables(0).LoadDataRow(objarr, False)
        Next


        Return (dsTmp)

    End Function

    ''' <summary>
    ''' Resets the four datasets used by the header, detail and ledger builders. The FAS datasets
    ''' are reset separately, and only on the paths that build FAS records.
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
    ''' Defines the single-row HeaderLdgr table used inside each Ledger block; all its columns are
    ''' strings.
    ''' </summary>
    Private Function FnInitOwnHdrDS()

        Try
            dsOwnHdr = New DataSet
            dsOwnHdr.Tables.Add("Table")
            dsOwnHdr.Tables(0).TableName = "HeaderLdgr"
            With dsOwnHdr.Tables(0).Columns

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
    ''' Defines the DetailLdgr table for the detail half of each Ledger block. TokenNo is the only
    ''' Int32 column, and BRDID is added later by FnBuildHdrDS.
    ''' </summary>
    Private Function FnInitOwnDetlDS()
        Try
            dsOwnDet = New DataSet
            dsOwnDet.Tables.Add("DetailLdgr")
            With dsOwnDet.Tables(0).Columns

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
                ' TokenNo is typed Int32, so the builders' assignment of 0 serializes as a number.
                .Add("TokenNo", Type.GetType("System.Int32"))
                .Add("ContraOprtnID", Type.GetType("System.String"))
                .Add("TxnBrID", Type.GetType("System.String"))
                .Add("TxnPrdID", Type.GetType("System.String"))
                .Add("TxnACNo", Type.GetType("System.String"))
                .Add("TxnJVNo", Type.GetType("System.String"))
                .Add("TxnChqNo", Type.GetType("System.String"))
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
    ''' Defines the MiscTxnHdr table that FnBuildMiscTxnHdrDS fills with one row.
    ''' </summary>
    Private Function FnInitMiscHdrDS()
        Try
            dsMiscHdr = New DataSet
            dsMiscHdr.Tables.Add("Table")
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            With dsMiscHdr.Tables(0).Columns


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
    ''' Defines the MiscTxnDet table that FnBuildMiscTxnDetDS fills with one row per grid line.
    ''' </summary>
    Private Function FnInitMiscDetDS()
        Try
            dsMiscDet = New DataSet
            dsMiscDet.Tables.Add("Table")
            dsMiscDet.Tables(0).TableName = "MiscTxnDet"
            With dsMiscDet.Tables(0).Columns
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
    ''' Defines the single-row FASDet table used by FnBuildFASDet.
    ''' </summary>
    Private Function FnInitFASDS()

        Try
            dsFasDet = New DataSet
            dsFasDet.Tables.Add("Table")
            dsFasDet.Tables(0).TableName = "FASDet"
            With dsFasDet.Tables(0).Columns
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

#Region "FnBuildFASDet is used to build the FAS detail record"

    ''' <summary>
    ''' Builds the one-row FAS detail XML from session values and the header copy. CrtdDt takes the
    ''' login date, not the date-time. FASTxnID is the value on the header copy; for "NC" and "GC"
    ''' that is the screen value, because this runs before FnBuildMiscTxnHdrDS draws the new group
    ''' number.
    ''' </summary>
    Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String

        Try
            Dim DrFAS As DataRow

            DrFAS = dsFasDet.Tables("FASDet").NewRow
            dsFasDet.Tables("FASDet").Rows.Add(DrFAS)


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
    ''' <summary>
    ''' For "V" and "M", key fields are validated before FnFetchDetls loads the record. For "G", "U"
    ''' and "H", FnFetchHDU loads a draft or pending copy. Other tags return an array of Nothing
    ''' elements.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()

        Try

            Dim FlrArr(2) As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            Select Case strOPRTN

                Case "V", "M"
                    FlrArr = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If FlrArr(0) = "-1" Then
                        FlrArr = FnFetchDetls(XMLStr)
                    End If

                Case "G", "U", "H"
                    FlrArr = FnFetchHDU(XMLStr)

            End Select
            Return FlrArr

        Catch ex As Exception
            Throw
        End Try
    End Function

#Region "Functions :Fnprint used to  allow the records of print record."

    ''' <summary>
    ''' Prints the voucher list report for the current FASTxnID. Business-rule validation runs
    ''' unless overridden. Then the report parameters are fetched and resolved, the report URL is
    ''' requested and stored in TBLCONTROLDEF, and a message with the receipt number is appended. It
    ''' uses the strUnqID and strTNameHdr set by the calling entry point.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)

        Dim ScreenValidationMsg(2) As String
        Dim strPrintVal As String
        Dim dsTmp As DataSet
        Dim ds As DataSet
        Dim Dts As DataSet
        Dim FlrArr(3) As String
        Dim RepayArr(2) As String
        Dim strRptURL As String = ""
        Dim ArrStrParamTbl() As String
        Dim ArrStrParameterName() As String
        Dim ArrStrParamFld() As String
        Dim strAcctBrId As String
        Dim strReceiptNo As String

        dsTmp = New DataSet
        ds = New DataSet
        Dts = New DataSet

        Dim FetchArr(2) As String

        Try

            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strAcctBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr
            'Initiate TTxns
            objTxn.FuncCreateConnection(strUnqID, strConn)
            Dim strRptVchCode As String = "VchrLst"

            strPrintVal = objTTDepr.FnDSToXML(dsOM)

            Dim dsTranPrm As New DataSet
            ' Column 1 of TBLCONTROL holds parameter XML. The parsed table must have at least two
            ' rows, because rows 0 and 1 both receive the voucher fields.
            dsTranPrm = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item(1))
            dsTranPrm.Tables(0).TableName = "TBLCONTROL"

            dsTranPrm.Tables(0).Columns.Add("VchrDt")
            dsTranPrm.Tables(0).Columns.Add("VchrType")
            dsTranPrm.Tables(0).Columns.Add("FromDate")
            dsTranPrm.Tables(0).Columns.Add("OptionType")
            dsTranPrm.Tables(0).Columns.Add("ToDate")
            dsTranPrm.Tables(0).Columns.Add("FromNo")
            dsTranPrm.Tables(0).Columns.Add("ToNo")

            dsTranPrm.Tables(0).Rows(0)("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            dsTranPrm.Tables(0).Rows(0)("VchrType") = "JVP"
            dsTranPrm.Tables(0).Rows(0)("FromDate") = ""
            dsTranPrm.Tables(0).Rows(0)("OptionType") = "ALL"
            dsTranPrm.Tables(0).Rows(0)("ToDate") = ""
            dsTranPrm.Tables(0).Rows(0)("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            dsTranPrm.Tables(0).Rows(0)("ToNo") = ""

            dsTranPrm.Tables(0).Rows(1)("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            dsTranPrm.Tables(0).Rows(1)("VchrType") = "JVP"
            dsTranPrm.Tables(0).Rows(1)("FromDate") = ""
            dsTranPrm.Tables(0).Rows(1)("OptionType") = "ALL"
            dsTranPrm.Tables(0).Rows(1)("ToDate") = ""
            dsTranPrm.Tables(0).Rows(1)("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            dsTranPrm.Tables(0).Rows(1)("ToNo") = ""

            ' Without override, the whole screen XML is checked by FnBrValidation; with override,
            ' validation is skipped and the status set to "-1".
            If AllowOverride <> "True" Then
                ScreenValidationMsg = objbr.FnBrValidation(strMnuID, strPrintVal, strOPRTN, strUnqID, strLang)
            Else
                ScreenValidationMsg(0) = "-1"
            End If

            ' A validation status of 0 returns the validator's result as it is, without producing
            ' a report.
            If ScreenValidationMsg(0) = 0 Then

            Else

                ScreenValidationMsg(0) = "-1"
                ' FnGetParamByOrder returns one row per report parameter for "VchrLst", naming the
                ' parameter, its source table and field, its section and a fixed value.
                ScreenValidationMsg = objReports.FnGetParamByOrder(strUnqID, strRptVchCode)
                If ScreenValidationMsg(0) = "-1" Then

                    dsTmp = objTTDepr.FnXMLToDS(ScreenValidationMsg(1))
                    ' The three arrays are sized to the parameter count. For 3 rows, New String(2)
                    ' creates indexes 0 to 2.
                    ArrStrParameterName = New String(dsTmp.Tables(0).Rows.Count - 1) {}
                    ArrStrParamFld = New String(dsTmp.Tables(0).Rows.Count - 1) {}
                    ArrStrParamTbl = New String(dsTmp.Tables(0).Rows.Count - 1) {}


                    For i As Integer = 0 To dsTmp.Tables(0).Rows.Count - 1
                        ArrStrParameterName(i) = dsTmp.Tables(0).Rows(i).Item("ParameterName")
                        ArrStrParamTbl(i) = dsTmp.Tables(0).Rows(i).Item("ParamTblName")
                        ArrStrParamFld(i) = dsTmp.Tables(0).Rows(i).Item("ParameterField")
                        strPrintVal = dsTmp.Tables(0).Rows(i).Item("ParamSection")
                        ' ParamSection selects the source of each parameter. "D" reads a field of
                        ' dsTranPrm, "H" an entity value, "X" the voucher number, and "V" the stored
                        ' ParamValue. The result has the form "Name=Value".
                        If strPrintVal = "D" Then
                            ArrStrParameterName(i) = ArrStrParameterName(i) + "=" + FnGetFldValues(dsTranPrm, ArrStrParamTbl(i), ArrStrParamFld(i))
                        ElseIf strPrintVal = "H" Then
                            ArrStrParameterName(i) = ArrStrParameterName(i) + "=" + objBSyGen.FnRtnEntColValue(ColnEntVar, ArrStrParamFld(i))
                        ElseIf strPrintVal = "X" Then
                            ArrStrParameterName(i) = ArrStrParameterName(i) + "=" + dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
                        ElseIf strPrintVal = "V" Then
                            ArrStrParameterName(i) = ArrStrParameterName(i) + "=" + dsTmp.Tables(0).Rows(i).Item("ParamValue")
                        End If
                    Next

                    ' The connection is closed before the report call; the Finally block closes it
                    ' again.
                    objTxn.FuncCloseConnection(strUnqID)
                    ' The URL is written into TBLCONTROLDEF so the screen receives it in the
                    ' serialized response.
                    strRptURL = objViewReport.ViewReport(strUnqID, strRptVchCode, strUsrID, ArrStrParameterName)
                    ScreenValidationMsg(0) = "-1"
                    dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("URL") = strRptURL
                    strReceiptNo = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString
                    ' The P010 message text is built inline as "Receipt Number " plus the
                    ' FASTxnID, not read from resources.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " + strReceiptNo)
                    ScreenValidationMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                Else
                    ScreenValidationMsg(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"))
                    ScreenValidationMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If

            End If

            Return ScreenValidationMsg

        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
#End Region

    ''' <summary>
    ''' Returns the named field from the first row of the first table whose name matches. A blank or
    ''' whitespace value becomes the literal text "Null". If no table matches, the function ends
    ''' without a Return and yields Nothing.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String

        Dim Val As Object
        Dim i As Integer

        Try
            For i = 0 To Ds.Tables.Count - 1
                If Ds.Tables(i).TableName = TableName Then
                    Val = Ds.Tables(i).Rows(0).Item(FieldName)

                    ' For example, a value of "  " is trimmed to length 0 and returned as "Null";
                    ' "5" is returned as "5".
                    If Len(Trim(Val)) = 0 Then
                        Val = "Null"
                    End If
                    Return Val
                End If
            Next
        Catch ex As Exception
            Throw
        End Try

    End Function

#Region "private Function FnFetchDetls used to fetch details."

    ''' <summary>
    ''' Loads a saved record for view ("V") or modify ("M"). View loads the grid from the
    ''' transaction tables and sets record-status entities. Modify loads the pending copy from the
    ''' unauthorised store. The codes returned by the calls are then turned into status "-1" or "0"
    ''' with a message.
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()

        Dim dsItemDet As DataSet
        Dim strTransID As String
        Dim strIBTNo As String
        Dim strBusnDt As String
        Dim strFASTxnID As String

        Try
            Dim FetchArr(2) As String
            Dim ArrRetVal(2) As String
            dsItemDet = New DataSet

            With objDAL

                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strTxnFlg = "Y"

                If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
                End If

                strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                strFASTxnID = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
                strBusnDt = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")

                ' FnMiscTran_Sel selects the transaction rows by FASTxnID and business date for
                ' this tag.
                ArrRetVal = .FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strFASTxnID, strTransID, strBusnDt, "0")

                If ArrRetVal(0) = "-1" Then
                    ' In view mode, the grid is replaced with the selected rows minus FASTxnID and
                    ' BusnDt, and FnReturnRecStatusEnt sets the record-status entities for the
                    ' key.
                    If strOPRTN = "V" Then
                        dsItemDet = objTTDepr.FnXMLToDS(ArrRetVal(1))
                        dsItemDet.Tables(0).TableName = "ITEMDET"
                        dsItemDet.Tables(0).Columns.Remove("FASTxnID")
                        dsItemDet.Tables(0).Columns.Remove("BusnDt")
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsItemDet)

                        strScrMVal = strIBTNo + "|" + strFASTxnID + "|" + strBusnDt
                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")

                        ArrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    ElseIf strOPRTN = "M" And ArrRetVal(0) = "-1" Then
                        'Fetch from unAuthorised Table

                        strScrMVal = strIBTNo + "|" + strFASTxnID + "|" + strBusnDt

                        ' In modify mode the screen comes from the unauthorised copy even when the
                        ' main select succeeded. FnChkRtnDS then replaces dsOM with that stored
                        ' screen.
                        ArrRetVal = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)

                        If ArrRetVal(0) = "-1" Then

                            ArrRetVal = FnChkRtnDS(objTTDepr.FnXMLToDS(ArrRetVal(1)), XMLstr)
                        End If

                    Else

                        ' Any other tag that reaches this point gets V038 and a status of "0",
                        ' with "0" in element 2.
                        ArrRetVal(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", objTTDepr.FNReadResource("V038", strLang, "MSG"))
                        ArrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        ArrRetVal(2) = "0"
                    End If
                ElseIf strOPRTN = "M" And ArrRetVal(0) = "0" Then
                    'Fetch from UnAuthorised Table

                    strScrMVal = strIBTNo + "|" + strFASTxnID + "|" + strBusnDt
                    ' When the main select returns "0", modify mode still tries the unauthorised
                    ' store, so a record that exists only as a pending entry can be opened.
                    ArrRetVal = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)

                    If ArrRetVal(0) = "-1" Then

                        ArrRetVal = FnChkRtnDS(objTTDepr.FnXMLToDS(ArrRetVal(1)), XMLstr)
                    End If
                End If

                'showing the message of Modified by and Modified Date
                If ArrRetVal(0) = "-1" Then
                    ' Status "6" maps to P009. An element 2 of "0" passes the existing XML
                    ' through. Anything else gets P019 in view mode or V017 otherwise.
                    FetchArr(0) = "-1"
                    FetchArr(1) = ArrRetVal(1)
                ElseIf ArrRetVal(0) = "6" Then
                    FetchArr(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"))
                    FetchArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                ElseIf ArrRetVal(2) = "0" Then
                    FetchArr(0) = "0"
                    FetchArr(1) = ArrRetVal(1)
                Else
                    FetchArr(0) = "0"
                    If strOPRTN = "V" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"))
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"))
                    End If
                    FetchArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                End If

            End With

            Return FetchArr

        Catch ex As Exception
            Throw
        End Try

    End Function

#End Region

#Region "Chk HDU"
    ''' <summary>
    ''' Loads a draft ("G") or an unauthorised entry ("U") by the HDU_PK_ID key and restores the
    ''' stored screen through FnChkRtnDS. A blank key returns "0" with the request XML. Any non-"-1"
    ''' outcome appends Err012, Err011 or Err013 for the tag.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()

        Dim dtHdr As DataTable
        Dim dtTblCont As DataTable
        Dim dtTblContDef As DataTable
        Dim dtdaytran As DataTable
        Dim dsTmp, dsHdr As DataSet

        Try
            Dim ArrFetchRst(2) As String
            Dim ArrRetVal(2) As String

            dsHdr = New DataSet
            dsTmp = New DataSet
            dtHdr = New DataTable(strTNameHdr)
            dtTblCont = New DataTable("TBLCONTROL")
            dtTblContDef = New DataTable("TBLCONTROLDEF")
            dtdaytran = New DataTable("FAS_tDayTrans")

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnFlg = "Y"

            ' An empty key skips every lookup; the tag-specific error is appended below.
            If strKeyID <> "" Then

                If strOPRTN = "G" Then

                    ArrFetchRst = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If ArrFetchRst(0) = "-1" Then
                        ArrFetchRst = FnChkRtnDS(objTTDepr.FnXMLToDS(ArrFetchRst(1)), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    ' Pending entries are fetched by key alone, not by the "IBTNo|FASTxnID|BusnDt"
                    ' form.
                    ArrFetchRst = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If ArrFetchRst(0) = "-1" Then
                        ArrFetchRst = FnChkRtnDS(objTTDepr.FnXMLToDS(ArrFetchRst(1)), XMLstr, strOPRTN)
                    End If

                ElseIf strOPRTN = "H" Then
                End If
            Else
                ArrFetchRst(0) = "0"
                ArrFetchRst(1) = XMLstr
            End If


            ' For "H" no lookup runs, so ArrFetchRst(0) is Nothing, which differs from "-1", and
            ' Err013 is appended.
            If ArrFetchRst(0) <> "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error", objTTDepr.FNReadResource("Err012", strLang, "MSG"))
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error", objTTDepr.FNReadResource("Err013", strLang, "MSG"))
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error", objTTDepr.FNReadResource("Err011", strLang, "MSG"))
                End If
                ArrFetchRst(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            Return ArrFetchRst
        Catch ex As Exception
            Throw
        End Try

    End Function
#End Region
#Region "Function FnSetDraft used to set the values in table and XML string."

    ''' <summary>
    ''' Writes or updates the unauthorised entry for the saved record. For "MC", an existing entry
    ''' under the current menu is updated with ModBy and ModDt; if none exists, one is inserted.
    ''' Other tags insert. When _ParentMnuId is set and the parent has no entry, the parent entry is
    ''' inserted first, and the child only if that succeeds. Insert failures are reported as "0".
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()

        Try
            Dim ArrErrVal(2) As String
            Dim UnAuthArr(2) As String

            With objUnAuth

                ' The unauthorised component is initialised before any fetch, insert or update on
                ' it.
                .FuncInitComp()
                ' Only a modification looks for an existing entry under the current menu; new
                ' records go straight to the insert path.
                If Oprtn = "MC" Then
                    UnAuthArr = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    If UnAuthArr(0) = "0" Then
                        If _ParentMnuId <> "" Then
                            UnAuthArr = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If UnAuthArr(0) = "0" Then
                                ' If the parent insert fails, the status becomes "0" and no child
                                ' entry is written.
                                UnAuthArr = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                                If UnAuthArr(0) = "-1" Then
                                    UnAuthArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                    If UnAuthArr(0) <> "-1" Then UnAuthArr(0) = "0"
                                Else
                                    UnAuthArr(0) = "0"
                                End If
                            Else
                                UnAuthArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If UnAuthArr(0) <> "-1" Then UnAuthArr(0) = "0"
                            End If
                        Else
                            UnAuthArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If UnAuthArr(0) <> "-1" Then UnAuthArr(0) = "0"

                        End If
                    Else
                        ' An existing entry is updated, and FnUpdateUnAuth's status is returned
                        ' without being mapped to "0".
                        UnAuthArr = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                    End If
                Else
                    ' For new records the parent check is the same as for modifications without an
                    ' existing entry.
                    If _ParentMnuId <> "" Then
                        UnAuthArr = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If UnAuthArr(0) = "0" Then
                            UnAuthArr = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                            If UnAuthArr(0) = "-1" Then
                                UnAuthArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If UnAuthArr(0) <> "-1" Then UnAuthArr(0) = "0"
                            Else
                                UnAuthArr(0) = "0"
                            End If
                        Else
                            UnAuthArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If UnAuthArr(0) <> "-1" Then UnAuthArr(0) = "0"
                        End If
                    Else
                        UnAuthArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If UnAuthArr(0) <> "-1" Then UnAuthArr(0) = "0"
                    End If
                End If

            End With

            Return UnAuthArr

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Saves the whole screen as a draft in its own transaction. A blank HDU_PK_ID inserts a new
    ''' draft under the record key; otherwise the draft with that key is updated. The outcome
    ''' appends P005 or P026.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()

        Dim strKey As String
        Dim strDraftXML As String

        Try
            Dim ErrArr(2) As String

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strDraftXML = objTTDepr.FnDSToXML(dsOM)
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""

            ' The transaction begun here is committed or rolled back within this method, and
            ' strTxnFlg lets the catch block roll it back after an exception.
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"
            strKey = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            With objDrafts
                ' An empty key means the screen was not loaded from a draft, so a new draft is
                ' inserted.
                If strKey = "" Then
                    ErrArr = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, strDraftXML, strUsrID, strLogDtTime)
                Else
                    ErrArr = .FnUpdateDraft(strUnqID, strKey, strDispFld, strDraftXML, strUsrID, strLogDtTime)
                End If
            End With
            If ErrArr(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"))
                ErrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"))
                ErrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            ' The connection is closed here and again in the caller's Finally block.
            objTxn.FuncCloseConnection(strUnqID)
            Return ErrArr
        Catch ex As Exception

            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try

    End Function

#End Region

#Region "FnChkRtnDs validate record in Data layer  and return message "

    ''' <summary>
    ''' Restores a screen saved as XML in the first cell of the first row of DS. The parsed dataset
    ''' replaces dsOM, and the request's HDU_PK_ID is written back into it. For "M", "U" and "H",
    ''' FnReturnRecStatusEnt then sets the record-status entities. If DS has no table or no row, the
    ''' returned array's elements are Nothing.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Dim Dsa As DataSet
        Dim i As Integer

        Try
            Dsa = New DataSet
            Dim strKey As String
            Dim ArrRetVal(2) As String

            ' The request is parsed first to capture its key, because the stored copy may carry a
            ' different HDU_PK_ID.
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKey = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then

                    Dim strXMLDs As String

                    ' The stored record is a single value that holds the complete screen XML of
                    ' the saved state.
                    strXMLDs = DS.Tables(0).Rows(0)(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(strXMLDs)

                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then

                            dsOM = New DataSet
                            dsOM = DS.Copy
                            ' The request's key replaces the stored one, so a later draft update
                            ' or pending-entry lookup uses the key the screen was opened with.
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strKey
                            ArrRetVal(0) = "-1"
                            ' For "U" the record key used by FnReturnRecStatusEnt is the HDU_PK_ID
                            ' itself.
                            If strOPRTN = "U" Then strScrMVal = strKey
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If
                            ArrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                        Else
                            ArrRetVal(0) = "0"
                            ArrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If

                    Else
                        ArrRetVal(0) = "0"
                        ArrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                End If
            End If

            Return ArrRetVal

        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Defines the TransactionDetails table that FnBuildFASRecs fills with one voucher line per
    ''' grid row.
    ''' </summary>
    Private Function FnInitDSForFAS()

        Try
            DsFas = New DataSet
            DsFas.Tables.Add("TransactionDetails")
            With DsFas.Tables(0).Columns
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

#Region "FnBuildFASRecords is used to build FAS records for voucher"
    ''' <summary>
    ''' Builds one FAS voucher line of type "JV" per grid row, copying both DrAmt and CrAmt and
    ''' mapping TxnType to "D" or "C". It then returns the table as attribute-format XML.
    ''' FnInitDSForFAS must run first, so that row iValue is the row just added.
    ''' </summary>
    Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String

        Try

            Dim drDS As DataRow

            For iValue As Integer = 0 To dsTranDet.Tables(0).Rows.Count - 1

                drDS = DsFas.Tables("TransactionDetails").NewRow
                DsFas.Tables("TransactionDetails").Rows.Add(drDS)


                With DsFas.Tables(0).Rows(iValue)
                    .Item("OprtngBrID") = strBrId
                    .Item("VchType") = "JV"
                    .Item("VchNo") = ""
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(iValue).Item("PrdID")
                    .Item("GLHeadID") = dsTranDet.Tables(0).Rows(iValue).Item("GLHeadId")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(iValue).Item("AcctID")
                    .Item("AcctBrID") = dsTranDet.Tables(0).Rows(iValue).Item("BrID")
                    .Item("ValDt") = dsTranDet.Tables(0).Rows(iValue).Item("ValueDt")
                    .Item("AvalDt") = strBusnsDt
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(iValue).Item("TxnType") = "Debit", "D", "C")
                    .Item("DrAmt") = dsTranDet.Tables(0).Rows(iValue).Item("DrAmt")
                    .Item("CrAmt") = dsTranDet.Tables(0).Rows(iValue).Item("CrAmt")
                    ' Currency is the session branch currency, not the row's TxnCyID.
                    .Item("CyID") = strCyId
                    .Item("Narration") = dsTranDet.Tables(0).Rows(iValue).Item("Narration")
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


    ''' <summary>
    ''' Reads the next sequence value for the purpose and branch without advancing it. If the
    ''' sequence returns no row, the function yields Nothing.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strBranchID As String)
        Dim dsin, dsout As DataSet
        Dim strValue As String
        Try
            dsin = New DataSet
            dsout = New DataSet
            With objSeqGen
                dsin = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBranchID))
                If dsin.Tables.Count > 0 Then
                    If dsin.Tables(0).Rows.Count > 0 Then
                        strValue = dsin.Tables(0).Rows(0).Item("Value")
                        Return strValue
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

#Region "FnSetID sub function is used to set next value "

    ''' <summary>
    ''' Advances the sequence from strCurVal. If the response's "Changed" is not "0" its "Value" is
    ''' returned, otherwise strCurVal.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBranchID As String)

        Try
            Dim dsin As New DataSet
            Dim dsout As New DataSet
            Dim strValue As String
            With objSeqGen
                dsout = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBranchID))
                ' For example, with Changed "1" and Value "42" the result is "42"; with Changed
                ' "0" the current value passed in is returned.
                If dsout.Tables(0).Rows(0).Item("Changed") <> "0" Then
                    strValue = dsout.Tables(0).Rows(0).Item("Value")
                Else
                    strValue = strCurVal
                End If
            End With

            Return strValue

        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region


    ''' <summary>
    ''' Draws a number from the sequence named by strPurpose for the branch: GetNextValue reads it
    ''' and SetNextValue advances it. The number is the value SetNextValue reports when "Changed" is
    ''' "1", otherwise the value read. If GetNextValue returns no row, the function yields Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBranchID As String)
        Dim dsin, dsout As DataSet
        Dim strValue As String

        Try
            dsin = New DataSet
            dsout = New DataSet
            With objSeqGen
                dsin = objTTDepr.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBranchID))
                If dsin.Tables.Count > 0 Then
                    If dsin.Tables(0).Rows.Count > 0 Then
                        strValue = dsin.Tables(0).Rows(0).Item("Value")
                        ' Uses the field strUnqID, so the request connection must already be open.
                        dsout = objTTDepr.FnXMLToDS(.SetNextValue(strUnqID, strValue, strPurpose, "", strBranchID))
                        If dsout.Tables(0).Rows(0).Item("Changed") = "1" Then
                            Return dsout.Tables(0).Rows(0).Item("Value")
                        Else
                            Return strValue
                        End If

                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

#Region "FnAssignToDS sub function is used to assign modified by,modified date,Reject based "

    ''' <summary>
    ''' Makes sure table 0 has the named string column, then writes the value into every row of
    ''' table 0. An empty value only ensures the column exists and leaves existing values untouched.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)

        Dim iRow As Integer
        Try
            If Not DSet.Tables(0).Columns.Contains(ItmName) Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If

            For iRow = 0 To DSet.Tables(0).Rows.Count - 1
                ' For example, ItmVal "" on a row holding "U7" keeps "U7"; ItmVal "Auto"
                ' overwrites it.
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(iRow).Item(ItmName) = ItmVal.ToString
                End If

            Next iRow
        Catch ex As Exception
            Throw

        End Try

    End Function

#End Region


    ''' <summary>
    ''' Builds a one-row HeaderDetail record from session values and strIGrp, with source
    ''' "MISCELLANEOUS TRANSACTION", and returns it as XML.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String

        Try
            dsApproval = New DataSet
            Dim dtClnResMsg As DataColumnCollection
            Dim drClnResMsg As DataRow
            Dim ErrArr(2) As String


            With dsApproval
                ' The name "DETAIL" is replaced by "NewDataSet" before serialization, so the XML
                ' root is NewDataSet.
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                dtClnResMsg = .Tables(0).Columns
                .Tables(0).TableName = "HeaderDetail"
            End With
            With dtClnResMsg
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

            drClnResMsg = dsApproval.Tables(0).NewRow

            dsApproval.Tables(0).Rows.Add(drClnResMsg)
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
    ''' For "N" and "NC" it sets evTASKNAME; the dataset passed in is returned as it is.
    ''' </summary>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        Dim strTaskGrp As String
        Try
            Dim strTaskName As String = "INT_tMiscTxnDet"

            If strOPRTN = "N" Or strOPRTN = "NC" Then
                ' With strTaskGrp Nothing, the concatenation yields "HideKeyFlds", the same value
                ' FnFetchFrmDB sets for a new entry.
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", strTaskGrp + "HideKeyFlds")
            End If

            Return dsOM

        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

End Class
