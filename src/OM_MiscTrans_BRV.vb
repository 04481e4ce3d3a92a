''' <summary>
''' Serves one screen whose data arrives as an XML string, and exposes entry points to load, save,
''' delete, print, draft and initialise records. Each entry point parses the XML into dsOM and the
''' entity collection ColnEntVar, then reads session values into fields. It opens a connection under
''' a key built from user, menu and timestamp, and branches on the operation tag. Each returns a
''' String array: element 0 is "-1" for success or "0" for failure, and element 1 holds the
''' re-serialised screen XML with any messages. Saves run FnInitializesDS, FnBuildMiscTxnHdrDS,
''' FnBuildMiscTxnDetDS and FnBuildHdrDS in that order, because each later builder reads fields and
''' rows the earlier ones filled. The per-call state lives in private fields, so two calls running
''' at once on one instance overwrite each other's values.
''' </summary>
Public Class OM_MiscTrans_BRV

#Region " Data Dictionary "

    ''' <summary>
    ''' Collaborators are created once per instance and reused by every call. objTxn holds
    ''' connections and transactions under the strUnqID string, so begin, commit, rollback and close
    ''' must all pass the key that opened the connection.
    ''' </summary>
    Private objAdds As New DAL_Address
    Private objBSyGen As New WELNONO.WelnoNogen.clsWelnoNogen
    Private objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
    Private objBL As New FAS.BL.BL_MiscTrans_BRV
    Private objDAL As New FAS.DAL.DAL_MiscTrans_BRV
    Private objILP As New clsInstLdgrPosting
    Private objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objXMLMsg As New WELNONOFrw.FRW.TTXMLMessage.clsXMLMessage
    Private objBConfg As New WELNONOFrw.FRW.cbs_config.cbs_config
    Private objSeqGen As New WELNONOFrw.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private objUnAuth As New WELNONOFrw.FRW.TTUnAuthorized.TTUnAuthorized
    Private objTTDepr As New WELNONOFRW.FRW.TTDeveloper.strManip
    Private objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Private objbr As New WELNONO.BRValidation.ClsBRValidation
    Private objViewReport As New WELNONO.OM_Reports.Report
    Private objReports As New WELNONO.DAL_Reports.DAL_Report

    ''' <summary>
    ''' Passed to FuncGetXMLString at the start of nearly every method and read afterwards as the
    ''' parsed screen data. The tables read from it are INT_tMiscTxnHdr, INT_tMiscTxnDet, TBLCONTROL
    ''' and TBLCONTROLDEF, each at row 0. FnChkRtnDS replaces it with a copy of a stored screen
    ''' dataset.
    ''' </summary>
    Private dsOM As DataSet  'Only This dataset should be used throughout the function
    ''' <summary>
    ''' Entity variables such as evUsrId and evOprtnTag are read with FnRtnEntColValue and changed
    ''' with FnChngEntColValues. FuncSetXMLString serialises them back together with dsOM, so
    ''' changes made here reach the caller.
    ''' </summary>
    Private ColnEntVar() As Collection
    Private ColnEntVar1() As Collection
    ''' <summary>
    ''' The key for reading message texts with FNReadResource. Only Fnprint overwrites it, from
    ''' evUsrBrwLang, and later calls on the same instance keep the language it set.
    ''' </summary>
    Private strLang As String = "en-US"
    ''' <summary>
    ''' Set to "Y" once a save or draft has begun a transaction. The Catch blocks of FnSetMiscTran
    ''' and FnSetDraft roll back only when it is "Y", so they never roll back a transaction that was
    ''' never begun.
    ''' </summary>
    Private strTxnFlg As String
    Private strKeyID, strConn, StrErrMsg, XMLSchema, strMsgs As String
    Private strScrID, strUsrID, strOPRTN, strMnuID, strOptnTypeID, strLogDt, strLogDtTime, strUnqID As String
    ''' <summary>
    ''' strTNameHdr is set to "INT_tMiscTxnHdr" by the entry points that open connections. The
    ''' private helpers read it to reach the header table, so they depend on one of those entry
    ''' points having run first in the same call.
    ''' </summary>
    Private strTNameHdr, strTNameDet As String
    Private strBrId, strOprBrID, strDispFld, strCyId As String
    Private DsFas As New DataSet
    Private strXML As String
    Private XMLCaption As String
    Private xmlDoc As New Xml.XmlDocument
    Private strTxnId As String
    Private StrVchId As String
    ''' <summary>
    ''' The group identifier of the transaction being saved. FnBuildMiscTxnHdrDS sets it: for new
    ''' records it is a fresh value from the IGRP sequence, and for other operations it is the
    ''' existing FASTxnID. FnBuildHdrDS, FnBuildDelXMl, FnSetMiscTran and FnRtnXMLForApprvl read it
    ''' afterwards.
    ''' </summary>
    Private strIGrp As String
    Private strBusnsDt As String
    ''' <summary>
    ''' Scratch ledger tables that hold one header row and one detail row at a time. FnBuildHdrDS
    ''' and FnBuildDelXMl fill a pair, serialise it and remove both rows before the next grid line.
    ''' </summary>
    Private dsOwnHdr, dsOwnDet As DataSet
    ''' <summary>
    ''' Builder datasets recreated by FnInitializesDS and the FAS init methods before each save.
    ''' FnBuildHdrDS reads dsMiscDet rows by the same index as grid rows, so dsMiscDet must be
    ''' filled first.
    ''' </summary>
    Private dsMiscHdr, dsMiscDet, dsFasDet, dsApproval As DataSet
    ''' <summary>
    ''' The highest TxnInsGrpSlNo found in the current and deleted grid rows before any new serials
    ''' are handed out. FnBuildMiscTxnDetDS sets it and FnBuildHdrDS starts its own numbering from
    ''' it.
    ''' </summary>
    Private intFinVal As Integer
    ''' <summary>
    ''' The record key used with the unauthorized queue and drafts, in the form
    ''' IBTNo|FASTxnID|BusnDt. For example, IBTNo "0", FASTxnID "57" and business date B give
    ''' "0|57|B".
    ''' </summary>
    Private strScrMVal As String = ""
#End Region

