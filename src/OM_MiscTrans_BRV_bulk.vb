Imports System
Imports System.Data
Imports System.IO
Imports WELNONO.FAS.BL
Imports System.Xml
Imports System.Collections
Imports WELNONO.DAL_WELNONO
Imports WELNONO.FAS.DAL
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONO.BRValidation
Imports WELNONO.OM_Reports
Imports WELNONO.DAL_Reports
Imports WELNONO.WELNONOGEN


''' <summary>
''' Handles one screen for miscellaneous bank-receipt transactions. Each public entry point parses
''' the incoming screen XML into the shared dataset dsOM and the entity collection ColnEntVar, opens
''' a connection keyed by user, menu and timestamp, and dispatches on the operation tag. It returns
''' a string array whose first slot is "-1" on success and whose second slot is the screen XML,
''' re-serialized with any appended messages. A confirm runs FnSetToDB, then FnConfirm, then
''' FnSetMiscTran. That path builds header, detail, ledger and FAS XML through the FnInit* and
''' FnBuild* helpers and writes them in one transaction; a fetch runs FnFetchFrmDB, then FnView,
''' then FnFetchDetls or FnFetchHDU. The helpers read class fields that an entry point must set
''' first, such as strOPRTN, strUnqID and strTNameHdr, and some builders depend on others having run
''' before them.
''' </summary>
Public Class OM_MiscTrans_BRV_bulk
    Private objAdds As New DAL_Address
    Private objBSyGen As New clsWELNONOGEN
    Private objDALBSy As New clsWELNONO
    Private objBL As New BL_MiscTrans_BRV_bulk
    Private objDAL As New DAL_MiscTrans_BRV_bulk
    Private objILP As New clsInstLdgrPosting
    Private objTxn As New DAComCon
    Private objXMLMsg As New clsXMLMessage
    Private objBConfg As New CBS_Config
    Private objSeqGen As New DAComCon_SeqCreator
    Private objUnAuth As New TTUnAuthorized
    Private objTTDepr As New StrManip
    Private objDrafts As New DAL_Draft
    Private objbr As New ClsBRValidation
    Private objViewReport As New Report
    Private objReports As New DAL_Report

    ''' <summary>
    ''' Working copy of the screen. Every call to FuncGetXMLString replaces it, so each helper
    ''' re-parses its XML argument before reading from it.
    ''' </summary>
    Private dsOM As DataSet
    ''' <summary>
    ''' Entity-value collection parsed from the screen XML. Entry points read operation tag, user,
    ''' menu, branch and dates from it through FnRtnEntColValue and write status values back with
    ''' FnChngEntColValues.
    ''' </summary>
    Private ColnEntVar() As Collection
    Private ColnEntVar1() As Collection
    ''' <summary>
    ''' Message language passed to FNReadResource and the DAL calls. Only Fnprint replaces it, using
    ''' the browser language entity value.
    ''' </summary>
    Private strLang As String = "en-US"
    ''' <summary>
    ''' Set to "Y" once a transaction may be open, so catch blocks roll back only when there is
    ''' something to roll back. FnSetMiscTran resets it to "N" at start.
    ''' </summary>
    Private strTxnFlg As String
    Private strKeyID As String
    Private strConn As String
    Private StrErrMsg, XMLSchema As String
    Private strMsgs As String
    Private strScrID, strUsrID, strOPRTN, strMnuID, strOptnTypeID As String
    ''' <summary>
    ''' strUnqID is the user id, menu id and timestamp joined together; it is the key every
    ''' connection, transaction and sequence call uses.
    ''' </summary>
    Private strLogDt, strLogDtTime, strUnqID As String
    Private strTNameHdr, strTNameDet As String
    Private strBrId, strOprBrID, strDispFld, strCyId As String
    Private DsFas As DataSet = New DataSet
    Private strXML, XMLCaption As String
    Private xmlDoc As XmlDocument = New XmlDocument
    Private strTxnId, StrVchId As String
    ''' <summary>
    ''' strIGrp holds the instrument group id. FnBuildMiscTxnHdrDS sets it, and the ledger builders
    ''' and FnSetMiscTran read it afterwards.
    ''' </summary>
    Private strIGrp, strBusnsDt As String
    ''' <summary>
    ''' Scratch ledger header and detail datasets. FnInitOwnHdrDS and FnInitOwnDetlDS create them,
    ''' and FnBuildHdrDS and FnBuildDelXMl reuse them row by row.
    ''' </summary>
    Private dsOwnHdr, dsOwnDet As DataSet
    Private dsMiscHdr, dsMiscDet, dsFasDet, dsApproval As DataSet
    ''' <summary>
    ''' Highest instrument-group serial number found before new rows were numbered.
    ''' FnBuildMiscTxnDetDS sets it and FnBuildHdrDS reads it as its starting serial.
    ''' </summary>
    Private intFinVal As Integer
    ''' <summary>
    ''' Composite key "IBTNo|FASTxnID|BusnDt" used to find rows in the unauthorized and draft
    ''' stores. With IBTNo "0", FASTxnID "123" and business date D it reads "0|123|D".
    ''' </summary>
    Private strScrMVal As String = ""

    ''' <summary>
    ''' Schema text handed to every FuncGetXMLString call and copied to the business layer before
    ''' validation.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal myXMLSchema As String)
            XMLSchema = myXMLSchema
        End Set
    End Property
    Public Property ScrXmlCaption() As String
        Get
            Return XMLCaption
        End Get
        Set(ByVal myXMLCaption As String)
            XMLCaption = myXMLCaption
        End Set
    End Property
    ''' <summary>
    ''' Parent menu id. When it is non-empty, FnSetUnAuthorize also makes sure an unauthorized
    ''' record exists under this menu, and stores ParentXML there.
    ''' </summary>
    Private _ParentScrId As String
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
    Private _ParentMnuId As String
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property
    ''' <summary>
    ''' Screen XML stored under the parent menu when FnSetUnAuthorize has to create the parent's
    ''' unauthorized record.
    ''' </summary>
    Private _ParentXML As String
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property

    'Purpose                                (To fetch record from database for the selected primary key value)
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Loads a record for display. New ("N") prepares defaults and, when an instrument number
        ' is given, loads grid lines for it; M, V, H, G and U go through FnView. For all tags
        ' other than "N", the record status fields are then filled in. The connection opened here
        ' is always closed in Finally, even when an exception is rethrown.
        Try

            Dim dsGLDet As DataSet, dsRecStat As DataSet, IBTNo, BusnsDt As String
            ' Result arrays hold three slots; slot 0 is the status flag ("-1" success), slot 1 the
            ' screen XML, and slot 2 an extra code some callees fill.
            Dim dsret, rtnds(2), strRtn, dsGen(2), TempArr(2) As String

            'Create Connection
            dsGLDet = New DataSet

            ' Parses the incoming XML into dsOM and ColnEntVar; every following read depends on
            ' this having run.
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
            ' With user "U1", menu "M5" and timestamp T, the connection key becomes "U1M5T". The
            ' same key must be used to open, commit and close.
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema


            ' A blank instrument number is normalised to "0", because later code tests IBTNo
            ' against "0" to decide whether grid lines should be fetched.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"


            Select Case strOPRTN

                Case "N"
                    ' A new record starts with FASTxnID "0", since FnSetMiscTran assigns the real
                    ' group id only at confirm time.
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = "0"
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds") 'to view primary key fields, which will call form scrnt and fields of primary key become visible
                    ' The control debit amount starts equal to the instrument amount entered in
                    ' the header.
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("DrAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("InstrAmt")


                    ' Fetches the default GL head for this menu. On "-1" the first returned row
                    ' seeds transaction type, product, GL head, account and option type into the
                    ' first detail row. Any other result still returns the screen, flagged "0".
                    TempArr = objDAL.FnGetGLHead_BVP(strUnqID, strMnuID)
                    If TempArr(0) = "-1" Then
                        dsGLDet = objTTDepr.FnXMLToDS(TempArr(1), "")
                        dsGLDet.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnType") = dsGLDet.Tables("ITEMDET").Rows(0).Item("TxnType")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("PrdID") = dsGLDet.Tables("ITEMDET").Rows(0).Item("PrdID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("GlHeadID") = dsGLDet.Tables("ITEMDET").Rows(0).Item("GlHeadID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("AcctID") = dsGLDet.Tables("ITEMDET").Rows(0).Item("AcctID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("OptnTypeID") = dsGLDet.Tables("ITEMDET").Rows(0).Item("OptiontypeId")

                        rtnds(0) = "-1"
                        rtnds(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        rtnds(0) = "0"
                        rtnds(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                    End If


                    'Fetching Grid Details on the basis of Instrument Number
                    If dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") <> "0" Then

                        ' rtnds is replaced by the key-field validation result. When validation
                        ' fails, that result, and its message XML, is what the caller receives,
                        ' and nothing further is loaded.
                        rtnds = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)

                        If rtnds(0) = "-1" Then
                            IBTNo = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                            BusnsDt = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                            With objDAL
                                ' Loads the existing lines for this instrument number and business
                                ' date.
                                dsGen = .FnIBTMiscTran_Sel(strUnqID, strOPRTN, strMnuID, IBTNo, BusnsDt)
                            End With
                            If dsGen(0) = "-1" Then
                                dsGLDet = objTTDepr.FnXMLToDS(dsGen(1), "")
                                dsGLDet.Tables(0).TableName = "ITEMDET"
                                ' FASTxnID and BusnDt are dropped from the grid rows, so the grid
                                ' XML keeps only per-line columns; the header row already carries
                                ' both values.
                                dsGLDet.Tables(0).Columns.Remove("FASTxnID")
                                dsGLDet.Tables(0).Columns.Remove("BusnDt")

                                ' The grid travels inside TBLCONTROL as one attribute-format XML
                                ' string. FnSetMiscTran later parses it back into rows.
                                dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsGLDet)
                                rtnds(0) = "-1"
                                rtnds(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Else
                                rtnds(0) = "0"
                                rtnds(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            End If

                        End If
                    Else
                        rtnds(0) = "-1"
                        rtnds(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If


                    'Below function is used to view record from DB at the time of modify,view,Authorise and Delete
                Case "M", "V", "H", "G", "U"
                    ' Modify, view, authorise and the draft or unauthorized tags share FnView,
                    ' which picks the source of the record from strOPRTN.
                    rtnds = FnView(XMLStr)
            End Select

            If rtnds(0) = "-1" Then
                ' Re-parses the returned XML, so dsOM and ColnEntVar describe the record that was
                ' just loaded rather than the request.
                objXMLMsg.FuncGetXMLString(rtnds(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)

                If strOPRTN <> "N" Then

                    dsRecStat = New DataSet

                    ' Looks up send-to-edit and last-modified details by FASTxnID, branch and
                    ' business date, and copies them into entity values for the screen. A failed
                    ' lookup leaves those values untouched without failing the fetch.
                    dsGen = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strBrId, strBusnsDt)

                    If dsGen(0) = "-1" Then
                        dsRecStat = objTTDepr.FnXMLToDS(dsGen(1), "")

                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecStat.Tables(0).Rows(0).Item("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecStat.Tables(0).Rows(0).Item("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecStat.Tables(0).Rows(0).Item("LstModDt"))


                    End If


                End If

                ' Re-serialises after the status entity values have changed, so the caller sees
                ' them.
                rtnds(0) = "-1"
                rtnds(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            End If

            Return rtnds

        Catch ex As Exception
            Throw
        Finally
            'Close DB Connection
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    'Purpose														To Display Record from Grid 

    Public Function FnLSASMSG(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        ' Serves secondary screen actions. For confirm-type tags it returns a reference number
        ' rather than a status flag: slot 0 holds whatever FnFetchASLSRefNo returns, and slot 1
        ' holds the FASTxnID. Draft and print tags reuse FnSetDraft and Fnprint. Any other tag
        ' returns an array of empty slots.
        Try

            Dim rtnds(2) As String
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
            ' Rebuilt here because the action may arrive on a new instance or with a new
            ' timestamp; Fnprint and FnSetDraft rely on this field being current.
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            ' Same normalisation as in FnFetchFrmDB, so FnSetDraft builds its composite key with
            ' "0" rather than a blank instrument number.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"


            Select Case strOPRTN

                Case "NC", "MC", "A", "GC", "R"
                    ' Slot 0 here is the reference number from the data layer, not the usual
                    ' "-1"/"0" flag; callers must read it accordingly.
                    rtnds(0) = objDAL.FnFetchASLSRefNo(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString, strOprBrID, strBusnsDt)
                    rtnds(1) = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString
                Case "NF", "GF"
                    rtnds = FnSetDraft(XMLStr)

                Case "P"
                    rtnds = Fnprint(XMLStr, AllowOverride)
            End Select

            Return rtnds

        Catch ex As Exception

            Throw
        Finally
            'Close DB Connection
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    'Purpose                 To Confirm Record

    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        ' Entry point for saving. Confirm, modify, authorise, reject and draft-confirm tags go to
        ' FnConfirm; draft-save tags go to FnSetDraft; "P" prints. The connection is opened here
        ' and closed in Finally, after any transaction inside has been committed or rolled back.
        Try
            Dim rtnds(2) As String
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
            ' FnConfirm and FnSetMiscTran open and commit their transaction under this key, so it
            ' must be set before the dispatch.
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            ' The normalised instrument number ends up in the composite key that FnSetMiscTran
            ' builds for unauthorized and draft rows.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"

            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    rtnds = FnConfirm(XMLStr, AllowOverride)
                Case "NF", "GF"
                    rtnds = FnSetDraft(XMLStr)
                Case "P"
                    rtnds = Fnprint(XMLStr, AllowOverride)
            End Select

            Return rtnds
        Catch ex As Exception
            Throw
        Finally
            'Close DB Connection
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function


    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Deletes a record inside one transaction, which begins right after the connection opens.
        ' Only the "D" tag does anything; both branches remove the unauthorized copy and the
        ' master row, and the first branch also removes the instrument ledger entry. The outcome
        ' is committed or rolled back before the screen XML is returned.
        Try

            Dim rtnds(2) As String
            Dim TranId As String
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
            ' The transaction is opened before any check, so every delete step below commits or
            ' rolls back together.
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            ' Builds the composite key in the same "IBTNo|FASTxnID|BusnDt" form FnSetMiscTran
            ' used, so FnDelUnAuthRecs finds the matching unauthorized row.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""
            Select Case strOPRTN
                Case "D"

                    ' When this check returns "-1", the unauthorized copy, master row and
                    ' instrument ledger entry are removed in that order. Each step runs only if
                    ' the one before returned "-1".
                    rtnds(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
                    If rtnds(0) = "-1" Then
                        rtnds = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If rtnds(0) = "-1" Then
                            rtnds = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                            If rtnds(0) = "-1" Then
                                ' The trailing "Y" flag is passed through to the ledger delete
                                ' together with the group id; an empty string fills the argument
                                ' before it.
                                rtnds = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), "", "Y")
                                If rtnds(0) = "-1" Then
                                    ' P002 is the success message; it is appended to any earlier
                                    ' messages rather than replacing them.
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                    rtnds(1) = StrErrMsg
                                Else
                                    ' On a failed ledger delete, the callee's message becomes the
                                    ' screen message and the flag is forced to "0", so the
                                    ' transaction rolls back below.
                                    StrErrMsg = rtnds(1)
                                    rtnds(0) = "0"
                                End If
                            End If

                        End If
                    Else
                        ' Fallback when the first check does not return "-1". If the send-to-edit
                        ' check returns "-1", the unauthorized copy and master row are removed
                        ' without touching the ledger; otherwise V099 is appended and nothing is
                        ' deleted.
                        rtnds(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
                        If rtnds(0) = "-1" Then
                            rtnds = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If rtnds(0) = "-1" Then
                                rtnds = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                                If rtnds(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                Else
                                    StrErrMsg = rtnds(1)
                                    rtnds(0) = "0"
                                End If

                            End If
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"), "")

                        End If
                    End If

                    ' Single commit or rollback point for "D". Any step that left slot 0 other
                    ' than "-1" undoes all earlier deletes.
                    If rtnds(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)

                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
            End Select

            ' Slot 1 always ends as the full screen XML with messages, whichever branch ran.
            rtnds(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return rtnds
        Catch ex As Exception
            ' Rolls back before rethrowing, so a delete that fails part-way leaves no partial
            ' removal.
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function


    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Handles a UI event. It re-reads the operation tag, lets FnSetTaskGrp set the task-name
        ' entity for new records, and returns the screen flagged "-1". No connection is opened.
        Try

            Dim dsGLDet, NewDs As DataSet
            Dim rtnds(2), dsGen(2), ScrVal As String

            dsGLDet = New DataSet

            rtnds(0) = "-1"
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

            ' FnSetTaskGrp only changes ColnEntVar, so the dataset returned is the one passed in.
            dsOM = FnSetTaskGrp(dsOM)
            rtnds(0) = "-1"
            rtnds(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return rtnds


        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Fills first-row defaults for a blank screen from the session entity values: detail
        ' branch, header business date, transaction currency, value date (set to the business
        ' date) and operating branch. The tables must already hold one row each, or the indexers
        ' throw.
        Try
            Dim rtnds(2) As String
            ' A fresh dataset is created so that nothing from a previous call on this instance
            ' leaks into the new page.
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("ValueDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            rtnds(0) = "-1"
            rtnds(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return rtnds
        Catch ex As Exception
            Throw
        End Try
    End Function

    'Purpose                              'To fetch values from Database.Used in filling combos
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String
        ' Returns combo-box items as dataset XML. The purpose code goes straight to FnRtnListItem,
        ' with empty condition and value collections.
        Try
            Dim Values As New Collection
            Dim Cond As New Collection
            dsOM = New DataSet

            'Retrieve values from XML string

            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' The list lookup is keyed by the same user+menu+timestamp string as the other entry
            ' points.
            strUnqID = strUsrID & strMnuID & strLogDtTime
            Select Case purpose
                Case "TSKTY"

                Case "CY"


            End Select

            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, Cond, Values)
            'Fill DataSet from Database
            Return objTTDepr.FnDSToXML(dsOM)
        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        ' Runs business validation for new, modify and draft-confirm, then writes. Authorise and
        ' reject skip validation because rtnds starts at "-1". Any validation result other than
        ' "0" lets FnSetMiscTran run; "0" returns the validator's array to the caller unchanged.
        Try
            Dim rtnds As String()
            rtnds = New String(2) {}
            rtnds(0) = "-1"
            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                'Checking Business validation
                rtnds = objBL.FnRecordValdtion(strUnqID, XMLStr)
            End If
            ' Only an explicit "0" stops the save, so a validator that returns another non-success
            ' code still proceeds.
            If rtnds(0) <> "0" Then
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                    rtnds = FnSetMiscTran(XMLStr, AllowOverride)
                End If
            End If

            Return rtnds
        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As Object
        Dim dsTranDet, dsTranMst As DataSet
        Dim UnAuthArr() As String
        Dim strDelGrdXml, strLdgrDelXML, tempstr, strMiscDet, strMiscHdr, strLdgrXML As String
        Dim TranArr() As String
        Dim strMsgType, ValueMsg As String
        Dim RetArr() As String
        Dim strFasDet, strFASHdr, strActvty, strPreAdvID As String
        ' Core save. It builds the header, detail and ledger XML (plus FAS XML when the record is
        ' approved at once), then writes them inside one transaction whose shape depends on the
        ' tag. It also records or clears unauthorized and draft entries. Every path funnels into
        ' the single commit or rollback at the end, which is driven by TranArr(0).
        Try
            ' Reset first, so an exception thrown before any transaction begins does not trigger a
            ' rollback in the catch block.
            strTxnFlg = "N"
            dsTranMst = New DataSet
            dsTranDet = New DataSet
            TranArr = New String(2) {}
            RetArr = New String(2) {}
            UnAuthArr = New String(2) {}
            strFASHdr = ""
            strFasDet = ""

            ' Re-parses the XML, because FnConfirm may have called validation that leaves dsOM in
            ' another state.
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            'Storing key unique column
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnId = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            StrVchId = ""

            ' First composite key using the screen's current FASTxnID. For a new insert it is
            ' rebuilt after the group id is generated.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""

            ' The copy keeps only the header table after four screen tables are removed. The
            ' builders read dsTranMst.Tables(0) as the header, so that table must be the first
            ' that remains.
            dsTranMst = dsOM.Copy
            ' The grid XML held in TBLCONTROL becomes dsTranDet, one row per transaction line;
            ' every builder loops over its rows.
            dsTranDet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml"), "")

            dsTranMst.Tables.Remove("INT_tMiscTxnDet")
            dsTranMst.Tables.Remove("TBLCONTROLDEF")
            dsTranMst.Tables.Remove("TBLCONTROL")
            dsTranMst.Tables.Remove("TBLOMTASK")

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' For new and draft-confirm, "0" from the approval check means the record is
                ' approved at once: approver "Auto", Approve "Y", SendToEdit "N", and FAS XML is
                ' built now. Any other result stores it pending, with Approve "N" and SendToEdit
                ' "Y".
                UnAuthArr = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If UnAuthArr(0) = "0" Then
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                    FnAssignToDS(dsTranMst, "APPROVE", "Y")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")

                    ' Each FAS dataset is initialised right before its builder, because the
                    ' builders index rows from zero and would misalign on leftover rows.
                    FnInitDSForFAS()
                    strFASHdr = FnBuildFASRecs(dsTranMst, dsTranDet)
                    FnInitFASDS()
                    strFasDet = FnBuildFASDet(dsTranMst, dsTranDet)
                Else
                    ' FnAssignToDS ignores empty values, so these two calls only make sure the
                    ' approver columns exist; the cells stay empty for the header builder to copy.
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsTranMst, "APPROVE", "N")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")
                End If
                FnAssignToDS(dsTranMst, "CRTDBY", strUsrID)
                FnAssignToDS(dsTranMst, "CRTDDT", strLogDtTime)
            ElseIf strOPRTN = "MC" Then
                ' A modify is always stored un-approved and sent to edit, stamped with the
                ' modifying user and time.
                FnAssignToDS(dsTranMst, "LSTMODBY", strUsrID)
                FnAssignToDS(dsTranMst, "LSTMODDT", strLogDtTime)
                FnAssignToDS(dsTranMst, "APPROVE", "N")
                FnAssignToDS(dsTranMst, "REJECT", "N")
                FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")
            ElseIf strOPRTN = "A" Then
                ' Authorisation stamps the approver and builds the FAS XML, since the entries post
                ' only once approved.
                FnAssignToDS(dsTranMst, "APPROVE", "Y")
                FnAssignToDS(dsTranMst, "REJECT", "N")
                FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")
                FnAssignToDS(dsTranMst, "LSTAPPRVDBY", strUsrID)
                FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                FnInitDSForFAS()
                strFASHdr = FnBuildFASRecs(dsTranMst, dsTranDet)
                FnInitFASDS()
                strFasDet = FnBuildFASDet(dsTranMst, dsTranDet)
            End If

            ' Resets the four misc and ledger datasets. The three builders below append to them
            ' and depend on starting empty.
            FnInitializesDS()

            ' Order matters here. The header builder sets strIGrp; the detail builder numbers
            ' lines, fills TxnIDs and writes them back into dsTranDet and dsMiscDet; the ledger
            ' builder then reads those TxnIDs and intFinVal.
            strMiscHdr = FnBuildMiscTxnHdrDS(dsTranMst, dsTranDet)
            strMiscDet = FnBuildMiscTxnDetDS(dsTranMst, dsTranDet)
            strLdgrXML = FnBuildHdrDS(dsTranMst, dsTranDet)

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' The transaction begins only after all XML is built, so sequence numbers drawn
                ' while building are requested before it starts.
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"

                ' Inserts header and detail; slot 1 of a success carries the message XML used as
                ' the base for later messages.
                TranArr = objDAL.FnInsertMiscTran(strUnqID, strMiscHdr, strMiscDet, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)

                If TranArr(0) = "-1" Then
                    ' After a successful insert the key and FASTxnID switch to the generated group
                    ' id, so the unauthorized row and the returned screen refer to the new record.
                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & strIGrp & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = strIGrp
                    ' Marks every grid line "U" before storing the grid back, so a later submit of
                    ' this screen treats the lines as existing.
                    FnAssignToDS(dsTranDet, "GrdRecStatus", "U")
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    StrErrMsg = TranArr(1)
                    ' P023 reports the new group id by filling it into the resource text as a
                    ' parameter.
                    strMsgs = clsXMLMessage.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs, "")

                    objILP.ScrXmlCaption = XMLCaption
                    ' Posts the ledger entries built by FnBuildHdrDS, with source code "MT". The
                    ' FAS strings are empty unless the record was approved at once.
                    TranArr = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASHdr, strFasDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    ' For a draft confirm, the draft is deleted only after the ledger post
                    ' succeeds. A "0" from the delete appends P027 and leaves slot 0 at "0", which
                    ' rolls back the whole save.
                    If strOPRTN = "GC" And TranArr(0) = "-1" Then
                        TranArr = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        If TranArr(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                        Else
                            TranArr(1) = StrErrMsg
                        End If
                    Else
                        If TranArr(0) <> "-1" Then
                            StrErrMsg = TranArr(1)
                        End If
                    End If
                Else
                    StrErrMsg = TranArr(1)
                End If


                'Below code is executed in case of Modify confirm
            ElseIf strOPRTN = "MC" Then

                ' Deleted grid lines arrive as bare row fragments. They are wrapped in
                ' <NewDataSet> so they parse as a dataset, and ledger XML with status "WH" is
                ' built for them.
                If dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") = "" Then
                    strDelGrdXml = ""
                    strLdgrDelXML = ""
                Else
                    strDelGrdXml = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") & "</NewDataSet>"
                    strLdgrDelXML = FnBuildDelXMl(dsTranMst, objTTDepr.FnXMLToDS(strDelGrdXml, ""))
                End If


                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ' Header, detail and deleted-line XML go to the modify call in one step; the
                ' ledger update afterwards receives both current and deleted ledger XML.
                TranArr = objDAL.FnModifyMiscTran(strUnqID, strMiscHdr, strMiscDet, strDelGrdXml, strMnuID, strOPRTN, strLang, Xmlstr)

                If TranArr(0) = "-1" Then
                    StrErrMsg = TranArr(1)
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    objILP.ScrXmlCaption = XMLCaption
                    TranArr = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, strLdgrDelXML, strFASHdr, strFasDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    If TranArr(0) <> "-1" Then
                        StrErrMsg = TranArr(1)
                    End If
                Else
                    StrErrMsg = TranArr(1)
                End If
            ElseIf strOPRTN = "R" Then

                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ' The unauthorized row is rejected first. If that fails, TranArr keeps its empty
                ' first slot, Nothing never equals "-1", and the transaction rolls back.
                RetArr = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If RetArr(0) = "-1" Then
                    TranArr = objDAL.FnRejectMiscTran(strUnqID, strMiscHdr, strMiscDet, "", strMnuID, strOPRTN, strLang, Xmlstr)
                    StrErrMsg = TranArr(1)
                End If

            ElseIf strOPRTN = "A" Then
                strMsgs = ""
                strDelGrdXml = ""
                With objUnAuth

                    objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    strTxnFlg = "Y"

                    ' FnApprove result codes: "1" continues; "2" is treated as success with P014;
                    ' "3", "4" and "5" append P007, V040 or P008 and leave slot 0 other than "-1",
                    ' so the transaction rolls back.
                    TranArr = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)

                    If TranArr(0) = "1" Then
                        ' On code "1": approve the misc rows, post the ledger, apply the
                        ' pre-advance payment, then remove the unauthorized row. Each step runs
                        ' only if the one before returned "-1".
                        TranArr = objDAL.FnApproveMiscTran(strUnqID, strMiscHdr, strMiscDet, strDelGrdXml, strMnuID, strOPRTN, strLang, Xmlstr)
                        If TranArr(0) = "-1" Then
                            StrErrMsg = TranArr(1)
                            objILP.ScrXmlCaption = XMLCaption
                            TranArr = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASHdr, strFasDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                        End If
                        If strOPRTN = "A" And TranArr(0) = "-1" Then
                            ' The pre-advance payment id comes from the "preadvpay" column of the
                            ' screen header.
                            strPreAdvID = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("preadvpay")
                            TranArr = objDAL.FnPreAdvancePayement(strUnqID, strMiscHdr, strMiscDet, strOPRTN, strPreAdvID)
                        End If
                        If TranArr(0) = "-1" Then
                            strMsgs = ""
                            ' A non-"0" third slot is a count or id that is filled into P042 and
                            ' reported after the main message.
                            If TranArr(2) <> "0" Then
                                strMsgs = clsXMLMessage.FnAssgnMsgParam(TranArr(2).ToString, objTTDepr.FNReadResource("P042", strLang, "MSG"))
                            End If
                            ' A successful approval removes the unauthorized row. P003 reports
                            ' success; E002 reports a failed removal, whose non-"-1" result also
                            ' forces a rollback.
                            TranArr = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                            If TranArr(0) = "-1" Then
                                strMsgType = "P003"
                            Else
                                strMsgType = "E002"
                            End If
                        Else
                            StrErrMsg = TranArr(1)
                        End If
                    ElseIf TranArr(0) = "2" Then
                        strMsgType = "P014"
                        TranArr(0) = "-1"
                    ElseIf TranArr(0) = "3" Then
                        strMsgType = "P007"
                    ElseIf TranArr(0) = "4" Then
                        strMsgType = "V040"
                    ElseIf TranArr(0) = "5" Then
                        strMsgType = "P008"
                    End If

                    ' strMsgType starts as Nothing, which VB compares equal to "", so no message
                    ' is appended when none of the codes above matched.
                    If strMsgType <> "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgType, "PROCESS", objTTDepr.FNReadResource(strMsgType, strLang, "MSG"), "")
                        If strMsgs <> "" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                        End If
                    End If
                End With
            End If

            ' After a successful new, draft-confirm or modify, a "-1" from the approval check
            ' means the record needs authorisation, so the whole screen XML is stored as an
            ' unauthorized entry. Any other result counts as success.
            If TranArr(0) = "-1" And (strOPRTN = "NC" Or strOPRTN = "GC" Or strOPRTN = "MC") Then
                TranArr = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If TranArr(0) = "-1" Then
                    TranArr = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)
                    ' A failed unauthorized write appends E002 and leaves slot 0 at "0", rolling
                    ' back the insert or modify as well.
                    If TranArr(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    TranArr(0) = "-1"
                End If
            End If

            ' Single commit or rollback for every tag. The screen XML with all appended messages
            ' is returned either way, flagged "-1" or "0".
            If TranArr(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                RetArr(0) = "-1"
                RetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                RetArr(0) = "0"
                RetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            Return RetArr
        Catch exec As Exception
            ' Rolls back only when a transaction was opened, then rethrows the original exception.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the single MiscTxnHdr row and returns it as attribute-format XML. New and
    ''' draft-confirm draw a fresh instrument group id from the "IGRP" sequence for the branch;
    ''' modify, authorise and reject reuse the screen's FASTxnID. FASTxnID and InsGrpID always carry
    ''' the same value.
    ''' </summary>
    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim drTranDet, drMiscHdr As DataRow
            Dim dsTranGL, dsInstLdgr As DataSet
            Dim NewGLRowCnt, NewLdgrRowCnt As Integer
            Dim strMiscHdr As String
            Dim GrpId As String
            Dim dsKeyDet As New DataSet
            dsTranGL = New DataSet

            drMiscHdr = dsMiscHdr.Tables("MiscTxnHdr").NewRow()
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(drMiscHdr)
            ' strIGrp is a class field, so the value chosen here is the one the ledger builders
            ' and FnSetMiscTran use afterwards.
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
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")
                .Item("JVNo") = ""
                ' FASTxnID is set equal to the group id, so a new record reaches the data layer
                ' with its generated id rather than the "0" the screen held.
                .Item("FASTxnID") = strIGrp
                .Item("TxnID") = ""

                ' Which audit columns are filled depends on the tag: new rows carry creation and
                ' approval stamps with status "I", modify carries last-modified stamps with "U",
                ' authorise carries the approval stamps, and reject only sets Reject "Y".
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

            ' The DataSet and table names become the XML element names, so they must match what
            ' the data layer reads.
            dsMiscHdr.DataSetName = "NewDataSet"
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            strMiscHdr = objTTDepr.FnXMLInAttrFrmt(dsMiscHdr)
            Return strMiscHdr

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds one MiscTxnDet row per grid line and returns them as XML. Along the way it numbers
    ''' new lines, draws transaction ids for lines that have none, and writes both back into
    ''' dsTranDet so the ledger builder and the stored grid see the same values. It also resolves
    ''' operation and option ids per product through the data layer.
    ''' </summary>
    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim drTranDet, drMiscDet As DataRow
            Dim dsBusnsOprtnDet, dsOprId, dsDelRows As DataSet
            Dim intLastSlNo, NewLdgrRowCnt, TokenNo, rowCnt As Integer
            Dim CreditBOID, DebitBOID, GrdRecStatus, PrdType, TxnType, OprId, GrpId, strMiscDet, PrdId, GlHead As String
            dsBusnsOprtnDet = New DataSet
            dsOprId = New DataSet

            dsDelRows = New DataSet
            intLastSlNo = 0
            ' First pass: the highest existing line serial among grid rows that have one; blank
            ' serials are skipped.
            For rowCnt = 0 To dsTranDet.Tables(0).Rows.Count - 1
                If Trim(dsTranDet.Tables(0).Rows(rowCnt)("TxnInsGrpSlNo")) <> "" Then
                    If CInt(dsTranDet.Tables(0).Rows(rowCnt)("TxnInsGrpSlNo")) > intLastSlNo Then
                        intLastSlNo = dsTranDet.Tables(0).Rows(rowCnt)("TxnInsGrpSlNo")
                    End If
                End If
            Next
            'Below code is used to get the count of Old Deleted records
            rowCnt = 0
            ' Deleted lines count too, so their serials are not handed out again. With grid
            ' serials 1, 3 and a blank, and one deleted line with serial 4, the maximum is 4 and
            ' the blank line becomes 5.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows")) <> "" Then
                dsDelRows = objTTDepr.FnXMLToDS("<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") & "</NewDataSet>", "")

                For rowCnt = 0 To dsDelRows.Tables(0).Rows.Count - 1
                    If CInt(dsDelRows.Tables(0).Rows(rowCnt)("TxnInsGrpSlNo")) > intLastSlNo Then
                        intLastSlNo = dsDelRows.Tables(0).Rows(rowCnt)("TxnInsGrpSlNo")
                    End If
                Next
            End If

            ' Recorded before new numbers are handed out, so FnBuildHdrDS starts from the same
            ' base (4 in the example above).
            intFinVal = intLastSlNo
            For rowCnt = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drMiscDet = dsMiscDet.Tables("MiscTxnDet").NewRow()
                dsMiscDet.Tables("MiscTxnDet").Rows.Add(drMiscDet)

                PrdId = dsTranDet.Tables(0).Rows(rowCnt)("PrdID")
                GlHead = dsTranDet.Tables(0).Rows(rowCnt)("GLHeadID")
                TxnType = dsTranDet.Tables(0).Rows(rowCnt)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(rowCnt)("OptnTypeID")

                ' For the first line, a non-blank BOID is used as the operation id directly, but
                ' the credit-side lookup still runs so that the product type in its second table
                ' is available.
                If rowCnt = 0 Then
                    If Trim(dsTranDet.Tables(0).Rows(rowCnt)("BOID")) <> "" Then
                        OprId = dsTranDet.Tables(0).Rows(rowCnt)("BOID")
                        dsOprId = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", PrdId)
                    Else
                        If dsTranDet.Tables(0).Rows(rowCnt)("TxnType") = "Credit" Then
                            dsOprId = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", PrdId)
                            OprId = dsOprId.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            dsOprId = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", PrdId)
                            OprId = dsOprId.Tables(0).Rows(0).Item("OprtnId")
                        End If
                    End If
                Else
                    ' Other lines always look up the operation id by side: "Credit" uses the
                    ' credit operation, anything else the debit one.
                    If dsTranDet.Tables(0).Rows(rowCnt)("TxnType") = "Credit" Then
                        dsOprId = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", PrdId)
                        OprId = dsOprId.Tables(0).Rows(0).Item("OprtnId")
                    Else
                        dsOprId = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", PrdId)
                        OprId = dsOprId.Tables(0).Rows(0).Item("OprtnId")
                    End If
                End If
                ' The product type comes from the second table of the operation lookup; it
                ' prefixes the transaction-id sequence and later selects the ledger.
                PrdType = dsOprId.Tables(1).Rows(0).Item("PrdType")
                ' The option type and option id for this product, GL head, side ("D" or "C"),
                ' operation and option type come from the first row of the returned table.
                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, PrdId, GlHead, IIf(TxnType = "Debit", "D", "C"), OprId, strOptnTypeID)


                With dsMiscDet.Tables(0).Rows(rowCnt)
                    ' A blank serial takes the next number and is written into both the output row
                    ' and dsTranDet, so later builders and the saved grid agree.
                    If Trim(dsTranDet.Tables(0).Rows(rowCnt)("TxnInsGrpSlNo")) = "" Then

                        .Item("TxnInsGrpSlNo") = intLastSlNo + 1
                        dsTranDet.Tables(0).Rows(rowCnt)("TxnInsGrpSlNo") = intLastSlNo + 1
                        intLastSlNo = intLastSlNo + 1
                    Else

                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(rowCnt)("TxnInsGrpSlNo")
                    End If
                    ' A blank transaction id is drawn from the sequence named after the product
                    ' type plus "TXN", and is stored back into the grid row so a later modify
                    ' keeps the same id.
                    If Trim(dsTranDet.Tables(0).Rows(rowCnt)("TxnIDHdr")) = "" Then
                        dsTranDet.Tables(0).Rows(rowCnt)("TxnIDHdr") = FnSetAutoNum(PrdType & "TXN", strBrId)
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(rowCnt)("TxnIDHdr")
                    Else
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(rowCnt)("TxnIDHdr")
                    End If
                    .Item("BrId") = dsTranDet.Tables(0).Rows(rowCnt)("BrID")
                    .Item("PrdId") = dsTranDet.Tables(0).Rows(rowCnt)("PrdID")
                    .Item("AcctId") = dsTranDet.Tables(0).Rows(rowCnt)("AcctID")
                    .Item("GlHeadId") = dsTranDet.Tables(0).Rows(rowCnt)("GlHeadID")
                    If dsTranDet.Tables(0).Rows(rowCnt)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                    Else
                        .Item("OprType") = "MISCTRANDR"
                    End If
                    .Item("OprID") = OprId
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(rowCnt)("OptnTypeID")
                    .Item("OptnID") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnId")
                    ' Only "Debit" maps to "D"; every other value, including an empty one, becomes
                    ' "C". The amount follows the same test, using DrAmt for debits and CrAmt
                    ' otherwise.
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(rowCnt)("TxnType") = "Debit", "D", "C")
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(rowCnt)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(rowCnt)("DrAmt"), dsTranDet.Tables(0).Rows(rowCnt)("CrAmt"))
                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(rowCnt)("TxnCyID")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(rowCnt)("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(rowCnt)("Narration")
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    .Item("EMICHG") = dsTranDet.Tables(0).Rows(rowCnt)("CBOEMI")
                    ' A new confirm marks every line "NI"; other tags pass on the grid status,
                    ' which FnBuildHdrDS reads as "MI" or "NI" for lines added during a modify.
                    If strOPRTN = "NC" Then
                        .Item("GrdRecStatus") = "NI"
                    Else
                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(rowCnt)("GrdRecStatus")
                    End If

                End With
            Next
            dsMiscDet.DataSetName = "NewDataSet"
            ' The table is renamed with a lowercase "d", and that name becomes the element name in
            ' the XML.
            dsMiscDet.Tables(0).TableName = "MiscTxndet"
            strMiscDet = objTTDepr.FnXMLInAttrFrmt(dsMiscDet)
            Return strMiscDet

        Catch ex As Exception
            Throw
        End Try

    End Function



    ''' <summary>
    ''' Builds ledger XML with one &lt;Ledger&gt; block per grid line. Each block wraps a HeaderLdgr
    ''' row and its DetailLdgr row in one &lt;NewDataSet&gt;. The two datasets hold only the current
    ''' line's rows, which are removed at the end of each pass, so rowCnt stays 0 and always points
    ''' at the current row. It needs FnBuildMiscTxnDetDS to have filled dsMiscDet for the same lines
    ''' in the same order.
    ''' </summary>
    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try


            Dim drHeadLdgr, dr As DataRow
            Dim GrpId, PrdId, AcId, OptnType, OptnId, OprId, SetlmntId As String, rowCnt, VchNo As Integer
            Dim dsBusnsOprtnDet, dsCrOprnID, dsDrOprnID, dsDrOprID, dsDD, dsCrOprID, dsTemplate As DataSet
            Dim TxnId, SlNo As Integer
            Dim DetRow As Integer
            Dim rtnStr As String
            Dim OprtnId As String
            Dim GLHead, PrdType, PrdtyidDebit As String
            Dim TxnType As String
            Dim DefaultSetlmntId As String
            Dim OpTypeId As String
            Dim TTNDAcctlsas As String
            Dim TransactionDate As String
            Dim OptnTypeID As String
            rowCnt = 0
            dsDrOprID = New DataSet
            dsCrOprID = New DataSet
            dsCrOprnID = New DataSet
            dsDrOprnID = New DataSet
            dsBusnsOprtnDet = New DataSet
            ' Line serials for rows still blank continue from the highest serial found by the
            ' detail builder.
            SlNo = intFinVal

            ' Adds the BRDID column once per call, so dsOwnDet must have been freshly created by
            ' FnInitOwnDetlDS; adding the column to the same dataset twice throws.
            dsOwnDet.Tables("DetailLdgr").Columns.Add("BRDID", System.Type.GetType("System.String"))

            For DetRow = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drHeadLdgr = dsOwnHdr.Tables("HeaderLdgr").NewRow()
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drHeadLdgr)


                'Code to Create Operator and Operation
                dsCrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(DetRow)("PrdID"))
                ' Both credit and debit operation ids for the product, and the generic credit and
                ' debit operations, are fetched for every line. The first pair fills OprID and the
                ' second pair fills ContraOprtnID below.
                dsDrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(DetRow)("PrdID"))
                dsCrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsDrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                PrdType = dsCrOprID.Tables(1).Rows(0).Item("PrdType")

                With dsOwnHdr.Tables(0).Rows(rowCnt)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(DetRow)("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(DetRow)("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(DetRow)("AcctID")
                    .Item("OprBrID") = strBrId
                    ' TxnID is read from dsMiscDet at the same row index, which is why the detail
                    ' builder must run first over the same rows.
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(DetRow)("TxnID")
                    .Item("FASTxnID") = strIGrp
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    .Item("TTNDAcctlsas") = dsTranDet.Tables(0).Rows(DetRow)("TTNDAcctlsas") 'added on 10-nov-2010

                    ' OprID is the line's BOID when one is given, otherwise the product's credit
                    ' or debit operation id for the line's side.
                    If dsTranDet.Tables(0).Rows(DetRow)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(DetRow)("BOID")) = "" Then
                            .Item("OprID") = dsCrOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(DetRow)("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(DetRow)("BOID")) = "" Then
                            .Item("OprID") = dsDrOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(DetRow)("BOID")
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
                        ' In a modify, lines added on the screen ("MI" or "NI") are posted as
                        ' inserts ("I") and all others as updates ("U"). The creation stamps are
                        ' then set from the modify stamps for every line.
                        If dsTranDet.Tables(0).Rows(DetRow)("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(DetRow)("GrdRecStatus") = "NI" Then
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
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(DetRow)("TxnCyID")
                    ' HdrUnqID is the line's 1-based position and is set to the same value on the
                    ' detail row, which pairs each header with its detail inside a block.
                    .Item("HdrUnqID") = DetRow + 1
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("FrmIDH") = "N"
                    .Item("Ldgr") = PrdType
                    .Item("TxnSrc") = "M"
                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"

                End With

                dsOwnHdr.DataSetName = "NewDataSet"

                ' GetTagValue extracts the content inside <NewDataSet>, so the header row and the
                ' detail row appended next share the one wrapper opened here. rtnStr starts as
                ' Nothing, which concatenates as an empty string.
                rtnStr = rtnStr & "<Ledger>" & "<NewDataSet>" & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")
                'Code used to build OwnerDetails child structure    

                drHeadLdgr = dsOwnDet.Tables("DetailLdgr").NewRow()
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drHeadLdgr)
                GLHead = dsTranDet.Tables(0).Rows(DetRow)("GLHeadID")
                PrdId = dsTranDet.Tables(0).Rows(DetRow)("PrdId")
                TxnType = dsTranDet.Tables(0).Rows(DetRow)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(DetRow)("OptnTypeID")
                OprId = dsOwnHdr.Tables(0).Rows(rowCnt)("OprID")


                ' The option details come from the business operation lookup, using the OprID
                ' already chosen for the header row.
                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, PrdId, GLHead, IIf(TxnType = "Debit", "D", "C"), OprId, strOptnTypeID)
                With dsOwnDet.Tables(0).Rows(rowCnt)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(DetRow)("OptnTypeID")
                    .Item("OptnName") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnName")
                    ' In the ledger detail, OptnID is the line's GL head id; the misc detail row
                    ' uses the option id from the lookup instead.
                    .Item("OptnID") = dsTranDet.Tables(0).Rows(DetRow)("GLHeadID")
                    ' Settlement id and name come from the second table of the lookup.
                    .Item("SetlmntID") = dsBusnsOprtnDet.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsBusnsOprtnDet.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(DetRow)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(DetRow)("DrAmt"), dsTranDet.Tables(0).Rows(DetRow)("CrAmt"))
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(DetRow)("TxnID")
                    .Item("FASTxnID") = strIGrp
                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        .Item("GrdRecStatus") = "I"
                    ElseIf strOPRTN = "MC" Then
                        If dsTranDet.Tables(0).Rows(DetRow)("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(DetRow)("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"
                        Else
                            .Item("GrdRecStatus") = "U"

                        End If
                    End If
                    .Item("TokenNo") = 0

                    ' For product type "BRS", lines new to the record get a BRDID from a sequence
                    ' named after the product type; other lines leave it empty.
                    If PrdType = "BRS" Then
                        If dsTranDet.Tables(0).Rows(DetRow)("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(DetRow)("GrdRecStatus") = "NI" Then
                            .Item("BRDID") = FnSetAutoNum(PrdType, strBrId)
                        End If
                    End If

                    ' When the first grid line has a BOID, every later line uses that BOID as its
                    ' contra operation. The first line, and every line when no BOID is given,
                    ' takes the opposite-side generic operation: debit for credit lines, credit
                    ' for others.
                    If Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "" Then
                        If DetRow <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        Else
                            If TxnType = "Credit" Then
                                .Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0).Item("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0).Item("OprtnId")
                            End If

                        End If
                    Else
                        If TxnType = "Credit" Then
                            .Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0).Item("OprtnId")
                        End If

                    End If
                    .Item("TxnBrID") = ""
                    .Item("TxnPrdID") = ""
                    .Item("TxnACNo") = ""
                    .Item("TxnJVNo") = ""
                    ' Instrument fields (type, MICR number, cheque number and date, drawee bank
                    ' and branch) are copied from the header only onto debit lines; credit lines
                    ' get empty strings.
                    .Item("InstrTyp") = IIf(TxnType = "Debit", dsTranMst.Tables(0).Rows(0).Item("InstrTyp"), "")
                    .Item("TXTMICRNO") = IIf(TxnType = "Debit", dsTranMst.Tables(0).Rows(0).Item("InstrNo"), "")
                    .Item("TxnChqNo") = IIf(TxnType = "Debit", dsTranMst.Tables(0).Rows(0).Item("ChequeNo"), "")
                    .Item("TxnChqDt") = IIf(TxnType = "Debit", dsTranMst.Tables(0).Rows(0).Item("InstrDt"), "")
                    .Item("TxnDraweeBnk") = IIf(TxnType = "Debit", dsTranMst.Tables(0).Rows(0).Item("DrawnBnk"), "")
                    .Item("TxnDraweeBrn") = IIf(TxnType = "Debit", dsTranMst.Tables(0).Rows(0).Item("DrawnBr"), "")
                    .Item("TxnInFavourof") = ""
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(DetRow)("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(DetRow)("Narration")
                    .Item("HdrUnqID") = DetRow + 1
                    ' A serial of exactly one space takes the next number after intFinVal; any
                    ' other value, including serials the detail builder wrote back, is copied as
                    ' it is.
                    If dsTranDet.Tables(0).Rows(DetRow)("TxnInsGrpSlNo") = " " Then
                        .Item("InsGrpSlNo") = SlNo + 1
                        SlNo = SlNo + 1
                    Else
                        .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(DetRow)("TxnInsGrpSlNo")
                    End If
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = PrdType
                    .Item("TxnType") = IIf(TxnType = "Debit", "D", "C")

                End With
                dsOwnDet.DataSetName = "NewDataSet"
                rtnStr = rtnStr & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                rtnStr = rtnStr & "</NewDataSet>" & "</Ledger>"

                ' Removing the current rows keeps both datasets at one row per pass, so the next
                ' iteration again writes to row 0.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))

                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next
            Return rtnStr
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Builds ledger XML for lines deleted during a modify, in the same per-line &lt;Ledger&gt;
    ''' block layout as FnBuildHdrDS. Both header and detail rows carry status "WH". The TxnID is
    ''' the deleted line's own TxnIDHdr, FASTxnID comes from the screen header, and OptnID comes
    ''' from the business operation lookup. It reuses the ledger datasets after FnBuildHdrDS has
    ''' emptied them, and reads strIGrp as set by the header builder.
    ''' </summary>
    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try


            Dim drHeadLdgr, dr As DataRow
            Dim GrpId, PrdId, AcId, OptnType, OptnId, OprId, SetlmntId As String, rowCnt, VchNo As Integer
            Dim dsBusnsOprtnDet, dsCrOprnID, dsDrOprnID, dsDrOprID, dsDD, dsCrOprID, dsTemplate As DataSet
            Dim TxnId, SlNo As Integer
            Dim DetRow As Integer
            Dim rtnStr As String
            Dim OprtnId, GLHead, PrdType, PrdtyidDebit, TxnType As String
            Dim DefaultSetlmntId, OpTypeId, TTNDAcctlsas, TransactionDate, OptnTypeID As String

            Dim dsMst As New DataSet
            rowCnt = 0
            dsDrOprID = New DataSet
            dsCrOprID = New DataSet
            dsCrOprnID = New DataSet
            dsDrOprnID = New DataSet
            dsBusnsOprtnDet = New DataSet
            For DetRow = 0 To dsTranDet.Tables(0).Rows.Count - 1

                drHeadLdgr = dsOwnHdr.Tables("HeaderLdgr").NewRow()
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drHeadLdgr)


                'Code to Create Operator and Operation
                dsCrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(DetRow)("PrdID"))
                ' Each deleted line resolves its operation ids the same way as a live line, so the
                ' reversal targets the same operation it was posted under.
                dsDrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(DetRow)("PrdID"))
                dsCrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsDrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                PrdType = dsCrOprID.Tables(1).Rows(0).Item("PrdType")

                With dsOwnHdr.Tables(0).Rows(rowCnt)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(DetRow)("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(DetRow)("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(DetRow)("AcctID")
                    .Item("OprBrID") = strBrId
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(DetRow)("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""

                    If dsTranDet.Tables(0).Rows(DetRow)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(DetRow)("BOID")) = "" Then
                            .Item("OprID") = dsCrOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(DetRow)("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(DetRow)("BOID")) = "" Then
                            .Item("OprID") = dsDrOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(DetRow)("BOID")
                        End If
                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                    ' "WH" marks these ledger rows for the deleted-lines side of the ledger
                    ' update; HdrUnqID is left empty.
                    .Item("GrdRecStatus") = "WH"

                    .Item("CyFK") = dsTranDet.Tables(0).Rows(DetRow)("TxnCyID")
                    .Item("HdrUnqID") = ""
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = PrdType
                    .Item("TxnSrc") = "M"
                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"

                End With
                dsOwnHdr.DataSetName = "NewDataSet"


                rtnStr = rtnStr & "<Ledger>" & "<NewDataSet>" & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")


                'Code used to build OwnerDetails child structure
                drHeadLdgr = dsOwnDet.Tables("DetailLdgr").NewRow()
                ' The detail row pairs with the header row in the same block; ValueDt is blank and
                ' no BRDID or TxnType is written here.
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drHeadLdgr)
                PrdId = dsTranDet.Tables(0).Rows(DetRow)("PrdID")
                GLHead = dsTranDet.Tables(0).Rows(DetRow)("GLHeadID")
                TxnType = dsTranDet.Tables(0).Rows(DetRow)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(DetRow)("OptnTypeID")
                OprId = dsOwnHdr.Tables(0).Rows(rowCnt)("OprID")


                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, PrdId, GLHead, IIf(TxnType = "Debit", "D", "C"), OprId, strOptnTypeID)
                With dsOwnDet.Tables(0).Rows(rowCnt)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(DetRow)("OptnTypeID")
                    .Item("OptnName") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnName")
                    .Item("OptnID") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnId")
                    .Item("SetlmntID") = dsBusnsOprtnDet.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsBusnsOprtnDet.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(DetRow)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(DetRow)("DrAmt"), dsTranDet.Tables(0).Rows(DetRow)("CrAmt"))
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(DetRow)("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("GrdRecStatus") = "WH"
                    .Item("TokenNo") = 0
                    ' Contra operation follows the same rule as in FnBuildHdrDS, with the BOID
                    ' tested on the first deleted row.
                    If Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "" Then
                        If DetRow <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        Else
                            If TxnType = "Credit" Then
                                .Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0).Item("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0).Item("OprtnId")
                            End If

                        End If
                    Else
                        If TxnType = "Credit" Then
                            .Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0).Item("OprtnId")
                        End If

                    End If
                    .Item("TxnBrID") = ""
                    .Item("TxnPrdID") = ""
                    .Item("TxnACNo") = ""
                    .Item("TxnJVNo") = ""
                    .Item("InstrTyp") = IIf(TxnType = "Debit", dsTranMst.Tables(0).Rows(0).Item("InstrTyp"), "")
                    .Item("TXTMICRNO") = IIf(TxnType = "Debit", dsTranMst.Tables(0).Rows(0).Item("InstrNo"), "")
                    .Item("TxnChqNo") = IIf(TxnType = "Debit", dsTranMst.Tables(0).Rows(0).Item("ChequeNo"), "")
                    .Item("TxnChqDt") = IIf(TxnType = "Debit", dsTranMst.Tables(0).Rows(0).Item("InstrDt"), "")
                    .Item("TxnDraweeBnk") = IIf(TxnType = "Debit", dsTranMst.Tables(0).Rows(0).Item("DrawnBnk"), "")
                    .Item("TxnDraweeBrn") = IIf(TxnType = "Debit", dsTranMst.Tables(0).Rows(0).Item("DrawnBr"), "")
                    .Item("TxnInFavourof") = ""
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    .Item("ValueDt") = ""
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(DetRow)("Narration")
                    .Item("HdrUnqID") = ""
                    ' The deleted line keeps its original serial, so the ledger can match it to
                    ' the entry that was posted.
                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(DetRow)("TxnInsGrpSlNo")
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = PrdType

                End With
                dsOwnDet.DataSetName = "NewDataSet"
                rtnStr = rtnStr & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                rtnStr = rtnStr & "</NewDataSet>" & "</Ledger>"
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next
            Return rtnStr
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Returns a dataset with the same schema as dsTranDet, holding only the rows whose TxnType
    ''' equals strFilterTyp; "Debit", for example, keeps debit lines only. The schema is copied
    ''' through its XML form, and the matching rows are loaded into the first table.
    ''' </summary>
    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet
        Dim dr2 As DataRow
        Dim dsFilter As New DataSet, dsRead As New DataSet, dtTable As New DataTable, rowview As DataRowView
        Dim dr1 As Data.DataRow, rowCnt As Integer
        Dim stk() As String
        Dim StrFilter As String
        Dim itemArray() As Object
        Dim rows() As Object
        dr1 = dtTable.NewRow()
        dsRead = dsTranDet.Copy

        Dim ReadSchema As String = dsRead.GetXmlSchema().ToString()
        Dim reader As Object = New StringReader(ReadSchema)
        dsFilter.ReadXmlSchema(reader)

        If dsRead.Tables(0).DefaultView.Count <> 0 Then
            dtTable = dsRead.Tables(0).Copy
        End If
        ' The filter value is placed inside single quotes as a DataTable.Select expression, and
        ' the match is on the whole value.
        rows = dsRead.Tables(0).Select("TxnType = '" & strFilterTyp & "'")
        For rowCnt = 0 To rows.Length - 1

            itemArray = rows(rowCnt).ItemArray
            dsFilter.Tables(0).LoadDataRow(itemArray, False)

        Next
        Return dsFilter
    End Function
    'Method              'Method declares  to initialize the transaction table variables 

    Private Function FnInitializesDS()
        ' Re-creates the misc header, misc detail and both ledger datasets as empty tables with
        ' fixed columns. The FAS datasets are re-created separately, right before their own
        ' builders.
        Try
            FnInitMiscHdrDS()
            FnInitMiscDetDS()
            FnInitOwnHdrDS()
            FnInitOwnDetlDS()
        Catch ex As Exception
            Throw
        End Try
    End Function
    'Method             'Method declares to initialize the Owner Tables variables

    Private Function FnInitOwnHdrDS()
        ' Creates the HeaderLdgr schema; every column is a string, so numbers and dates are
        ' written as text.
        Try
            Dim dtc As DataColumnCollection
            dsOwnHdr = New DataSet
            dsOwnHdr.Tables.Add("Table")
            dsOwnHdr.Tables(0).TableName = "HeaderLdgr"
            dtc = dsOwnHdr.Tables(0).Columns
            With dtc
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
    'Purpose          'Method declares to initialize the Owner Tables variables

    Private Function FnInitOwnDetlDS()
        ' Creates the DetailLdgr schema. TokenNo is the only integer column, and BRDID is added
        ' later by FnBuildHdrDS rather than here.
        Try
            Dim dtc As DataColumnCollection

            dsOwnDet = New DataSet
            dsOwnDet.Tables.Add("DetailLdgr")

            dtc = dsOwnDet.Tables(0).Columns
            With dtc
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

    'Purpose     'Method declares to initialize the Header Table variables
    Private Function FnInitMiscHdrDS()
        ' Creates the MiscTxnHdr schema that FnBuildMiscTxnHdrDS fills with its single row.
        Try
            Dim dtc As DataColumnCollection

            dsMiscHdr = New DataSet
            dsMiscHdr.Tables.Add("Table")
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"

            dtc = dsMiscHdr.Tables(0).Columns
            With dtc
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
            End With

        Catch ex As Exception
            Throw
        End Try
    End Function

    'Purpose               'Method declares to initialize the Detail Table variables
    Private Function FnInitMiscDetDS()
        ' Creates the MiscTxnDet schema with one column per field that FnBuildMiscTxnDetDS writes
        ' for each line.
        Try
            Dim dtc As DataColumnCollection

            dsMiscDet = New DataSet
            dsMiscDet.Tables.Add("Table")
            dsMiscDet.Tables(0).TableName = "MiscTxnDet"

            dtc = dsMiscDet.Tables(0).Columns
            With dtc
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
                .Add("EMICHG", Type.GetType("System.String"))
                .Add("GrdRecStatus", Type.GetType("System.String"))


            End With


        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Creates the single-table FASDet schema used by FnBuildFASDet.
    ''' </summary>
    Private Function FnInitFASDS()
        Try
            Dim dtc As DataColumnCollection

            dsFasDet = New DataSet
            dsFasDet.Tables.Add("Table")
            dsFasDet.Tables(0).TableName = "FASDet"

            dtc = dsFasDet.Tables(0).Columns
            With dtc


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
    ''' Builds one FASDet row from the session branch, user and login date plus the header's
    ''' business date and FASTxnID. For a new record this runs before FnBuildMiscTxnHdrDS generates
    ''' the group id, so FASTxnID is whatever the screen held.
    ''' </summary>
    Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim AdvArr(), TOtAmt, TxnAmt As Double
            Dim rowCnt, SlNo As Integer
            Dim drFasDet As DataRow

            drFasDet = dsFasDet.Tables("FASDet").NewRow()
            dsFasDet.Tables("FASDet").Rows.Add(drFasDet)

            With dsFasDet.Tables(0).Rows(0)
                .Item("BrID") = strBrId
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                .Item("CrtdBy") = strUsrID
                .Item("CrtdDt") = strLogDt
                .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")

            End With

            Dim RtnStr As String
            RtnStr = objTTDepr.FnXMLInAttrFrmt(dsFasDet)
            Return RtnStr

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Chooses where a record is loaded from. View and modify run key-field validation and then
    ''' FnFetchDetls; draft, unauthorized and "H" go to FnFetchHDU. It relies on strOPRTN and
    ''' strUnqID already set by FnFetchFrmDB.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()
        Try
            ' Declare Variables
            Dim dsAdd As DataSet
            Dim rtnds(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case strOPRTN

                Case "V", "M"
                    rtnds = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If rtnds(0) = "-1" Then
                        rtnds = FnFetchDetls(XMLStr)
                    End If
                    'Fetching Header Details
                Case "G", "U", "H"
                    rtnds = FnFetchHDU(XMLStr)
            End Select

            Return rtnds
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Prints the voucher report "VchrLst". It fills a control dataset for the report, checks
    ''' business rules unless AllowOverride is set, resolves each report parameter, then stores the
    ''' report result as the URL in TBLCONTROLDEF with a P010 message carrying the FASTxnID. It
    ''' opens its connection with the strUnqID already held, so the caller must have set it.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
        Dim strReceiptNo, dtpDate, Report, ErrArry As String, dsReport, validationDS, dstemp As DataSet
        Dim RtnStr As String, ParamArry(), Fieldnames(), ModParams(), tableArry(), ErrPosition(), TempArr(2) As String
        Dim dsAdd, dsGen, dsGrd As DataSet
        Dim strRecStat, FromValDt, ToValDt As String

        Dim rtnArr(3) As String


        Dim dsRet, dsCrJR, dsDrTR, dsCrAR, dsDrBRS, dsCrBRS, dsTGL, dstemplate, dsLogDet As DataSet
        Dim strTxnId, strIfCUmPosting, strStatFlg As String
        Dim intConfiguration As Boolean
        Dim Rrtns(2) As String
        Dim strFn, TempStr, Pref, PrefVal, StrTxnType, OprtngBrID As String
        Dim BackDatePref, TranDate As String
        Dim Msgs As String
        Dim RetArr(2) As String
        Dim retvalue As String
        Dim dsResult As DataSet
        Dim htparam As Hashtable
        Dim str As String
        Dim inCtr As Integer
        Dim intTotRecs As Integer, FlxRec As String
        Dim ds As DataSet
        Dim intNoOfRecs As Integer, strInstrGrpNo As String
        Dim emirecid As String

        dsReport = New DataSet
        ds = New DataSet
        dstemp = New DataSet
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            ' Print messages use the browser language from the session entity rather than the
            ' default "en-US".
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            OprtngBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)

            Report = "VchrLst"
            TempStr = objTTDepr.FnDSToXML(dsOM)


            Dim dsPrint As New DataSet
            ' The second column of TBLCONTROL holds an XML fragment parsed into the print control
            ' table. The code writes to two rows, so that fragment must yield at least two.
            dsPrint = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item(1), "")
            dsPrint.Tables(0).TableName = "TBLCONTROL"
            dsPrint.Tables(0).Columns.Add("VchrDt")
            dsPrint.Tables(0).Columns.Add("VchrType")
            dsPrint.Tables(0).Columns.Add("FromDate")
            dsPrint.Tables(0).Columns.Add("OptionType")
            dsPrint.Tables(0).Columns.Add("ToDate")
            dsPrint.Tables(0).Columns.Add("FromNo")
            dsPrint.Tables(0).Columns.Add("ToNo")
            ' Both rows receive voucher type "JVP", option "ALL" and the header's business date,
            ' with the record's FASTxnID as the starting number and no end number.
            dsPrint.Tables(0).Rows(0).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            dsPrint.Tables(0).Rows(0).Item("VchrType") = "JVP"
            dsPrint.Tables(0).Rows(0).Item("FromDate") = ""
            dsPrint.Tables(0).Rows(0).Item("OptionType") = "ALL"
            dsPrint.Tables(0).Rows(0).Item("ToDate") = ""
            dsPrint.Tables(0).Rows(0).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            dsPrint.Tables(0).Rows(0).Item("ToNo") = ""
            dsPrint.Tables(0).Rows(1).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            dsPrint.Tables(0).Rows(1).Item("VchrType") = "JVP"
            dsPrint.Tables(0).Rows(1).Item("FromDate") = ""
            dsPrint.Tables(0).Rows(1).Item("OptionType") = "ALL"
            dsPrint.Tables(0).Rows(1).Item("ToDate") = ""
            dsPrint.Tables(0).Rows(1).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            dsPrint.Tables(0).Rows(1).Item("ToNo") = ""


            ' Business-rule validation runs on the whole screen XML unless the override flag is
            ' set, in which case the check counts as passed.
            If AllowOverride <> "True" Then
                RetArr = objbr.FnBrValidation(strMnuID, TempStr, strOPRTN, strUnqID, strLang, False, "", "", "", "", "")
            Else
                RetArr(0) = "-1"
            End If

            ' A validation result of 0 skips the report and returns the validator's array as it
            ' is.
            If RetArr(0) = 0 Then

            Else
                RetArr(0) = "-1"
                ' Parameter definitions for the report arrive in order; each becomes a
                ' "Name=value" string in ParamArry.
                RetArr = objReports.FnGetParamByOrder(strUnqID, Report)
                If RetArr(0) = "-1" Then
                    dsReport = objTTDepr.FnXMLToDS(RetArr(1), "")
                    ParamArry = New String(dsReport.Tables(0).Rows.Count - 1) {}
                    Fieldnames = New String(dsReport.Tables(0).Rows.Count - 1) {}
                    tableArry = New String(dsReport.Tables(0).Rows.Count - 1) {}

                    For i As Integer = 0 To dsReport.Tables(0).Rows.Count - 1
                        ParamArry(i) = dsReport.Tables(0).Rows(i).Item("ParameterName")
                        tableArry(i) = dsReport.Tables(0).Rows(i).Item("ParamTblName")
                        Fieldnames(i) = dsReport.Tables(0).Rows(i).Item("ParameterField")
                        TempStr = dsReport.Tables(0).Rows(i).Item("ParamSection")
                        'tempstr = "D" for DataField
                        'tempstr = "H" for Hard Coded
                        'tempstr = "V" for Validations
                        If TempStr = "D" Then
                            ' Section "D" reads the value from the named table and field of the
                            ' print dataset, "H" from a session entity value, "X" uses the
                            ' record's FASTxnID, and "V" uses the fixed value stored with the
                            ' parameter.
                            ParamArry(i) = ParamArry(i) & "=" & FnGetFldValues(dsPrint, tableArry(i), Fieldnames(i))
                        ElseIf TempStr = "H" Then
                            ParamArry(i) = ParamArry(i) & "=" & objBSyGen.FnRtnEntColValue(ColnEntVar, Fieldnames(i))

                        ElseIf TempStr = "X" Then
                            ParamArry(i) = ParamArry(i) & "=" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
                        ElseIf TempStr = "V" Then
                            ParamArry(i) = ParamArry(i) + "=" + dsReport.Tables(0).Rows(i).Item("ParamValue")
                        End If

                    Next i
                    ' The connection is closed before the report is generated; Finally closes it
                    ' again.
                    objTxn.FuncCloseConnection(strUnqID)
                    Report = objViewReport.ViewReport(strUnqID, Report, strUsrID, ParamArry, Nothing, Nothing)
                    RetArr(0) = "-1"
                    dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("URL") = Report
                    strReceiptNo = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString
                    ' The receipt number shown to the user is the record's FASTxnID.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " & strReceiptNo, "")
                    RetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    ' A failed parameter lookup returns "0" with V002 and no report.
                    RetArr(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"), "")
                    RetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End If
            Return RetArr
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Returns the named field from row 0 of the first table whose name matches. A blank or
    ''' space-only value comes back as the text "Null", so " " becomes "Null". With no matching
    ''' table the result is Nothing.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Dim rtnStr As String, i As Integer
        Try
            Dim value, tempVal As Object
            For i = 0 To Ds.Tables.Count - 1
                If Ds.Tables.Item(i).TableName = TableName Then
                    value = Ds.Tables.Item(i).Rows(0).Item(FieldName)
                    If Len(Trim(value)) = 0 Then value = "Null"
                    rtnStr = value
                    Exit For
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
        Return rtnStr
    End Function

    'Purpose to modify Ins.Grp of FAS Tran Details(MiscTxnDet,DayTransactions)

    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        ' Loads a record for view or modify. View takes the lines from the main tables and builds
        ' the grid. Modify, on any main-table result of "-1" or "0", reloads the screen stored in
        ' the unauthorized entry through FnChkRtnDS. The final block maps results to messages: "6"
        ' gives P009, and other failures give P019 for view or V017 for modify unless slot 2 is
        ' "0".
        Try
            Dim dsItemDet As DataSet
            Dim rtnds(2), arr(2), stat As String
            Dim objScrDAL As DAL_MiscTrans_BRV_bulk
            Dim strBusnDt, strFASTxnID, Instr, strBranchID, IBTNo As String
            Dim dsFilteredDs, dsGLSelect, GLHeadDs As DataSet
            objScrDAL = objDAL
            dsItemDet = New DataSet
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strTxnFlg = "Y"

            ' A blank instrument number becomes "0" so the composite key built below matches the
            ' form used when saving.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"

            IBTNo = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
            strFASTxnID = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            strBusnDt = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            ' The main-table fetch is keyed by FASTxnID and business date; the trailing "0" is
            ' passed as is.
            rtnds = objScrDAL.FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strFASTxnID, Instr, strBusnDt, "0")

            If rtnds(0) = "-1" Then
                If strOPRTN = "V" Then
                    dsItemDet = objTTDepr.FnXMLToDS(rtnds(1), "")
                    ' The grid is built like the one in FnFetchFrmDB, dropping FASTxnID and BusnDt
                    ' from each line.
                    dsItemDet.Tables(0).TableName = "ITEMDET"
                    dsItemDet.Tables(0).Columns.Remove("FASTxnID")
                    dsItemDet.Tables(0).Columns.Remove("BusnDt")

                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsItemDet)

                    strScrMVal = IBTNo & "|" & strFASTxnID & "|" & strBusnDt
                    ' Sets the record-status entity values for the view; the two trailing flags
                    ' passed here are "Y" and "N", unlike the "N","N" pair used in FnChkRtnDS.
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                    rtnds(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                ElseIf strOPRTN = "M" And rtnds(0) = "-1" Then
                    strScrMVal = IBTNo & "|" & strFASTxnID & "|" & strBusnDt
                    ' Modify loads the stored unauthorized copy, so pending edits appear instead
                    ' of the main-table values.
                    rtnds = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If rtnds(0) = "-1" Then
                        rtnds = FnChkRtnDS(objTTDepr.FnXMLToDS(rtnds(1), ""), XMLstr, "")
                    End If
                Else
                    ' Tags other than view and modify on a "-1" fetch append V038 and set slot 2
                    ' to "0", which makes the result pass through without a second message.
                    rtnds(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", objTTDepr.FNReadResource("V038", strLang, "MSG"), "")
                    rtnds(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    rtnds(2) = "0"
                End If
            Else

                ' A "0" from the main table still lets modify try the unauthorized copy, so a
                ' record that exists only as an unauthorized entry can be edited.
                If strOPRTN = "M" And rtnds(0) = "0" Then
                    strScrMVal = IBTNo & "|" & strFASTxnID & "|" & strBusnDt
                    rtnds = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If rtnds(0) = "-1" Then
                        rtnds = FnChkRtnDS(objTTDepr.FnXMLToDS(rtnds(1), ""), XMLstr, "")
                    End If
                End If
            End If


            If rtnds(0) = "-1" Then

                arr(0) = "-1"
                arr(1) = rtnds(1)

            ElseIf rtnds(0) = "6" Then
                arr(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                ' A slot 2 of "0" means the message XML is already set, so it is passed on as is.
                If rtnds(2) = "0" Then
                    arr(0) = "0"
                    arr(1) = rtnds(1)
                Else
                    arr(0) = "0"
                    If strOPRTN = "V" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                    End If
                    arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End If


            Return arr

        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Loads a record from the draft store (G) or the unauthorized store (U) by the HDU_PK_ID key,
    ''' then rebuilds the screen from it through FnChkRtnDS. "H" and a blank key do no lookup, so
    ''' they fall through to the error messages.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Try
            Dim dsInstLdgr, dsBrds, dsMain, dsAdMaster, dsTemp As DataSet
            Dim tblHeader, tblControl, tblControlDef, tblGL As DataTable
            Dim tblRow, dsInstRow, drInst, drBrds As DataRow
            Dim StrTid, StrTType As String
            Dim rtnds(2), arr(2) As String
            Dim GlHead, PrdId, PrdType As String
            Dim RecStatus As String
            Dim strTranDate, fromDt, toDt, strRet, result, Msgs As String
            Dim dtrow As DataRow

            dsInstLdgr = New DataSet
            dsBrds = New DataSet
            tblHeader = New DataTable(strTNameHdr)
            tblControl = New DataTable("TBLCONTROL")
            tblControlDef = New DataTable("TBLCONTROLDEF")
            tblGL = New DataTable("FAS_tDayTrans")

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            ' The key names the draft or unauthorized row to read; a blank key means there is
            ' nothing to load.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnFlg = "Y"


            'Retrieving data from Draft,UnAuthorized Tables
            If strKeyID <> "" Then
                If strOPRTN = "G" Then
                    'Fetching Draft details
                    rtnds = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If rtnds(0) = "-1" Then
                        rtnds = FnChkRtnDS(objTTDepr.FnXMLToDS(rtnds(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    'Fetching unauthorize details
                    rtnds = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If rtnds(0) = "-1" Then
                        rtnds = FnChkRtnDS(objTTDepr.FnXMLToDS(rtnds(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "H" Then

                End If
            Else
                rtnds(0) = "0"
                rtnds(1) = XMLstr
            End If



            ' Any failure appends the tag's error message: Err012 for draft, Err013 for "H",
            ' Err011 for unauthorized. It then returns the current screen XML in place of the
            ' stored one.
            If rtnds(0) <> "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error", objTTDepr.FNReadResource("Err012", strLang, "MSG"), "")
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error", objTTDepr.FNReadResource("Err013", strLang, "MSG"), "")
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error", objTTDepr.FNReadResource("Err011", strLang, "MSG"), "")
                End If
                rtnds(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            End If


            Return rtnds

        Catch ex As Exception
            Throw

        End Try
    End Function
    'Purpose   'Method declares to update the UnAuthorized Tables

    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, _
                                    Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        ' Writes the screen into the unauthorized store under the composite key strScrMVal. A
        ' modify updates the existing entry when one is found and inserts otherwise; other tags
        ' always insert. When a parent menu is set and has no entry of its own, the parent entry
        ' is inserted first with ParentXML. Any insert result other than "-1" is normalised to "0"
        ' for the caller.
        Try
            Dim rtnds(2), Tmprtnds(2) As String
            With objUnAuth
                .FuncInitComp()
                ' For a modify, "0" from the fetch means no unauthorized entry exists yet, so it
                ' is inserted rather than updated.
                If Oprtn = "MC" Then
                    Tmprtnds = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    If Tmprtnds(0) = "0" Then
                        ' The parent entry is inserted only when missing. If that insert fails,
                        ' the child entry is skipped and "0" is returned.
                        If Not _ParentMnuId = "" Then
                            Tmprtnds = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If Tmprtnds(0) = "0" Then
                                Tmprtnds = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                                If Tmprtnds(0) = "-1" Then
                                    Tmprtnds = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                    If Not Tmprtnds(0) = "-1" Then Tmprtnds(0) = "0"
                                Else
                                    Tmprtnds(0) = "0"
                                End If
                            Else
                                Tmprtnds = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If Not Tmprtnds(0) = "-1" Then Tmprtnds(0) = "0"
                            End If
                        Else
                            Tmprtnds = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If Not Tmprtnds(0) = "-1" Then Tmprtnds(0) = "0"
                        End If
                    Else
                        ' An existing entry is updated in place. The caller passes the login
                        ' timestamp as ModDt and the user as ModBy.
                        Tmprtnds = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                    End If
                Else
                    If Not _ParentMnuId = "" Then
                        Tmprtnds = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If Tmprtnds(0) = "0" Then
                            Tmprtnds = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                            If Tmprtnds(0) = "-1" Then
                                Tmprtnds = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If Not Tmprtnds(0) = "-1" Then Tmprtnds(0) = "0"
                            Else
                                Tmprtnds(0) = "0"
                            End If
                        Else
                            Tmprtnds = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If Not Tmprtnds(0) = "-1" Then Tmprtnds(0) = "0"
                        End If
                    Else
                        Tmprtnds = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If Not Tmprtnds(0) = "-1" Then Tmprtnds(0) = "0"
                    End If
                End If
            End With

            Return Tmprtnds
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Saves the screen as a draft in its own transaction: a blank HDU_PK_ID inserts a new draft,
    ''' otherwise the draft with that key is updated. It returns P005 on success or P026 on failure,
    ''' and closes its connection before returning.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        Try
            Dim DraftKeyVal As String, rtnds(2), ValueMsg, DrXml As String

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The draft stores the entire dataset as XML, so reloading it through FnChkRtnDS
            ' restores every table.
            DrXml = objTTDepr.FnDSToXML(dsOM)

            ' Same composite key form as the other save paths, so a draft can be matched to its
            ' record.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""


            'Begin Distributed Transaction
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"
            'Setting Key Column
            DraftKeyVal = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            'Inserting Draft Record
            With objDrafts
                If DraftKeyVal = "" Then
                    rtnds = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, DrXml, strUsrID, strLogDtTime)
                Else
                    rtnds = .FnUpdateDraft(strUnqID, DraftKeyVal, strDispFld, DrXml, strUsrID, strLogDtTime)
                End If
            End With
            If rtnds(0) = "-1" Then
                'Commit Distributed Transaction
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                rtnds(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Else
                'Rollback Distributed Transaction
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                rtnds(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            ' The connection is closed here as well; the caller's Finally closes the same key
            ' again.
            objTxn.FuncCloseConnection(strUnqID)

            Return rtnds

        Catch ex As Exception
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function
    'Purpose														'To check and return the dataset
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        ' Rebuilds dsOM from a stored screen. The first cell of the first row of DS is the saved
        ' XML; the HDU_PK_ID of the incoming screen is written into the restored copy, so the
        ' screen keeps pointing at the draft or unauthorized row. When DS has no table or no row,
        ' all three slots stay Nothing, which callers treat as not "-1".
        Try
            Dim rtnds(2), strHDUKey As String, dsTemp As DataSet, intFinYrId As Integer
            dsTemp = New DataSet
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strHDUKey = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            Dim xmlSt As String
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    xmlSt = DS.Tables(0).Rows(0).Item(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(xmlSt, "")
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy()
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strHDUKey
                            rtnds(0) = "-1"
                            ' For unauthorized entries the composite key is replaced by the
                            ' entry's own key before the status lookup.
                            If strOPRTN = "U" Then strScrMVal = strHDUKey
                            ' Modify, unauthorized and "H" loads also fill the record-status
                            ' entity values, with both flags "N".
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If
                            rtnds(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            rtnds(0) = "0"
                            rtnds(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        rtnds(0) = "0"
                        rtnds(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If
            Return rtnds
        Catch ex As Exception
            Throw
        End Try

    End Function

    ' Function for intiatilzing the GL Datasset for creating FAS_tDayTransactions Xml
    Private Function FnInitDSForFAS()
        ' Creates the TransactionDetails table that FnBuildFASRecs fills with one row per grid
        ' line.
        Try
            Dim dtc As DataColumnCollection

            DsFas = New DataSet
            DsFas.Tables.Add("TransactionDetails")


            dtc = DsFas.Tables(0).Columns
            With dtc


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
    ' Function for building FASTran Dataset for creating FAS_tDayTRansactions
    Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        ' Builds one TransactionDetails row per grid line: voucher type "BRV", an empty voucher
        ' number, available date equal to the business date, and "FAS" as the origin. Debit and
        ' credit amounts are both copied, and TxnType is "D" only for "Debit". Currency is the
        ' branch currency from the session, not the line's currency. Rows are addressed by the
        ' loop index, so DsFas must start empty.
        Try
            Dim AdvArr(), TOtAmt, TxnAmt As Double
            Dim rowCnt, SlNo As Integer
            Dim drFasDet As DataRow

            For rowCnt = 0 To dsTranDet.Tables(0).Rows.Count - 1

                drFasDet = DsFas.Tables("TransactionDetails").NewRow()
                DsFas.Tables("TransactionDetails").Rows.Add(drFasDet)

                With DsFas.Tables(0).Rows(rowCnt)
                    .Item("OprtngBrID") = strBrId
                    .Item("VchType") = "BRV"
                    .Item("VchNo") = ""
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(rowCnt)("PrdID")
                    .Item("GLHeadID") = dsTranDet.Tables(0).Rows(rowCnt)("GLHeadId")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(rowCnt)("AcctID")
                    .Item("AcctBrID") = dsTranDet.Tables(0).Rows(rowCnt)("BrID")
                    .Item("ValDt") = dsTranDet.Tables(0).Rows(rowCnt)("ValueDt")
                    .Item("AvalDt") = strBusnsDt
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(rowCnt)("TxnType") = "Debit", "D", "C")
                    .Item("DrAmt") = dsTranDet.Tables(0).Rows(rowCnt)("DrAmt")
                    .Item("CrAmt") = dsTranDet.Tables(0).Rows(rowCnt)("CrAmt")
                    .Item("CyID") = strCyId
                    .Item("Narration") = dsTranDet.Tables(0).Rows(rowCnt)("Narration")
                    .Item("InitFrom") = "FAS"
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")


                End With
            Next

            Dim RtnStr As String
            RtnStr = objTTDepr.FnXMLInAttrFrmt(DsFas)
            Return RtnStr


        Catch ex As Exception
            Throw
        End Try
    End Function

    'Purpose												   To Generate the Unique Number
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, _
               ByVal strBrID As String)
        ' Reads the next value of a sequence by purpose and branch without advancing it here. With
        ' no returned row it falls out of the Try and returns Nothing.
        Try
            Dim dsGetSeq As New DataSet
            Dim dsSeq As New DataSet
            Dim strSeq As String
            With objSeqGen
                dsGetSeq = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID), "")

                If dsGetSeq.Tables.Count > 0 Then
                    If dsGetSeq.Tables(0).Rows.Count > 0 Then
                        strSeq = dsGetSeq.Tables(0).Rows(0).Item("Value")
                        Return strSeq
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    'Purpose												   To Generate the Unique Number
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, _
               ByVal strBrID As String)
        ' Asks the sequence to set its next value from strCurVal. When "Changed" is not "0" the
        ' sequence's own value is returned; otherwise strCurVal is returned as it is.
        Try
            Dim dsGetSeq As New DataSet
            Dim dsSeq As New DataSet
            Dim strSeq As String

            dsSeq = objTTDepr.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
            If Not dsSeq.Tables(0).Rows(0).Item("Changed") = "0" Then
                strSeq = dsSeq.Tables(0).Rows(0).Item("Value")
            Else
                strSeq = strCurVal
            End If
            Return strSeq
        Catch ex As Exception
            Throw
        End Try
    End Function

    'Purpose												  To set Auto Generated number if purpose is blank
    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBrID As String)
        ' Draws a number in two calls: it reads the next value, then asks the sequence to advance
        ' from it. If SetNextValue reports "Changed" = "1", its own value wins; otherwise the
        ' value read first is used. For example, a read of "105" with Changed "0" yields "105". It
        ' uses the strUnqID field, so the connection for that key must be open.
        Try
            Dim dsGetSeq As New DataSet
            Dim dsSeq As New DataSet
            Dim strSeq, strVal As String

            With objSeqGen
                dsGetSeq = objTTDepr.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsGetSeq.Tables.Count > 0 Then
                    If dsGetSeq.Tables(0).Rows.Count > 0 Then
                        strVal = dsGetSeq.Tables(0).Rows(0).Item("Value")
                        dsSeq = objTTDepr.FnXMLToDS(.SetNextValue(strUnqID, strVal, strPurpose, "", strBrID), "")
                        If dsSeq.Tables(0).Rows(0).Item("Changed") = "1" Then
                            Return dsSeq.Tables(0).Rows(0).Item("Value")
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

    'Purpose															To Assign the value to the dataset
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        ' Ensures the column exists as a string and writes the value into every row of the first
        ' table. An empty value skips the writes, so passing "" only adds the column and keeps
        ' whatever the cells held.
        Try


            Dim i As Integer
            If Not DSet.Tables(0).Columns.Contains(ItmName) Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            For i = 0 To DSet.Tables(0).Rows.Count - 1
                If Not ItmVal = "" Then
                    DSet.Tables(0).Rows(i).Item(ItmName) = ItmVal.ToString()
                End If

            Next

        Catch ex As Exception
            Throw
        End Try
    End Function

    'Purpose									To Set the Values to the Dataset For Authorization
    Private Function FnRtnXMLForApprvl() As String
        ' Builds a one-row HeaderDetail dataset as XML, with the menu id as ScrID, the group id,
        ' the business date, the fixed source "MISCELLANEOUS TRANSACTION" and the creator stamps.
        ' The dataset name is set to "NewDataSet" before serialising.
        Try
            Dim drApproval As DataRow
            Dim dtc As DataColumnCollection
            Dim rtnstr As String
            Dim rtnds(2) As String

            dsApproval = New DataSet
            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                dtc = .Tables(0).Columns
                .Tables(0).TableName = "HeaderDetail"
            End With

            With dtc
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

            drApproval = dsApproval.Tables(0).NewRow
            dsApproval.Tables(0).Rows.Add(drApproval)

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
            rtnstr = objTTDepr.FnDSToXML(dsApproval)
            Return rtnstr

        Catch ex As Exception
            Throw
        End Try


    End Function

    'Purpose															To Set the fields enable when operation is new or copy
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        ' For new records ("N" or "NC") it sets the task-name entity to "HideKeyFlds";
        ' strSubTaskTag is Nothing, so it adds nothing to the text. It returns the dataset it was
        ' given, unchanged.
        Dim strSubTaskTag As String
        Try
            Dim tblName As String = "INT_tMiscTxnDet"
            If strOPRTN = "N" Or strOPRTN = "NC" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", strSubTaskTag & "HideKeyFlds")
            End If
            Return dsOM
        Catch ex As Exception
            Throw
        End Try

    End Function

End Class
