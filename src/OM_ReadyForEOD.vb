' Lets a screen mark a branch's business day ready for end-of-day. It does this only when a set of
' database checks finds nothing outstanding, and otherwise it reports what blocks it. Most entry
' points first parse the request XML into the shared dsOM, ColnEntVar and StrErrMsg fields. They
' then read entity values such as user, menu and operation tag, and serialize the data back into
' slot 1 of a three-slot result array, where slot 0 carries a status such as "-1". FnSetToDB opens
' a connection keyed by strUnqID and stores the branch, frequency and business date in fields. The
' edit operation then passes through FnConfirm to FnExecTasks, which reads those fields, so that
' order of calls matters. The connection is closed in FnSetToDB's Finally block.
Imports System.Data
Imports TTDataAccess.FRW.TTDataAccess

Public Class OM_ReadyForEOD

#Region "Variable Declaration"

    ''' <summary>
    ''' Helper objects are created once per instance and reused by every call, so state they hold
    ''' between calls is shared across requests on the same instance.
    ''' </summary>
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objBL As New WELNONO.FAS.BL.BL_ReadyForEOD
    Dim objDAL As New WELNONO.FAS.DAL.DAL_ReadyForEOD
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft

    ''' <summary>
    ''' Refilled from each request's XML and serialized back into the response; FnInitPage and
    ''' FnRtnListItem replace it with a new DataSet first, so no tables from an earlier request
    ''' remain.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' Filled by FuncGetXMLString and queried by name through FnRtnEntColValue, for example
    ''' "evUsrId" or "evBrId".
    ''' </summary>
    Dim ColnEntVar() As Collection
    ''' <summary>
    ''' Language passed to every FNReadResource lookup in FnExecTasks.
    ''' </summary>
    Dim strLang As String = "en-US"
    Dim strTxnFlg, strKeyID, strScrMVal As String
    Dim strConn As String
    ''' <summary>
    ''' Accumulated message text: each FuncAppendMessage call returns the updated string, and
    ''' FuncSetXMLString embeds it in the reply XML.
    ''' </summary>
    Dim StrErrMsg As String
    Dim XMLSchema, XMLCaption As String
    Dim strBrId As String
    Dim strBrDt As String
    Dim strFreq As String
    ''' <summary>
    ''' strUnqID keys the connection in objTxn and is also passed to every data-access call, so it
    ''' must be set before FnExecTasks runs.
    ''' </summary>
    Dim strBusnsDt, strScrID, strUsrID, strOPRTN, strMnuID, strLogDt, strUnqID As String
    Dim strXML, strLogDtTime As String

    Dim xmlDoc As New Xml.XmlDocument

#End Region

#Region "UI Control properties"

    ''' <summary>
    ''' Schema passed to every FuncGetXMLString call and copied to objBL in FnSetToDB.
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
    ''' Caption copied to objBL in FnSetToDB alongside the schema.
    ''' </summary>
    Public Property ScrXmlCaption() As String

        Get
            Return XMLCaption
        End Get
        Set(ByVal Value As String)
            XMLCaption = Value
        End Set
    End Property

#End Region

#Region "Table functions"

    ''' <summary>
    ''' Parses the request and, for the operation tags that do anything, echoes the parsed data back
    ''' with status "-1". No database call is made here.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try
            ' New String(2) {} gives three slots, indexes 0 to 2, all Nothing until assigned.
            Dim strResult() As String = New String(2) {}
            Dim StrReturnXML(2) As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")

            ' The tag from "evOprtnTag" is compared with objBL.EnumOperation members. Verify,
            ' Authorise and Hold match but set nothing, so their result has all slots Nothing.
            Select Case strOPRTN
                Case objBL.EnumOperation.Normal
                    strResult(0) = "-1"
                    strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Case objBL.EnumOperation.Verify, objBL.EnumOperation.Authorise, objBL.EnumOperation.Hold
                Case objBL.EnumOperation.Reopen, objBL.EnumOperation.Unauthorise
                    strResult(0) = "-1"
                    strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End Select
            Return strResult

        Catch Ex As Exception
            ' A bare Throw rethrows the same exception with its original stack trace.
            Throw


        End Try
    End Function


    ''' <summary>
    ''' Saves the screen. Only the edit operation does work: key fields are validated first, and
    ''' confirmation runs only if that validation returns "-1".
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

        Try
            Dim strResult(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")

            ' The connection key is the plain concatenation of user, menu and date-time, e.g. "U1"
            ' & "M5" & "T9" gives "U1M5T9". The same key is used to open, use and close the
            ' connection.
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)

            ' Reads row 0 of TBLCONTROL, so the parsed XML must contain that table with at least
            ' one row. Otherwise an exception is raised and Finally still closes the connection.
            strBrId = dsOM.Tables("TBLCONTROL").Rows(0).Item("BrId")
            strFreq = dsOM.Tables("TBLCONTROL").Rows(0).Item("Freq")
            strBusnsDt = dsOM.Tables("TBLCONTROL").Rows(0).Item("BusnsDt")

            ' Hands the same schema and caption to the business layer so it parses XMLStr the same
            ' way as this class.
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            Select Case strOPRTN
                Case objBL.EnumOperation.edit

                    strResult = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)

                    ' "-1" means validation passed; any other result is returned unchanged and
                    ' FnConfirm is skipped.
                    If strResult(0) = "-1" Then
                        strResult = FnConfirm(XMLStr, AllowOverride)
                    End If
            End Select

            Return strResult

        Catch Ex As Exception
            Throw


        Finally
            ' Runs on success and on exception, closing the connection opened under strUnqID.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try


        Catch ex As Exception
            ' The transaction is rolled back and closed only when strTxnFlg is "Y"; the exception
            ' is then rethrown either way.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
                objTxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Handles a UI event by parsing the XML and returning it re-serialized with status "-1". Ctrl
    ''' and EventName do not change the result.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try
            Dim strResult(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strResult(0) = "-1"
            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strResult
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Prepares a new page: starts from a fresh DataSet and seeds TBLCONTROL row 0 from the session
    ''' values before returning it.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try
            Dim strResult(2) As String

            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            ' BrId and OprBrID both take "evBrId", so the operating branch starts equal to the
            ' login branch.
            dsOM.Tables("TBLCONTROL").Rows(0).Item("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("TBLCONTROL").Rows(0).Item("BusnsDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

            strResult(0) = "-1"
            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strResult

        Catch Ex As Exception
            Throw
        End Try
    End Function

#End Region


    ''' <summary>
    ''' Returns list items as XML text rather than a result array. The request is parsed only to
    ''' build strUnqID and the branch id.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String) As String

        Try

            Dim EntityColln As New Collection
            Dim BaseCols As New Collection
            Dim BaseColnEntVar(), strListXML As String


            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' The key is built here, but no connection is opened in this method; it is only passed
            ' on to objDALBSy.
            strUnqID = strUsrID & strMnuID & strLogDtTime

            Select Case purpose
                Case "FREQ"


            End Select
            ' dsOM is overwritten with the list data, discarding the parsed request. BaseCols and
            ' EntityColln are passed as new, empty collections.
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, BaseCols, EntityColln)
            strListXML = objTTDepr.FnDSToXML(dsOM)
            Return strListXML


        Catch ex As Exception
            Throw
        End Try
    End Function



