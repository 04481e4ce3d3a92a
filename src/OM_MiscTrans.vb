Imports WELNONO.WELNONOGEN
Imports WELNONO.DAL_WELNONO
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTXMLMessage
'Class Name : OM_MiscTrans
Partial Public Class OM_MiscTrans

    ''' <summary>
    ''' These helper objects are created once per instance and shared by every method. objTxn tracks
    ''' connections and transactions under the key held in strUnqID, so the create, begin, commit,
    ''' rollback and close calls for one request must all use that same key.
    ''' </summary>
    Dim objAdds As New DAL_Address
    Dim objBSyGen As New WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As New DAL_WELNONO.clsWELNONO

    Dim objBL As New WELNONO.FAS.BL.BL_MiscTrans
    Dim objDAL As New WELNONO.FAS.DAL.DAL_MiscTrans
    Private objILP As New WELNONO.FAS.OM.clsInstLdgrPosting
    ''' <summary>
    ''' This is the connection and transaction holder for the class. FnDeleteFrmDB, FnSetMiscTran
    ''' and FnSetDraft each begin a ReadCommitted transaction on it. Every public entry point that
    ''' opens a connection closes it again in its Finally block.
    ''' </summary>
    Dim objTxn As New DAComCon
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
    ''' Holds the screen dataset parsed from the request XML. Almost every method parses into it
    ''' again with FuncGetXMLString, so its contents always reflect the most recent parse.
    ''' FnChkRtnDS replaces it outright with a stored copy of the screen.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' FuncGetXMLString fills these entity-variable collections and FnRtnEntColValue reads them.
    ''' Changes made with FnChngEntColValues or FnReturnRecStatusEnt only reach the caller when
    ''' FuncSetXMLString serializes the collections again.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim ColnEntVar1() As Collection
    ''' <summary>
    ''' Every message lookup starts from "en-US". Only Fnprint replaces it, with evUsrBrwLang, and
    ''' the new value stays in the field for any later call on the same instance.
    ''' </summary>
    Dim strLang As String = "en-US"
    ''' <summary>
    ''' Set to "Y" once a transaction has been started. The Catch blocks in FnSetMiscTran and
    ''' FnSetDraft use it to decide whether a rollback is needed before rethrowing.
    ''' </summary>
    Dim strTxnFlg As String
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
    ''' Built as user ID + menu ID + evDateTime. It is the key passed to every DAL, sequence and
    ''' queue call. The dispatching entry point must set it before Fnprint runs, because Fnprint
    ''' reuses it without rebuilding it.
    ''' </summary>
    Dim strUnqID As String
    Dim strTNameHdr As String
    Dim strTNameDet As String
    Dim strBrId As String
    Dim strOprBrID As String
    Dim strDispFld As String
    Dim strCyId As String
    ''' <summary>
    ''' Holds the FAS transaction rows built by FnBuildFASRecs. FnInitDSForFAS recreates it before
    ''' each build.
    ''' </summary>
    Dim DsFas As New DataSet
    Dim strXML As String
    Dim XMLCaption As String
    Dim xmlDoc As New Xml.XmlDocument
    Dim strTxnId As String
    Dim StrVchId As String
    ''' <summary>
    ''' Holds the group ID for the current save. FnBuildMiscTxnHdrDS sets it: a new sequence value
    ''' for NC/GC, or the existing FASTxnID for MC/A/R. The ledger builders and FnSetMiscTran read
    ''' it afterwards and write it into FASTxnID.
    ''' </summary>
    Dim strIGrp As String
    Dim strBusnsDt As String
    ''' <summary>
    ''' These are scratch datasets for the ledger and misc-transaction XML. FnInitializesDS
    ''' recreates them on every save, and the builders fill them one row at a time.
    ''' </summary>
    Dim dsOwnHdr As DataSet
    Dim dsOwnDet As DataSet
    Dim dsMiscHdr As DataSet
    Dim dsMiscDet As DataSet
    Dim dsFasDet As DataSet
    Dim dsApproval As DataSet
    ''' <summary>
    ''' FnBuildMiscTxnDetDS stores here the highest TxnInsGrpSlNo it found, before it numbers any
    ''' new rows. FnBuildHdrDS starts counting from this value.
    ''' </summary>
    Dim intFinVal As Integer
    ''' <summary>
    ''' Holds the composite screen key "IBTNo|FASTxnID|BusnDt", which addresses unauthorized-queue
    ''' and draft records. For example, IBTNo "0" and FASTxnID "125" give "0|125|" followed by the
    ''' business date. A new record's key is rebuilt once its group ID is known.
    ''' </summary>
    Dim strScrMVal As String = ""

    'Class Properties ------------------------------------------
    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal value As String)
            XMLSchema = value
        End Set
    End Property
    ''' <summary>
    ''' The entry points copy this caption into objBL, and FnSetMiscTran copies it into objILP
    ''' before each ledger posting.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return XMLCaption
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
    ''' When this is non-empty, FnSetUnAuthorize makes sure the parent menu has its own
    ''' unauthorized-queue entry before it inserts this screen's entry.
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
    ''' This XML is stored as the parent menu's queue entry when FnSetUnAuthorize has to create that
    ''' entry.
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


    ''' <summary>
    ''' Loads a screen. For tag "N" it prepares a blank record with default GL head values and, when
    ''' an IBT number is given, detail rows from the IBT lookup. View-type tags go to FnView. When
    ''' the result is "-1", the returned XML is parsed back so record-status entity values can be
    ''' added before it is serialized again.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try
            Dim strFAS() As String
            Dim strBusnDt As String
            Dim strIBTNo As String

            Dim strIBTRst() As String
            ' New String(2) creates indices 0 to 2. Element 0 is the status ("-1" continues),
            ' element 1 is the XML, and element 2 is extra data used by some callees.
            Dim strHdrtDetRst() As String = New String(2) {}
            Dim strFnGetGLHead_BVP() As String = New String(2) {}
            Dim dsItemDet As New DataSet
            Dim dsGLHead As DataSet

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
            ' For example, user "U1", menu "M7" and evDateTime "T" give the key "U1M7T". The
            ' connection opened below is registered under this key.
            strUnqID = strUsrID + strMnuID + strLogDtTime
            strConn = objBConfg.GetCnStr()
            objTxn.FuncCreateConnection(strUnqID, strConn)

            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            ' A blank IBTNo is normalized to "0". The "N" branch compares it against "0" to decide
            ' whether the IBT lookup runs.
            If (Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "") Then dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"

            Select Case strOPRTN

                Case "N"

                    ' A new record always starts with FASTxnID "0". The header and detail builders
                    ' later replace it with a sequence-generated group ID.
                    dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") = "0"
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds")

                    ' When element 0 is "-1", element 1 is XML whose first row supplies the
                    ' default TxnType, PrdID and GlHeadID for the first detail row. Either way the
                    ' screen is serialized; only the status differs.
                    strFnGetGLHead_BVP = objDAL.FnGetGLHead_BVP(strUnqID, strMnuID)

                    If strFnGetGLHead_BVP(0) = "-1" Then
                        dsItemDet = objTTDepr.FnXMLToDS(strFnGetGLHead_BVP(1), "")
                        dsItemDet.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("TxnType") = dsItemDet.Tables("ITEMDET").Rows(0)("TxnType")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("PrdID") = dsItemDet.Tables("ITEMDET").Rows(0)("PrdID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("GlHeadID") = dsItemDet.Tables("ITEMDET").Rows(0)("GlHeadID")

                        strHdrtDetRst(0) = "-1"
                        strHdrtDetRst(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        strHdrtDetRst(0) = "0"
                        strHdrtDetRst(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                    ' The IBT lookup runs only for a real IBT number. Its result replaces the
                    ' serialized defaults above, so any values copied from the GL head lookup are
                    ' carried only through dsOM.
                    If dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") <> "0" Then
                        ' Key field validation runs first. If it does not return "-1", its own
                        ' result array is returned unchanged and no IBT detail is fetched.
                        strHdrtDetRst = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                        If strHdrtDetRst(0) = "-1" Then

                            strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")
                            strBusnDt = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                            With objDAL
                                strIBTRst = .FnIBTMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strIBTNo, strBusnDt)
                            End With

                            If strIBTRst(0) = "-1" Then
                                dsItemDet = objTTDepr.FnXMLToDS(strIBTRst(1), "")
                                dsItemDet.Tables(0).TableName = "ITEMDET"
                                ' FASTxnID and BusnDt are dropped so that the grid XML carries
                                ' only detail columns; the header table keeps those two values.
                                dsItemDet.Tables(0).Columns.Remove("FASTxnID")
                                dsItemDet.Tables(0).Columns.Remove("BusnDt")
                                ' The grid is stored in TBLCONTROL.TranDet_GrdXml as
                                ' attribute-format XML. FnSetMiscTran reads this column back as
                                ' the detail dataset when the record is saved.
                                dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsItemDet)
                                strHdrtDetRst(0) = "-1"
                                strHdrtDetRst(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Else
                                strHdrtDetRst(0) = "0"
                                strHdrtDetRst(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            End If
                        End If
                    Else
                        strHdrtDetRst(0) = "-1"
                        strHdrtDetRst(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                ' All read-style tags share FnView, which routes them either to key validation and
                ' detail fetch or to the draft, unauthorized and held lookups.
                Case "V", "M", "H", "G", "U"
                    strHdrtDetRst = FnView(XMLStr)
            End Select

            ' The returned XML is parsed back into dsOM and ColnEntVar, so the status entity
            ' values set below land in the same collection that is serialized at the end.
            If strHdrtDetRst(0) = "-1" Then
                objXMLMsg.FuncGetXMLString(strHdrtDetRst(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)

                ' A new record has no stored status, so only the other tags look up SendToEdit and
                ' the last-modified audit values.
                If strOPRTN <> "N" Then
                    Dim dsRecStat As New DataSet
                    Dim Arr(2) As String
                    Arr = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strBrId, strBusnsDt)

                    If Arr(0) = "-1" Then
                        dsRecStat = objTTDepr.FnXMLToDS(Arr(1), "")

                        ' The first row of the status result fills evRecModifiedStatus,
                        ' evModifiedBy and evModifiedDate for the screen.
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecStat.Tables(0).Rows(0)("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecStat.Tables(0).Rows(0)("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecStat.Tables(0).Rows(0)("LstModDt"))

                    End If

                End If

                ' The screen is serialized again so the status values reach the caller. A result
                ' other than "-1" skips this block and is returned exactly as the callee produced
                ' it.
                strHdrtDetRst(0) = "-1"
                strHdrtDetRst(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            End If


            FnFetchFrmDB = strHdrtDetRst

        Catch ex As Exception
            Throw
        Finally
            ' The Finally block closes the connection under strUnqID on both success and
            ' exception.
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Sets up the same request context as FnSetToDB. For the confirm-type tags it saves nothing:
    ''' element 0 is the reference number returned by FnFetchASLSRefNo and element 1 is the header
    ''' FASTxnID. Draft and print tags use the same handlers as FnSetToDB. Any other tag returns an
    ''' array whose elements are all Nothing.
    ''' </summary>
    Function FnLSASMSG(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try

            Dim Rst(2) As String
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
            strConn = objBConfg.GetCnStr()
            objTxn.FuncCreateConnection(strUnqID, strConn)

            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            If (Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "") Then dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"

                    ' Here element 0 holds the DAL's reference value instead of the usual "-1"/"0"
                    ' status flag, so callers must read this result differently.
                    Rst(0) = objDAL.FnFetchASLSRefNo(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID").ToString, strOprBrID, strBusnsDt)
                    Rst(1) = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID").ToString

                Case "NF", "GF"

                    Rst = FnSetDraft(XMLStr)

                Case "P"
                    Rst = Fnprint(XMLStr, AllowOverride)

            End Select

            FnLSASMSG = Rst

        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' This is the save entry point. Confirm-type tags go through FnConfirm (validation, then
    ''' FnSetMiscTran), NF/GF go to FnSetDraft and P goes to Fnprint. FnSetDraft and Fnprint close
    ''' the connection themselves, and the Finally block here closes it again.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim Rst(2) As String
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
            strConn = objBConfg.GetCnStr()
            objTxn.FuncCreateConnection(strUnqID, strConn)

            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            'Validation and Confirmataion is get called from here so that the BL can't lAll the DAL directly

            If (Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "") Then dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    Rst = FnConfirm(XMLStr, AllowOverride)

                Case "NF", "GF"

                    Rst = FnSetDraft(XMLStr)

                Case "P"
                    Rst = Fnprint(XMLStr, AllowOverride)

            End Select

            FnSetToDB = Rst
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)

        End Try

    End Function

    ''' <summary>
    ''' Deletes a misc transaction inside one ReadCommitted transaction started here. The
    ''' unauthorized-queue entry, the master record and, for approved records, the instrument-ledger
    ''' entries are removed together: they are committed only when every step returns "-1" and
    ''' rolled back otherwise. Any exception rolls back before it is rethrown.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim Rst(2) As String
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
            strConn = objBConfg.GetCnStr()
            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' The transaction begins before any check, so the queue, master and ledger deletions
            ' commit or roll back as one unit.
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            ' The key uses the same format as FnSetMiscTran and FnSetDraft, so FnDelUnAuthRecs
            ' finds the queue entry that was created at save time.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""

            Select Case strOPRTN
                Case "D"
                    ' When the approved-check returns "-1", the record's ledger entries are
                    ' removed as well. Any other value falls through to the send-to-edit check,
                    ' where only the queue and master rows are deleted.
                    Rst(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strOprBrID, strBusnsDt)
                    If Rst(0) = "-1" Then
                        Rst = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If Rst(0) = "-1" Then
                            Rst = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                            If Rst(0) = "-1" Then
                                Rst = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), "", "Y")
                                If Rst(0) = "-1" Then
                                    ' On success, message P002 is appended. The message element
                                    ' set here is replaced when the screen is serialized at the
                                    ' end.
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                    Rst(1) = StrErrMsg
                                Else
                                    ' The ledger call's failure text becomes the message, and the
                                    ' status is forced to "0" so the whole delete is rolled back.
                                    StrErrMsg = Rst(1)
                                    Rst(0) = "0"
                                End If

                            End If
                        End If
                    Else
                        ' A record that fails the approved-check can be deleted only when this
                        ' check returns "-1". Otherwise V099 is reported, and because the status
                        ' is not "-1" the transaction is rolled back.
                        Rst(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strOprBrID, strBusnsDt)
                        If Rst(0) = "-1" Then
                            Rst = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If Rst(0) = "-1" Then
                                Rst = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                                If Rst(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                Else
                                    StrErrMsg = Rst(1)
                                    Rst(0) = "0"


                                End If
                            End If
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"), "")
                        End If

                    End If
                    ' The commit decision depends only on element 0, which every branch above
                    ' leaves as "-1" on full success.
                    If Rst(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
            End Select
            ' The serialized screen with the accumulated messages is always returned in element 1.
            ' For tags other than "D" the Select does nothing and element 0 stays Nothing.
            Rst(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            FnDeleteFrmDB = Rst

        Catch ex As Exception
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Handles a UI event: parses the request, reads the operation tag, lets FnSetTaskGrp adjust
    ''' evTASKNAME and serializes the screen again. The status is always "-1" unless an exception is
    ''' thrown.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsScreen As DataSet

            Dim strMsg As String
            Dim strCol As String
            Dim strCol1 As String
            Dim Rst(2) As String
            Dim Rst_UID() As String = New String(2) {}

            dsScreen = New DataSet
            Rst(0) = "-1"
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

            dsOM = FnSetTaskGrp(dsOM)

            Rst(0) = "-1"
            Rst(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            FnCallFrmUIEvent = Rst

        Catch ex As Exception
            Throw

        Finally

        End Try

    End Function

    ''' <summary>
    ''' Seeds a blank screen from the request context without opening a connection. The branch,
    ''' business date and branch currency are copied from entity variables into the first header and
    ''' detail rows, and the business date also becomes the default value date.
    ''' </summary>
    Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try

            Dim Rst(2) As String

            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("TxnCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("ValueDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

            ' evBrID and evBrId are read as separate entity names. evBrID fills OprBrID here,
            ' while evBrId fills the detail BrId above.
            dsOM.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

            Rst(0) = "-1"
            Rst(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            FnInitPage = Rst

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Returns list items as XML. The purpose string goes straight to objDALBSy.FnRtnListItem, and
    ''' the result dataset is serialized with FnDSToXML. No connection is created here.
    ''' </summary>
    Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Try
            Dim colFilters As New Collection
            Dim colParams As New Collection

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

            ' Both branches are empty, so colFilters and colParams are passed empty for every
            ' purpose value.
            Select Case purpose
                Case "TSKTY"

                Case "CY"

            End Select


            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, colFilters, colParams)
            FnRtnListItem = objTTDepr.FnDSToXML(dsOM)

        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Record validation runs only for NC, MC and GC. A and R skip it because element 0 is preset
    ''' to "-1". Any validation result other than "0" goes on to FnSetMiscTran; a "0" result is
    ''' returned unchanged as the answer.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

        Try

            Dim strConfirm() As String = New String(2) {}
            strConfirm(0) = "-1"

            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                strConfirm = objBL.FnRecordValdtion(strUnqID, XMLStr)
            End If

            If strConfirm(0) <> "0" Then
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                    strConfirm = FnSetMiscTran(XMLStr, AllowOverride)
                End If
            End If

            FnConfirm = strConfirm


        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Performs the actual save. It stamps approval and audit columns on a copy of the header,
    ''' builds the misc-transaction, FAS and ledger XML, runs the DAL call for the tag inside a
    ''' transaction, queues the record for approval when needed, then commits on "-1" and rolls back
    ''' otherwise. The builder order matters: the header builder sets strIGrp, and the detail
    ''' builder sets intFinVal and the TxnIDs that the ledger builder reads by row index.
    ''' </summary>
    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean)
        Dim dsTranDet As New DataSet
        Dim strSetRst() As String = New String(2) {}
        Dim dsTranMst As New DataSet
        Dim strLdgrDelXML As String
        Dim strColValues As String
        Dim dsOwnHdrName As String
        Dim strReturn() As String
        Dim strMsg As String
        Dim strHdrtDetRst() As String = New String(2) {}

        Dim strDelXML As String
        Dim strMiscHdr As String
        Dim strLdgrXML As String

        Dim strMiscDet As String

        Dim strFASHdr As String
        Dim strFASDet As String

        Try
            strTxnFlg = "N"

            strHdrtDetRst = New String(2) {}
            strReturn = New String(2) {}

            strFASHdr = ""
            strFASDet = ""

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' HDU_PK_ID identifies the draft or queue record the screen was loaded from. GC uses
            ' it to delete the draft once the save has posted.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strTxnId = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            StrVchId = ""
            ' This key starts from the incoming FASTxnID. For NC/GC it is rebuilt with the new
            ' group ID once the insert succeeds, so the queue entry refers to the saved record.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""

            ' After the four control and detail tables are removed from the copy, the remaining
            ' table at index 0 is the header that every builder reads as dsTranMst.Tables(0).
            dsTranMst = dsOM.Copy
            ' The grid XML gives one detail row per debit or credit line. The builders below read
            ' and number these rows by position.
            dsTranDet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml"), "")

            dsTranMst.Tables.Remove("INT_tMiscTxnDet")
            dsTranMst.Tables.Remove("TBLCONTROLDEF")
            dsTranMst.Tables.Remove("TBLCONTROL")
            dsTranMst.Tables.Remove("TBLOMTASK")

            If strOPRTN = "NC" Or strOPRTN = "GC" Then

                ' When FnChkApprv returns "0", the new record is stamped approved by "Auto" and
                ' its FAS records are built now. Any other result stamps it as pending (SendToEdit
                ' "Y"), and it is queued for approval after the insert.
                strReturn = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strReturn(0) = "0" Then
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                    FnAssignToDS(dsTranMst, "APPROVE", "Y")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")

                    ' FnInitDSForFAS must run before FnBuildFASRecs, because the builder adds rows
                    ' and then addresses them by index starting at 0.
                    FnInitDSForFAS()
                    strFASHdr = FnBuildFASRecs(dsTranMst, dsTranDet)

                    FnInitFASDS()
                    strFASDet = FnBuildFASDet(dsTranMst, dsTranDet)

                Else
                    ' FnAssignToDS skips empty values, so these two calls only make sure the
                    ' columns exist. Any approval values already in the header stay as they are.
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsTranMst, "APPROVE", "N")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")
                End If

                FnAssignToDS(dsTranMst, "CRTDBY", strUsrID)
                FnAssignToDS(dsTranMst, "CRTDDT", strLogDtTime)

            ElseIf strOPRTN = "MC" Then

                ' A modification resets approval to pending and builds no FAS records, so
                ' strFASHdr and strFASDet stay empty for the ledger call.
                FnAssignToDS(dsTranMst, "LSTMODBY", strUsrID)
                FnAssignToDS(dsTranMst, "LSTMODDT", strLogDtTime)
                FnAssignToDS(dsTranMst, "APPROVE", "N")
                FnAssignToDS(dsTranMst, "REJECT", "N")
                FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")

            ElseIf strOPRTN = "A" Then

                ' Approval stamps the approving user and time and builds the FAS records that the
                ' ledger posting receives.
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

            ' FnInitializesDS recreates the four scratch datasets. The builders add rows starting
            ' at index 0 and FnBuildHdrDS adds a BRDID column, so this reset has to happen before
            ' every build.
            FnInitializesDS()
            strMiscHdr = FnBuildMiscTxnHdrDS(dsTranMst, dsTranDet)
            strMiscDet = FnBuildMiscTxnDetDS(dsTranMst, dsTranDet)

            ' The ledger XML depends on strIGrp, intFinVal and the dsMiscDet TxnIDs produced by
            ' the two calls above, so it must be built after them.
            strLdgrXML = FnBuildHdrDS(dsTranMst, dsTranDet)

            'the transaction begain with savemode
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' The transaction begins only here, so the lookups and sequence numbers taken by
                ' the builders above run before it starts.
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                strHdrtDetRst = objDAL.FnInsertMiscTran(strUnqID, strMiscHdr, strMiscDet, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)

                If strHdrtDetRst(0) = "-1" Then

                    ' FnInsertOffiNoteAttch is called here for NC only, not GC.
                    If strOPRTN = "NC" Then FnInsertOffiNoteAttch(strMiscHdr, strMnuID, AllowOverride)
                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & strIGrp & "|"
                    strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                    ' The new group ID is written back into the header so the returned screen
                    ' shows the saved record's FASTxnID.
                    dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") = strIGrp

                    ' Every grid row is marked "U" before the grid XML is stored again. On a later
                    ' MC save, FnBuildMiscTxnDetDS copies these statuses, so reloaded rows count
                    ' as updates.
                    FnAssignToDS(dsTranDet, "GrdRecStatus", "U")

                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)

                    StrErrMsg = strHdrtDetRst(1)
                    ' Message P023 gets the new group ID as its parameter and is appended after
                    ' the DAL's own messages.
                    strMsgs = clsXMLMessage.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs, "")

                    objILP.ScrXmlCaption = XMLCaption
                    ' Posts the ledger and FAS XML with an empty deletion list. Only a "-1" result
                    ' lets the GC draft cleanup run and the final commit happen.
                    strHdrtDetRst = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)

                    If (strOPRTN = "GC") And (strHdrtDetRst(0) = "-1") Then

                        ' A GC save removes the draft it came from. If that deletion returns "0",
                        ' P027 is appended and the "0" status causes a rollback. On success,
                        ' element 1 is set to the message text.
                        strHdrtDetRst = objDrafts.FnDeleteDraft(strUnqID, strKeyID)

                        If strHdrtDetRst(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                        Else
                            strHdrtDetRst(1) = StrErrMsg
                        End If

                    ElseIf strHdrtDetRst(0) <> "-1" Then
                        StrErrMsg = strHdrtDetRst(1)

                    End If
                Else
                    StrErrMsg = strHdrtDetRst(1)
                End If

            ElseIf strOPRTN = "MC" Then

                ' Deleted grid rows arrive as XML fragments without a root. They are wrapped in
                ' NewDataSet so they can be parsed, and FnBuildDelXMl turns them into ledger rows
                ' with status "WH".
                If dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows") = "" Then
                    strDelXML = ""
                    strLdgrDelXML = ""
                Else
                    strDelXML = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows") & "</NewDataSet>"
                    strLdgrDelXML = FnBuildDelXMl(dsTranMst, objTTDepr.FnXMLToDS(strDelXML, ""))

                End If

                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                strHdrtDetRst = objDAL.FnModifyMiscTran(strUnqID, strMiscHdr, strMiscDet, strDelXML, strMnuID, strOPRTN, strLang, Xmlstr)

                If strHdrtDetRst(0) = "-1" Then
                    StrErrMsg = strHdrtDetRst(1)
                    ' Inside this branch the tag is always MC, so the office note call always runs
                    ' after a successful modify.
                    If strOPRTN = "MC" Then FnInsertOffiNoteAttch(strMiscHdr, strMnuID, AllowOverride)
                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)

                    'Implementation of Instrumental Ledger Posting
                    objILP.ScrXmlCaption = XMLCaption
                    ' The deletion XML is passed here so the ledger posting also handles rows
                    ' removed from the grid.
                    strHdrtDetRst = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, strLdgrDelXML, strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)

                    If strHdrtDetRst(0) <> "-1" Then
                        StrErrMsg = strHdrtDetRst(1)
                    End If
                Else
                    StrErrMsg = strHdrtDetRst(1)
                End If


            ElseIf strOPRTN = "R" Then
                ' The queue rejection runs first. If it fails, strHdrtDetRst is still the fresh
                ' array whose element 0 is Nothing, which does not equal "-1", so the final check
                ' rolls back.
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"

                strSetRst = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If strSetRst(0) = "-1" Then

                    strHdrtDetRst = objDAL.FnRejectMiscTran(strUnqID, strMiscHdr, strMiscDet, "", strMnuID, strOPRTN, strLang, Xmlstr)
                    StrErrMsg = strHdrtDetRst(1)

                End If

            ElseIf strOPRTN = "A" Then
                strMsgs = ""
                strDelXML = ""
                With objUnAuth
                    objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    strTxnFlg = "Y"
                    ' FnApprove returns a code. Only "1" goes on to the DAL approval, the ledger
                    ' posting and the queue cleanup. "2" is turned into "-1" and commits with
                    ' message P014. "3", "4" and "5" pick their message and leave a non-"-1"
                    ' status, so they roll back.
                    strHdrtDetRst = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)

                    If strHdrtDetRst(0) = "1" Then

                        If strOPRTN = "A" Then FnInsertOffiNoteAttch(strMiscHdr, strMnuID, AllowOverride)

                        strHdrtDetRst = objDAL.FnApproveMiscTran(strUnqID, strMiscHdr, strMiscDet, strDelXML, strMnuID, strOPRTN, strLang, Xmlstr)

                        If strHdrtDetRst(0) = "-1" Then
                            StrErrMsg = strHdrtDetRst(1)
                            objILP.ScrXmlCaption = XMLCaption
                            strHdrtDetRst = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)

                        End If

                        If strHdrtDetRst(0) = "-1" Then

                            strMsgs = ""
                            ' A non-"0" third element from the posting becomes the parameter of
                            ' message P042, which is appended after the main message.
                            If strHdrtDetRst(2) <> "0" Then
                                strMsgs = clsXMLMessage.FnAssgnMsgParam(strHdrtDetRst(2).ToString, objTTDepr.FNReadResource("P042", strLang, "MSG"))
                            End If
                            ' After a successful posting the queue entry is deleted. This call's
                            ' result decides both the commit and whether P003 or E002 is reported.
                            strHdrtDetRst = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                            If strHdrtDetRst(0) = "-1" Then
                                strMsg = "P003"
                            Else
                                strMsg = "E002"
                            End If

                        Else

                            StrErrMsg = strHdrtDetRst(1)

                        End If

                    ElseIf strHdrtDetRst(0) = "2" Then

                        strMsg = "P014"
                        strHdrtDetRst(0) = "-1"

                    ElseIf strHdrtDetRst(0) = "3" Then

                        strMsg = "P007"

                    ElseIf strHdrtDetRst(0) = "4" Then

                        strMsg = "V040"
                    ElseIf strHdrtDetRst(0) = "5" Then

                        strMsg = "P008"

                    End If

                End With

                ' If FnApprove returned a code outside "1" to "5", strMsg stays Nothing, which VB
                ' compares as equal to "", so no message is added.
                If strMsg <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsg, "PROCESS", objTTDepr.FNReadResource(strMsg, strLang, "MSG"), "")

                    If strMsgs <> "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                    End If

                End If
            End If

            ' After a successful NC, GC or MC save, a "-1" from FnChkApprv means the record needs
            ' approval, and the full screen XML is queued. Any other result is treated as
            ' auto-approved, so the status is kept at "-1".
            If (strHdrtDetRst(0) = "-1") And ((strOPRTN = "NC") Or (strOPRTN = "GC") Or (strOPRTN = "MC")) Then
                strHdrtDetRst = objUnAuth.FnChkApprv(strUnqID, strMnuID)

                If strHdrtDetRst(0) = "-1" Then
                    ' The log timestamp and user ID are passed in as ModDt and ModBy, which
                    ' FnSetUnAuthorize uses when it updates an existing queue entry.
                    strHdrtDetRst = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)
                    If strHdrtDetRst(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    strHdrtDetRst(0) = "-1"
                End If


            End If

            ' The commit or rollback applies to whichever transaction the tag branch began. In
            ' both cases the returned XML carries dsOM with its new IDs and the accumulated
            ' messages.
            If strHdrtDetRst(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                strSetRst(0) = "-1"
                strSetRst(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                strSetRst(0) = "0"
                strSetRst(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            FnSetMiscTran = strSetRst

        Catch ex As Exception
            ' The rollback runs only when a transaction was actually begun; the builder calls
            ' before it run outside any transaction.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Builds the single-row MiscTxnHdr XML. It chooses the group ID, stores it in strIGrp, and
    ''' writes it to both InsGrpID and FASTxnID. The tag decides which approval and audit columns
    ''' are copied from the stamped header copy. FnInitMiscHdrDS must already have created
    ''' dsMiscHdr.
    ''' </summary>
    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String

        Dim drMiscHdr As DataRow
        Dim dsPrimVal As New DataSet
        Dim dsXml As New DataSet

        Try
            drMiscHdr = dsMiscHdr.Tables("MiscTxnHdr").NewRow
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(drMiscHdr)
            If strOPRTN = "NC" Or strOPRTN = "GC" Then

                strTxnId = ""
                ' A new record draws its group ID from the "IGRP" sequence for the branch, through
                ' FnSetAutoNum.
                strIGrp = FnSetAutoNum("IGRP", strBrId)


            ElseIf strOPRTN = "MC" Or strOPRTN = "A" Or strOPRTN = "R" Then

                dsPrimVal = objDAL.FnFetchKeyDet(strUnqID, dsTranMst.Tables(0).Rows(0)("FASTxnID"))

                strTxnId = ""
                ' Modify, approve and reject keep the record's existing FASTxnID as the group ID.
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

                If strOPRTN = "NC" Or strOPRTN = "GC" Then

                    .Item("Approve") = dsTranMst.Tables(0).Rows(0)("Approve")
                    .Item("Reject") = dsTranMst.Tables(0).Rows(0)("Reject")
                    .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0)("SendToEdit")
                    .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0)("CrtdDt")
                    .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0)("CrtdBy")
                    .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0)("LstApprvdDt")
                    .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0)("LstApprvdBy")
                    ' New records are marked "I" and modifications "U". Approve and reject leave
                    ' GrdRecStatus unset, and reject only forces Reject to "Y".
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
    ''' Builds one MiscTxnDet row per grid row. It numbers unnumbered rows after the highest
    ''' existing serial, resolves the operation and option IDs for each product and debit/credit
    ''' side, gives blank TxnIDs a value from the product-type sequence, and takes the amount from
    ''' DrAmt or CrAmt according to TxnType. The new serials and TxnIDs are also written back into
    ''' the grid rows.
    ''' </summary>
    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String

        Dim drMiscDet As DataRow
        Dim dsOprID As New DataSet
        Dim dsBusnsOprtnDet As New DataSet
        Dim movNo As Integer
        Dim intMax As Integer
        Dim dsDelRows As New DataSet

        Try

            Dim strPrdID As String
            Dim strGLHeadID As String
            Dim strOprtnID As String
            Dim strOprtnType As String
            Dim intRow As Integer
            Dim strTxnTyp As String

            intMax = 0

            ' For example, grid serials "1", "3" and "" with a deleted row "4" give intMax 4, so
            ' the blank row is numbered 5.
            For intRow = 0 To dsTranDet.Tables(0).Rows.Count - 1
                If Trim(dsTranDet.Tables(0).Rows(intRow).Item("TxnInsGrpSlNo")) <> "" Then
                    If CInt(dsTranDet.Tables(0).Rows(intRow).Item("TxnInsGrpSlNo")) > intMax Then
                        intMax = CInt(dsTranDet.Tables(0).Rows(intRow).Item("TxnInsGrpSlNo"))
                    End If
                End If
            Next

            intRow = 0

            ' Deleted rows are included in the maximum so a new serial never reuses the number of
            ' a row removed during this edit.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows")) <> "" Then

                dsDelRows = objTTDepr.FnXMLToDS("<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") & "</NewDataSet>", "")

                For intRow = 0 To dsDelRows.Tables(0).Rows.Count - 1
                    If CInt(dsDelRows.Tables(0).Rows(intRow).Item("TxnInsGrpSlNo")) > intMax Then
                        intMax = CInt(dsDelRows.Tables(0).Rows(intRow).Item("TxnInsGrpSlNo"))
                    End If
                Next
            End If

            ' intFinVal keeps the maximum before any new numbers are assigned in the loop.
            ' FnBuildHdrDS starts from this value.
            intFinVal = intMax
            For movNo = 0 To (dsTranDet.Tables(0).Rows.Count - 1)

                drMiscDet = dsMiscDet.Tables("MiscTxnDet").NewRow
                dsMiscDet.Tables("MiscTxnDet").Rows.Add(drMiscDet)


                strPrdID = dsTranDet.Tables(0).Rows(movNo).Item("PrdID")
                strGLHeadID = dsTranDet.Tables(0).Rows(movNo).Item("GLHeadID")
                strTxnTyp = dsTranDet.Tables(0).Rows(movNo).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(movNo).Item("OptnTypeID")

                ' Only the first row can take its operation ID from BOID. In that case the credit
                ' lookup is still made, because its second table supplies PrdType. Later rows
                ' always use the lookup that matches their type.
                If movNo = 0 Then

                    If Trim(dsTranDet.Tables(0).Rows(movNo).Item("BOID")) <> "" Then
                        strOprtnID = dsTranDet.Tables(0).Rows(movNo).Item("BOID")
                        dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)

                    ElseIf dsTranDet.Tables(0).Rows(movNo).Item("TxnType") = "Credit" Then

                        dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                        strOprtnID = dsOprID.Tables(0).Rows(0)("OprtnId")
                    Else

                        dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
                        strOprtnID = dsOprID.Tables(0).Rows(0)("OprtnId")

                    End If
                Else

                    If dsTranDet.Tables(0).Rows(movNo).Item("TxnType") = "Credit" Then

                        dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                        strOprtnID = dsOprID.Tables(0).Rows(0)("OprtnId")
                    Else

                        dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
                        strOprtnID = dsOprID.Tables(0).Rows(0)("OprtnId")

                    End If


                End If

                strOprtnType = dsOprID.Tables(1).Rows(0)("PrdType")

                ' Any TxnType other than "Debit" is sent as "C", so the lookup treats it as a
                ' credit.
                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGLHeadID, IIf(strTxnTyp = "Debit", "D", "C"), strOprtnID, strOptnTypeID)

                With dsMiscDet.Tables(0).Rows(movNo)


                    If Trim(dsTranDet.Tables(0).Rows(movNo).Item("TxnInsGrpSlNo")) = "" Then
                        ' The new serial is written back into the grid row so the ledger XML and
                        ' the grid XML returned to the screen carry the same number.
                        .Item("TxnInsGrpSlNo") = intMax + 1
                        dsTranDet.Tables(0).Rows(movNo).Item("TxnInsGrpSlNo") = intMax + 1
                        intMax = intMax + 1
                    Else
                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(movNo).Item("TxnInsGrpSlNo")
                    End If

                    If Trim(dsTranDet.Tables(0).Rows(movNo).Item("TxnIDHdr")) = "" Then
                        ' The sequence purpose is the product type followed by "TXN". The
                        ' generated ID is written into the grid's TxnIDHdr, so a later modify or
                        ' delete refers to the same transaction.
                        dsTranDet.Tables(0).Rows(movNo).Item("TxnIDHdr") = FnSetAutoNum(strOprtnType & "TXN", strBrId)

                        .Item("TxnID") = dsTranDet.Tables(0).Rows(movNo).Item("TxnIDHdr")

                    Else
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(movNo).Item("TxnIDHdr")
                    End If
                    .Item("BrId") = dsTranDet.Tables(0).Rows(movNo).Item("BrID")
                    .Item("PrdId") = dsTranDet.Tables(0).Rows(movNo).Item("PrdID")
                    .Item("AcctId") = dsTranDet.Tables(0).Rows(movNo).Item("AcctID")
                    .Item("GlHeadId") = dsTranDet.Tables(0).Rows(movNo).Item("GlHeadID")


                    If dsTranDet.Tables(0).Rows(movNo).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                    Else
                        .Item("OprType") = "MISCTRANDR"
                    End If
                    .Item("OprID") = strOprtnID
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(movNo).Item("OptnTypeID")
                    .Item("OptnID") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnId")

                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(movNo).Item("TxnType") = "Debit", "D", "C")
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(movNo).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(movNo).Item("DrAmt"), dsTranDet.Tables(0).Rows(movNo).Item("CrAmt"))
                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(movNo).Item("TxnCyID")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(movNo).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(movNo).Item("Narration")
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""

                    ' NC rows are marked "NI". Every other tag carries the grid's own status,
                    ' which FnBuildHdrDS maps to "I" for "MI"/"NI" and to "U" for anything else.
                    If strOPRTN = "NC" Then

                        .Item("GrdRecStatus") = "NI"

                    Else

                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(movNo).Item("GrdRecStatus")

                    End If

                End With


            Next

            dsMiscDet.DataSetName = "NewDataSet"
            ' The table is renamed "MiscTxndet" before serialization, so that is the element name
            ' the DAL receives.
            dsMiscDet.Tables(0).TableName = "MiscTxndet"
            FnBuildMiscTxnDetDS = objTTDepr.FnXMLInAttrFrmt(dsMiscDet)

        Catch ex As Exception
            Throw

        End Try

    End Function
    ''' <summary>
    ''' Builds the instrument-ledger XML, with one &lt;Ledger&gt;&lt;NewDataSet&gt; block per grid
    ''' row holding one HeaderLdgr and one DetailLdgr row. Each scratch table holds one row at a
    ''' time: it is added, filled at index 0, serialized and removed. TxnIDs come from dsMiscDet at
    ''' the same index, so the row order must match FnBuildMiscTxnDetDS.
    ''' </summary>
    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String

        Dim count As Integer
        Dim intRow As Integer
        Dim drLdgrHdr As DataRow
        Dim drLdgrDet As DataRow
        Dim dsOPRID As New DataSet
        Dim dsOPRINGRPID As New DataSet
        Dim dsOPRID_Intitiator As New DataSet
        Dim dsOPRINGRPID_Intiator As New DataSet

        Dim strLdgr As String
        Dim strPrdID As String

        Dim strGLHeadID As String
        Dim strTxnTyp As String
        Dim strOprID As String
        Dim intInsGrpId As Integer
        Dim strXML As String


        intRow = 0

        Try
            Dim dsBusnsOprtnDet As New DataSet

            intInsGrpId = intFinVal

            ' BRDID is not part of FnInitOwnDetlDS, so it is added here. FnInitializesDS must
            ' recreate dsOwnDet first, because adding a second BRDID column to the same table
            ' throws.
            dsOwnDet.Tables("DetailLdgr").Columns.Add("BRDID", Type.GetType("System.String"))

            For count = 0 To (dsTranDet.Tables(0).Rows.Count - 1)

                drLdgrHdr = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drLdgrHdr)

                ' Both the credit and debit operation lookups are made for every row. The ledger
                ' type always comes from the credit lookup's second table, whatever the row's
                ' type.
                dsOPRID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(count).Item("PrdID"))
                dsOPRID_Intitiator = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(count).Item("PrdID"))

                ' The group-level operation IDs supply ContraOprtnID: a credit row gets the debit
                ' group's ID and a debit row gets the credit group's ID.
                dsOPRINGRPID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsOPRINGRPID_Intiator = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")

                strLdgr = dsOPRID.Tables(1).Rows(0)("PrdType")

                ' intRow stays 0 because the previous row is removed at the end of each iteration.
                With dsOwnHdr.Tables(0).Rows(intRow)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(count).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(count).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(count).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(count).Item("TxnID")
                    .Item("FASTxnID") = strIGrp
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""

                    .Item("TTNDAcctlsas") = dsTranDet.Tables(0).Rows(count).Item("TTNDAcctlsas")


                    If dsTranDet.Tables(0).Rows(count).Item("TxnType") = "Credit" Then

                        .Item("OprType") = "MISCTRANCR"

                        If Trim(dsTranDet.Tables(0).Rows(count).Item("BOID")) = "" Then
                            .Item("OprID") = dsOPRID.Tables(0).Rows(0)("OprtnId")
                        Else : .Item("OprID") = dsTranDet.Tables(0).Rows(count).Item("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(count).Item("BOID")) = "" Then
                            .Item("OprID") = dsOPRID_Intitiator.Tables(0).Rows(0)("OprtnId")
                        Else : .Item("OprID") = dsTranDet.Tables(0).Rows(count).Item("BOID")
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

                        ' For MC, "MI"/"NI" rows become inserts and all others updates. The
                        ' creation stamps set just below overwrite CrtdDt and CrtdBy for every
                        ' row, so both cases end with the last-modified values.
                        If dsTranDet.Tables(0).Rows(count).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(count).Item("GrdRecStatus") = "NI" Then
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

                    .Item("CyFK") = dsTranDet.Tables(0).Rows(count).Item("TxnCyID")
                    ' The header and detail rows of one block both get count + 1, which links
                    ' them. For example, the third grid row gives 3.
                    .Item("HdrUnqID") = count + 1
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
                ' strXML starts as Nothing, which VB concatenates as an empty string. Each block
                ' opens its wrapper here with the header content, adds the detail content, and
                ' closes after the detail.
                strXML = strXML & "<Ledger><NewDataSet>" & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")


                drLdgrDet = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drLdgrDet)

                strPrdID = dsTranDet.Tables(0).Rows(count).Item("PrdID")
                strGLHeadID = dsTranDet.Tables(0).Rows(count).Item("GLHeadID")
                strTxnTyp = dsTranDet.Tables(0).Rows(count).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(count).Item("OptnTypeID")

                strOprID = dsOwnHdr.Tables(0).Rows(intRow)("OprID")





                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGLHeadID, IIf(strTxnTyp = "Debit", "D", "C"), strOprID, strOptnTypeID)

                With dsOwnDet.Tables(0).Rows(intRow)

                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(count).Item("OptnTypeID")
                    .Item("OptnName") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnName")
                    ' Here OptnID is the row's GLHeadID, whereas FnBuildMiscTxnDetDS takes OptnId
                    ' from the business-operation lookup.
                    .Item("OptnID") = dsTranDet.Tables(0).Rows(count).Item("GLHeadID")
                    .Item("SetlmntID") = dsBusnsOprtnDet.Tables(1).Rows(0)("SetlmntId")
                    .Item("SetlmntOptnName") = dsBusnsOprtnDet.Tables(1).Rows(0)("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(count).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(count).Item("DrAmt"), dsTranDet.Tables(0).Rows(count).Item("CrAmt"))
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(count).Item("TxnID")
                    .Item("FASTxnID") = strIGrp


                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        .Item("GrdRecStatus") = "I"
                    ElseIf strOPRTN = "MC" Then

                        If dsTranDet.Tables(0).Rows(count).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(count).Item("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If
                    End If
                    .Item("TokenNo") = 0

                    ' Only for a "BRS" ledger do inserted rows ("MI"/"NI") get a BRDID, drawn from
                    ' the sequence named after the ledger type.
                    If strLdgr = "BRS" Then
                        If dsTranDet.Tables(0).Rows(count).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(count).Item("GrdRecStatus") = "NI" Then
                            .Item("BRDID") = FnSetAutoNum(strLdgr, strBrId)
                        End If

                    End If

                    ' The BOID test reads row 0, not the current row. When the first row has a
                    ' BOID, every later row uses that BOID as its contra operation, and the first
                    ' row uses the opposite group's ID.
                    If Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "" Then

                        If count <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        ElseIf strTxnTyp = "Credit" Then
                            .Item("ContraOprtnID") = dsOPRINGRPID_Intiator.Tables(0).Rows(0)("OprtnId")
                        Else : .Item("ContraOprtnID") = dsOPRINGRPID.Tables(0).Rows(0)("OprtnId")
                        End If
                    Else
                        If strTxnTyp = "Credit" Then
                            .Item("ContraOprtnID") = dsOPRINGRPID_Intiator.Tables(0).Rows(0)("OprtnId")
                        Else : .Item("ContraOprtnID") = dsOPRINGRPID.Tables(0).Rows(0)("OprtnId")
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

                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(count).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(count).Item("Narration")

                    .Item("HdrUnqID") = count + 1

                    ' Only a value of exactly one space gets a new serial counted up from
                    ' intFinVal. Any other value is copied as it is.
                    If dsTranDet.Tables(0).Rows(count).Item("TxnInsGrpSlNo") = " " Then
                        .Item("InsGrpSlNo") = intInsGrpId + 1
                        intInsGrpId = intInsGrpId + 1
                    Else
                        .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(count).Item("TxnInsGrpSlNo")
                    End If

                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""

                    .Item("Ldgr") = strLdgr
                    .Item("TxnType") = IIf(strTxnTyp = "Debit", "D", "C")
                End With


                dsOwnDet.DataSetName = "NewDataSet"
                strXML = strXML & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")

                strXML = strXML & "</NewDataSet></Ledger>"

                ' Removing row 0 empties both scratch tables, so the next iteration again fills
                ' index 0.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))

            Next count
            FnBuildHdrDS = strXML
            FnBuildHdrDS = FnBuildHdrDS


        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Builds ledger XML for rows deleted from the grid, in the same block structure as
    ''' FnBuildHdrDS. Rows are marked "WH", keep their TxnIDHdr and serial, take FASTxnID from the
    ''' header, and leave ValueDt and HdrUnqID blank. It reuses the scratch ledger datasets, which
    ''' FnSetMiscTran has already recreated before the MC branch calls this.
    ''' </summary>
    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String

        Dim count As Integer
        Dim intRow As Integer
        Dim drLdgrHdr As DataRow
        Dim drLdgrDet As DataRow
        Dim dsOPRID As New DataSet
        Dim dsOPRINGRPID As New DataSet
        Dim dsOPRID_Intitiator As New DataSet
        Dim dsOPRINGRPID_Intiator As New DataSet

        Dim strLdgr As String
        Dim strPrdID As String

        Dim strGLHeadID As String
        Dim strTxnTyp As String
        Dim strOprID As String
        Dim strXML As String


        intRow = 0

        Try
            Dim dsBuildHdrXML As New DataSet
            Dim dsBusnsOprtnDet As New DataSet

            For count = 0 To (dsTranDet.Tables(0).Rows.Count - 1)

                drLdgrHdr = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drLdgrHdr)

                dsOPRID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(count).Item("PrdID"))
                dsOPRID_Intitiator = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(count).Item("PrdID"))

                dsOPRINGRPID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsOPRINGRPID_Intiator = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")

                strLdgr = dsOPRID.Tables(1).Rows(0)("PrdType")

                With dsOwnHdr.Tables(0).Rows(intRow)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(count).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(count).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(count).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(count).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")
                    ' During MC, strIGrp holds the record's existing FASTxnID, so InsGrpID matches
                    ' the FASTxnID set above.
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""

                    If dsTranDet.Tables(0).Rows(count).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(count).Item("BOID")) = "" Then
                            .Item("OprID") = dsOPRID.Tables(0).Rows(0)("OprtnId")
                        Else : .Item("OprID") = dsTranDet.Tables(0).Rows(count).Item("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(count).Item("BOID")) = "" Then
                            .Item("OprID") = dsOPRID_Intitiator.Tables(0).Rows(0)("OprtnId")
                        Else : .Item("OprID") = dsTranDet.Tables(0).Rows(count).Item("BOID")
                        End If

                    End If

                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                    .Item("GrdRecStatus") = "WH"
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(count).Item("TxnCyID")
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
                strXML = strXML & "<Ledger><NewDataSet>" & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")


                drLdgrDet = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drLdgrDet)

                strPrdID = dsTranDet.Tables(0).Rows(count).Item("PrdID")
                strGLHeadID = dsTranDet.Tables(0).Rows(count).Item("GLHeadID")
                strTxnTyp = dsTranDet.Tables(0).Rows(count).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(count).Item("OptnTypeID")

                strOprID = dsOwnHdr.Tables(0).Rows(intRow)("OprID")

                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGLHeadID, IIf(strTxnTyp = "Debit", "D", "C"), strOprID, strOptnTypeID)

                With dsOwnDet.Tables(0).Rows(intRow)

                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(count).Item("OptnTypeID")
                    .Item("OptnName") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnName")
                    ' Unlike FnBuildHdrDS, OptnID here comes from the business-operation lookup
                    ' instead of the GL head.
                    .Item("OptnID") = dsBusnsOprtnDet.Tables(0).Rows(0)("OptnId")
                    .Item("SetlmntID") = dsBusnsOprtnDet.Tables(1).Rows(0)("SetlmntId")
                    .Item("SetlmntOptnName") = dsBusnsOprtnDet.Tables(1).Rows(0)("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(count).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(count).Item("DrAmt"), dsTranDet.Tables(0).Rows(count).Item("CrAmt"))
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(count).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")
                    .Item("GrdRecStatus") = "WH"
                    .Item("TokenNo") = 0

                    If Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "" Then

                        If count <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")

                        ElseIf strTxnTyp = "Credit" Then

                            .Item("ContraOprtnID") = dsOPRINGRPID_Intiator.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsOPRINGRPID.Tables(0).Rows(0)("OprtnId")
                        End If

                    Else
                        If strTxnTyp = "Credit" Then
                            .Item("ContraOprtnID") = dsOPRINGRPID_Intiator.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsOPRINGRPID.Tables(0).Rows(0)("OprtnId")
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
                    .Item("Narration") = dsTranDet.Tables(0).Rows(count).Item("Narration")

                    .Item("HdrUnqID") = ""

                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(count).Item("TxnInsGrpSlNo")

                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""

                    .Item("Ldgr") = strLdgr

                End With


                dsOwnDet.DataSetName = "NewDataSet"
                strXML = strXML & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")

                strXML = strXML & "</NewDataSet></Ledger>"

                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))

            Next count
            FnBuildDelXMl = strXML
            FnBuildDelXMl = FnBuildDelXMl

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Returns a dataset with the same schema as dsTranDet, containing only the rows whose TxnType
    ''' equals the filter. The schema is copied through its XML text, and matching rows are added
    ''' with LoadDataRow without being accepted. For example, "Debit" keeps only debit rows.
    ''' </summary>
    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet

        Dim objAry() As Object
        Dim dsData As New DataSet
        Dim dsCopy As New DataSet
        Dim dtTable As New DataTable
        Dim drTable As DataRow
        Dim rows() As Object
        Dim i As Integer


        drTable = dtTable.NewRow
        dsCopy = dsTranDet.Copy()

        Dim lstrFileSchema As String
        lstrFileSchema = dsCopy.GetXmlSchema().ToString()

        Dim lobjXmlReader As Object
        lobjXmlReader = New System.IO.StringReader(lstrFileSchema)

        dsData.ReadXmlSchema(lobjXmlReader)

        If Not dsCopy.Tables(0).DefaultView.Count = 0 Then
            dtTable = dsCopy.Tables(0).Copy
        End If

        rows = dsCopy.Tables(0).Select("TxnType = '" & strFilterTyp & "'")

        For i = 0 To rows.Length - 1
            objAry = rows(i).ItemArray()
            dsData.Tables(0).LoadDataRow(objAry, False)
        Next i

        Return dsData
    End Function

    ''' <summary>
    ''' Recreates the header and detail datasets for the misc transaction and the ledger, in the
    ''' order the save builders later fill them.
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
    ''' Defines the single HeaderLdgr table with all-string columns. FnBuildHdrDS and FnBuildDelXMl
    ''' add rows to it by this name and read them at index 0.
    ''' </summary>
    Private Function FnInitOwnHdrDS()
        Try
            Dim dscols As DataColumnCollection
            dsOwnHdr = New DataSet

            dsOwnHdr.Tables.Add("Table")
            dsOwnHdr.Tables(0).TableName = "HeaderLdgr"
            dscols = dsOwnHdr.Tables(0).Columns

            dscols.Add("BrID", Type.GetType("System.String"))
            dscols.Add("PrdID", Type.GetType("System.String"))
            dscols.Add("AcctID", Type.GetType("System.String"))
            dscols.Add("OprBrID", Type.GetType("System.String"))
            dscols.Add("TxnID", Type.GetType("System.String"))
            dscols.Add("FASTxnID", Type.GetType("System.String"))
            dscols.Add("GrdRecStatus", Type.GetType("System.String"))
            dscols.Add("InsGrpID", Type.GetType("System.String"))
            dscols.Add("JVNo", Type.GetType("System.String"))
            dscols.Add("OprType", Type.GetType("System.String"))
            dscols.Add("OprID", Type.GetType("System.String"))
            dscols.Add("BusnsDt", Type.GetType("System.String"))
            dscols.Add("CrtdDt", Type.GetType("System.String"))
            dscols.Add("CrtdBy", Type.GetType("System.String"))
            dscols.Add("CyFK", Type.GetType("System.String"))
            dscols.Add("LstModDt", Type.GetType("System.String"))
            dscols.Add("LstModBy", Type.GetType("System.String"))
            dscols.Add("LstApprvdBy", Type.GetType("System.String"))
            dscols.Add("LstApprvdDt", Type.GetType("System.String"))
            dscols.Add("Approve", Type.GetType("System.String"))
            dscols.Add("Reject", Type.GetType("System.String"))
            dscols.Add("SendToEdit", Type.GetType("System.String"))
            dscols.Add("HdrUnqID", Type.GetType("System.String"))
            dscols.Add("MnLdgrInsGrpID", Type.GetType("System.String"))
            dscols.Add("MnLdgrInsGrpSlNo", Type.GetType("System.String"))
            dscols.Add("FrmIDH", Type.GetType("System.String"))
            dscols.Add("Ldgr", Type.GetType("System.String"))
            dscols.Add("TxnSrc", Type.GetType("System.String"))
            dscols.Add("RVersion", Type.GetType("System.String"))
            dscols.Add("SunRevBrId", Type.GetType("System.String"))
            dscols.Add("SunRevBusnsDt", Type.GetType("System.String"))
            dscols.Add("SunRevTxnId", Type.GetType("System.String"))
            dscols.Add("SunReversed", Type.GetType("System.String"))
            dscols.Add("IsRvrsl", Type.GetType("System.String"))
            dscols.Add("TTNDAcctlsas", Type.GetType("System.String"))
            dscols = Nothing
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Defines the DetailLdgr table. TokenNo is its only Int32 column, and the builders set it to
    ''' 0. The BRDID column is added later by FnBuildHdrDS.
    ''' </summary>
    Private Function FnInitOwnDetlDS()
        Try
            Dim dscols As DataColumnCollection
            dsOwnDet = New DataSet

            dsOwnDet.Tables.Add("DetailLdgr")
            dscols = dsOwnDet.Tables(0).Columns

            dscols.Add("TxnIDSubSlNo", Type.GetType("System.String"))
            dscols.Add("OptnType", Type.GetType("System.String"))
            dscols.Add("OptnTypeID", Type.GetType("System.String"))
            dscols.Add("OptnName", Type.GetType("System.String"))
            dscols.Add("OptnID", Type.GetType("System.String"))
            dscols.Add("SetlmntID", Type.GetType("System.String"))
            dscols.Add("SetlmntOptnName", Type.GetType("System.String"))
            dscols.Add("Amount", Type.GetType("System.String"))
            dscols.Add("TxnID", Type.GetType("System.String"))
            dscols.Add("FASTxnID", Type.GetType("System.String"))
            dscols.Add("GrdRecStatus", Type.GetType("System.String"))
            dscols.Add("TokenNo", Type.GetType("System.Int32"))
            dscols.Add("ContraOprtnID", Type.GetType("System.String"))
            dscols.Add("TxnBrID", Type.GetType("System.String"))
            dscols.Add("TxnPrdID", Type.GetType("System.String"))
            dscols.Add("TxnACNo", Type.GetType("System.String"))
            dscols.Add("TxnJVNo", Type.GetType("System.String"))
            dscols.Add("TxnChqNo", Type.GetType("System.String"))
            dscols.Add("TxnChqDt", Type.GetType("System.String"))
            dscols.Add("TxnDraweeBnk", Type.GetType("System.String"))
            dscols.Add("TxnDraweeBrn", Type.GetType("System.String"))
            dscols.Add("TxnInFavourof", Type.GetType("System.String"))
            dscols.Add("ValueDt", Type.GetType("System.String"))
            dscols.Add("AvailDt", Type.GetType("System.String"))
            dscols.Add("Narration", Type.GetType("System.String"))
            dscols.Add("Realised", Type.GetType("System.String"))
            dscols.Add("RealisedDt", Type.GetType("System.String"))
            dscols.Add("HdrUnqID", Type.GetType("System.String"))
            dscols.Add("InsGrpSlNo", Type.GetType("System.String"))
            dscols.Add("MnLdgrInsGrpID", Type.GetType("System.String"))
            dscols.Add("MnLdgrInsGrpSlNo", Type.GetType("System.String"))
            dscols.Add("Ldgr", Type.GetType("System.String"))
            dscols.Add("TxnType", Type.GetType("System.String"))
            dscols = Nothing
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Defines the one-row MiscTxnHdr table. ApprvdDt and ApprvdBy are defined here, but
    ''' FnBuildMiscTxnHdrDS fills only the LstApprvd columns.
    ''' </summary>
    Private Function FnInitMiscHdrDS()
        Try
            Dim dsCols As DataColumnCollection
            dsMiscHdr = New DataSet
            dsMiscHdr.Tables.Add("Table")
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            dsCols = dsMiscHdr.Tables(0).Columns
            dsCols.Add("OprBrID", Type.GetType("System.String"))
            dsCols.Add("IBTNo", Type.GetType("System.String"))
            dsCols.Add("InsGrpID", Type.GetType("System.String"))
            dsCols.Add("BusnDt", Type.GetType("System.String"))
            dsCols.Add("IsRvrsl", Type.GetType("System.String"))
            dsCols.Add("JVNo", Type.GetType("System.String"))
            dsCols.Add("FASTxnID", Type.GetType("System.String"))
            dsCols.Add("TxnID", Type.GetType("System.String"))
            dsCols.Add("Approve", Type.GetType("System.String"))
            dsCols.Add("Reject", Type.GetType("System.String"))
            dsCols.Add("SendToEdit", Type.GetType("System.String"))
            dsCols.Add("CrtdDt", Type.GetType("System.String"))
            dsCols.Add("CrtdBy", Type.GetType("System.String"))
            dsCols.Add("LstModDt", Type.GetType("System.String"))
            dsCols.Add("LstModBy", Type.GetType("System.String"))
            dsCols.Add("ApprvdDt", Type.GetType("System.String"))
            dsCols.Add("ApprvdBy", Type.GetType("System.String"))
            dsCols.Add("LstApprvdDt", Type.GetType("System.String"))
            dsCols.Add("LstApprvdBy", Type.GetType("System.String"))
            dsCols.Add("GrdRecStatus", Type.GetType("System.String"))
            dsCols.Add("Attach", Type.GetType("System.String"))
            dsCols = Nothing

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Defines the MiscTxnDet table that FnBuildMiscTxnDetDS fills with one row per grid row.
    ''' FnBuildHdrDS reads its TxnID by the same index.
    ''' </summary>
    Private Function FnInitMiscDetDS()
        Try
            Dim dsCols As DataColumnCollection
            dsMiscDet = New DataSet
            dsMiscDet.Tables.Add("Table")
            dsMiscDet.Tables(0).TableName = "MiscTxnDet"
            dsCols = dsMiscDet.Tables(0).Columns
            dsCols.Add("TxnInsGrpSlNo", Type.GetType("System.String"))
            dsCols.Add("TxnID", Type.GetType("System.String"))
            dsCols.Add("BrId", Type.GetType("System.String"))
            dsCols.Add("PrdId", Type.GetType("System.String"))
            dsCols.Add("AcctId", Type.GetType("System.String"))
            dsCols.Add("GlHeadId", Type.GetType("System.String"))
            dsCols.Add("OprType", Type.GetType("System.String"))
            dsCols.Add("OprID", Type.GetType("System.String"))
            dsCols.Add("OptnType", Type.GetType("System.String"))
            dsCols.Add("OptnTypeID", Type.GetType("System.String"))
            dsCols.Add("OptnID", Type.GetType("System.String"))
            dsCols.Add("TxnType", Type.GetType("System.String"))
            dsCols.Add("TxnAmt", Type.GetType("System.String"))
            dsCols.Add("TxnCyID", Type.GetType("System.String"))
            dsCols.Add("ValueDt", Type.GetType("System.String"))
            dsCols.Add("AvailDt", Type.GetType("System.String"))
            dsCols.Add("ProcessingDt", Type.GetType("System.String"))
            dsCols.Add("Narration", Type.GetType("System.String"))
            dsCols.Add("Realised", Type.GetType("System.String"))
            dsCols.Add("RealisedDt", Type.GetType("System.String"))
            dsCols.Add("GrdRecStatus", Type.GetType("System.String"))
            dsCols = Nothing

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Recreates the one-row FASDet table that FnBuildFASDet fills.
    ''' </summary>
    Private Function FnInitFASDS()
        Try
            Dim dsCols As DataColumnCollection
            dsFasDet = New DataSet
            dsFasDet.Tables.Add("Table")
            dsFasDet.Tables(0).TableName = "FASDet"
            dsCols = dsFasDet.Tables(0).Columns
            dsCols.Add("BrID", Type.GetType("System.String"))
            dsCols.Add("BusnDt", Type.GetType("System.String"))
            dsCols.Add("CrtdBy", Type.GetType("System.String"))
            dsCols.Add("CrtdDt", Type.GetType("System.String"))
            dsCols.Add("FASTxnID", Type.GetType("System.String"))
            dsCols = Nothing

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the single FASDet row. FASTxnID comes from the header copy, so for NC/GC it is the
    ''' value that arrived with the request, not the group ID assigned later. CrtdDt uses evLogDt,
    ''' not the full timestamp.
    ''' </summary>
    Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim dtrFASHDR As DataRow
            dtrFASHDR = dsFasDet.Tables("FASDet").NewRow
            dsFasDet.Tables("FASDet").Rows.Add(dtrFASHDR)
            With dsFasDet.Tables(0).Rows(0)
                .Item("BrID") = strBrId
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                .Item("CrtdBy") = strUsrID
                .Item("CrtdDt") = strLogDt
                .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")
            End With
            Return objTTDepr.FnXMLInAttrFrmt(dsFasDet)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' V and M pass key validation first and then fetch details. G, U and H look up drafts or queue
    ''' records by HDU_PK_ID. Any other tag returns an array whose elements are all Nothing.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()

        Try

            Dim strViewRst() As String = New String(2) {}
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            Select Case strOPRTN

                Case "V", "M"
                    strViewRst = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If strViewRst(0) = "-1" Then
                        strViewRst = FnFetchDetls(XMLStr)
                    End If

                Case "G", "U", "H"
                    strViewRst = FnFetchHDU(XMLStr)

            End Select

            FnView = strViewRst

        Catch ex As Exception
            Throw
        End Try


    End Function
    ''' <summary>
    ''' Produces a voucher-list report URL for the current transaction. It runs the business-rule
    ''' check unless AllowOverride is set, loads the ordered "VchrLst" parameters, builds name=value
    ''' pairs from the section each parameter names, calls ViewReport and stores the URL in
    ''' TBLCONTROLDEF.URL. It reads evUsrBrwLang into the shared strLang field.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)

        Try

            Dim strFinalVal() As String = New String(2) {}
            Dim strReportParam() As String = New String(3) {}
            Dim classfcnName(2) As String
            Dim strURL As String = ""
            Dim dsprint As New DataSet
            Dim dsReportParam As New DataSet
            Dim dsJVVchDet As New DataSet
            Dim strRetVal() As String = New String(2) {}
            Dim count As Int32
            Dim strReceiptNo As String
            Dim [paramArray] As String()
            Dim strParameterField As String()
            Dim strParamSecVal As String
            Dim strParamTblName As String()
            Dim strLocBrID As String

            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strLocBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr()
            ' The connection reuses the strUnqID already set by the dispatching entry point,
            ' because this method does not rebuild the key.
            objTxn.FuncCreateConnection(strUnqID, strConn)

            strReceiptNo = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID").ToString
            Dim strXMLString As String = objTTDepr.FnDSToXML(dsOM)
            Dim dsXml As New DataSet
            ' The second column of the control row is parsed as its own XML. Voucher columns are
            ' set on its first two rows, so that XML must contain at least two rows.
            dsXml = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)(1), "")

            dsXml.Tables(0).TableName = "TBLCONTROL"
            dsXml.Tables(0).Columns.Add("VchrDt")
            dsXml.Tables(0).Columns.Add("VchrType")
            dsXml.Tables(0).Columns.Add("FromDate")
            dsXml.Tables(0).Columns.Add("OptionType")
            dsXml.Tables(0).Columns.Add("ToDate")
            dsXml.Tables(0).Columns.Add("FromNo")
            dsXml.Tables(0).Columns.Add("ToNo")
            dsXml.Tables(0).Rows(0)("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            dsXml.Tables(0).Rows(0)("VchrType") = "JVP"
            dsXml.Tables(0).Rows(0)("FromDate") = ""
            dsXml.Tables(0).Rows(0)("OptionType") = "ALL"
            dsXml.Tables(0).Rows(0)("ToDate") = ""
            dsXml.Tables(0).Rows(0)("FromNo") = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            dsXml.Tables(0).Rows(0)("ToNo") = ""

            dsXml.Tables(0).Rows(1)("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            dsXml.Tables(0).Rows(1)("VchrType") = "JVP"
            dsXml.Tables(0).Rows(1)("FromDate") = ""
            dsXml.Tables(0).Rows(1)("OptionType") = "ALL"
            dsXml.Tables(0).Rows(1)("ToDate") = ""
            dsXml.Tables(0).Rows(1)("FromNo") = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            dsXml.Tables(0).Rows(1)("ToNo") = ""

            ' AllowOverride is compared with the string "True". False runs FnBrValidation, and
            ' True sets the status straight to "-1".
            If Not AllowOverride = "True" Then
                strFinalVal = objbr.FnBrValidation(strMnuID, strXMLString, strOPRTN, strUnqID, strLang, False, "", "", "", "", "")
            Else
                strFinalVal(0) = "-1"
            End If

            ' A validation status of "0" returns the validation's own array unchanged. Any other
            ' status replaces it with the parameter load below.
            If strFinalVal(0) = 0 Then

            Else

                strFinalVal(0) = "-1"
                strFinalVal = objReports.FnGetParamByOrder(strUnqID, "VchrLst")
                If strFinalVal(0) = "-1" Then

                    dsprint = objTTDepr.FnXMLToDS(strFinalVal(1), "")
                    ReDim [paramArray](dsprint.Tables(0).Rows.Count - 1)
                    ReDim strParameterField(dsprint.Tables(0).Rows.Count - 1)
                    ReDim strParamTblName(dsprint.Tables(0).Rows.Count - 1)


                    For count = 0 To dsprint.Tables(0).Rows.Count - 1

                        [paramArray](count) = dsprint.Tables(0).Rows(count).Item("ParameterName")
                        strParamTblName(count) = dsprint.Tables(0).Rows(count).Item("ParamTblName")
                        strParameterField(count) = dsprint.Tables(0).Rows(count).Item("ParameterField")
                        strParamSecVal = dsprint.Tables(0).Rows(count).Item("ParamSection")

                        ' Each section decides where a value comes from: "D" reads a table field
                        ' from the voucher XML, "H" reads an entity variable, "X" uses the receipt
                        ' number and "V" uses the stored ParamValue. Any other section leaves only
                        ' the bare parameter name.
                        If strParamSecVal = "D" Then 'Check the section of the Parameter Value in the Detail Tab of the UI 

                            [paramArray](count) = [paramArray](count) & "=" & FnGetFldValues(dsXml, strParamTblName(count), strParameterField(count))

                        ElseIf strParamSecVal = "H" Then 'The parameter may be passed from the Header of the UI. 

                            [paramArray](count) = [paramArray](count) & "=" & objBSyGen.FnRtnEntColValue(ColnEntVar, strParameterField(count))

                        ElseIf strParamSecVal = "X" Then 'Scenario may occur that should build the Value from the Function 

                            [paramArray](count) = [paramArray](count) & "=" & strReceiptNo
                        ElseIf strParamSecVal = "V" Then

                            [paramArray](count) = [paramArray](count) + "=" + dsprint.Tables(0).Rows(count).Item("ParamValue")

                        End If

                    Next

                    ' The connection is closed before ViewReport is called. The Finally block
                    ' closes it again under the same key.
                    objTxn.FuncCloseConnection(strUnqID)
                    strURL = objViewReport.ViewReport(strUnqID, "VchrLst", strUsrID, [paramArray], Nothing, Nothing)

                    strFinalVal(0) = "-1"
                    dsOM.Tables("TBLCONTROLDEF").Rows(0)("URL") = strURL
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " & strReceiptNo, "")
                    strFinalVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                Else

                    strFinalVal(0) = "0"
                    ' If the parameter list cannot be loaded, V002 is reported and the status is
                    ' "0".
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"), "")
                    strFinalVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                End If

            End If

            Return strFinalVal


        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    ''' <summary>
    ''' Returns the named field from the first row of the named table. A blank or whitespace value
    ''' becomes the literal "Null", for example "  " gives "Null". If no table has that name, the
    ''' result is Nothing.
    ''' </summary>
    Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String

        Dim Result As Object
        Dim i As Integer
        Dim strResult As String

        Try

            For i = 0 To Ds.Tables.Count - 1
                If Ds.Tables(i).TableName = TableName Then
                    Result = Ds.Tables(i).Rows(0)(FieldName)
                    If Len(Trim(Result)) = 0 Then Result = "Null"
                    strResult = Result
                    GoTo GetOut
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
GetOut:
        FnGetFldValues = strResult


    End Function
    ''' <summary>
    ''' Fetches a saved record for V or M. The main select is keyed by FASTxnID and BusnDt. V puts
    ''' the detail rows into the grid XML and adds record-status entity values. M loads the pending
    ''' copy from the unauthorized queue through FnChkRtnDS. The final mapping turns queue code "6"
    ''' into P009 and other failures into P019 (V) or V017 (M), unless element 2 is "0".
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        Dim TransID As String
        Dim dtRow As DataRow
        Dim strFASTxnID As String
        Dim strIBTNo As String
        Dim strBusnDt As String

        Try

            Dim strFetchRst() As String = New String(2) {}
            Dim strSecVal() As String = New String(2) {}
            Dim dsItemDet As New DataSet
            With objDAL

                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

                strTxnFlg = "Y"

                If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
                strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")
                strFASTxnID = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
                strBusnDt = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                strSecVal = .FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strFASTxnID, TransID, strBusnDt, "0")
                If strSecVal(0) = "-1" Then

                    If strOPRTN = "V" Then

                        dsItemDet = objTTDepr.FnXMLToDS(strSecVal(1), "")
                        dsItemDet.Tables(0).TableName = "ITEMDET"
                        dsItemDet.Tables(0).Columns.Remove("FASTxnID")
                        dsItemDet.Tables(0).Columns.Remove("BusnDt")
                        dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsItemDet)
                        strScrMVal = strIBTNo & "|" & strFASTxnID & "|" & strBusnDt
                        ' The screen key here is built from the values read back, so the
                        ' record-status lookup addresses the same queue key that a save would use.
                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                        strSecVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                    ElseIf strOPRTN = "M" And strSecVal(0) = "-1" Then

                        strScrMVal = strIBTNo & "|" & strFASTxnID & "|" & strBusnDt
                        ' For M, the copy waiting in the queue takes precedence: it replaces the
                        ' screen whenever the queue fetch returns "-1".
                        strSecVal = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)

                        If strSecVal(0) = "-1" Then

                            strSecVal = FnChkRtnDS(objTTDepr.FnXMLToDS(strSecVal(1), ""), XMLstr)

                        End If

                    Else
                        strSecVal(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", objTTDepr.FNReadResource("V038", strLang, "MSG"), "")
                        strSecVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        strSecVal(2) = "0"
                    End If

                ElseIf strOPRTN = "M" And strSecVal(0) = "0" Then
                    strScrMVal = strIBTNo & "|" & strFASTxnID & "|" & strBusnDt
                    strSecVal = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)

                    If strSecVal(0) = "-1" Then
                        strSecVal = FnChkRtnDS(objTTDepr.FnXMLToDS(strSecVal(1), ""), XMLstr)
                    End If
                End If

                If strSecVal(0) = "-1" Then

                    strFetchRst(0) = strSecVal(0)
                    strFetchRst(1) = strSecVal(1)

                ElseIf strSecVal(0) = "6" Then

                    strFetchRst(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                    strFetchRst(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                ElseIf strSecVal(2) = "0" Then
                    strFetchRst(0) = "0"
                    strFetchRst(1) = strSecVal(1)
                Else
                    strFetchRst(0) = "0"
                    If strOPRTN = "V" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                    End If
                    strFetchRst(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                End If
            End With

            FnFetchDetls = strFetchRst


        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Loads a screen from a draft (G) or an unauthorized-queue record (U) by HDU_PK_ID. H has no
    ''' lookup, so it always ends with Err013. On any failure, including an empty key, the tag's
    ''' error message is appended and element 1 becomes the serialized screen, replacing the
    ''' original XML.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()

        Dim dttHdr As New DataTable(strTNameHdr)
        Dim dttLBCTRL As New DataTable("TBLCONTROL")
        Dim dttLBCTRLDEF As New DataTable("TBLCONTROLDEF")
        Dim dttLBDayTrns As New DataTable("FAS_tDayTrans")

        Dim dsHdrDet As New DataSet

        Dim drHdrRow As DataRow
        Dim drCtrlRow As DataRow
        Dim drLBCtrlDef As DataRow
        Dim drLBDayTrn As DataRow

        Dim StrHdrRst() As String = New String(2) {}
        Dim strSecVal() As String = New String(2) {}


        Dim objHdl As Object
        Try


            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strTxnFlg = "Y"
            ' An empty key skips the lookup. Its "0" status then triggers the tag's error message
            ' below.
            If strKeyID <> "" Then

                Select Case strOPRTN

                    Case "G"
                        strSecVal = objDrafts.FnGetDraft(strUnqID, strKeyID)
                        If strSecVal(0) = "-1" Then
                            strSecVal = FnChkRtnDS(objTTDepr.FnXMLToDS(strSecVal(1), ""), XMLstr, strOPRTN)
                        End If
                    Case "U"
                        strSecVal = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                        If strSecVal(0) = "-1" Then
                            strSecVal = FnChkRtnDS(objTTDepr.FnXMLToDS(strSecVal(1), ""), XMLstr, strOPRTN)
                        End If
                    Case "H"

                End Select
            Else
                strSecVal(0) = "0"
                strSecVal(1) = XMLstr
            End If
            If strSecVal(0) <> "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error", objTTDepr.FNReadResource("Err012", strLang, "MSG"), "")
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error", objTTDepr.FNReadResource("Err013", strLang, "MSG"), "")
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error", objTTDepr.FNReadResource("Err011", strLang, "MSG"), "")
                End If
                strSecVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            End If

            FnFetchHDU = strSecVal

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Makes sure the saved screen has an unauthorized-queue entry under strScrMVal. For MC an
    ''' existing entry is updated; otherwise a new one is inserted. When _ParentMnuId is set and the
    ''' parent has no entry, the parent entry is inserted first with _ParentXML. Any insert failure
    ''' is normalized to "0".
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Dim Rst(2) As String
        Try
            With objUnAuth
                ' FuncInitComp is called on the queue object before any fetch, insert or update.
                .FuncInitComp()
                If Oprtn = "MC" Then
                    Rst = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    ' A fetch result of "0" means no entry exists for this menu and key, so an
                    ' insert is needed instead of an update.
                    If Rst(0) = "0" Then
                        If _ParentMnuId <> "" Then
                            Rst = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If Rst(0) = "0" Then
                                Rst = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                                If Rst(0) = "-1" Then
                                    Rst = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                    If Rst(0) <> "-1" Then
                                        Rst(0) = "0"
                                    End If
                                Else
                                    ' If the parent entry cannot be inserted, this screen's own
                                    ' entry is not inserted either, and the result is "0".
                                    Rst(0) = "0"
                                End If
                            Else
                                Rst = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If Rst(0) <> "-1" Then
                                    Rst(0) = "0"
                                End If
                            End If
                        Else
                            Rst = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If Rst(0) <> "-1" Then
                                Rst(0) = "0"
                            End If
                        End If
                    Else
                        ' The existing entry receives the new XML together with ModBy and ModDt;
                        ' the status is whatever the update returns.
                        Rst = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                    End If
                Else
                    If _ParentMnuId <> "" Then
                        Rst = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If Rst(0) = "0" Then
                            Rst = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                            If Rst(0) = "-1" Then
                                Rst = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If Rst(0) <> "-1" Then
                                    Rst(0) = "0"
                                End If
                            Else
                                Rst(0) = "0"
                            End If
                        Else
                            Rst = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If Rst(0) <> "-1" Then
                                Rst(0) = "0"
                            End If
                        End If
                    Else
                        Rst = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If Rst(0) <> "-1" Then
                            Rst(0) = "0"
                        End If
                    End If
                End If
            End With
            Return Rst
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Saves the whole screen as a draft in its own transaction. An empty HDU_PK_ID inserts a new
    ''' draft; otherwise the existing draft is updated. The method commits on "-1" with P005, rolls
    ''' back with P026, and closes the connection itself.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        Dim strDrftID As String
        Dim Rst(2) As String
        Dim strDraftXML As String

        Try
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            ' The draft XML is serialized straight from the parsed screen, so a draft reloaded by
            ' FnChkRtnDS restores every table.
            strDraftXML = objTTDepr.FnDSToXML(dsOM)

            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""

            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"
            strDrftID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            With objDrafts

                If strDrftID = "" Then
                    Rst = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, strDraftXML, strUsrID, strLogDtTime)
                Else
                    Rst = .FnUpdateDraft(strUnqID, strDrftID, strDispFld, strDraftXML, strUsrID, strLogDtTime)

                End If

            End With

            If Rst(0) = "-1" Then
                'save mode the transaction get commited
                objTxn.FuncCommitTransaction(strUnqID)

                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                Rst(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                Rst(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            objTxn.FuncCloseConnection(strUnqID)

            FnSetDraft = Rst

        Catch ex As Exception
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Replaces dsOM with the screen XML stored in the first column of DS's first row (a draft or
    ''' queue record). The caller's HDU_PK_ID is kept, so a later save updates the same record. If
    ''' DS has no tables or rows, every element stays Nothing, which callers treat as not found.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()

        Dim strScrXML As String
        Dim KeyID As String
        Dim strSecVal() As String = New String(2) {}

        Try
            Dim dsHDU As New DataSet

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            KeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    strScrXML = DS.Tables(0).Rows(0).Item(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(strScrXML, "")
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy
                            dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = KeyID
                            strSecVal(0) = "-1"
                            ' For U the screen key becomes the queue record's ID, and the
                            ' record-status lookup below uses that ID.
                            If strOPRTN = "U" Then strScrMVal = KeyID
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If
                            strSecVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            strSecVal(0) = "0"
                            strSecVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        strSecVal(0) = "0"
                        strSecVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If

            FnChkRtnDS = strSecVal

        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Recreates the TransactionDetails table that FnBuildFASRecs fills with one row per grid line.
    ''' </summary>
    Private Function FnInitDSForFAS()
        Dim dscols As DataColumnCollection
        Try
            DsFas = New DataSet
            DsFas.Tables.Add("TransactionDetails")
            dscols = DsFas.Tables(0).Columns
            dscols.Add("OprtngBrID", Type.GetType("System.String"))
            dscols.Add("VchType", Type.GetType("System.String"))
            dscols.Add("VchNo", Type.GetType("System.String"))
            dscols.Add("PrdID", Type.GetType("System.String"))
            dscols.Add("GLHeadID", Type.GetType("System.String"))
            dscols.Add("AcctID", Type.GetType("System.String"))
            dscols.Add("AcctBrID", Type.GetType("System.String"))
            dscols.Add("ValDt", Type.GetType("System.String"))
            dscols.Add("AvalDt", Type.GetType("System.String"))
            dscols.Add("TxnType", Type.GetType("System.String"))
            dscols.Add("DrAmt", Type.GetType("System.String"))
            dscols.Add("CrAmt", Type.GetType("System.String"))
            dscols.Add("CyID", Type.GetType("System.String"))
            dscols.Add("Narration", Type.GetType("System.String"))
            dscols.Add("InitFrom", Type.GetType("System.String"))
            dscols.Add("IsRvrsl", Type.GetType("System.String"))

            dscols = Nothing
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds one FAS row per grid row with voucher type "JV". Both DrAmt and CrAmt are copied, the
    ''' available date is the business date and the currency is the branch currency. FnInitDSForFAS
    ''' must run first, because rows are addressed by the loop index starting at 0.
    ''' </summary>
    Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim dtrTrnDtls As DataRow

            Dim movNo As Integer

            For movNo = 0 To (dsTranDet.Tables(0).Rows.Count - 1)

                dtrTrnDtls = DsFas.Tables("TransactionDetails").NewRow
                DsFas.Tables("TransactionDetails").Rows.Add(dtrTrnDtls)
                With DsFas.Tables(0).Rows(movNo)
                    .Item("OprtngBrID") = strBrId
                    .Item("VchType") = "JV"
                    .Item("VchNo") = ""
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(movNo).Item("PrdID")
                    .Item("GLHeadID") = dsTranDet.Tables(0).Rows(movNo).Item("GLHeadId")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(movNo).Item("AcctID")
                    .Item("AcctBrID") = dsTranDet.Tables(0).Rows(movNo).Item("BrID")
                    .Item("ValDt") = dsTranDet.Tables(0).Rows(movNo).Item("ValueDt")
                    .Item("AvalDt") = strBusnsDt
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(movNo).Item("TxnType") = "Debit", "D", "C")
                    .Item("DrAmt") = dsTranDet.Tables(0).Rows(movNo).Item("DrAmt")
                    .Item("CrAmt") = dsTranDet.Tables(0).Rows(movNo).Item("CrAmt")
                    .Item("CyID") = strCyId
                    .Item("Narration") = dsTranDet.Tables(0).Rows(movNo).Item("Narration")
                    .Item("InitFrom") = "FAS"
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0)("IsRvrsl")

                End With
            Next movNo

            Return objTTDepr.FnXMLInAttrFrmt(DsFas)

        Catch ex As Exception
            Throw
        End Try

    End Function

    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim paramds As New DataSet
            Dim dsval As New DataSet
            Dim lstrRtr As String
            paramds = objTTDepr.FnXMLToDS(objSeqGen.GetNextValue(strUniqueID, strPurpose, strBrID), "")
            If paramds.Tables.Count > 0 Then
                If paramds.Tables(0).Rows.Count > 0 Then
                    lstrRtr = paramds.Tables(0).Rows(0)("Value")
                    Return lstrRtr
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Advances the sequence. When Changed is anything but "0", the returned Value is used;
    ''' otherwise the current value is kept.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim paramds As New DataSet
            Dim dsval As New DataSet
            Dim ltrRtr As String
            dsval = objTTDepr.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
            If dsval.Tables(0).Rows(0)("Changed") <> "0" Then
                ltrRtr = dsval.Tables(0).Rows(0)("Value")
            Else
                ltrRtr = strCurVal
            End If
            Return ltrRtr
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Reads the next value of a sequence for the branch, then calls SetNextValue with it. If
    ''' Changed is "1", the value returned by that call is used; otherwise the value first read is
    ''' used. An empty first result returns Nothing. The key is the shared strUnqID.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBrID As String)
        Dim CurVal As String
        Dim NxtVal As String
        Dim paramds As New DataSet
        Dim dsnxt As New DataSet
        Try
            paramds = objTTDepr.FnXMLToDS(objSeqGen.GetNextValue(strUnqID, strPurpose, strBrID), "")
            If paramds.Tables.Count > 0 Then
                If paramds.Tables(0).Rows.Count > 0 Then
                    CurVal = paramds.Tables(0).Rows(0)("Value")
                    dsnxt = objTTDepr.FnXMLToDS(objSeqGen.SetNextValue(strUnqID, CurVal, strPurpose, "", strBrID), "")
                    If dsnxt.Tables(0).Rows(0)("Changed") = "1" Then
                        Return dsnxt.Tables(0).Rows(0)("Value")
                    Else
                        Return CurVal
                    End If
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds the column as a string if it is missing, then writes the value into every row of table
    ''' 0. An empty value adds the column but leaves every row unchanged. For example, "APPROVE"
    ''' with "" only creates the column.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim count As Integer
            If Not DSet.Tables(0).Columns.Contains(ItmName) Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            For count = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(count).Item(ItmName) = ItmVal.ToString()
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds a one-row HeaderDetail XML for approval from the menu ID, branch, group ID, business
    ''' date and log user. The dataset name set last, "NewDataSet", is the one that is serialized.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String
        Dim strRst() As String
        Dim dtrDetail As DataRow
        Dim cols As DataColumnCollection
        Dim drtXML As String


        Try

            dsApproval = New DataSet
            strRst = New String(2) {}
            With dsApproval
                .DataSetName = "DETAIL"

                .Tables.Add("Table")
                cols = .Tables(0).Columns
                .Tables(0).TableName = "HeaderDetail"
            End With

            With cols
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

            dtrDetail = dsApproval.Tables(0).NewRow
            dsApproval.Tables(0).Rows.Add(dtrDetail)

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

            Return objTTDepr.FnDSToXML(dsApproval)

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' For N and NC it sets evTASKNAME. strCol1 is never assigned, and Nothing concatenates as "",
    ''' so the value is "HideKeyFlds". The dataset is returned unchanged; only the entity collection
    ''' is altered.
    ''' </summary>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        Dim strMsg, strCol, strCol1 As String

        Try

            strCol = "INT_tMiscTxnDet"


            If strOPRTN = "N" Or strOPRTN = "NC" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", strCol1 & "HideKeyFlds")
            End If

            Return dsOM

        Catch ex As Exception
            Throw

        End Try
    End Function

End Class