#Region " Public Properties "

    ''' <summary>
    ''' The schema string passed to every FuncGetXMLString call. The entry points also copy it to
    ''' objBL before validating.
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
    ''' A caption string that entry points copy to objBL, and FnSetMiscTran copies to objILP, before
    ''' calling them.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return XMLCaption
        End Get
        Set(ByVal value As String)
            XMLCaption = value
        End Set
    End Property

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
    ''' <summary>
    ''' When non-empty, FnSetUnAuthorize also files a pending entry under this parent menu, using
    ''' ParentXML, before it files the screen's own entry.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property

    Private _ParentXML As String
    ''' <summary>
    ''' The XML stored with the parent-menu pending entry that FnSetUnAuthorize inserts when
    ''' ParentMnuId is set.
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

#Region " Public Functions "

    ''' <summary>
    ''' Loads data for display. Tag "N" prepares a new entry from default GL-head values and, when
    ''' an IBTNo is present, from a lookup of that number. Tags V, M, H, G and U go through FnView.
    ''' On success the result is re-parsed and, for tags other than N, record status values are
    ''' added to the entity collection.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strBusnDt As String
            Dim strIBTNo As String
            ' Each array is declared with upper bound 2, so it has three elements, indexes 0 to 2.
            ' Element 0 carries the status, element 1 the XML and element 2 an extra code.
            Dim strGLHeadRes(2), ArrRtn(2), strDALRes(2) As String

            FnFetchFrmDB = New String(2) {}
            Dim dsTransDefault As New DataSet
            ' Fills dsOM and ColnEntVar from the request. Every later read in this method depends
            ' on this parse.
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
            ' The connection key, and also the key the helpers and DAL calls use. For example,
            ' user "U1", menu "M9" and time "T" give "U1M9T". Every entry point builds it the same
            ' way, so helpers called later reach the same open connection.
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            ' The Finally block closes this connection, including when an exception propagates.
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' A blank IBTNo is normalised to "0". The "not 0" test below and the strScrMVal keys
            ' built elsewhere then always see a concrete value.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If
            ' A tag not listed matches no case, so ArrRtn keeps Nothing in each element and is
            ' returned unchanged.
            Select Case strOPRTN
                Case "N"
                    ' A new entry starts with FASTxnID "0". The task name HideKeyFlds is written
                    ' into the entity values for the page.
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = "0"
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds")
                    ' The control row's DrAmt is seeded from the header's InstrAmt.
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("DrAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("InstrAmt")
                    ' When the lookup returns "-1", element 1 holds XML of a default detail row
                    ' for the menu. Its first row fills TxnType, PrdID, GlHeadID, AcctID and
                    ' OptnTypeID of the screen's first detail row. The source column is named
                    ' OptiontypeId.
                    strGLHeadRes = objDAL.FnGetGLHead_BVP(strUnqID, strMnuID)
                    If strGLHeadRes(0) = "-1" Then
                        dsTransDefault = objTTDepr.FnXMLToDS(strGLHeadRes(1), "")
                        dsTransDefault.Tables.Item(0).TableName = "ITEMDET"
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnType") = dsTransDefault.Tables("ITEMDET").Rows(0).Item("TxnType")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("PrdID") = dsTransDefault.Tables("ITEMDET").Rows(0).Item("PrdID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("GlHeadID") = dsTransDefault.Tables("ITEMDET").Rows(0).Item("GlHeadID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("AcctID") = dsTransDefault.Tables("ITEMDET").Rows(0).Item("AcctID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("OptnTypeID") = dsTransDefault.Tables("ITEMDET").Rows(0).Item("OptiontypeId")
                        ArrRtn(0) = "-1"
                        ArrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        ' The status set in this branch is replaced in both branches of the IBTNo
                        ' test below. A failed GL-head lookup therefore only means the detail row
                        ' keeps its incoming values.
                        ArrRtn(0) = "0"
                        ArrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                    ' A non-zero IBTNo first passes key-field validation. If validation fails, its
                    ' array is returned unchanged, because the final block acts only on "-1".
                    If dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") <> "0" Then
                        ArrRtn = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                        If ArrRtn(0) = "-1" Then
                            strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                            strBusnDt = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                            With objDAL
                                ' Loads the detail lines for this IBTNo and business date.
                                ' FASTxnID and BusnDt are removed from the rows before they are
                                ' stored as attribute-format XML in TranDet_GrdXml, which the grid
                                ' reads.
                                strDALRes = .FnIBTMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strIBTNo, strBusnDt)
                                If strDALRes(0) = "-1" Then
                                    dsTransDefault = objTTDepr.FnXMLToDS(strDALRes(1), "")
                                    dsTransDefault.Tables.Item(0).TableName = "ITEMDET"
                                    dsTransDefault.Tables.Item(0).Columns.Remove("FASTxnID")
                                    dsTransDefault.Tables.Item(0).Columns.Remove("BusnDt")
                                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsTransDefault)
                                    ArrRtn(0) = "-1"
                                    ArrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                Else
                                    ArrRtn(0) = "0"
                                    ArrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                End If
                            End With
                        End If
                    Else
                        ArrRtn(0) = "-1"
                        ArrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                ' These tags load an existing record, draft or pending entry; FnView chooses
                ' which.
                Case "V", "M", "H", "G", "U"
                    ArrRtn = FnView(XMLStr)
            End Select
            ' On success the returned XML is parsed again, so dsOM and ColnEntVar describe the
            ' loaded record before the status values are added.
            If ArrRtn(0) = "-1" Then
                objXMLMsg.FuncGetXMLString(ArrRtn(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                If strOPRTN <> "N" Then
                    Dim replRecStatDS As New DataSet
                    ' Reads SendToEdit, LstModBy and LstModDt for the record's FASTxnID and copies
                    ' them into the entity values evRecModifiedStatus, evModifiedBy and
                    ' evModifiedDate. A failed lookup leaves those values as they were.
                    strDALRes = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strBrId, strBusnsDt)
                    If strDALRes(0) = "-1" Then
                        replRecStatDS = objTTDepr.FnXMLToDS(strDALRes(1), "")
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", replRecStatDS.Tables(0).Rows(0).Item("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", replRecStatDS.Tables(0).Rows(0).Item("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", replRecStatDS.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                End If
                ArrRtn(0) = "-1"
                ArrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return ArrRtn
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Shares the preamble of FnSetToDB. For tags NC, MC, A, GC and R it does not save: it returns
    ''' the value from FnFetchASLSRefNo in element 0 and the FASTxnID in element 1. Draft and print
    ''' tags are handled as in FnSetToDB.
    ''' </summary>
    Public Function FnLSASMSG(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strErr(2) As String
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
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If
            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    ' Element 0 holds whatever FnFetchASLSRefNo returns rather than a "-1" or "0"
                    ' status, so callers must read it as a value.
                    strErr(0) = objDAL.FnFetchASLSRefNo(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString, strOprBrID, strBusnsDt)
                    strErr(1) = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString
                Case "NF", "GF"
                    strErr = FnSetDraft(XMLStr)
                Case "P"
                    strErr = Fnprint(XMLStr, AllowOverride)
            End Select
            Return strErr
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' The main save entry point. Tags NC, MC, A, GC and R go through FnConfirm, NF and GF save a
    ''' draft, and P prints. Other tags return an array with Nothing in each element.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strErr(2) As String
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
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If
            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    strErr = FnConfirm(XMLStr, AllowOverride)
                Case "NF", "GF"
                    strErr = FnSetDraft(XMLStr)
                Case "P"
                    strErr = Fnprint(XMLStr, AllowOverride)
            End Select
            Return strErr
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Deletes a record inside one ReadCommitted transaction, so the queue, master and ledger
    ''' deletions commit or roll back together. Only the tag "D" does any work.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strErr(2) As String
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
            ' The transaction begins before any check runs, so every DAL call below takes part in
            ' it.
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' Builds the IBTNo|FASTxnID|BusnDt key that identifies this record's pending entries
            ' in the unauthorized queue.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""
            Select Case strOPRTN
                Case "D"
                    ' If the record passes the approved check, its pending entries, master rows
                    ' and ledger entries are all removed. Ledger entries are deleted only in this
                    ' branch.
                    strErr(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
                    If strErr(0) = "-1" Then
                        strErr = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If strErr(0) = "-1" Then
                            strErr = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                            If strErr(0) = "-1" Then
                                ' Deletes the ledger entries for this FASTxnID, passing an empty
                                ' string and "Y" as the last two arguments.
                                strErr = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), "", "Y")
                                If strErr(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                    strErr(1) = StrErrMsg
                                Else
                                    ' On a ledger failure the callee's message becomes the
                                    ' message, and the status is forced to "0" so the transaction
                                    ' rolls back below.
                                    StrErrMsg = strErr(1)
                                    strErr(0) = "0"
                                End If
                            End If
                        End If
                    Else
                        ' Records that fail the approved check are deleted only if
                        ' FnMiscTxnSendToEditChk returns "-1". In that case the pending entries
                        ' and the master rows are removed, and the ledger is left alone.
                        strErr(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
                        If strErr(0) = "-1" Then
                            strErr = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If strErr(0) = "-1" Then
                                strErr = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                                If strErr(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                Else
                                    StrErrMsg = strErr(1)
                                    strErr(0) = "0"
                                End If
                            End If
                        Else
                            ' A record that passes neither check gets message V099. strErr(0)
                            ' keeps the non "-1" value from the send-to-edit check, which makes
                            ' the transaction roll back.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"), "")
                        End If
                    End If
                    ' "-1" is the only status that commits; any other value, including Nothing,
                    ' rolls back.
                    If strErr(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
            End Select
            ' Element 1 always carries the screen XML with the messages gathered, whether the
            ' delete committed or rolled back.
            strErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strErr
        Catch ex As Exception
            ' Rolls back before rethrowing, so a failure partway through does not leave part of
            ' the deletion in place.
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Every control and event name gets the same handling. It reads the operation tag, applies
    ''' FnSetTaskGrp and returns the XML with status "-1". No connection is opened.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim ArrAdds(2), ArrRtn(2) As String
            Dim strTemp, strTemp2 As String
            Dim resDsDS As New DataSet
            ArrRtn(0) = "-1"
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            dsOM = FnSetTaskGrp(dsOM)
            ArrRtn(0) = "-1"
            ArrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return ArrRtn
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Seeds a blank page from session values. Branch and currency go into the first detail row,
    ''' business date into both header BusnDt and detail ValueDt, and the operating branch into
    ''' TBLCONTROL. It makes no database calls.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim ArrRtn(2) As String
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("ValueDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            ArrRtn(0) = "-1"
            ArrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return ArrRtn
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns list items for a purpose code as dataset XML. The TSKTY and CY cases contain no
    ''' statements, so every purpose reaches the same lookup with two empty collections. No
    ''' connection is opened here.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Try
            Dim coly As New Collection
            Dim colx As New Collection
            dsOM = New Data.DataSet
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
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, colx, coly)
            Return objTTDepr.FnDSToXML(dsOM)
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region " Private Functions "

    ''' <summary>
    ''' Runs record validation only for NC, MC and GC; for A and R strErr(0) stays "-1". A
    ''' validation result of "0" is returned as it is. Any other result lets the save go ahead
    ''' through FnSetMiscTran.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strErr(2) As String
            strErr(0) = "-1"
            If (strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC") Then strErr = objBL.FnRecordValdtion(strUnqID, XMLStr)
            If Not strErr(0) = "0" Then
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Or strOPRTN = "A" Or strOPRTN = "R" Then strErr = FnSetMiscTran(XMLStr, AllowOverride)
            End If
            Return strErr
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Performs a save in one transaction. It stamps status fields on a header copy, then builds
    ''' FAS, header, detail and ledger XML when approval is automatic or explicit. It then runs the
    ''' insert, modify, reject or approve path, files a pending approval entry where one is
    ''' required, and commits or rolls back. The result array is built fresh as strErr1.
    ''' </summary>
    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean)
        Dim dsTranDet, dsTranMst As DataSet
        Dim strApprvChk() As String
        Dim strDelXml, strLdgrDelXML, strMiscDet, strMiscHdr, strLdgrXML As String
        Dim strErr() As String
        Dim strMsgCode As String
        Dim strErr1() As String
        Dim strFasDet, strFasHdr As String
        Try
            ' Starts as "N" so that an exception thrown before the transaction begins does not
            ' trigger a rollback.
            strTxnFlg = "N"
            dsTranMst = New DataSet
            dsTranDet = New DataSet
            strErr = New String(2) {}
            strErr1 = New String(2) {}
            strApprvChk = New String(2) {}
            strFasHdr = ""
            strFasDet = ""
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The draft key from TBLCONTROLDEF. The GC path uses it to delete the draft once the
            ' record has been saved.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strTxnId = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            StrVchId = ""
            ' Built from the screen's current FASTxnID. For NC and GC it is rebuilt after the
            ' insert, once the new group ID is known.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")

            strDispFld = ""
            ' dsTranMst is the header copy with the detail, control and task tables removed. The
            ' builders read dsTranMst.Tables(0).Rows(0) as the header, which depends on the header
            ' being the first table left after these removals.
            dsTranMst = dsOM.Copy
            ' One row per debit or credit line, parsed from the grid XML held in TranDet_GrdXml.
            dsTranDet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml"), "")
            dsTranMst.Tables.Remove("INT_tMiscTxnDet")
            dsTranMst.Tables.Remove("TBLCONTROLDEF")
            dsTranMst.Tables.Remove("TBLCONTROL")
            dsTranMst.Tables.Remove("TBLOMTASK")

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' For new records the approval check decides the path. A result of "0"
                ' auto-approves: approval stamps are set and the FAS XML is built now, so posting
                ' happens in this save. Any other result marks the record as sent to edit.
                strApprvChk = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strApprvChk(0) = "0" Then
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                    FnAssignToDS(dsTranMst, "APPROVE", "Y")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")
                    ' FnInitDSForFAS must come before FnBuildFASRecs, which appends rows to DsFas.
                    ' Likewise FnInitFASDS must come before FnBuildFASDet, which writes into row
                    ' 0.
                    FnInitDSForFAS()
                    strFasHdr = FnBuildFASRecs(dsTranMst, dsTranDet)
                    FnInitFASDS()
                    strFasDet = FnBuildFASDet(dsTranMst, dsTranDet)
                Else
                    ' FnAssignToDS writes nothing for an empty value, so these two calls only
                    ' ensure the columns exist. Any values already present in the header stay.
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsTranMst, "APPROVE", "N")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")
                End If
                FnAssignToDS(dsTranMst, "CRTDBY", strUsrID)
                FnAssignToDS(dsTranMst, "CRTDDT", strLogDtTime)
            ElseIf strOPRTN = "MC" Then
                ' A modification records who made it and when, then puts the record back to
                ' pending with SendToEdit "Y".
                FnAssignToDS(dsTranMst, "LSTMODBY", strUsrID)
                FnAssignToDS(dsTranMst, "LSTMODDT", strLogDtTime)
                FnAssignToDS(dsTranMst, "APPROVE", "N")
                FnAssignToDS(dsTranMst, "REJECT", "N")
                FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")
            ElseIf strOPRTN = "A" Then
                ' An approval stamps the approving user and time and builds the FAS XML for
                ' posting.
                FnAssignToDS(dsTranMst, "APPROVE", "Y")
                FnAssignToDS(dsTranMst, "REJECT", "N")
                FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")
                FnAssignToDS(dsTranMst, "LSTAPPRVDBY", strUsrID)
                FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                FnInitDSForFAS()
                strFasHdr = FnBuildFASRecs(dsTranMst, dsTranDet)
                FnInitFASDS()
                strFasDet = FnBuildFASDet(dsTranMst, dsTranDet)
            End If
            ' The four builders must run in this order. The header builder sets strIGrp. The
            ' detail builder assigns TxnIDs and serials and sets intFinVal. The ledger builder
            ' reads dsMiscDet rows and intFinVal. Reinitialising first keeps rows from an earlier
            ' call out of the tables.
            FnInitializesDS()
            strMiscHdr = FnBuildMiscTxnHdrDS(dsTranMst, dsTranDet)
            strMiscDet = FnBuildMiscTxnDetDS(dsTranMst, dsTranDet)
            strLdgrXML = FnBuildHdrDS(dsTranMst, dsTranDet)

            If strOPRTN = "NC" Or strOPRTN = "GC" Then 'AddNew Mode
                ' The transaction begins only here, after the builders and their sequence lookups
                ' have run.
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                strErr = objDAL.FnInsertMiscTran(strUnqID, strMiscHdr, strMiscDet, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)
                If strErr(0) = "-1" Then
                    ' After a successful insert, strIGrp becomes the record's FASTxnID and part of
                    ' the queue key.
                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & strIGrp & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = strIGrp
                    ' Grid rows are marked "U" in the stored grid XML, so a later save from this
                    ' screen treats them as existing lines.
                    FnAssignToDS(dsTranDet, "GrdRecStatus", "U")
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    StrErrMsg = strErr(1)
                    ' Builds message P023 with strIGrp as its parameter, so the user sees the new
                    ' identifier.
                    strMsgs = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs, "")
                    objILP.ScrXmlCaption = XMLCaption
                    ' Posts ledger entries with source code "MT". When the record is pending,
                    ' strFasHdr and strFasDet are empty strings because no FAS XML was built.
                    strErr = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFasHdr, strFasDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    If strOPRTN = "GC" And strErr(0) = "-1" Then
                        ' A save that started from a draft deletes that draft within the same
                        ' transaction. If the delete fails, P027 is appended and the "0" status
                        ' makes the whole save roll back.
                        strErr = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        If strErr(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                        Else
                            strErr(1) = StrErrMsg
                        End If
                    Else
                        If Not strErr(0) = "-1" Then StrErrMsg = strErr(1)
                    End If
                Else
                    StrErrMsg = strErr(1)
                End If
            ElseIf strOPRTN = "MC" Then
                ' TranDet_DelRows holds row fragments of lines removed from the grid. They are
                ' wrapped in a NewDataSet root so they parse as a dataset. From them the ledger
                ' delete XML is built, and it is passed to the posting call alongside the new
                ' entries.
                If dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") = "" Then
                    strDelXml = ""
                    strLdgrDelXML = ""
                Else
                    strDelXml = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") & "</NewDataSet>"
                    strLdgrDelXML = FnBuildDelXMl(dsTranMst, objTTDepr.FnXMLToDS(strDelXml, ""))
                End If
                ' Unlike in FnBuildMiscTxnDetDS, this test compares the raw value with "" without
                ' Trim.
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ' Saves header and detail changes, with strDelXml naming the detail rows to
                ' remove.
                strErr = objDAL.FnModifyMiscTran(strUnqID, strMiscHdr, strMiscDet, strDelXml, strMnuID, strOPRTN, strLang, Xmlstr)
                If strErr(0) = "-1" Then
                    StrErrMsg = strErr(1)
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    objILP.ScrXmlCaption = XMLCaption
                    strErr = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, strLdgrDelXML, strFasHdr, strFasDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    If strErr(0) <> "-1" Then StrErrMsg = strErr(1)
                Else
                    StrErrMsg = strErr(1)
                End If
            ElseIf strOPRTN = "R" Then
                ' Marks the pending entry rejected, then records the rejection in the misc
                ' transaction tables. If FnReject fails, strErr still holds Nothing in element 0,
                ' which is not "-1", so the transaction rolls back.
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                strErr1 = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If strErr1(0) = "-1" Then
                    strErr = objDAL.FnRejectMiscTran(strUnqID, strMiscHdr, strMiscDet, "", strMnuID, strOPRTN, strLang, Xmlstr)
                    StrErrMsg = strErr(1)
                End If
            ElseIf strOPRTN = "A" Then
                strMsgs = ""
                strDelXml = ""
                With objUnAuth
                    objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    strTxnFlg = "Y"
                    ' FnApprove's code picks the path. "1" proceeds with approval and posting. "2"
                    ' appends message P014 and counts as success. "3", "4" and "5" append P007,
                    ' V040 or P008 and leave a status that rolls back.
                    strErr = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)
                    If strErr(0) = "1" Then
                        strErr = objDAL.FnApproveMiscTran(strUnqID, strMiscHdr, strMiscDet, strDelXml, strMnuID, strOPRTN, strLang, Xmlstr)
                        If strErr(0) = "-1" Then
                            StrErrMsg = strErr(1)
                            objILP.ScrXmlCaption = XMLCaption
                            strErr = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFasHdr, strFasDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                        End If
                        If strErr(0) = "-1" Then
                            strMsgs = ""
                            ' A non "0" third element from the posting call is turned into a P042
                            ' message that carries that value.
                            If Not strErr(2) = "0" Then strMsgs = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strErr(2).ToString, objTTDepr.FNReadResource("P042", strLang, "MSG"))
                            ' Once approval and posting succeed, the pending entry is removed.
                            ' Success appends P003; failure appends E002 and leaves a non "-1"
                            ' status, which rolls everything back.
                            strErr = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                            If strErr(0) = "-1" Then
                                strMsgCode = "P003"
                            Else
                                strMsgCode = "E002"
                            End If
                        Else
                            StrErrMsg = strErr(1)
                        End If
                    ElseIf strErr(0) = "2" Then
                        strMsgCode = "P014"
                        strErr(0) = "-1"
                    ElseIf strErr(0) = "3" Then
                        strMsgCode = "P007"
                    ElseIf strErr(0) = "4" Then
                        strMsgCode = "V040"
                    ElseIf strErr(0) = "5" Then
                        strMsgCode = "P008"
                    End If
                End With
                ' strMsgCode starts as Nothing, which VB compares as equal to "", so no message is
                ' appended when no case has set a code.
                If strMsgCode <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgCode, "PROCESS", objTTDepr.FNReadResource(strMsgCode, strLang, "MSG"), "")
                    If strMsgs <> "" Then StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                End If
            End If
            ' After a successful new, draft-based or modified save, the approval check runs again.
            ' "-1" files the full screen XML in the unauthorized queue. Any other result is
            ' treated as success, matching the auto-approve path taken when the check returned
            ' "0".
            If strErr(0) = "-1" And (strOPRTN = "NC" Or strOPRTN = "GC" Or strOPRTN = "MC") Then
                strErr = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strErr(0) = "-1" Then
                    strErr = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)
                    ' A failure to file the pending entry appends E002, and its "0" status rolls
                    ' back the whole save.
                    If strErr(0) = "0" Then StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                Else
                    strErr(0) = "-1"
                End If
            End If
            ' Commit or rollback depends only on element 0 of the last result assigned to strErr.
            If strErr(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                strErr1(0) = "-1"
                strErr1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                strErr1(0) = "0"
                strErr1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strErr1
        Catch ex As Exception
            ' Rolls back only when a transaction was begun, then rethrows.
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the single-row header XML (NewDataSet/MiscTxnHdr) and sets strIGrp, which every later
    ''' builder reads. Status and stamp columns are copied from the header copy according to the
    ''' operation.
    ''' </summary>
    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim drMiscHdr As DataRow
            Dim FasTxnid, dsKeyDet As New DataSet
            drMiscHdr = dsMiscHdr.Tables("MiscTxnHdr").NewRow()
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(drMiscHdr)
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strTxnId = ""
                ' A new record draws a fresh group ID from the IGRP sequence for the branch. MC, A
                ' and R reuse the existing FASTxnID instead.
                strIGrp = FnSetAutoNum("IGRP", strBrId)
            ElseIf strOPRTN = "MC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                dsKeyDet = objDAL.FnFetchKeyDet(strUnqID, dsTranMst.Tables(0).Rows(0).Item("FASTxnID"))
                strTxnId = ""
                strIGrp = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
            End If
            With dsMiscHdr.Tables(0).Rows(0)
                .Item("OprBrID") = strBrId
                .Item("IBTNo") = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                .Item("InsGrpID") = strIGrp
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")
                .Item("JVNo") = ""
                ' FASTxnID and InsGrpID both carry strIGrp, so the header row and the ledger rows
                ' share one identifier.
                .Item("FASTxnID") = strIGrp
                .Item("TxnID") = ""

                If strOPRTN = "NC" Or strOPRTN = "GC" Then
                    .Item("Approve") = dsTranMst.Tables(0).Rows(0).Item("Approve")
                    .Item("Reject") = dsTranMst.Tables(0).Rows(0).Item("Reject")
                    .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0).Item("SendToEdit")
                    .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0).Item("CrtdDt")
                    .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0).Item("CrtdBy")
                    .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdDt")
                    .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdBy")
                    ' GrdRecStatus is "I" for a new header and "U" for a modified one. A and R set
                    ' no GrdRecStatus, and R sets only Reject to "Y".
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
            ' The dataset and table names set here appear as elements in the attribute-format XML
            ' passed to the DAL.
            dsMiscHdr.DataSetName = "NewDataSet"
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            Dim strMiscHdr As String = objTTDepr.FnXMLInAttrFrmt(dsMiscHdr)
            Return strMiscHdr
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds one output row per grid line. It assigns missing TxnInsGrpSlNo serials and TxnIDs and
    ''' writes them back into dsTranDet, so the ledger builder and the stored grid XML see the same
    ''' values. It also resolves operation and option IDs for each line.
    ''' </summary>
    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim dsBusnsOprtnDet, dsOprID As New DataSet
            Dim dsDelRows As New DataSet
            Dim intInsGrpSlNo As Int32
            Dim cnt, j As Integer
            Dim strGlHead, strPrdID, strOPRID, strPrdType, strTxntype As String
            intInsGrpSlNo = 0
            ' Finds the highest serial among grid rows, skipping blank ones. For example, serials
            ' "1", "3" and "" give 3.
            For cnt = 0 To dsTranDet.Tables(0).Rows.Count - 1
                If Trim(dsTranDet.Tables(0).Rows(cnt).Item("TxnInsGrpSlNo")) <> "" Then
                    If dsTranDet.Tables(0).Rows(cnt).Item("TxnInsGrpSlNo") > intInsGrpSlNo Then
                        intInsGrpSlNo = dsTranDet.Tables(0).Rows(cnt).Item("TxnInsGrpSlNo")
                    End If
                End If
            Next
            cnt = 0
            ' Deleted rows are also counted, so serials of removed lines are not handed out again.
            ' Adding a deleted row with serial "4" to the example above raises the maximum to 4,
            ' and the blank row then gets 5.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows")) <> "" Then
                dsDelRows = objTTDepr.FnXMLToDS("<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") & "</NewDataSet>", "")
                For cnt = 0 To dsDelRows.Tables(0).Rows.Count - 1
                    If dsDelRows.Tables(0).Rows(cnt).Item("TxnInsGrpSlNo") > intInsGrpSlNo Then
                        intInsGrpSlNo = dsDelRows.Tables(0).Rows(cnt).Item("TxnInsGrpSlNo")
                    End If
                Next
            End If
            ' Keeps the maximum found before any new serials are assigned; FnBuildHdrDS starts
            ' from this value.
            intFinVal = intInsGrpSlNo
            For j = 0 To dsTranDet.Tables(0).Rows.Count - 1
                Dim drMiscDet As DataRow
                drMiscDet = dsMiscDet.Tables("MiscTxnDet").NewRow()
                dsMiscDet.Tables("MiscTxnDet").Rows.Add(drMiscDet)
                strPrdID = dsTranDet.Tables(0).Rows(j).Item("PrdID")
                strGlHead = dsTranDet.Tables(0).Rows(j).Item("GLHeadID")
                strTxntype = dsTranDet.Tables(0).Rows(j).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(j).Item("OptnTypeID")
                If j = 0 Then
                    ' For the first line, a non-blank BOID becomes the operation ID. The credit
                    ' lookup then runs only to supply the product type from its second table.
                    If Trim(dsTranDet.Tables(0).Rows(j).Item("BOID")) <> "" Then
                        strOPRID = dsTranDet.Tables(0).Rows(j).Item("BOID")
                        dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                    Else
                        ' Lines without a BOID take the operation ID from the lookup that matches
                        ' TxnType: "Credit" uses MISCTRANCR and any other value uses MISCTRANDR.
                        If dsTranDet.Tables(0).Rows(j).Item("TxnType") = "Credit" Then
                            dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                            strOPRID = dsOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
                            strOPRID = dsOprID.Tables(0).Rows(0).Item("OprtnId")
                        End If
                    End If
                Else
                    If dsTranDet.Tables(0).Rows(j).Item("TxnType") = "Credit" Then
                        dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                        strOPRID = dsOprID.Tables(0).Rows(0).Item("OprtnId")
                    Else
                        dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
                        strOPRID = dsOprID.Tables(0).Rows(0).Item("OprtnId")
                    End If
                End If
                ' The product type comes from the second table of the latest lookup. It sets the
                ' TxnID sequence purpose: for example, type "X" draws from "XTXN".
                strPrdType = dsOprID.Tables(1).Rows(0).Item("PrdType")
                ' Supplies OptnType and OptnId for this product, GL head, D/C side, operation and
                ' option type.
                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGlHead, IIf(strTxntype = "Debit", "D", "C"), strOPRID, strOptnTypeID)
                With dsMiscDet.Tables(0).Rows(j)
                    ' A blank serial gets the next number, which is written to both the output row
                    ' and the grid row, and the counter then advances. With a maximum of 4, two
                    ' blank lines get 5 and 6.
                    If Trim(dsTranDet.Tables(0).Rows(j).Item("TxnInsGrpSlNo")) = "" Then
                        .Item("TxnInsGrpSlNo") = intInsGrpSlNo + 1
                        dsTranDet.Tables(0).Rows(j).Item("TxnInsGrpSlNo") = intInsGrpSlNo + 1
                        intInsGrpSlNo = intInsGrpSlNo + 1
                    Else
                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(j).Item("TxnInsGrpSlNo")
                    End If
                    ' A blank TxnIDHdr gets a new ID from the product-type sequence for the
                    ' branch. It is stored back into the grid row so later saves reuse it.
                    If Trim(dsTranDet.Tables(0).Rows(j).Item("TxnIDHdr")) = "" Then
                        dsTranDet.Tables(0).Rows(j).Item("TxnIDHdr") = FnSetAutoNum(strPrdType & "TXN", strBrId)
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(j).Item("TxnIDHdr")
                    Else
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(j).Item("TxnIDHdr")
                    End If

                    .Item("BrId") = dsTranDet.Tables(0).Rows(j).Item("BrID")
                    .Item("PrdId") = dsTranDet.Tables(0).Rows(j).Item("PrdID")
                    .Item("AcctId") = dsTranDet.Tables(0).Rows(j).Item("AcctID")
                    .Item("GlHeadId") = dsTranDet.Tables(0).Rows(j).Item("GlHeadID")
                    If dsTranDet.Tables(0).Rows(j).Item("TxnType") = "Credit" Then .Item("OprType") = "MISCTRANCR" Else .Item("OprType") = "MISCTRANDR"
                    .Item("OprID") = strOPRID
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(j).Item("OptnTypeID")
                    .Item("OptnID") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnId")
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(j).Item("TxnType") = "Debit", "D", "C")
                    ' Any TxnType other than "Debit" counts as a credit. For example, "Credit"
                    ' with CrAmt 500 gives TxnType "C" and TxnAmt 500.
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(j).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(j).Item("DrAmt"), dsTranDet.Tables(0).Rows(j).Item("CrAmt"))
                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(j).Item("TxnCyID")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(j).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(j).Item("Narration")
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    ' On NC every line is marked "NI". Other operations keep the grid's own
                    ' status, which FnBuildHdrDS tests for "MI" and "NI" to decide between insert
                    ' and update.
                    If strOPRTN = "NC" Then
                        .Item("GrdRecStatus") = "NI"
                    Else
                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(j).Item("GrdRecStatus")
                    End If
                End With
            Next
            dsMiscDet.DataSetName = "NewDataSet"
            dsMiscDet.Tables(0).TableName = "MiscTxndet"
            Dim strMiscDet As String = objTTDepr.FnXMLInAttrFrmt(dsMiscDet)
            Return strMiscDet
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the ledger posting XML: one Ledger element per grid line, each holding that line's
    ''' header and detail row. Scratch tables are reused, with the pair serialised and cleared on
    ''' each pass. Two grid lines give two consecutive Ledger/NewDataSet blocks in one string.
    ''' </summary>
    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim OprIdDR, OprIdCr, dsCrOprnID, dsDrOprnID, dsBusnsOprtnDet As DataSet
        Dim strLdgrXML As String
        Dim drLdgrHdr As DataRow
        Dim strPrdType, strPrdID, strGlhead, dtlTxnTyp As String
        Dim OprID As String
        Dim intLdgrRow As Integer
        Dim InsGrpSlno As Integer
        Dim cnt As Integer
        Try
            intLdgrRow = 0
            OprIdDR = New DataSet
            OprIdCr = New DataSet
            dsCrOprnID = New DataSet
            dsDrOprnID = New DataSet
            dsBusnsOprtnDet = New DataSet
            ' Serials for lines whose serial is a single space continue from the maximum recorded
            ' by FnBuildMiscTxnDetDS.
            InsGrpSlno = intFinVal
            ' BRDID is added to dsOwnDet here rather than in FnInitOwnDetlDS. This works because
            ' FnInitializesDS creates a fresh dsOwnDet before each call.
            dsOwnDet.Tables("DetailLdgr").Columns.Add("BRDID", System.Type.GetType("System.String"))
            For cnt = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drLdgrHdr = dsOwnHdr.Tables("HeaderLdgr").NewRow()
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drLdgrHdr)
                ' Each pass runs four lookups: the operation IDs for both sides for this product,
                ' and the operation IDs of both sides used for the contra entry.
                OprIdCr = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(cnt).Item("PrdID"))
                OprIdDR = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(cnt).Item("PrdID"))
                dsCrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsDrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                ' The product type from the credit lookup fills Ldgr and decides whether the BRS
                ' numbering below applies.
                strPrdType = OprIdCr.Tables(1).Rows(0).Item("PrdType")
                With dsOwnHdr.Tables(0).Rows(intLdgrRow)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(cnt).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(cnt).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(cnt).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    ' TxnID comes from dsMiscDet at the same index. That index lines up only
                    ' because FnBuildMiscTxnDetDS built one row per grid line in the same order.
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(cnt).Item("TxnID")
                    .Item("FASTxnID") = strIGrp
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    .Item("TTNDAcctlsas") = dsTranDet.Tables(0).Rows(cnt).Item("TTNDAcctlsas")
                    If dsTranDet.Tables(0).Rows(cnt).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        ' A non-blank BOID on the line takes precedence over the looked-up
                        ' operation ID.
                        If Trim(dsTranDet.Tables(0).Rows(cnt).Item("BOID")) = "" Then .Item("OprID") = OprIdCr.Tables(0).Rows(0).Item("OprtnId") Else .Item("OprID") = dsTranDet.Tables(0).Rows(cnt).Item("BOID")
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(cnt).Item("BOID")) = "" Then .Item("OprID") = OprIdDR.Tables(0).Rows(0).Item("OprtnId") Else .Item("OprID") = dsTranDet.Tables(0).Rows(cnt).Item("BOID")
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
                        ' During a modify, lines marked MI or NI become ledger inserts and other
                        ' lines become updates. Every MC row carries the modification user and
                        ' time as CrtdBy and CrtdDt.
                        If dsTranDet.Tables(0).Rows(cnt).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(cnt).Item("GrdRecStatus") = "NI" Then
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
                        ' On approval, CrtdDt and CrtdBy carry the approval time and user.
                        .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdDt")
                        .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdBy")
                        .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdDt")
                        .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdBy")
                    End If
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(cnt).Item("TxnCyID")
                    ' The header and detail rows of a pair get the same value, cnt + 1, so the
                    ' first grid line's pair is numbered 1.
                    .Item("HdrUnqID") = cnt + 1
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
                ' GetTagValue takes the inner content of the NewDataSet element. This lets the
                ' header row and the detail row be written under one shared NewDataSet wrapper.
                strLdgrXML = strLdgrXML + "<Ledger><NewDataSet>" + WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")
                Dim drLdgrDet As DataRow
                drLdgrDet = dsOwnDet.Tables("DetailLdgr").NewRow()
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drLdgrDet)
                strPrdID = dsTranDet.Tables(0).Rows(cnt).Item("PrdID")
                strGlhead = dsTranDet.Tables(0).Rows(cnt).Item("GLHeadID")
                dtlTxnTyp = dsTranDet.Tables(0).Rows(cnt).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(cnt).Item("OptnTypeID")
                OprID = dsOwnHdr.Tables(0).Rows(intLdgrRow).Item("OprID")
                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGlhead, IIf(dtlTxnTyp = "Debit", "D", "C"), OprID, strOptnTypeID)
                With dsOwnDet.Tables(0).Rows(intLdgrRow)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(cnt).Item("OptnTypeID")
                    .Item("OptnName") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnName")
                    ' Here OptnID is the line's GL head. FnBuildDelXMl uses the looked-up OptnId
                    ' instead.
                    .Item("OptnID") = dsTranDet.Tables(0).Rows(cnt).Item("GLHeadID")
                    .Item("SetlmntID") = dsBusnsOprtnDet.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsBusnsOprtnDet.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(cnt).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(cnt).Item("DrAmt"), dsTranDet.Tables(0).Rows(cnt).Item("CrAmt"))
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(cnt).Item("TxnID")
                    .Item("FASTxnID") = strIGrp
                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        .Item("GrdRecStatus") = "I"
                    Else
                        If strOPRTN = "MC" Then
                            If dsTranDet.Tables(0).Rows(cnt).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(cnt).Item("GrdRecStatus") = "NI" Then
                                .Item("GrdRecStatus") = "I"
                            Else
                                .Item("GrdRecStatus") = "U"
                            End If
                        End If
                    End If
                    .Item("TokenNo") = 0
                    ' For the BRS ledger, new lines marked MI or NI get a BRDID from the sequence
                    ' named by the product type.
                    If strPrdType = "BRS" Then
                        If dsTranDet.Tables(0).Rows(cnt).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(cnt).Item("GrdRecStatus") = "NI" Then .Item("BRDID") = FnSetAutoNum(strPrdType, strBrId)
                    End If
                    ' If the first grid line has a BOID, later lines use it as their contra
                    ' operation. The first line, and every line when no BOID is set, takes the
                    ' opposite side's operation ID: a credit gets the debit ID and a debit gets
                    ' the credit ID.
                    If Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "" Then
                        If Not cnt = 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        Else
                            If dtlTxnTyp = "Credit" Then .Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0).Item("OprtnId") Else .Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0).Item("OprtnId")
                        End If
                    Else
                        If dtlTxnTyp = "Credit" Then .Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0).Item("OprtnId") Else .Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0).Item("OprtnId")
                    End If
                    .Item("TxnBrID") = ""
                    .Item("TxnPrdID") = ""
                    .Item("TxnACNo") = ""
                    .Item("TxnJVNo") = ""
                    ' Instrument details from the header go only on debit lines; credit lines get
                    ' empty strings.
                    .Item("InstrTyp") = IIf(dtlTxnTyp = "Debit", dsTranMst.Tables(0).Rows(0).Item("InstrTyp"), "")
                    .Item("TXTMICRNO") = IIf(dtlTxnTyp = "Debit", dsTranMst.Tables(0).Rows(0).Item("InstrNo"), "")
                    .Item("TxnChqNo") = IIf(dtlTxnTyp = "Debit", dsTranMst.Tables(0).Rows(0).Item("ChequeNo"), "")
                    .Item("TxnChqDt") = IIf(dtlTxnTyp = "Debit", dsTranMst.Tables(0).Rows(0).Item("InstrDt"), "")
                    .Item("TxnDraweeBnk") = IIf(dtlTxnTyp = "Debit", dsTranMst.Tables(0).Rows(0).Item("DrawnBnk"), "")
                    .Item("TxnDraweeBrn") = IIf(dtlTxnTyp = "Debit", dsTranMst.Tables(0).Rows(0).Item("DrawnBr"), "")
                    .Item("TxnInFavourof") = ""
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(cnt).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(cnt).Item("Narration")
                    .Item("HdrUnqID") = cnt + 1
                    ' Only a serial of exactly one space draws the next number. Any other value,
                    ' including serials written back by FnBuildMiscTxnDetDS, is copied as it is.
                    If dsTranDet.Tables(0).Rows(cnt).Item("TxnInsGrpSlNo") = " " Then
                        .Item("InsGrpSlNo") = InsGrpSlno + 1
                        InsGrpSlno = InsGrpSlno + 1
                    Else
                        .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(cnt).Item("TxnInsGrpSlNo")
                    End If
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType
                    .Item("TxnType") = IIf(dtlTxnTyp = "Debit", "D", "C")
                End With
                dsOwnDet.DataSetName = "NewDataSet"
                strLdgrXML = strLdgrXML + WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strLdgrXML = strLdgrXML + "</NewDataSet></Ledger>"
                ' Removing row 0 from both scratch tables leaves them empty. The next pass's new
                ' rows then become row 0, and each serialisation contains only the current pair.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next
            Return strLdgrXML
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds ledger XML for grid lines deleted during a modify, with the same Ledger/NewDataSet
    ''' pairing as FnBuildHdrDS. Each pair is marked "WH", takes its TxnID from TxnIDHdr and
    ''' FASTxnID from the header, and has no creation or approval stamps. It runs after FnBuildHdrDS
    ''' has emptied the scratch tables.
    ''' </summary>
    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim FasTxnid, OprIdDR, OprIdCr, dsCrOprnID, dsDrOprnID, dsBusnsOprtnDet As DataSet
        Dim strLdgrDelXML As String
        Dim drLdgrHdr As DataRow
        Dim strPrdType, strPrdID, strGlhead, dtlTxnTyp As String
        Dim OprID As String
        Dim intLdgrRow As Integer
        Dim cnt As Integer
        Try
            intLdgrRow = 0
            FasTxnid = New DataSet
            OprIdDR = New DataSet
            OprIdCr = New DataSet
            dsCrOprnID = New DataSet
            dsDrOprnID = New DataSet
            dsBusnsOprtnDet = New DataSet
            For cnt = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drLdgrHdr = dsOwnHdr.Tables("HeaderLdgr").NewRow()
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drLdgrHdr)
                OprIdCr = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(cnt).Item("PrdID"))
                OprIdDR = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(cnt).Item("PrdID"))
                dsCrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsDrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                strPrdType = OprIdCr.Tables(1).Rows(0).Item("PrdType")
                With dsOwnHdr.Tables(0).Rows(intLdgrRow)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(cnt).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(cnt).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(cnt).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(cnt).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    If dsTranDet.Tables(0).Rows(cnt).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(cnt).Item("BOID")) = "" Then .Item("OprID") = OprIdCr.Tables(0).Rows(0).Item("OprtnId") Else .Item("OprID") = dsTranDet.Tables(0).Rows(cnt).Item("BOID")
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(cnt).Item("BOID")) = "" Then .Item("OprID") = OprIdDR.Tables(0).Rows(0).Item("OprtnId") Else .Item("OprID") = dsTranDet.Tables(0).Rows(cnt).Item("BOID")
                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                    ' Both rows of each pair get status "WH", which the posting call receives in
                    ' the delete XML.
                    .Item("GrdRecStatus") = "WH"
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(cnt).Item("TxnCyID")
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
                strLdgrDelXML = strLdgrDelXML + "<Ledger><NewDataSet>" + WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")
                Dim drLdgrDet As DataRow
                drLdgrDet = dsOwnDet.Tables("DetailLdgr").NewRow()
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drLdgrDet)
                strPrdID = dsTranDet.Tables(0).Rows(cnt).Item("PrdID")
                strGlhead = dsTranDet.Tables(0).Rows(cnt).Item("GLHeadID")
                dtlTxnTyp = dsTranDet.Tables(0).Rows(cnt).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(cnt).Item("OptnTypeID")
                OprID = dsOwnHdr.Tables(0).Rows(intLdgrRow).Item("OprID")
                dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGlhead, IIf(dtlTxnTyp = "Debit", "D", "C"), OprID, strOptnTypeID)
                With dsOwnDet.Tables(0).Rows(intLdgrRow)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(cnt).Item("OptnTypeID")
                    .Item("OptnName") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnName")
                    .Item("OptnID") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnId")
                    .Item("SetlmntID") = dsBusnsOprtnDet.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsBusnsOprtnDet.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(cnt).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(cnt).Item("DrAmt"), dsTranDet.Tables(0).Rows(cnt).Item("CrAmt"))
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(cnt).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("GrdRecStatus") = "WH"
                    .Item("TokenNo") = 0
                    ' The contra operation follows the same rule as FnBuildHdrDS, based on the
                    ' BOID of the first deleted row.
                    If Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "" Then
                        If Not cnt = 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        Else
                            If dtlTxnTyp = "Credit" Then .Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0).Item("OprtnId") Else .Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0).Item("OprtnId")
                        End If
                    Else
                        If dtlTxnTyp = "Credit" Then .Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0).Item("OprtnId") Else .Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0).Item("OprtnId")
                    End If
                    .Item("TxnBrID") = ""
                    .Item("TxnPrdID") = ""
                    .Item("TxnACNo") = ""
                    .Item("TxnJVNo") = ""
                    .Item("InstrTyp") = IIf(dtlTxnTyp = "Debit", dsTranMst.Tables(0).Rows(0).Item("InstrTyp"), "")
                    .Item("TXTMICRNO") = IIf(dtlTxnTyp = "Debit", dsTranMst.Tables(0).Rows(0).Item("InstrNo"), "")
                    .Item("TxnChqNo") = IIf(dtlTxnTyp = "Debit", dsTranMst.Tables(0).Rows(0).Item("ChequeNo"), "")
                    .Item("TxnChqDt") = IIf(dtlTxnTyp = "Debit", dsTranMst.Tables(0).Rows(0).Item("InstrDt"), "")
                    .Item("TxnDraweeBnk") = IIf(dtlTxnTyp = "Debit", dsTranMst.Tables(0).Rows(0).Item("DrawnBnk"), "")
                    .Item("TxnDraweeBrn") = IIf(dtlTxnTyp = "Debit", dsTranMst.Tables(0).Rows(0).Item("DrawnBr"), "")
                    .Item("TxnInFavourof") = ""
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    .Item("ValueDt") = ""
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(cnt).Item("Narration")
                    .Item("HdrUnqID") = ""
                    ' Deleted lines keep their original serials; no new numbers are drawn.
                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(cnt).Item("TxnInsGrpSlNo")
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType
                End With
                dsOwnDet.DataSetName = "NewDataSet"
                strLdgrDelXML = strLdgrDelXML + WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strLdgrDelXML = strLdgrDelXML + "</NewDataSet></Ledger>"
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next
            Return strLdgrDelXML
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns a dataset with dsTranDet's schema holding only rows whose TxnType equals
    ''' strFilterTyp. For example, "Debit" keeps only debit lines. The schema is copied through its
    ''' XML form, so UIDS starts with no rows before the matching rows are loaded.
    ''' </summary>
    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet
        Dim objList() As Object
        Dim UIDS As New DataSet
        Dim dsNew As New DataSet
        Dim FinDTbl As New DataTable
        Dim FinDetDR() As Object
        Dim cnr As Integer
        Dim FinDR As DataRow = FinDTbl.NewRow()
        dsNew = dsTranDet.Copy()
        Dim signedreader
        Dim strXmlSchema As String = dsNew.GetXmlSchema.ToString
        signedreader = New System.IO.StringReader(strXmlSchema)
        UIDS.ReadXmlSchema(signedreader)
        If dsNew.Tables(0).DefaultView.Count <> 0 Then FinDTbl = (dsNew.Tables(0).Copy)
        FinDetDR = dsNew.Tables(0).Select("TxnType = '" + strFilterTyp + "'")
        For cnr = 0 To FinDetDR.Length - 1
            objList = FinDetDR(cnr).ItemArray
            UIDS.Tables(0).LoadDataRow(objList, False)
        Next
        Return UIDS
    End Function

    ''' <summary>
    ''' Recreates the header, detail and ledger scratch datasets. Without this, rows from an earlier
    ''' save on the same instance would stay in dsMiscDet and throw off the index-based reads in
    ''' FnBuildHdrDS.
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
    ''' Defines the ledger header row posted for each line; every column is a string.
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
    ''' TokenNo is the only non-string column; the builders set it to 0.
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
    ''' Defines the single header row that FnBuildMiscTxnHdrDS fills and serialises.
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
    ''' Defines one row per grid line, filled by FnBuildMiscTxnDetDS and later read by index for
    ''' TxnID.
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
    ''' Recreates the FASDet table, so FnBuildFASDet's write to row 0 lands on a new row.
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
    ''' Builds one FASDet row from branch, header business date, user, login date and the header's
    ''' FASTxnID, and returns it as attribute-format XML.
    ''' </summary>
    Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim drFASDet As DataRow
            drFASDet = dsFasDet.Tables("FASDet").NewRow()
            dsFasDet.Tables("FASDet").Rows.Add(drFASDet)
            With dsFasDet.Tables(0).Rows(0)
                .Item("BrID") = strBrId
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                .Item("CrtdBy") = strUsrID
                .Item("CrtdDt") = strLogDt
                .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
            End With
            Dim strFasDet As String = objTTDepr.FnXMLInAttrFrmt(dsFasDet)
            Return strFasDet
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' View and modify tags pass key-field validation before FnFetchDetls loads the record. Draft,
    ''' unauthorized and H tags go through FnFetchHDU.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()
        Try
            Dim strErr(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case strOPRTN
                Case "V", "M"
                    strErr = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If strErr(0) = "-1" Then strErr = FnFetchDetls(XMLStr)
                Case "G", "U", "H"
                    strErr = FnFetchHDU(XMLStr)
            End Select
            Return strErr
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Prints the voucher list report for this record. It builds criteria from TBLCONTROL, runs
    ''' branch validation unless AllowOverride is set, and resolves each report parameter. It then
    ''' stores the report URL in TBLCONTROLDEF and adds message P010 with the FASTxnID.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
        Dim ArrRtn(2) As String
        ' strBrId declared here is a local that hides the field of the same name, so the value
        ' read below does not change the field.
        Dim strErr(3), strErrType(2), strReceiptNo, strURL, strBrId, strScrXML, strParamSection As String
        strURL = ""
        Dim dsRptParams, newds, CrdDs As New DataSet
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            ' This overwrites the shared strLang field, which changes the message language for
            ' later calls on the same instance.
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr
            ' Opens the connection under the strUnqID already built by the entry point that called
            ' this method; the key is not rebuilt here.
            objTxn.FuncCreateConnection(strUnqID, strConn)
            Dim strRptID As String = "VchrLst"
            strScrXML = objTTDepr.FnDSToXML(dsOM)
            Dim dsCriteria As New DataSet
            ' The criteria come from the second column of the TBLCONTROL row. The parsed table
            ' needs at least two rows, because rows 0 and 1 are both filled below with the
            ' business date, type JVP and the FASTxnID as FromNo.
            dsCriteria = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item(1), "")
            dsCriteria.Tables(0).TableName = "TBLCONTROL"
            dsCriteria.Tables(0).Columns.Add("VchrDt")
            dsCriteria.Tables(0).Columns.Add("VchrType")
            dsCriteria.Tables(0).Columns.Add("FromDate")
            dsCriteria.Tables(0).Columns.Add("OptionType")
            dsCriteria.Tables(0).Columns.Add("ToDate")
            dsCriteria.Tables(0).Columns.Add("FromNo")
            dsCriteria.Tables(0).Columns.Add("ToNo")
            dsCriteria.Tables(0).Rows(0).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            dsCriteria.Tables(0).Rows(0).Item("VchrType") = "JVP"
            dsCriteria.Tables(0).Rows(0).Item("FromDate") = ""
            dsCriteria.Tables(0).Rows(0).Item("OptionType") = "ALL"
            dsCriteria.Tables(0).Rows(0).Item("ToDate") = ""
            dsCriteria.Tables(0).Rows(0).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            dsCriteria.Tables(0).Rows(0).Item("ToNo") = ""
            dsCriteria.Tables(0).Rows(1).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            dsCriteria.Tables(0).Rows(1).Item("VchrType") = "JVP"
            dsCriteria.Tables(0).Rows(1).Item("FromDate") = ""
            dsCriteria.Tables(0).Rows(1).Item("OptionType") = "ALL"
            dsCriteria.Tables(0).Rows(1).Item("ToDate") = ""
            dsCriteria.Tables(0).Rows(1).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            dsCriteria.Tables(0).Rows(1).Item("ToNo") = ""


            ' When AllowOverride is set, branch validation is skipped and the flow goes straight
            ' to report parameters.
            If AllowOverride <> "True" Then
                ArrRtn = objbr.FnBrValidation(strMnuID, strScrXML, strOPRTN, strUnqID, strLang, False, "", "", "", "", "")
            Else
                ArrRtn(0) = "-1"
            End If
            ' ArrRtn(0) is compared with the number 0, so "0" ends the print with the validation
            ' result as it stands, and any other value proceeds.
            If ArrRtn(0) = 0 Then
            Else
                ArrRtn(0) = "-1"
                ' Report parameters are read in order for the report VchrLst.
                ArrRtn = objReports.FnGetParamByOrder(strUnqID, strRptID)
                If ArrRtn(0) = "-1" Then
                    dsRptParams = objTTDepr.FnXMLToDS(ArrRtn(1), "")
                    Dim arrParamVal(), fldnm(), tblnm() As String
                    ReDim arrParamVal(dsRptParams.Tables(0).Rows.Count - 1)
                    ReDim fldnm(dsRptParams.Tables(0).Rows.Count - 1)
                    ReDim tblnm(dsRptParams.Tables(0).Rows.Count - 1)
                    Dim r As Integer
                    For r = 0 To dsRptParams.Tables(0).Rows.Count - 1
                        arrParamVal(r) = dsRptParams.Tables(0).Rows(r).Item("ParameterName")
                        tblnm(r) = dsRptParams.Tables(0).Rows(r).Item("ParamTblName")
                        fldnm(r) = dsRptParams.Tables(0).Rows(r).Item("ParameterField")
                        strParamSection = dsRptParams.Tables(0).Rows(r).Item("ParamSection")
                        ' Each parameter becomes Name=Value, with the value taken from the section
                        ' code. D reads a criteria field through FnGetFldValues, H an entity
                        ' variable, X the FASTxnID and V the stored ParamValue. For example, name
                        ' "P" with section X and FASTxnID 57 gives "P=57".
                        If strParamSection = "D" Then
                            arrParamVal(r) = arrParamVal(r) & "=" & FnGetFldValues(dsCriteria, tblnm(r), fldnm(r))
                        ElseIf strParamSection = "H" Then
                            arrParamVal(r) = arrParamVal(r) & "=" & objBSyGen.FnRtnEntColValue(ColnEntVar, fldnm(r))
                        ElseIf strParamSection = "X" Then
                            arrParamVal(r) = arrParamVal(r) & "=" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
                        ElseIf strParamSection = "V" Then
                            arrParamVal(r) = arrParamVal(r) + "=" + dsRptParams.Tables(0).Rows(r).Item("ParamValue")
                        End If
                    Next
                    ' The connection is closed before the report is rendered; the Finally block
                    ' closes it again.
                    objTxn.FuncCloseConnection(strUnqID)
                    strURL = objViewReport.ViewReport(strUnqID, strRptID, strUsrID, arrParamVal, Nothing, Nothing)
                    ArrRtn(0) = "-1"
                    dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("URL") = strURL
                    strReceiptNo = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " & strReceiptNo, "")
                    ArrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    ArrRtn(0) = "0"
                    ' If the parameter list cannot be loaded, the call ends with status "0" and
                    ' message V002.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"), "")
                    ArrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End If
            Return ArrRtn
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Returns the given field from the first row of the table whose name matches exactly. A blank
    ''' or whitespace value is returned as the text "Null". If no table matches, the loop never
    ''' assigns the result and the function returns Nothing.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Dim Val As Object
        Dim i As Integer
        Try
            For i = 0 To Ds.Tables.Count - 1
                If Ds.Tables(i).TableName = TableName Then
                    Val = Ds.Tables(i).Rows(0).Item(FieldName)
                    If Len(Trim(Val)) = 0 Then Val = "Null"
                    FnGetFldValues = Val
                    Exit For
                End If
            Next i
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads an existing record for view or modify. View fills the grid XML and record status from
    ''' the main tables. Modify loads the pending copy from the unauthorized queue, including when
    ''' the main-table lookup returns "0". The result codes are then mapped to messages.
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        Try
            Dim strErr(2), strRtn(2) As String
            Dim strBusnDt, strIBTNo, strFasTxnId, strInstr As String
            Dim resDs As DataSet
            resDs = New DataSet
            With objDAL
                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strTxnFlg = "Y"
                If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
                End If
                strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                strFasTxnId = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
                strBusnDt = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                ' Selects the record by FASTxnID and business date; the last argument is "0".
                strRtn = .FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strFasTxnId, strInstr, strBusnDt, "0")
                If strRtn(0) = "-1" Then
                    If strOPRTN = "V" Then
                        resDs = objTTDepr.FnXMLToDS(strRtn(1), "")
                        resDs.Tables(0).TableName = "ITEMDET"
                        ' FASTxnID and BusnDt are removed from the detail rows before they go into
                        ' the grid XML, matching the layout FnFetchFrmDB builds for IBT loads.
                        resDs.Tables("ITEMDET").Columns.Remove("FASTxnID")
                        resDs.Tables("ITEMDET").Columns.Remove("BusnDt")
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(resDs)
                        strScrMVal = strIBTNo & "|" & strFasTxnId & "|" & strBusnDt
                        ' Fills record status entity values for the IBTNo|FASTxnID|BusnDt key,
                        ' passing "Y" and "N" as the last two arguments.
                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                        strRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    ElseIf strOPRTN = "M" And strRtn(0) = "-1" Then
                        strScrMVal = strIBTNo & "|" & strFasTxnId & "|" & strBusnDt
                        ' Modify edits the pending copy. FnChkRtnDS replaces dsOM with the screen
                        ' stored in that entry.
                        strRtn = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If strRtn(0) = "-1" Then strRtn = FnChkRtnDS(objTTDepr.FnXMLToDS(strRtn(1), ""), XMLstr, "")
                    Else
                        ' Any tag other than V and M gets message V038 and a third element of "0",
                        ' which the mapping below passes through as a failure.
                        strRtn(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", objTTDepr.FNReadResource("V038", strLang, "MSG"), "")
                        strRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        strRtn(2) = "0"
                    End If
                ElseIf strOPRTN = "M" And strRtn(0) = "0" Then
                    strScrMVal = strIBTNo & "|" & strFasTxnId & "|" & strBusnDt
                    strRtn = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If strRtn(0) = "-1" Then strRtn = FnChkRtnDS(objTTDepr.FnXMLToDS(strRtn(1), ""), XMLstr, "")
                End If
                If strRtn(0) = "-1" Then
                    strErr(0) = "-1"
                    strErr(1) = strRtn(1)
                ElseIf strRtn(0) = "6" Then
                    strErr(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                    strErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                ElseIf strRtn(2) = "0" Then
                    strErr(0) = "0"
                    strErr(1) = strRtn(1)
                Else
                    strErr(0) = "0"
                    If strOPRTN = "V" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                    End If
                    strErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
                Return strErr
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads a stored screen by the HDU_PK_ID key: G reads a draft and U a pending entry, and each
    ''' is replaced into dsOM through FnChkRtnDS. The H tag loads nothing, so it always ends with
    ''' Err013. An empty key returns status "0" with error Err012, Err013 or Err011 according to the
    ''' tag.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Try
            Dim strErr(2), strRtn(2) As String
            Dim ldDS, LogDS As New DataSet
            Dim TBL, TBLC, TBLCD, FasDayTrans As DataTable
            TBL = New DataTable(strTNameHdr)
            TBLC = New DataTable("TBLCONTROL")
            TBLCD = New DataTable("TBLCONTROLDEF")
            FasDayTrans = New DataTable("FAS_tDayTrans")
            With objDAL
                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                strTxnFlg = "Y"
                If strKeyID <> "" Then
                    If strOPRTN = "G" Then
                        strRtn = objDrafts.FnGetDraft(strUnqID, strKeyID)
                        If strRtn(0) = "-1" Then strRtn = FnChkRtnDS(objTTDepr.FnXMLToDS(strRtn(1), ""), XMLstr, strOPRTN)
                    ElseIf strOPRTN = "U" Then
                        strRtn = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                        If strRtn(0) = "-1" Then strRtn = FnChkRtnDS(objTTDepr.FnXMLToDS(strRtn(1), ""), XMLstr, strOPRTN)
                    ElseIf strOPRTN = "H" Then
                    End If
                Else
                    ' With no key there is nothing to load. Element 1 is then replaced below by
                    ' the XML carrying the error message.
                    strRtn(0) = "0"
                    strRtn(1) = XMLstr
                End If
                If strRtn(0) <> "-1" Then
                    If strOPRTN = "G" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error", objTTDepr.FNReadResource("Err012", strLang, "MSG"), "")
                    ElseIf strOPRTN = "H" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error", objTTDepr.FNReadResource("Err013", strLang, "MSG"), "")
                    ElseIf strOPRTN = "U" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error", objTTDepr.FNReadResource("Err011", strLang, "MSG"), "")
                    End If
                    strRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
                Return strRtn
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Files the record in the unauthorized queue under strScrMVal. For MC an existing entry is
    ''' updated with the new XML and modifier, and a missing one is inserted. Other tags always
    ''' insert. Before inserting, when ParentMnuId is set and the parent has no entry, a parent
    ''' entry is inserted first with ParentXML.
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Try
            Dim strErr(2), strRtn(2) As String
            With objUnAuth
                ' The queue component is initialised before any fetch, insert or update.
                .FuncInitComp()
                If Oprtn = "MC" Then
                    strRtn = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    ' A "0" from the fetch means no pending entry exists for this menu and key, so
                    ' one is inserted rather than updated.
                    If strRtn(0) = "0" Then
                        If Not _ParentMnuId = "" Then
                            strRtn = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If strRtn(0) = "0" Then
                                ' The parent entry comes first. If it fails, the result is "0" and
                                ' the screen's own entry is not inserted. For example, with
                                ' ParentMnuId "PM" and no entry under PM, the code inserts under
                                ' PM and then under strMnuID.
                                strRtn = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                                If strRtn(0) = "-1" Then
                                    strRtn = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                    ' Any result other than "-1" is normalised to "0", so callers
                                    ' test only for "0".
                                    If Not strRtn(0) = "-1" Then strRtn(0) = "0"
                                Else
                                    strRtn(0) = "0"
                                End If
                            Else
                                strRtn = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If Not strRtn(0) = "-1" Then strRtn(0) = "0"
                            End If
                        Else
                            strRtn = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If Not strRtn(0) = "-1" Then strRtn(0) = "0"
                        End If
                    Else
                        ' The update passes the result straight through without normalising it.
                        strRtn = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                    End If
                Else
                    If Not _ParentMnuId = "" Then
                        strRtn = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If strRtn(0) = "0" Then
                            strRtn = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                            If strRtn(0) = "-1" Then
                                strRtn = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If Not strRtn(0) = "-1" Then strRtn(0) = "0"
                            Else
                                strRtn(0) = "0"
                            End If
                        Else
                            strRtn = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If Not strRtn(0) = "-1" Then strRtn(0) = "0"
                        End If
                    Else
                        strRtn = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If Not strRtn(0) = "-1" Then strRtn(0) = "0"
                    End If
                End If
                Return strRtn
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves the whole screen dataset as a draft in its own transaction. A blank HDU_PK_ID inserts
    ''' a new draft under the record key; otherwise the draft with that key is updated. It commits
    ''' with P005 or rolls back with P026, and closes the connection itself.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        Dim strErr(2) As String
        Dim strKeyID, strDraftXml As String
        Dim objDraftDAL As WELNONOFRW.FRW.TTDraft.DAL_Draft
        Try
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The draft stores the dataset XML of dsOM, which FnChkRtnDS later parses back with
            ' FnXMLToDS.
            strDraftXml = objTTDepr.FnDSToXML(dsOM)
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""
            ' The transaction begins before the key is read, and strTxnFlg lets the Catch block
            ' roll it back.
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"

            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            objDraftDAL = objDrafts
            If strKeyID = "" Then
                strErr = objDraftDAL.FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, strDraftXml, strUsrID, strLogDtTime)
            Else
                strErr = objDraftDAL.FnUpdateDraft(strUnqID, strKeyID, strDispFld, strDraftXml, strUsrID, strLogDtTime)
            End If
            objDraftDAL = Nothing

            If strErr(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                strErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                strErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            objTxn.FuncCloseConnection(strUnqID)
            Return strErr
        Catch ex As Exception
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Replaces dsOM with a stored screen. The first cell of the first row of DS holds a complete
    ''' screen XML, which is parsed and copied in. The current request's HDU_PK_ID is restored so
    ''' the loaded screen keeps the key it was fetched with. If DS has no table or no rows, element
    ''' 0 stays Nothing, which callers do not treat as "-1".
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Try
            Dim TmpDS As New DataSet
            Dim strErr(2), strHduPkID, ResXML As String
            Dim i As Integer
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strHduPkID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    ResXML = DS.Tables(0).Rows(0)(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(ResXML, "")
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy
                            ' The stored XML carries its own HDU_PK_ID, so the current key is
                            ' written back over it.
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strHduPkID
                            strErr(0) = "-1"
                            ' For the U tag the record key for status lookups is the queue key
                            ' itself rather than IBTNo|FASTxnID|BusnDt.
                            If strOPRTN = "U" Then strScrMVal = strHduPkID
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                ' For M, U and H, record status values are written into the entity
                                ' collection, passing "N" and "N" as the last two arguments.
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If
                            strErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            strErr(0) = "0"
                            strErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        strErr(0) = "0"
                        strErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If
            Return strErr
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Recreates DsFas with the TransactionDetails table. FnBuildFASRecs writes rows by loop index,
    ''' so it needs this empty table first.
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
    ''' Builds one TransactionDetails row per grid line with voucher type "BRV", source "FAS" and
    ''' the branch currency. It copies both DrAmt and CrAmt and maps TxnType to D or C the same way
    ''' FnBuildMiscTxnDetDS does. The available date is the session business date and the reversal
    ''' flag comes from the header.
    ''' </summary>
    Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim drFASRec As DataRow
            Dim intInsGrpSlNo, IntLoopCnt As Int32

            For IntLoopCnt = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drFASRec = DsFas.Tables("TransactionDetails").NewRow()
                DsFas.Tables("TransactionDetails").Rows.Add(drFASRec)
                With DsFas.Tables(0).Rows(IntLoopCnt)
                    .Item("OprtngBrID") = strBrId
                    .Item("VchType") = "BRV"
                    .Item("VchNo") = ""
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(IntLoopCnt).Item("PrdID")
                    .Item("GLHeadID") = dsTranDet.Tables(0).Rows(IntLoopCnt).Item("GLHeadId")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(IntLoopCnt).Item("AcctID")
                    .Item("AcctBrID") = dsTranDet.Tables(0).Rows(IntLoopCnt).Item("BrID")
                    .Item("ValDt") = dsTranDet.Tables(0).Rows(IntLoopCnt).Item("ValueDt")
                    .Item("AvalDt") = strBusnsDt
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(IntLoopCnt).Item("TxnType") = "Debit", "D", "C")
                    .Item("DrAmt") = dsTranDet.Tables(0).Rows(IntLoopCnt).Item("DrAmt")
                    .Item("CrAmt") = dsTranDet.Tables(0).Rows(IntLoopCnt).Item("CrAmt")
                    .Item("CyID") = strCyId
                    .Item("Narration") = dsTranDet.Tables(0).Rows(IntLoopCnt).Item("Narration")
                    .Item("InitFrom") = "FAS"
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")
                End With
            Next
            Dim strFasHdr As String = objTTDepr.FnXMLInAttrFrmt(DsFas)
            Return strFasHdr
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads the next value for a purpose and branch and returns it without reserving it. When the
    ''' reply holds no table or no row, nothing is assigned and the function returns Nothing.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strBranchID As String)
        Try
            Dim outgenDS, strGenDS As New DataSet
            Dim GenVchID As String
            With objSeqGen
                outgenDS = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBranchID), "")
                If outgenDS.Tables.Count > 0 Then
                    If outgenDS.Tables(0).Rows.Count > 0 Then
                        GenVchID = outgenDS.Tables(0).Rows(0).Item("Value")
                        Return GenVchID
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Passes a current value to SetNextValue. If the reply's Changed flag is anything but "0", the
    ''' replied value is returned; otherwise the value passed in is returned.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBranchID As String)
        Try
            Dim outgenDS, FiSetDS As New DataSet
            Dim strGenNewVal As String
            With objSeqGen
                FiSetDS = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBranchID), "")
                If Not FiSetDS.Tables(0).Rows(0).Item("Changed") = "0" Then
                    strGenNewVal = FiSetDS.Tables(0).Rows(0).Item("Value")
                Else
                    strGenNewVal = strCurVal
                End If
                Return strGenNewVal
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Draws a value with GetNextValue and passes it back through SetNextValue under the current
    ''' strUnqID. A Changed flag of "1" returns the replied value; otherwise the drawn one. For
    ''' example, "101" drawn with Changed "1" and Value "102" returns "102", while Changed "0"
    ''' returns "101".
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBranchID As String)
        Dim outgenDS, FiSetDS As New DataSet
        Dim GenVchID As String
        Dim IncVal As String
        Try
            With objSeqGen
                outgenDS = objTTDepr.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBranchID), "")
                If outgenDS.Tables.Count > 0 Then
                    If outgenDS.Tables(0).Rows.Count > 0 Then
                        GenVchID = outgenDS.Tables(0).Rows(0).Item("Value")
                        FiSetDS = objTTDepr.FnXMLToDS(.SetNextValue(strUnqID, GenVchID, strPurpose, "", strBranchID), "")
                        If FiSetDS.Tables(0).Rows(0).Item("Changed") = "1" Then
                            Return FiSetDS.Tables(0).Rows(0).Item("Value")
                        Else
                            Return GenVchID
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Ensures a string column exists in the first table, then writes the value into every row. An
    ''' empty value writes nothing, so existing values in that column stay.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim IntLP As Int32
            If Not DSet.Tables(0).Columns.Contains(ItmName) Then DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            For IntLP = 0 To DSet.Tables(0).Rows.Count - 1
                If Not ItmVal = "" Then DSet.Tables(0).Rows(IntLP).Item(ItmName) = ItmVal.ToString
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds a single HeaderDetail row holding menu, branch, strIGrp, business date, a fixed
    ''' source text, login date and user. The dataset name is set to NewDataSet before serialising,
    ''' overriding the earlier DETAIL.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String
        Try
            Dim CommTxnCreDR As DataRow
            dsApproval = New DataSet
            Dim strRtnArray(2) As String
            With dsApproval
                .DataSetNAme = "DETAIL"
                .Tables.Add("Table")
            End With
            Dim NwDSColmns As DataColumnCollection
            NwDSColmns = dsApproval.Tables(0).Columns
            With dsApproval.Tables(0)
                .TableName = "HeaderDetail"
            End With
            With NwDSColmns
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
            CommTxnCreDR = dsApproval.Tables(0).NewRow()
            dsApproval.Tables(0).Rows.Add(CommTxnCreDR)
            dsApproval.DataSetNAme = "NewDataSet"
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
    ''' For tags N and NC this sets evTASKNAME. xmlstr holds Nothing, which &amp; treats as an empty
    ''' string, so the value set is exactly HideKeyFlds, the same one FnFetchFrmDB sets for N. The
    ''' dataset is returned unchanged.
    ''' </summary>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        ' Return the dataset
        Try
            Dim xmlstr As String
            Dim strTNameDet As String = "INT_tMiscTxnDet"
            If strOPRTN = "N" Or strOPRTN = "NC" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", xmlstr & "HideKeyFlds")
            End If
            Return dsOM

        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

End Class