#Region "Confirm Form"

    ''' <summary>
    ''' Gates the end-of-day work: FnExecTasks runs only when slot 0 is not "0" and the operation
    ''' tag is "E".
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

        Try
            Dim strResult(2) As String
            Dim strActRemarks, strSenderBnkCode, strReceiverBnkCode As String
            strResult(0) = "-1"



            If Not strResult(0) = "0" Then
                If strOPRTN = "E" Then

                    strResult = FnExecTasks(XMLStr, AllowOverride)

                End If

            End If
            Return strResult

        Catch Ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Runs every end-of-day check for strBrId on strBusnsDt, appends a message for each one that
    ''' finds work outstanding, and updates the branch's EOD status only when the listed checks all
    ''' come back zero.
    ''' </summary>
    Private Function FnExecTasks(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

        Try
            Dim intCtr, intSl, intTotal As Integer
            Dim strOPERATION, strBusnsSts, strRMKS, strBRSTS, strWrkBrId, strHoBrId As String
            Dim strProdCode, strNegAcctMsg As String
            Dim intNegAcctCnt As Integer
            Dim CollKeyFlds(), rowsaff As Integer
            Dim strResult(2), strRes(2) As String
            Dim DsTmp As New DataSet
            Dim drSourceRows As DataRow
            Dim intFieldcnt, intRowscnt As Integer
            Dim intCCDValue As Integer
            Dim dtTmp As DataTable


            ' Reparses XMLStr into dsOM, replacing the data FnSetToDB parsed, so the reply
            ' reflects this request.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            ' These two checks return datasets; the number of rows in their first table is the
            ' count of problem items.
            Dim DsLiqdNegaAcct = objDAL.FunChknegativaccts(strUnqID, strBrId, strBusnsDt)
            Dim DsTxnSts = objDAL.FunChkTxnStatus(strUnqID, strBrId, strBusnsDt)

            If DsLiqdNegaAcct.Tables(0).Rows.Count > 0 Then
                intNegAcctCnt = DsLiqdNegaAcct.Tables(0).Rows.Count
            Else
                intNegAcctCnt = 0
            End If

            Dim intChkTxnStatus As Integer
            If DsTxnSts.Tables(0).Rows.Count > 0 Then
                intChkTxnStatus = DsTxnSts.Tables(0).Rows.Count
            Else
                intChkTxnStatus = 0
            End If

            ' Each of these checks returns a count; any value above zero blocks the status update
            ' below.
            Dim intChkBrCashierStatus = objDAL.FunChkBrCashierStatus(strUnqID, strBrId, strBusnsDt)
            Dim intChkBrVaultStatus = objDAL.FunChkBrVaultStatus(strUnqID, strBrId, strBusnsDt)
            Dim intSAM_sIDHEODValidation = objDAL.Fn_SAM_sIDHEODValidation(strUnqID, strBrId, strBusnsDt)
            Dim intSAM_sChlnPrntIDHEOD = objDAL.Fn_SAM_sChlnPrntIDHEOD(strUnqID, strBrId, strBusnsDt)
            Dim intSAM_sDEPAcctEODValidn = objDAL.Fn_SAM_sDEPAcctEODValidn(strUnqID, strBrId, strBusnsDt)
            Dim intSAM_sDEPDDCVRDValidn = objDAL.Fn_SAM_sDEPDDCVRDValidn(strUnqID, strBrId, strBusnsDt)
            Dim intDEP_sDDCPostEODValdtn = objDAL.Fn_DEP_sDDCPostEODValdtn(strUnqID, strBrId, strBusnsDt)
            Dim intSAM_sChkSundriesAmt = objDAL.Fn_SAM_sChkSundriesAmt(strUnqID, strBrId, strBusnsDt)
            Dim intIIF_IBTTxnStatus = objDAL.FunChkIBTTxnStatus(strUnqID, strBrId, strBusnsDt)
            Dim intFam_DepStatus = objDAL.FunChkFAMDEPStatus(strUnqID, strBrId, strBusnsDt)
            Dim intIIF_WOWCLRStatus = objDAL.FunChkIWOWCLRStatus(strUnqID, strBrId, strBusnsDt)

            ' Also a dataset; its rows name GL heads that are listed in message V574.
            Dim dstPayorderFD = objDAL.FunREM_sChkGLBalPayOrderFD(strUnqID, strBrId, strBusnsDt)

            Dim intPayorderFD As Integer
            If dstPayorderFD.Tables(0).Rows.Count > 0 Then
                intPayorderFD = dstPayorderFD.Tables(0).Rows.Count
            Else
                intPayorderFD = 0
            End If


            If intNegAcctCnt > 0 Then

                ' The P033 message text is the literal prefix joined with the count, e.g. 3
                ' negative accounts gives "Negative balance Account Count is:3".
                strNegAcctMsg = "Negative balance Account Count is:" + intNegAcctCnt.ToString()
                Dim ParamVal As String = objXMLMsg.FnAssgnMsgParam(strNegAcctMsg, objTTDepr.FNReadResource("P033", strLang, "MSG"))
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P033", "PROCESS", strNegAcctMsg, "")


            End If
            If intChkTxnStatus > 0 Then

                Dim ParamVal As String = objXMLMsg.FnAssgnMsgParam(intChkTxnStatus.ToString(), objTTDepr.FNReadResource("V148", strLang, "MSG"))
                ' Adds one line per pending transaction from columns "Inst.GroupID" and "OprName".
                ' VB does not treat "\n" as an escape, so the two characters backslash and n are
                ' inserted as they are.
                For i As Integer = 0 To (intChkTxnStatus - 1)
                    ParamVal = ParamVal + "\n" + "Transcation ID is " + DsTxnSts.Tables(0).Rows(i)("Inst.GroupID") + "|" + DsTxnSts.Tables(0).Rows(i)("OprName")

                Next
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V148", "VALIDATION", ParamVal, "")



            End If
            If intSAM_sIDHEODValidation > 0 Then

                Dim ParamVal As String = objXMLMsg.FnAssgnMsgParam(intSAM_sIDHEODValidation.ToString(), objTTDepr.FNReadResource("V215", strLang, "MSG"))
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V215", "VALIDATION", ParamVal, "")


            End If


            If intSAM_sChlnPrntIDHEOD > 0 Then

                Dim ParamVal As String = objXMLMsg.FnAssgnMsgParam(intSAM_sChlnPrntIDHEOD.ToString(), objTTDepr.FNReadResource("V234", strLang, "MSG"))
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V234", "VALIDATION", ParamVal, "")


            End If

            If intSAM_sDEPAcctEODValidn > 0 Then

                Dim ParamVal As String = objXMLMsg.FnAssgnMsgParam(intSAM_sDEPAcctEODValidn.ToString(), objTTDepr.FNReadResource("V216", strLang, "MSG"))
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V216", "VALIDATION", ParamVal, "")


            End If

            If intSAM_sDEPDDCVRDValidn > 0 Then

                ' V219 carries no count: the raw resource text is appended as the message
                ' parameter.
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V219", "VALIDATION", objTTDepr.FNReadResource("V219", strLang, "MSG"), "")

            End If

            If intChkBrCashierStatus > 0 Then

                Dim ParamVal As String = objXMLMsg.FnAssgnMsgParam(intChkBrCashierStatus.ToString(), objTTDepr.FNReadResource("V146", strLang, "MSG"))
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V146", "VALIDATION", ParamVal, "")

            End If

            If intChkBrVaultStatus > 0 Then

                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V147", "VALIDATION", objTTDepr.FNReadResource("V147", strLang, "MSG"), "")

            End If

            If intDEP_sDDCPostEODValdtn > 0 Then

                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V235", "VALIDATION", objTTDepr.FNReadResource("V235", strLang, "MSG"), "")

            End If

            If intSAM_sChkSundriesAmt > 0 Then

                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V244", "VALIDATION", objTTDepr.FNReadResource("V244", strLang, "MSG"), "")

            End If

            If intIIF_IBTTxnStatus > 0 Then


                Dim ParamVal As String = objXMLMsg.FnAssgnMsgParam(intIIF_IBTTxnStatus.ToString(), objTTDepr.FNReadResource("V300", strLang, "MSG"))
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V300", "VALIDATION", ParamVal, "")

            End If

            If intFam_DepStatus > 0 Then

                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V403", "VALIDATION", objTTDepr.FNReadResource("V403", strLang, "MSG"), "")

            End If

            If intIIF_WOWCLRStatus > 0 Then

                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V569", "VALIDATION", objTTDepr.FNReadResource("V569", strLang, "MSG"), "")

            End If

            If intPayorderFD > 0 Then

                ' The count parameter is a single space; the GL heads are then appended one per
                ' line as "GLHeadID -- HeadName".
                Dim ParamVal As String = objXMLMsg.FnAssgnMsgParam(" ", objTTDepr.FNReadResource("V574", strLang, "MSG"))
                For i As Integer = 0 To (intPayorderFD - 1)
                    ParamVal = ParamVal + "\n" + dstPayorderFD.Tables(0).Rows(i)("GLHeadID") + " -- " + dstPayorderFD.Tables(0).Rows(i)("HeadName")
                Next

                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V574", "VALIDATION", ParamVal, "")

            End If

            ' And does not short-circuit, so every comparison is evaluated. intPayorderFD is not
            ' part of this condition, so pay-order findings only produce a message and do not
            ' block the update.
            If intChkTxnStatus = 0 And intChkBrCashierStatus = 0 And intChkBrVaultStatus = 0 And intSAM_sIDHEODValidation = 0 And intSAM_sDEPAcctEODValidn = 0 And intSAM_sDEPDDCVRDValidn = 0 And intDEP_sDDCPostEODValdtn = 0 And intSAM_sChkSundriesAmt = 0 And intSAM_sChlnPrntIDHEOD = 0 And intIIF_IBTTxnStatus = 0 And intFam_DepStatus = 0 And intIIF_WOWCLRStatus = 0 And intNegAcctCnt = 0 Then

                If intCCDValue > 0 Then
                    Dim ParamVal As String = objXMLMsg.FnAssgnMsgParam(intCCDValue.ToString(), objTTDepr.FNReadResource("P033", strLang, "MSG"))

                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P033", "PROCESS", ParamVal, "")
                End If

                ' Sets the branch EOD status to "Y" for the business date and frequency, recording
                ' user and log date; the returned array replaces strResult.
                strResult = objDAL.FunUpdateBrEODStatus(strUnqID, strBrId, strBusnsDt, strFreq, "Y", strUsrID, strLogDt)

                ' "-1" is taken as success, and message P034 is added with the branch id as its
                ' parameter.
                If strResult(0) = "-1" Then
                    Dim ParamVal As String = objXMLMsg.FnAssgnMsgParam(strBrId, objTTDepr.FNReadResource("P034", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P034", "PROCESS", ParamVal, "")
                End If


            End If

            ' When any listed check was non-zero, slot 0 was never assigned in this method and
            ' remains Nothing; the messages travel back in slot 1.
            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Return strResult

        Catch ex As Exception
            Throw

        End Try

    End Function

#End Region

End Class
