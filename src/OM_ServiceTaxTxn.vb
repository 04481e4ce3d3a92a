Imports System.Xml
Imports TTDataAccess.FRW.TTDataAccess
Imports System.Data.OleDb
Imports WELNONOFRW.FRW
Imports WELNONO.FAS.DAL
Imports BL_FAS = WELNONO.FAS.BL
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports System.IO
Imports WELNONO.OM_Reports
Imports WELNONO.DAL_Reports
Imports System.Math

''' <summary>
''' Screen handler for a miscellaneous transaction that carries service tax (ST) and TDS figures.
''' Each public entry point unpacks the incoming XML into dsOM and the entity collection ColnEntVar,
''' reads the ev* values into fields, opens a connection keyed by strUnqID, routes on the operation
''' tag, and packs dsOM back into XML. Private helpers read these shared fields, so they only work
''' after an entry point has filled them. Most results are string arrays in which element 0 is "-1"
''' for success and "0" for failure, and element 1 is the reply XML.
''' </summary>
Public Class OM_ServiceTaxTxn

	Dim objAdds As New DAL_Address
	Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
	Dim objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
	Dim objBL As New BL_FAS.BL_ServiceTaxTxn
	Dim objDAL As New DAL_ServiceTaxTxn
	Dim objILP As New clsInstLdgrPosting
	Dim objTxn As New DAComCon
	Dim objXMLMsg As New clsXMLMessage
	Dim objBConfg As New CBS_Config
	Dim objSeqGen As New DAComCon_SeqCreator
	Dim objUnAuth As New TTUnAuthorized
	Dim objTTDepr As New StrManip
	Dim objDrafts As New DAL_Draft
	Dim objbr As New BRValidation.ClsBRValidation
	Dim objViewReport As New Report
	Dim objReports As New DAL_Report

	''' <summary>
	''' Working dataset for the current request. Almost every method reloads it from XML, so its
	''' contents at any moment reflect the last message unpacked, not necessarily the caller's
	''' input.
	''' </summary>
	Dim dsOM As DataSet
	''' <summary>
	''' Entity-variable collection (keys such as evUsrId, evOprtnTag). It is read with
	''' FnRtnEntColValue, changed with FnChngEntColValues, and written back into every reply by
	''' FuncSetXMLString, so a changed value reaches the client.
	''' </summary>
	Dim ColnEntVar() As Collection
	Dim ColnEntVar1() As Collection
	Dim strLang As String = "en-US"
	''' <summary>
	''' Set to "Y" just before a transaction is begun. Catch blocks roll back only when it is "Y",
	''' so no rollback is attempted on a connection that has no open transaction.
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
	''' Connection and transaction key: user ID, menu ID and log date-time joined together. It is
	''' passed to objTxn and to every DAL call, so all of them act on the same connection within one
	''' request.
	''' </summary>
	Dim strUnqID As String
	''' <summary>
	''' Name of the header table in dsOM. Only entry points assign it, so helpers that index dsOM
	''' with it depend on an entry point having run first.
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

	Dim xmlDoc As New System.Xml.XmlDocument
	Dim strTxnId, StrVchId As String
	''' <summary>
	''' Instrument group ID. FnBuildMiscTxnHdrDS issues a new one for NC/GC or reuses FASTxnID
	''' otherwise; the ledger builders and the new-record key then read it as FASTxnID and InsGrpID.
	''' </summary>
	Dim strIGrp As String
	Dim strBusnsDt As String
	Dim dsOwnHdr As DataSet
	Dim dsOwnDet As DataSet
	Dim dsMiscHdr As DataSet
	Dim dsMiscDet As DataSet
	Dim dsFasDet As DataSet
	Dim dsApproval As DataSet
	''' <summary>
	''' Highest TxnInsGrpSlNo found by FnBuildMiscTxnDetDS before it numbers new rows. FnBuildHdrDS
	''' starts its own serial counter from this value.
	''' </summary>
	Dim intFinVal As Integer
	''' <summary>
	''' Record key in the form "IBTNo|FASTxnID|BusnDt". It identifies this transaction in the
	''' unauthorized-record and draft stores; in the U path it is replaced by the HDU key.
	''' </summary>
	Dim strScrMVal As String = ""

	''' <summary>
	''' Schema string passed when each XML message is unpacked and copied to objBL so that
	''' validation parses the same layout.
	''' </summary>
	Public Property ScrXmlSchema() As String
		Get
			Return XMLSchema
		End Get
		Set(ByVal value As String)
			XMLSchema = value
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
	''' Parent menu ID. When it is non-empty, FnSetUnAuthorize also creates an unauthorized record
	''' under this menu if none exists for the same key.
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
	''' XML stored with the parent menu's unauthorized record when FnSetUnAuthorize has to create
	''' it.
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
	''' Load path for new ("N") and view-style operations ("V", "M", "H", "G", "U"). For "N" it asks
	''' the DAL for ST/TDS figures and the proposed posting lines and puts them into the header and
	''' grid. For the other operations it uses FnView. A successful result is unpacked again so that
	''' record-status values can be added before the reply is built.
	''' </summary>
	Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

		Try
			Dim strArrRetValues(2) As String
			Dim strArrCntValues(2) As String
			Dim strArrSCntValues(2) As String
			Dim strArrAcctValues(2) As String
			Dim millstring As String
			Dim dTime As String
			Dim dsTemp As New DataSet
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

			' The same three values build the key in every entry point, so a later call in the
			' same request reaches the same connection only if user, menu and date-time are
			' unchanged.
			strUnqID = strUsrID & strMnuID & strLogDtTime

			strConn = objBConfg.GetCnStr
			objTxn.FuncCreateConnection(strUnqID, strConn)
			strTNameHdr = "INT_tMiscTxnHdr"

			objBL.ScrXmlCaption = XMLCaption
			objBL.ScrXmlSchema = XMLSchema

			' A blank IBTNo is turned into "0" so that the key string built from it later never
			' starts with an empty part.
			If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
				dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
			End If

			Select Case strOPRTN
				Case "N"
					' A new record has no transaction ID yet; "0" stands in until
					' FnBuildMiscTxnHdrDS issues the real group number on save.
					dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = "0"
					Call objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds")
					Dim strPrdId1 As String = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("PrdID1")

					' Convert.ToDecimal throws when cashAmt is blank or not numeric, so a new
					' record needs a numeric cash amount before any tax lookup runs.
					Dim strCashAmt As String = Convert.ToDecimal(dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("cashAmt"))
					Dim strGLHeadID1 As String = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("GlHeadID1")
					Dim strBrID1 As String = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("BrID1")
					Dim strAcctID1 As String = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("AcctID1")
					Dim strGST As String = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("GST")

					' Element 1 of the result is XML whose "Table" first row holds the computed ST
					' and TDS fields. The block below copies them into the header, so the client
					' sees the DAL's values instead of its own.
					strArrAcctValues = objDAL.FnGetSTDET(strUnqID, strMnuID, strBrID1, strPrdId1, strAcctID1, strGLHeadID1, strCashAmt, strGST)

					Dim dsST As DataSet
					dsST = objTTDepr.FnXMLToDS(strArrAcctValues(1), "")

					dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STApp") = dsST.Tables("Table").Rows(0).Item("STApp")
					dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STRegNo") = dsST.Tables("Table").Rows(0).Item("STRegNo")
					dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STPercent") = dsST.Tables("Table").Rows(0).Item("STPercent")
					dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STGrossAmt") = dsST.Tables("Table").Rows(0).Item("STGrossAmt")
					dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STEligiblePercentage") = dsST.Tables("Table").Rows(0).Item("STEligiblePercentage")
					dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STAmt") = dsST.Tables("Table").Rows(0).Item("STAmt")

					dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TDSApp") = dsST.Tables("Table").Rows(0).Item("TDSApp")
					dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TDSPANNo") = dsST.Tables("Table").Rows(0).Item("TDSPANNo")
					dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TDSPercent") = dsST.Tables("Table").Rows(0).Item("TDSPercent")
					dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TDSAmt") = dsST.Tables("Table").Rows(0).Item("TDSAmt")
					dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TLimit") = dsST.Tables("Table").Rows(0).Item("TLimit")
					dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TCumAmt") = dsST.Tables("Table").Rows(0).Item("TCumAmt")
					dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("GST") = dsST.Tables("Table").Rows(0).Item("GST")
					Dim TDSAmt As String = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TDSAmt")
					Dim strNarration As String = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("Narration1")
					Dim strValueDt As String = dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("ValueDt")
					Dim strSTAmt As String = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STAmt")
					Dim strTXTLtaxGL As String = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TXTLtaxGL")
					Dim strTXTLtaxGLamt As String = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TXTLtaxGLamt")

					' The string is compared with a number, so VB converts it to a number. Both
					' branches call the same posting lookup with debit = cash + ST − TDS and
					' cash-account amount = cash − TDS. For example, cash 1000, ST 180 and TDS 20
					' give debit 1160 and cash account 980. With ST 0 the debit is 980; that
					' branch re-reads GST from the header first.
					If strSTAmt = 0 Then
						Dim strDebitAmt As String = Convert.ToDecimal(dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("cashamt")) + Convert.ToDecimal(dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STAmt")) - Convert.ToDecimal(dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TDSAmt"))
						Dim strCashAcctAmt As String = Convert.ToDecimal(dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("cashamt")) - Convert.ToDecimal(dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TDSAmt"))
						strGST = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("GST")
						strArrAcctValues = objDAL.FnGetGLHead_BVP_ST(strUnqID, strMnuID, strGLHeadID1, strDebitAmt, TDSAmt, strBrID1, strValueDt, strAcctID1, strNarration, strSTAmt, strCashAcctAmt, strTXTLtaxGL, strTXTLtaxGLamt, strGST)
					End If

					If strSTAmt <> 0 Then
						Dim strDebitAmt As String = Convert.ToDecimal(dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("cashamt")) + Convert.ToDecimal(dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STAmt")) - Convert.ToDecimal(dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TDSAmt"))
						Dim strCashAcctAmt As String = Convert.ToDecimal(dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("cashamt")) - Convert.ToDecimal(dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TDSAmt"))
						Dim strGrossAmt As String = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("cashamt")
						strArrAcctValues = objDAL.FnGetGLHead_BVP_ST(strUnqID, strMnuID, strGLHeadID1, strDebitAmt, TDSAmt, strBrID1, strValueDt, strAcctID1, strNarration, strSTAmt, strCashAcctAmt, strTXTLtaxGL, strTXTLtaxGLamt, strGST)
					End If

					' On success the proposed lines become the grid. The first table is copied,
					' renamed ITEMDET, put into an attribute-format dataset named NewDataSet, and
					' stored in TranDet_GrdXml. The grid row count is set to 5.
					If strArrAcctValues(0) = "-1" Then
						Dim dsTranDet As DataSet
						dsTranDet = objTTDepr.FnXMLToDS(strArrAcctValues(1), "")
						Dim InstDT As DataTable
						InstDT = New DataTable
						InstDT = New DataTable
						InstDT.Columns.Add("TranDet_GrdXml", System.Type.GetType("System.String"))
						Dim newRow1 As DataRow
						newRow1 = InstDT.NewRow
						InstDT.Rows.Add(newRow1)
						Dim dt1 As DataTable = New DataTable
						Dim ds1 As DataSet = New DataSet
						dt1 = dsTranDet.Tables(0).Copy
						ds1.Tables.Add(dt1)
						ds1.Tables(0).TableName = "ITEMDET"
						ds1.DataSetName = "NewDataSet"
						InstDT.Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(ds1)
						dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GridRecCnt") = 5
						dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = InstDT.Rows(0).Item("TranDet_GrdXml")
						strArrRetValues(0) = "-1"
						strArrRetValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
					End If

				' The view-style operations share one dispatcher; FnView picks the detail fetch or
				' the draft/unauthorized fetch.
				Case "V", "M", "H", "G", "U"
					strArrRetValues = FnView(XMLStr)
			End Select
			If strArrRetValues(0) = "-1" Then
				' The reply XML is unpacked back into dsOM and ColnEntVar so the status values can
				' be added to the same reply.
				objXMLMsg.FuncGetXMLString(strArrRetValues(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)
				If Not strOPRTN = "N" Then
					Dim dsST As New DataSet
					' For existing records, SendToEdit, LstModBy and LstModDt from the
					' record-status lookup are copied into entity variables. The reply then shows
					' whether the record is pending and who changed it last.
					strArrSCntValues = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strBrId, strBusnsDt)
					If strArrSCntValues(0) = "-1" Then
						dsST = objTTDepr.FnXMLToDS(strArrSCntValues(1), "")
						objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsST.Tables(0).Rows(0).Item("SendToEdit"))
						objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsST.Tables(0).Rows(0).Item("LstModBy"))
						objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsST.Tables(0).Rows(0).Item("LstModDt"))
					End If
				End If
				strArrRetValues(0) = "-1"
				strArrRetValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
			End If
			Return strArrRetValues
		Catch
			Throw
		Finally
			' The connection is closed in Finally, so it is released even when an exception is
			' thrown again.
			objTxn.FuncCloseConnection(strUnqID)
		End Try
	End Function

	''' <summary>
	''' Save path. It reloads the request fields, opens the keyed connection, and routes confirm
	''' operations (NC, MC, GC, A, R) to FnConfirm, draft saves (NF, GF) to FnSetDraft and print (P)
	''' to Fnprint. Other tags return an array with no values set.
	''' </summary>
	Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
		Try
			Dim strMsgId As String
			Dim strMsgToDisp As String
			Dim arrstrConfirmMsg(2) As String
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
					' New, modify and draft-confirm saves need a GST value. When it is empty, the
					' method returns "0" with message V002 and does not reach validation or
					' posting.
					If (strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC") And dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("GST") = "" Then
						strMsgId = "Enter the Debitamt"
						strMsgToDisp = clsXMLMessage.FnAssgnMsgParam(strMsgId, objTTDepr.FNReadResource("V002", strLang, "MSG"))
						StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "ERROR", strMsgId, "")
						arrstrConfirmMsg(0) = "0"
						arrstrConfirmMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
					Else
						arrstrConfirmMsg = FnConfirm(XMLStr, AllowOverride)
					End If
				' Draft and print return directly; Finally still runs, so the connection is closed
				' after they return.
				Case "NF", "GF"
					Return FnSetDraft(XMLStr)
				Case "P"
					Return Fnprint(XMLStr, AllowOverride)
			End Select
			Return arrstrConfirmMsg
		Catch
			Throw
		Finally
			objTxn.FuncCloseConnection(strUnqID)
		End Try
	End Function

	''' <summary>
	''' Delete path. It opens a RepeatableRead transaction before any check, then follows one of two
	''' deletion chains depending on the record's state. It commits only when the last step returns
	''' "-1" and rolls back otherwise or on any exception.
	''' </summary>
	Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
		Try
			Dim arrstrDelReturn(2) As String
			Objxmlmsg.FuncGetXMLString(xmlstr, Colnentvar, Dsom, StrErrMsg, XMLSchema)
			STRSCRID = Objbsygen.FnRtnEntColValue(Colnentvar, "evScrId")
			STRUSRID = Objbsygen.FnRtnEntColValue(Colnentvar, "evUsrId")
			STROPRTN = Objbsygen.FnRtnEntColValue(Colnentvar, "evOprtnTag")
			STRMNUID = Objbsygen.FnRtnEntColValue(Colnentvar, "evMnuId")
			STRLOGDT = Objbsygen.FnRtnEntColValue(Colnentvar, "evLogDt")
			STRLOGDTTIME = Objbsygen.FnRtnEntColValue(Colnentvar, "evDateTime")
			strBusnsDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
			strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
			strTNameHdr = "INT_tMiscTxnHdr"
			strUnqID = strUsrID & strMnuID & strLogDtTime
			strConn = objBConfg.GetCnStr
			objTxn.FuncCreateConnection(strUnqID, strConn)
			' The transaction starts before the approval check, so the check and every deletion
			' share one unit of work and one rollback.
			Objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
			objBL.ScrXmlCaption = XMLCaption
			objBL.ScrXmlSchema = XMLSchema
			' The key must match the one used when the unauthorized record was written
			' ("IBTNo|FASTxnID|BusnDt"), or FnDelUnAuthRecs will not find it.
			strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
			strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
			strDispFld = ""
			Select Case strOPRTN
				Case "D"
					' When the approved check returns "-1", the chain removes the unauthorized
					' records, then the master, then the instrument ledger entries. Each step runs
					' only if the step before it returned "-1".
					arrstrDelReturn(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
					If arrstrDelReturn(0) = "-1" Then
						arrstrDelReturn = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
						If arrstrDelReturn(0) = "-1" Then
							arrstrDelReturn = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
							If arrstrDelReturn(0) = "-1" Then
								arrstrDelReturn = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), "", "Y")
								If arrstrDelReturn(0) = "-1" Then
									StrErrMsg = Objxmlmsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
									arrstrDelReturn(1) = StrErrMsg
								Else
									StrErrMsg = arrstrDelReturn(1)
									arrstrDelReturn(0) = "0"
								End If
							End If
						End If
					Else
						' Otherwise deletion is allowed only when the send-to-edit check passes.
						' That chain removes the unauthorized records and the master but no ledger
						' entries. When neither check passes, message V099 is appended and the
						' array keeps the check's result.
						arrstrDelReturn(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
						If arrstrDelReturn(0) = "-1" Then
							arrstrDelReturn = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
							If arrstrDelReturn(0) = "-1" Then
								arrstrDelReturn = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
								If arrstrDelReturn(0) = "-1" Then
									StrErrMsg = Objxmlmsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
								Else
									StrErrMsg = arrstrDelReturn(1)
									arrstrDelReturn(0) = "0"
								End If
							End If
						Else
							StrErrMsg = Objxmlmsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"), "")
						End If
					End If
					' A single test decides the outcome: any step that did not return "-1" leaves
					' a value here that rolls back everything done so far.
					If arrstrDelReturn(0) = "-1" Then
						objTxn.FuncCommitTransaction(strUnqID)
					Else
						objTxn.FuncRollbackTransaction(strUnqID)
					End If
			End Select
			' Element 1 is replaced by the reply XML in every case, so message text that a step
			' put in element 1 reaches the client only through StrErrMsg.
			arrstrDelReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
			Return arrstrDelReturn
		Catch exp As Exception
			objTxn.FuncRollbackTransaction(strUnqID)
			Throw
		Finally
			objTxn.FuncCloseConnection(strUnqID)
		End Try
	End Function

	''' <summary>
	''' UI event hook. It reloads the request and applies FnSetTaskGrp, which changes evTASKNAME for
	''' N/NC, then returns "-1" with the rebuilt XML. It opens no connection and ignores Ctrl and
	''' EventName.
	''' </summary>
	Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
		Try
			Dim arrstrDelReturn(2) As String
			Dim strArrRetValues(2) As String
			Dim dsTemp As New DataSet
			Dim millString As String
			Dim dTime As String
			strArrRetValues(0) = "-1"

			objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
			strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
			dsOM = FnSetTaskGrp(dsOM)

			strArrRetValues(0) = "-1"

			strArrRetValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
			Return strArrRetValues

		Catch
			Throw
		Finally

		End Try
	End Function

	''' <summary>
	''' Fills the blank screen with defaults from the session: branch for header and detail, product
	''' "1000", business date as both BusnDt and ValueDt, branch currency, and operating branch. It
	''' opens no connection.
	''' </summary>
	Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
		Try
			Dim arrstrInitPage(2) As String
			dsOM = New DataSet

			objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
			dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
			dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("BrId1") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
			dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("PrdId1") = "1000"
			dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
			dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
			dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("ValueDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
			dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

			arrstrInitPage(0) = "-1"
			arrstrInitPage(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
			Return arrstrInitPage
		Catch
			Throw
		End Try
	End Function

	''' <summary>
	''' Returns list data as XML for a given purpose. The Select Case has no branch bodies, so every
	''' purpose is passed to FnRtnListItem with empty input and output collections.
	''' </summary>
	Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String
		Try
			'Declaration part
			Dim ColEntvarR As New Collection
			Dim COINP As New Collection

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
			'Get the list items from the data access layer
			dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, COINP, ColEntvarR)

			'to convert the dataset to XML
			FnRtnListItem = objTTDepr.FnDSToXML(dsOM)

		Catch
			Throw
		End Try

	End Function

	''' <summary>
	''' Runs business validation for NC/MC/GC; A and R skip it. FnSetMiscTran runs unless validation
	''' returned "0". That value and its message array are returned to the client unchanged.
	''' </summary>
	Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
		Try
			Dim arrstrConfirmMsg(2) As String
			arrstrConfirmMsg(0) = "-1"
			If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
				arrstrConfirmMsg = objBL.FnRecordValdtion(strUnqID, XMLStr)
			End If

			If Not arrstrConfirmMsg(0) = "0" Then
				If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Or strOPRTN = "A" Or strOPRTN = "R" Then
					arrstrConfirmMsg = FnSetMiscTran(XMLStr, AllowOverride)
				End If
			End If
			Return arrstrConfirmMsg
		Catch
			Throw
		End Try
	End Function

	''' <summary>
	''' Core save for confirm, approve and reject. It builds header, detail and ledger XML from the
	''' screen and grid, then, inside one transaction, writes the miscellaneous transaction, posts
	''' instrument ledger entries and handles drafts or unauthorized records. It commits when the
	''' final status is "-1" and rolls back otherwise.
	''' </summary>
	Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean)
		Try
			strTxnFlg = "N"
			Dim dsTranMst As New DataSet
			Dim dsTranDet As New DataSet
			Dim arrstrTranInst(2) As String
			Dim strDelXML, strLdgrDelXML As String
			Dim strArrRetValues(2) As String
			Dim strFASDet As String = ""
			Dim strUnAthOprtn As String = ""
			Dim strFASHdr As String = ""

			objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
			' The draft or unauthorized key. For GC it names the draft to delete once posting
			' succeeds.
			strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
			strTxnId = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
			StrVchId = ""

			strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
			strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
			strDispFld = ""

			' The copy loses the detail and control tables, so the header becomes Tables(0).
			' FnAssignToDS and the builders read and write Tables(0) on this basis.
			dsTranMst = dsOM.Copy
			' The grid rows come from TranDet_GrdXml. Serial and transaction IDs assigned to them
			' later are written into this dataset and sent back in the reply.
			dsTranDet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml"), "")

			dsTranMst.Tables.Remove("INT_tMiscTxnDet")
			dsTranMst.Tables.Remove("TBLCONTROLDEF")
			dsTranMst.Tables.Remove("TBLCONTROL")
			dsTranMst.Tables.Remove("TBLOMTASK")
			If strOPRTN = "NC" Or strOPRTN = "GC" Then
				Dim strArrMapStaus() As String
				'Need to check the process flow for all the maps in Document StatusCheck Map
				strArrMapStaus = objUnAuth.FnChkApprv(strUnqID, strMnuID)
				If strArrMapStaus(0) = "0" Then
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
					' columns exist for the header builder to read.
					FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "")
					FnAssignToDS(dsTranMst, "LSTAPPRVDDT", "")
					FnAssignToDS(dsTranMst, "APPROVE", "N")
					FnAssignToDS(dsTranMst, "REJECT", "N")
					FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")
				End If
				FnAssignToDS(dsTranMst, "CRTDBY", strUsrID)
				FnAssignToDS(dsTranMst, "CRTDDT", strLogDtTime)
			ElseIf strOPRTN = "MC" Then
				FnAssignToDS(dsTranMst, "LSTMODBY", strUsrID)
				FnAssignToDS(dsTranMst, "LSTMODDT", strLogDtTime)
				FnAssignToDS(dsTranMst, "APPROVE", "N")
				FnAssignToDS(dsTranMst, "REJECT", "N")
				FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")
			ElseIf strOPRTN = "A" Then
				FnAssignToDS(dsTranMst, "APPROVE", "Y")
				FnAssignToDS(dsTranMst, "REJECT", "N")
				FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")
				FnAssignToDS(dsTranMst, "LSTAPPRVDBY", strUsrID)
				FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
				' Approval builds the FAS voucher records, as an auto-approved new record does; MC
				' and R leave strFASHdr and strFASDet empty.
				FnInitDSForFAS()
				strFASHdr = FnBuildFASRecs(dsTranMst, dsTranDet)
				FnInitFASDS()
				strFASDet = FnBuildFASDet(dsTranMst, dsTranDet)
			End If
			' The builders must run in this order. The header issues strIGrp. The detail assigns
			' serials, TxnIDs and intFinVal. The ledger builder reads dsMiscDet rows by index and
			' intFinVal, so it has to follow the detail builder.
			FnInitializesDS()
			Dim strMiscHdr As String = FnBuildMiscTxnHdrDS(dsTranMst, dsTranDet)
			Dim strMiscDet As String = FnBuildMiscTxnDetDS(dsTranMst, dsTranDet)
			Dim strLdgrXML As String = FnBuildHdrDS(dsTranMst, dsTranDet)
			If strOPRTN = "NC" Or strOPRTN = "GC" Then
				' Sequence numbers were already taken by the builders, outside this transaction;
				' only the database writes below are covered by the rollback.
				objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
				strTxnFlg = "Y"
				arrstrTranInst = objDAL.FnInsertMiscTran(strUnqID, strMiscHdr, strMiscDet, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)
				If arrstrTranInst(0) = "-1" Then
					' After insert the key is rebuilt with the new group ID, and FASTxnID is set
					' to it. The later unauthorized insert and the reply then refer to the saved
					' record.
					strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & strIGrp & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
					dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = strIGrp
					' Every grid row is marked "U" before the grid is returned, so the client
					' treats these rows as already saved.
					FnAssignToDS(dsTranDet, "GrdRecStatus", "U")
					dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
					StrErrMsg = arrstrTranInst(1)
					strMsgs = clsXMLMessage.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, "MSG"))
					StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs, "")
					objILP.ScrXmlCaption = XMLCaption
					' Ledger posting receives the header ledger XML and, when the record was
					' auto-approved, the FAS voucher XML. An empty delete-XML argument means no
					' rows are withdrawn.
					arrstrTranInst = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
					If strOPRTN = "GC" And arrstrTranInst(0) = "-1" Then
						' For a draft confirm, the draft is removed only after posting succeeded.
						' If that removal returns "0", message P027 is appended and the status
						' stays "0", so the whole save is rolled back.
						arrstrTranInst = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
						If arrstrTranInst(0) = "0" Then
							StrErrMsg = Objxmlmsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
						Else
							arrstrTranInst(1) = StrErrMsg
						End If
					Else
						If arrstrTranInst(0) <> "-1" Then
							StrErrMsg = arrstrTranInst(1)
						End If
					End If
				Else
					StrErrMsg = arrstrTranInst(1)
				End If
			ElseIf strOPRTN = "MC" Then
				' Rows removed from the grid arrive as XML fragments. They are wrapped in
				' NewDataSet, and a matching "WH" ledger XML is built so the ledger posting can
				' withdraw their entries.
				If dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") = "" Then
					strDelXML = ""
					strLdgrDelXML = ""
				Else
					strDelXML = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") & "</NewDataSet>"
					strLdgrDelXML = FnBuildDelXMl(dsTranMst, objTTDepr.FnXMLToDS(strDelXML, ""))
				End If
				objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
				strTxnFlg = "Y"
				arrstrTranInst = objDAL.FnModifyMiscTran(strUnqID, strMiscHdr, strMiscDet, strDelXML, strMnuID, strOPRTN, strLang, Xmlstr)
				If arrstrTranInst(0) = "-1" Then
					StrErrMsg = arrstrTranInst(1)
					dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
					objILP.ScrXmlCaption = XMLCaption
					arrstrTranInst = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, strLdgrDelXML, strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
					If Not arrstrTranInst(0) = "-1" Then
						StrErrMsg = arrstrTranInst(1)
					End If
				Else
					StrErrMsg = arrstrTranInst(1)
				End If
			ElseIf strOPRTN = "R" Then
				objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
				strTxnFlg = "Y"
				' The unauthorized record is rejected first. If that does not return "-1",
				' arrstrTranInst is left unset, which fails the final status test and rolls back.
				strArrRetValues = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
				If strArrRetValues(0) = "-1" Then
					arrstrTranInst = objDAL.FnRejectMiscTran(strUnqID, strMiscHdr, strMiscDet, "", strMnuID, strOPRTN, strLang, Xmlstr)
					StrErrMsg = arrstrTranInst(1)
				End If
			ElseIf strOPRTN = "A" Then
				strMsgs = ""
				Dim strRtnVal As String
				strDelXML = ""
				Dim objUA As TTUnAuthorized = objUnAuth
				objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
				strTxnFlg = "Y"
				' FnApprove codes: "1" allows approval to proceed; "2" (already approved) is
				' treated as success with P014; "3", "4" and "5" map to P007, V040 and P008 and
				' leave a status that rolls back.
				arrstrTranInst = objUA.FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)

				If arrstrTranInst(0) = "1" Then
					arrstrTranInst = objDAL.FnApproveMiscTran(strUnqID, strMiscHdr, strMiscDet, strDelXML, strMnuID, strOPRTN, strLang, Xmlstr)
					If arrstrTranInst(0) = "-1" Then
						StrErrMsg = arrstrTranInst(1)
						objILP.ScrXmlCaption = XMLCaption
						arrstrTranInst = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASHdr, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
					End If
					If arrstrTranInst(0) = "-1" Then
						strMsgs = ""
						' Element 2 of the ledger result, when not "0", is put into message P042
						' and appended after the approval message.
						If Not (arrstrTranInst(2) = "0") Then
							strMsgs = clsXMLMessage.FnAssgnMsgParam(arrstrTranInst(2).ToString(), objTTDepr.FNReadResource("P042", strLang, "MSG"))
						End If
						' After a successful approval the unauthorized copy is deleted. A failure
						' there only changes the message (E002 instead of P003) and does not
						' change the status used for commit.
						arrstrTranInst = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
						If arrstrTranInst(0) = "-1" Then
							strUnAthOprtn = "P003"
						Else
							strUnAthOprtn = "E002"
						End If
					Else
						StrErrMsg = arrstrTranInst(1)
					End If
				ElseIf arrstrTranInst(0) = "2" Then  'Already Operator 1 approved your record
					strUnAthOprtn = "P014"
					arrstrTranInst(0) = "-1"
				ElseIf arrstrTranInst(0) = "3" Then  'Already Operator 1 rejects your record
					strUnAthOprtn = "P007"
				ElseIf arrstrTranInst(0) = "4" Then  'Sendtooedit = ""
					strUnAthOprtn = "V040"
				ElseIf arrstrTranInst(0) = "5" Then  'document modifies again please approve it again
					strUnAthOprtn = "P008"
				End If
				objUA = Nothing
				If Not strUnAthOprtn = "" Then
					StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strUnAthOprtn, "PROCESS", objTTDepr.FNReadResource(strUnAthOprtn, strLang, "MSG"), "")
					If Not strMsgs = "" Then
						StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
					End If
				End If

			End If
			' After a successful insert or modify, an approval check result of "-1" means the
			' record must wait for approval, so the full screen XML is saved as an unauthorized
			' record. Any other result just keeps the status at "-1".
			If arrstrTranInst(0) = "-1" And (strOPRTN = "NC" Or strOPRTN = "GC" Or strOPRTN = "MC") Then
				arrstrTranInst = objUnAuth.FnChkApprv(strUnqID, strMnuID)
				If arrstrTranInst(0) = "-1" Then
					arrstrTranInst = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)
					If arrstrTranInst(0) = "0" Then
						StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
					End If
				Else
					arrstrTranInst(0) = "-1"
				End If
			End If
			' One status decides commit or rollback for every write made since the transaction
			' began in this method.
			If arrstrTranInst(0) = "-1" Then
				objTxn.FuncCommitTransaction(strUnqID)
				strArrRetValues(0) = "-1"
				strArrRetValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
			Else
				objTxn.FuncRollbackTransaction(strUnqID)
				strArrRetValues(0) = "0"
				strArrRetValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
			End If
			Return strArrRetValues
		Catch
			' The transaction is rolled back only if it was begun, because an exception in the
			' builders happens before any transaction exists.
			If strTxnFlg = "Y" Then
				objTxn.FuncRollbackTransaction(strUnqID)
			End If
			Throw
		End Try
	End Function

	''' <summary>
	''' Fills the single MiscTxnHdr row from the screen header and the approval fields set by
	''' FnSetMiscTran, and returns it as attribute-format XML. It also fixes strIGrp, which the
	''' detail and ledger builders reuse.
	''' </summary>
	Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
		Try
			Dim dsAutoNo As New DataSet
			Dim dsKeyDet As New DataSet
			Dim strComGrpID As String
			Dim Hdrdr As DataRow
			Hdrdr = dsMiscHdr.Tables("MiscTxnHdr").NewRow
			dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(Hdrdr)
			If strOPRTN = "NC" Or strOPRTN = "GC" Then
				strTxnId = ""
				' A new record gets the next "IGRP" number for the branch from FnSetAutoNum; other
				' operations keep the existing FASTxnID as the group ID.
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

				.Item("TXTCHQNo") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TXTCHQNo")
				.Item("TTDCHQDt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TTDCHQDt")
				.Item("TXTInFavour") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TXTInFavour")
				.Item("cashamt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("cashamt")
				.Item("BrID1") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("BrID1")
				.Item("PrdID1") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("PrdID1")
				.Item("GLHeadID1") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("GLHeadID1")
				.Item("AcctID1") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("AcctID1")
				.Item("STApp") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STApp")
				.Item("STRegNo") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STRegNo")
				.Item("STPercent") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STPercent")
				.Item("STAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STAmt")

				.Item("STEligiblePercentage") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STEligiblePercentage")
				.Item("STGrossAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STGrossAmt")
				.Item("TDSApp") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TDSApp")
				.Item("TDSPanNo") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TDSPanNo")
				.Item("TDSPercent") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TDSPercent")
				.Item("TDSAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TDSAmt")
				.Item("Narration1") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("Narration1")
				.Item("TLimit") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TLimit")
				.Item("TCumAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TCumAmt")
				.Item("GST") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("GST")
				.Item("JVNo") = ""
				.Item("FASTxnID") = strIGrp
				.Item("TxnID") = ""
				' Each operation copies only the audit fields it set in dsTranMst. For R only
				' Reject = "Y" is written, and the other status columns stay empty.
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
			dsMiscHdr.DataSetName = "NewDataSet"
			dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
			Dim strMiscHdr As String = objTTDepr.FnXMLInAttrFrmt(dsMiscHdr)
			Return strMiscHdr
		Catch exp As Exception
			Throw
		End Try
	End Function

	''' <summary>
	''' Builds one MiscTxnDet row per grid row. It gives serials to rows without one, issues
	''' transaction IDs where missing, and looks up operation and option IDs through the DAL. IDs it
	''' assigns are written back into dsTranDet.
	''' </summary>
	Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
		Try
			Dim Detdr As DataRow
			Dim dsOprID As New DataSet
			Dim dsBusnsOprtnDet As New DataSet
			Dim dsDelRows As New DataSet
			Dim i, intRowAffected As Integer
			Dim strComGrpID, strBranchGlhdID, strTranType, strPrdType, strOpID, strPrdID, strGlhdID, strAcctID As String
			Dim intFinOprMapID, intMaxCount As Integer
			Dim Strdelbrdid As String
			Dim intdr, intcr As Integer
			intMaxCount = 0
			' The largest existing serial among grid rows is found first, so new rows are numbered
			' after it.
			For i = 0 To dsTranDet.Tables(0).Rows.Count - 1
				If Not Trim(dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")) = "" Then
					If CType(dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo"), Integer) > intMaxCount Then
						intMaxCount = dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")
					End If
				End If
			Next
			i = 0
			' Deleted rows count toward the maximum too, so a serial freed by deletion is not
			' given to a new row. For example, grid serials 1, 2 and blank with deleted serial 4
			' give a maximum of 4, and the blank row gets 5.
			If Not Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows")) = "" Then
				dsDelRows = objTTDepr.FnXMLToDS("<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") & "</NewDataSet>", "")
				For i = 0 To dsDelRows.Tables(0).Rows.Count - 1
					If CType(dsDelRows.Tables(0).Rows(i).Item("TxnInsGrpSlNo"), Integer) > intMaxCount Then
						intMaxCount = dsDelRows.Tables(0).Rows(i).Item("TxnInsGrpSlNo")
					End If
				Next
			End If
			' Stored before new serials are added, so FnBuildHdrDS starts its counter from the
			' same base.
			intFinVal = intMaxCount
			For i = 0 To dsTranDet.Tables(0).Rows.Count - 1
				Detdr = dsMiscDet.Tables("MiscTxnDet").NewRow
				dsMiscDet.Tables("MiscTxnDet").Rows.Add(Detdr)
				strPrdID = dsTranDet.Tables(0).Rows(i).Item("PrdID")
				strGlhdID = dsTranDet.Tables(0).Rows(i).Item("GLHeadID")
				strTranType = dsTranDet.Tables(0).Rows(i).Item("TxnType")
				strOptnTypeID = dsTranDet.Tables(0).Rows(i).Item("OptnTypeID")
				' On the first row, a non-empty BOID is used directly as the operation ID; the
				' credit lookup still runs because the product type is read from its second table.
				If i = 0 Then
					If Not (Trim(dsTranDet.Tables(0).Rows(i).Item("BOID"))) = "" Then
						strOpID = dsTranDet.Tables(0).Rows(i).Item("BOID")
						dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
					Else
						If dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Credit" Then
							dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
							strOpID = dsOprID.Tables(0).Rows(0).Item("OprtnId")
						Else
							dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
							strOpID = dsOprID.Tables(0).Rows(0).Item("OprtnId")
						End If
					End If
				Else
					If dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Credit" Then
						dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
						strOpID = dsOprID.Tables(0).Rows(0).Item("OprtnId")
					Else
						dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
						strOpID = dsOprID.Tables(0).Rows(0).Item("OprtnId")
					End If
				End If

				' The product type picks the TXN sequence and is taken from the second table of
				' the operation lookup.
				strPrdType = dsOprID.Tables(1).Rows(0).Item("PrdType")
				dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGlhdID, IIf(strTranType = "Debit", "D", "C"), strOpID, strOptnTypeID)

				With dsMiscDet.Tables(0).Rows(i)
					If Trim(dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")) = "" Then
						.Item("TxnInsGrpSlNo") = intMaxCount + 1
						dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo") = intMaxCount + 1
						intMaxCount = intMaxCount + 1
					Else
						.Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")
					End If
					If Trim(dsTranDet.Tables(0).Rows(i).Item("TxnIDHdr")) = "" Then
						' A row with no transaction ID gets a new number from the sequence
						' "<PrdType>TXN" for the branch. The ID is stored in the grid as well, so
						' the ledger builders see the same value.
						dsTranDet.Tables(0).Rows(i).Item("TxnIDHdr") = FnSetAutoNum(strPrdType & "TXN", strBrId)
						.Item("TxnID") = dsTranDet.Tables(0).Rows(i).Item("TxnIDHdr")
					Else
						.Item("TxnID") = dsTranDet.Tables(0).Rows(i).Item("TxnIDHdr")
					End If
					.Item("BrId") = dsTranDet.Tables(0).Rows(i).Item("BrID")
					.Item("PrdId") = dsTranDet.Tables(0).Rows(i).Item("PrdID")
					.Item("AcctId") = dsTranDet.Tables(0).Rows(i).Item("AcctID")
					.Item("GlHeadId") = dsTranDet.Tables(0).Rows(i).Item("GlHeadID")
					If dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Credit" Then
						.Item("OprType") = "MISCTRANCR"
					Else
						.Item("OprType") = "MISCTRANDR"
					End If
					.Item("OprID") = strOpID
					.Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnType")
					.Item("OptnTypeID") = dsTranDet.Tables(0).Rows(i).Item("OptnTypeID")
					.Item("OptnID") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnId")
					.Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Debit", "D", "C")
					' Debit rows take DrAmt and all other rows take CrAmt, because the ledger
					' carries one amount with a D/C type.
					.Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(i).Item("DrAmt"), dsTranDet.Tables(0).Rows(i).Item("CrAmt"))
					.Item("TxnCyID") = dsTranDet.Tables(0).Rows(i).Item("TxnCyID")
					.Item("ValueDt") = dsTranDet.Tables(0).Rows(i).Item("ValueDt")
					.Item("AvailDt") = ""
					.Item("ProcessingDt") = ""
					.Item("Narration") = dsTranDet.Tables(0).Rows(i).Item("Narration")
					.Item("Realised") = ""
					.Item("RealisedDt") = ""
					' A new confirm marks every row "NI"; other operations keep the grid's own
					' status, which the ledger builder uses to tell inserted rows from updated
					' ones.
					If strOPRTN = "NC" Then
						.Item("GrdRecStatus") = "NI"
					Else
						.Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(i).Item("GrdRecStatus")
					End If
				End With
			Next
			dsMiscDet.DataSetName = "NewDataSet"
			dsMiscDet.Tables(0).TableName = "MiscTxndet"
			Dim strMiscDet As String = objTTDepr.FnXMLInAttrFrmt(dsMiscDet)
			Return strMiscDet
		Catch exp As Exception
			Throw
		End Try
	End Function

	''' <summary>
	''' Builds instrument ledger XML with one
	''' &lt;Ledger&gt;&lt;NewDataSet&gt;header+detail&lt;/NewDataSet&gt;&lt;/Ledger&gt; block per
	''' grid row. Both single-row tables are reused: each row is filled at index 0, serialized,
	''' appended and removed. With no grid rows the loop never runs and the result is Nothing.
	''' </summary>
	Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
		Try
			Dim OWNHDR As DataRow
			Dim OWNDet As DataRow
			Dim dsDrOprID As DataSet
			Dim dsCrOprID As DataSet
			Dim dsCrOprnID As DataSet
			Dim dsDrOprnID As DataSet
			Dim dsBusnsOprtnDet As DataSet
			Dim i As Integer
			Dim j As Integer = 0
			Dim strBRSID As String
			Dim strBRDID As String
			Dim strPrdID As String
			Dim strAcctID As String
			Dim strGlHeadID As String
			Dim strOprID As String
			Dim strType As String
			Dim strLdgrXML As String
			Dim StrXml As String
			Dim intInsGrpSlNo As Integer
			Dim strPrdType, strOptnType, strTranType, strMnlId As String

			dsDrOprID = New DataSet
			dsCrOprID = New DataSet
			dsCrOprnID = New DataSet
			dsDrOprnID = New DataSet
			dsBusnsOprtnDet = New DataSet
			intInsGrpSlNo = intFinVal

			' BRDID is not part of the base detail layout. It is added here, on the dataset that
			' FnInitializesDS created for this save, and filled only for BRS rows.
			dsOwnDet.Tables("DetailLdgr").Columns.Add("BRDID", System.Type.GetType("System.String"))
			For i = 0 To dsTranDet.Tables(0).Rows.Count - 1

				OWNHDR = dsOwnHdr.Tables("HeaderLdgr").NewRow
				dsOwnHdr.Tables("HeaderLdgr").Rows.Add(OWNHDR)
				dsCrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(i).Item("PrdID"))
				dsDrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(i).Item("PrdID"))

				dsCrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
				dsDrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
				strPrdType = dsCrOprID.Tables(1).Rows(0).Item("PrdType")
				With dsOwnHdr.Tables(0).Rows(j)
					.Item("BrID") = dsTranDet.Tables(0).Rows(i).Item("BrID")
					.Item("PrdID") = dsTranDet.Tables(0).Rows(i).Item("PrdID")
					.Item("AcctID") = dsTranDet.Tables(0).Rows(i).Item("AcctID")
					.Item("OprBrID") = strBrId
					' The transaction ID comes from dsMiscDet at the same index. This requires
					' FnBuildMiscTxnDetDS to have run first on the same rows in the same order.
					.Item("TxnID") = dsMiscDet.Tables(0).Rows(i).Item("TxnID")
					.Item("FASTxnID") = strIGrp
					.Item("InsGrpID") = strIGrp
					.Item("JVNo") = ""
					If dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Credit" Then
						.Item("OprType") = "MISCTRANCR"
						' A BOID on the row overrides the default operation ID looked up for the
						' credit or debit direction.
						If Trim(dsTranDet.Tables(0).Rows(i).Item("BOID")) = "" Then
							.Item("OprID") = dsCrOprID.Tables(0).Rows(0).Item("OprtnId")
						Else
							.Item("OprID") = dsTranDet.Tables(0).Rows(i).Item("BOID")
						End If
					Else
						.Item("OprType") = "MISCTRANDR"
						If Trim(dsTranDet.Tables(0).Rows(i).Item("BOID")) = "" Then
							.Item("OprID") = dsDrOprID.Tables(0).Rows(0).Item("OprtnId")
						Else
							.Item("OprID") = dsTranDet.Tables(0).Rows(i).Item("BOID")
						End If
					End If
					.Item("BusnsDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")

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
						' On modify, rows added in this session (MI/NI) are inserts and the rest
						' are updates. CrtdDt and CrtdBy are then set to the modification values
						' for both kinds of row.
						If dsTranDet.Tables(0).Rows(i).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(i).Item("GrdRecStatus") = "NI" Then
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

					.Item("CyFK") = dsTranDet.Tables(0).Rows(i).Item("TxnCyID")
					' HdrUnqID ties each header to its detail row within one Ledger block; both
					' get i + 1.
					.Item("HdrUnqID") = i + 1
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
				strLdgrXML += "<Ledger><NewDataSet>" & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")

				OWNDet = dsOwnDet.Tables("DetailLdgr").NewRow
				dsOwnDet.Tables("DetailLdgr").Rows.Add(OWNDet)
				strPrdID = dsTranDet.Tables(0).Rows(i).Item("PrdID")
				strGlHeadID = dsTranDet.Tables(0).Rows(i).Item("GLHeadID")
				strType = dsTranDet.Tables(0).Rows(i).Item("TxnType")
				strOptnTypeID = dsTranDet.Tables(0).Rows(i).Item("OptnTypeID")
				strOprID = dsOwnHdr.Tables(0).Rows(j).Item("OprID")

				dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGlHeadID, IIf(strType = "Debit", "D", "C"), strOprID, strOptnTypeID)
				With dsOwnDet.Tables(0).Rows(j)
					.Item("TxnIDSubSlNo") = 1
					.Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnType")
					.Item("OptnTypeID") = dsTranDet.Tables(0).Rows(i).Item("OptnTypeID")
					.Item("OptnName") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnName")

					' The option ID in the ledger detail is the row's GL head ID, not the option
					' ID returned by the operation lookup.
					.Item("OptnID") = dsTranDet.Tables(0).Rows(i).Item("GLHeadID")
					.Item("SetlmntID") = dsBusnsOprtnDet.Tables(1).Rows(0).Item("SetlmntId")
					.Item("SetlmntOptnName") = dsBusnsOprtnDet.Tables(1).Rows(0).Item("SetlmntName")
					.Item("Amount") = IIf(dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(i).Item("DrAmt"), dsTranDet.Tables(0).Rows(i).Item("CrAmt"))
					.Item("TxnID") = dsMiscDet.Tables(0).Rows(i).Item("TxnID")
					.Item("FASTxnID") = strIGrp
					If strOPRTN = "NC" Or strOPRTN = "GC" Then
						.Item("GrdRecStatus") = "I"
					ElseIf strOPRTN = "MC" Then
						If dsTranDet.Tables(0).Rows(i).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(i).Item("GrdRecStatus") = "NI" Then
							.Item("GrdRecStatus") = "I"
						Else
							.Item("GrdRecStatus") = "U"
						End If
					End If
					.Item("TokenNo") = 0
					' For BRS-type products, only new rows (MI/NI) get a BRDID from the BRS
					' sequence; updated rows keep none.
					If strPrdType = "BRS" Then
						If dsTranDet.Tables(0).Rows(i).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(i).Item("GrdRecStatus") = "NI" Then
							.Item("BRDID") = FnSetAutoNum(strPrdType, strBrId)
						End If
					End If

					' Contra operation: when the first grid row has a BOID, every later row uses
					' that BOID as its contra. The first row, like every row when no BOID is
					' given, uses the opposite direction's default operation.
					If Not Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) = "" Then
						If Not i = 0 Then
							.Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
						Else
							If strType = "Credit" Then
								.Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0).Item("OprtnId")
							Else
								.Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0).Item("OprtnId")
							End If
						End If
					Else
						If strType = "Credit" Then
							.Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0).Item("OprtnId")
						Else
							.Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0).Item("OprtnId")
						End If
					End If
					.Item("TxnBrID") = ""
					.Item("TxnPrdID") = ""
					.Item("TxnACNo") = ""
					.Item("TxnJVNo") = ""
					.Item("TXTCHQNo") = dsTranMst.Tables(0).Rows(0).Item("TXTCHQNo")
					.Item("TTDCHQDt") = dsTranMst.Tables(0).Rows(0).Item("TTDCHQDt")
					.Item("TXTInFavour") = dsTranMst.Tables(0).Rows(0).Item("TXTInFavour")
					.Item("ValueDt") = dsTranDet.Tables(0).Rows(i).Item("ValueDt")
					.Item("AvailDt") = ""
					.Item("Narration") = dsTranDet.Tables(0).Rows(i).Item("Narration")
					.Item("HdrUnqID") = i + 1

					' Only a serial that is exactly one space takes the counter path; serials
					' filled by FnBuildMiscTxnDetDS take the else path.
					If dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo") = " " Then
						.Item("InsGrpSlNo") = intInsGrpSlNo + 1
						intInsGrpSlNo = intInsGrpSlNo + 1
					Else
						.Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")
					End If
					.Item("MnLdgrInsGrpID") = ""
					.Item("MnLdgrInsGrpSlNo") = ""
					.Item("Ldgr") = strPrdType
					.Item("TxnType") = IIf(strType = "Debit", "D", "C")
				End With
				dsOwnDet.DataSetName = "NewDataSet"
				strLdgrXML += clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
				strLdgrXML += "</NewDataSet></Ledger>"

				' Removing the row leaves both tables empty, so index j = 0 holds the next row and
				' each block serializes one row.
				dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
				dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
			Next
			StrXml = strLdgrXML
			Return StrXml
		Catch exp As Exception
			Throw
		End Try
	End Function

	''' <summary>
	''' Builds ledger XML for rows deleted from the grid during a modify. It has the same block
	''' structure as FnBuildHdrDS, but rows are marked "WH", FASTxnID comes from the saved header,
	''' value date is blank, and the stored TxnIDHdr and serial of each deleted row are reused.
	''' </summary>
	Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
		Try
			Dim OWNHDR As DataRow
			Dim OWNDet As DataRow
			Dim dsDrOprID As DataSet
			Dim dsCrOprID As DataSet
			Dim dsCrOprnID As DataSet
			Dim dsDrOprnID As DataSet
			Dim dsBusnsOprtnDet As DataSet
			Dim i As Integer
			Dim j As Integer = 0
			Dim strBRSID As String
			Dim strBRDID As String
			Dim strPrdID As String
			Dim strAcctID As String
			Dim strGlHeadID As String
			Dim strOprID As String
			Dim strType As String
			Dim strLdgrDelXML As String
			Dim StrXml As String
			Dim strOurCurValue As Integer
			Dim strPrdType, strOptnType, strTranType, strMnlId As String
			dsDrOprID = New DataSet
			dsCrOprID = New DataSet
			dsCrOprnID = New DataSet
			dsDrOprnID = New DataSet
			dsBusnsOprtnDet = New DataSet

			For i = 0 To dsTranDet.Tables(0).Rows.Count - 1
				' It uses the HeaderLdgr and DetailLdgr tables that FnBuildHdrDS left empty in the
				' same save, including the BRDID column that it added.
				OWNHDR = dsOwnHdr.Tables("HeaderLdgr").NewRow
				dsOwnHdr.Tables("HeaderLdgr").Rows.Add(OWNHDR)
				dsCrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(i).Item("PrdID"))
				dsDrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(i).Item("PrdID"))
				dsCrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
				dsDrOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
				strPrdType = dsCrOprID.Tables(1).Rows(0).Item("PrdType")
				With dsOwnHdr.Tables(0).Rows(j)
					.Item("BrID") = dsTranDet.Tables(0).Rows(i).Item("BrID")
					.Item("PrdID") = dsTranDet.Tables(0).Rows(i).Item("PrdID")
					.Item("AcctID") = dsTranDet.Tables(0).Rows(i).Item("AcctID")
					.Item("OprBrID") = strBrId
					.Item("TxnID") = dsTranDet.Tables(0).Rows(i).Item("TxnIDHdr")
					.Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
					.Item("InsGrpID") = strIGrp
					.Item("JVNo") = ""
					If dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Credit" Then
						.Item("OprType") = "MISCTRANCR"
						If Trim(dsTranDet.Tables(0).Rows(i).Item("BOID")) = "" Then
							.Item("OprID") = dsCrOprID.Tables(0).Rows(0).Item("OprtnId")
						Else
							.Item("OprID") = dsTranDet.Tables(0).Rows(i).Item("BOID")
						End If
					Else
						.Item("OprType") = "MISCTRANDR"
						If Trim(dsTranDet.Tables(0).Rows(i).Item("BOID")) = "" Then
							.Item("OprID") = dsDrOprID.Tables(0).Rows(0).Item("OprtnId")
						Else
							.Item("OprID") = dsTranDet.Tables(0).Rows(i).Item("BOID")
						End If
					End If
					.Item("BusnsDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
					.Item("GrdRecStatus") = "WH"
					.Item("CyFK") = dsTranDet.Tables(0).Rows(i).Item("TxnCyID")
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
				strLdgrDelXML += "<Ledger><NewDataSet>" & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")

				OWNDet = dsOwnDet.Tables("DetailLdgr").NewRow
				dsOwnDet.Tables("DetailLdgr").Rows.Add(OWNDet)
				strPrdID = dsTranDet.Tables(0).Rows(i).Item("PrdID")
				strGlHeadID = dsTranDet.Tables(0).Rows(i).Item("GLHeadID")
				strType = dsTranDet.Tables(0).Rows(i).Item("TxnType")
				strOptnTypeID = dsTranDet.Tables(0).Rows(i).Item("OptnTypeID")
				strOprID = dsOwnHdr.Tables(0).Rows(j).Item("OprID")

				dsBusnsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGlHeadID, IIf(strType = "Debit", "D", "C"), strOprID, strOptnTypeID)
				With dsOwnDet.Tables(0).Rows(j)
					.Item("TxnIDSubSlNo") = 1
					.Item("OptnType") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnType")
					.Item("OptnTypeID") = dsTranDet.Tables(0).Rows(i).Item("OptnTypeID")
					.Item("OptnName") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnName")
					.Item("OptnID") = dsBusnsOprtnDet.Tables(0).Rows(0).Item("OptnId")
					.Item("SetlmntID") = dsBusnsOprtnDet.Tables(1).Rows(0).Item("SetlmntId")
					.Item("SetlmntOptnName") = dsBusnsOprtnDet.Tables(1).Rows(0).Item("SetlmntName")
					.Item("Amount") = IIf(dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(i).Item("DrAmt"), dsTranDet.Tables(0).Rows(i).Item("CrAmt"))
					.Item("TxnID") = dsTranDet.Tables(0).Rows(i).Item("TxnIDHdr")
					.Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
					.Item("GrdRecStatus") = "WH"
					.Item("TokenNo") = 0
					If Not Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) = "" Then
						If Not i = 0 Then
							.Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
						Else
							If strType = "Credit" Then
								.Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0).Item("OprtnId")
							Else
								.Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0).Item("OprtnId")
							End If
						End If
					Else
						If strType = "Credit" Then
							.Item("ContraOprtnID") = dsDrOprnID.Tables(0).Rows(0).Item("OprtnId")
						Else
							.Item("ContraOprtnID") = dsCrOprnID.Tables(0).Rows(0).Item("OprtnId")
						End If
					End If
					.Item("TxnBrID") = ""
					.Item("TxnPrdID") = ""
					.Item("TxnACNo") = ""
					.Item("TxnJVNo") = ""
					' These three columns are read from the header copy, so the screen header must
					' have them when a modify removes rows.
					.Item("TXTtrBrID") = dsTranMst.Tables(0).Rows(0).Item("TXTtrBrID")
					.Item("TXTTrnACNo") = dsTranMst.Tables(0).Rows(0).Item("TXTTrnACNo")
					.Item("TXTCHQSlNo") = dsTranMst.Tables(0).Rows(0).Item("TXTCHQSlNo")
					.Item("TXTCHQNo") = dsTranMst.Tables(0).Rows(0).Item("TXTCHQNo")
					.Item("TTDCHQDt") = dsTranMst.Tables(0).Rows(0).Item("TTDCHQDt")
					.Item("TXTInFavour") = dsTranMst.Tables(0).Rows(0).Item("TXTInFavour")
					.Item("TxnChqNo") = ""
					.Item("TxnChqDt") = ""
					.Item("TxnDraweeBnk") = ""
					.Item("TxnDraweeBrn") = ""
					.Item("TxnInFavourof") = ""
					.Item("Realised") = ""
					.Item("RealisedDt") = ""
					.Item("ValueDt") = ""
					.Item("AvailDt") = ""
					.Item("Narration") = dsTranDet.Tables(0).Rows(i).Item("Narration")
					.Item("HdrUnqID") = ""
					.Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")
					.Item("MnLdgrInsGrpID") = ""
					.Item("MnLdgrInsGrpSlNo") = ""
					.Item("Ldgr") = strPrdType
				End With
				dsOwnDet.DataSetName = "NewDataSet"
				strLdgrDelXML += clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
				strLdgrDelXML += "</NewDataSet></Ledger>"

				dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
				dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
			Next
			StrXml = strLdgrDelXML
			Return StrXml
		Catch exp As Exception
			Throw
		End Try
	End Function

	''' <summary>
	''' Returns a dataset with the same schema as dsTranDet that holds only the rows whose TxnType
	''' equals strFilterTyp. LoadDataRow with False keeps the copied rows in a pending row state
	''' instead of accepting them.
	''' </summary>
	Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet
		Dim objTempDS As New DataSet
		Dim dsTranDetail As New DataSet
		Dim dtDT As New DataTable
		Dim strArrowcollection As DataRowCollection
		Dim i As Integer
		Dim drUpd As DataRow = dtDT.NewRow()

		dsTranDetail = dsTranDet.Copy()

		' The schema goes through XML so the new dataset has the same tables and columns but no
		' rows.
		Dim strSchema As String = dsTranDetail.GetXmlSchema().ToString()
		Dim STR As Object = New IO.StringReader(strSchema)
		objTempDS.ReadXmlSchema(STR)

		If Not dsTranDetail.Tables(0).DefaultView.Count = 0 Then
			dtDT = dsTranDetail.Tables(0).Copy
		End If

		Dim arrDataRows() As Object = dsTranDetail.Tables(0).Select("TxnType = '" & strFilterTyp & "'")
		For i = 0 To arrDataRows.Length - 1
			Dim dataArray As Object() = arrDataRows(i).ItemArray()
			objTempDS.Tables(0).LoadDataRow(dataArray, False)
		Next
		Return objTempDS
	End Function

	''' <summary>
	''' Replaces the four builder datasets with empty ones. Rows from a previous save in the same
	''' instance therefore never leak into the next one.
	''' </summary>
	Private Function FnInitializesDS()
		Try
			Call FnInitMiscHdrDS()
			Call FnInitMiscDetDS()
			Call FnInitOwnHdrDS()
			Call FnInitOwnDetlDS()

		Catch exp As Exception
			Throw
		End Try
	End Function

	''' <summary>
	''' Layout of the ledger header row; every column is a string, so numeric and date values are
	''' passed as text.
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
			End With
		Catch exp As Exception
			Throw
		End Try
	End Function

	''' <summary>
	''' Layout of the ledger detail row. TokenNo is the only Int32 column, which is why the builders
	''' assign it 0 rather than a string.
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
		Catch exp As Exception
			Throw
		End Try
	End Function

	''' <summary>
	''' Layout of the MiscTxnHdr row sent to the DAL insert, modify, approve and reject calls.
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
				.Add("TXTtrBrID", System.Type.GetType("System.String"))
				.Add("TXTTrnACNo", System.Type.GetType("System.String"))
				.Add("TXTCHQSlNo", System.Type.GetType("System.String"))
				.Add("TXTCHQNo", System.Type.GetType("System.String"))
				.Add("TTDCHQDt", System.Type.GetType("System.String"))
				.Add("TXTInFavour", System.Type.GetType("System.String"))
				.Add("cashamt", System.Type.GetType("System.String"))
				.Add("BrID1", System.Type.GetType("System.String"))
				.Add("PrdID1", System.Type.GetType("System.String"))
				.Add("AcctID1", System.Type.GetType("System.String"))
				.Add("GLHeadID1", System.Type.GetType("System.String"))
				.Add("DBrID1", System.Type.GetType("System.String"))
				.Add("DPrdID1", System.Type.GetType("System.String"))
				.Add("DAcctID1", System.Type.GetType("System.String"))
				.Add("DGLHeadID1", System.Type.GetType("System.String"))
				.Add("STApp", System.Type.GetType("System.String"))
				.Add("STRegNo", System.Type.GetType("System.String"))
				.Add("STPercent", System.Type.GetType("System.String"))
				.Add("STAmt", System.Type.GetType("System.String"))
				.Add("STEligiblePercentage", System.Type.GetType("System.String"))
				.Add("STGrossAmt", System.Type.GetType("System.String"))
				.Add("TDSApp", System.Type.GetType("System.String"))
				.Add("TDSPanNo", System.Type.GetType("System.String"))
				.Add("TDSPercent", System.Type.GetType("System.String"))
				.Add("TDSAmt", System.Type.GetType("System.String"))
				.Add("Narration1", System.Type.GetType("System.String"))
				.Add("TLimit", System.Type.GetType("System.String"))
				.Add("TCumAmt", System.Type.GetType("System.String"))
				.Add("GST", System.Type.GetType("System.String"))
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
		Catch exp As Exception
			Throw
		End Try
	End Function

	''' <summary>
	''' Layout of the MiscTxnDet rows; the table name is changed to "MiscTxndet" just before
	''' serialization.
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
		Catch exp As Exception
			Throw
		End Try
	End Function

	''' <summary>
	''' Layout of the single FAS detail row that carries branch, business date, creator and
	''' transaction ID.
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
		Catch exp As Exception
			Throw
		End Try
	End Function

	''' <summary>
	''' Writes one FASDet row from the header copy and session fields. For a new record FASTxnID is
	''' still the screen value at this point, since the group number is issued later by the header
	''' builder.
	''' </summary>
	Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
		Try
			Dim Detdr As DataRow
			Dim i As Integer
			Detdr = dsFasDet.Tables("FASDet").NewRow
			dsFasDet.Tables("FASDet").Rows.Add(Detdr)
			With dsFasDet.Tables(0).Rows(0)
				.Item("BrID") = strBrId
				.Item("BusnDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
				.Item("CrtdBy") = strUsrID
				.Item("CrtdDt") = strLogDt
				.Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
			End With
			Dim strFASDet As String
			strFASDet = objTTDepr.FnXMLInAttrFrmt(dsFasDet)
			Return strFASDet

		Catch
			Throw
		End Try
	End Function

	''' <summary>
	''' Dispatcher for view-style loads. It relies on strOPRTN and strUnqID set by FnFetchFrmDB. "V"
	''' and "M" must pass key-field validation before details are fetched; "G", "U" and "H" go to
	''' the draft/unauthorized fetch.
	''' </summary>
	Private Function FnView(ByVal XMLStr As String) As String()
		Try
			Dim arrstrViewStr(2) As String
			objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

			Select Case strOPRTN
				Case "V", "M"
					arrstrViewStr = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
					If arrstrViewStr(0) = "-1" Then

						arrstrViewStr = FnFetchDetls(XMLStr)
					End If
				Case "G", "U", "H"
					arrstrViewStr = FnFetchHDU(XMLStr)
			End Select
			Return arrstrViewStr

		Catch
			Throw
		End Try
	End Function

	''' <summary>
	''' Print path. It runs rule validation unless AllowOverride is set, builds report parameters
	''' for report "VchrLst" and stores the report URL in TBLCONTROLDEF. It uses the connection key
	''' set by FnSetToDB, and the lang field is overwritten from evUsrBrwLang.
	''' </summary>
	Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
		Dim LdgrDat As New DataSet
		Dim dsRptParams As New DataSet
		Dim dsGenDet As New DataSet
		Dim LdgrDat3 As DataSet
		Dim dsview As DataSet
		Dim dsTranMst1 As DataSet
		Dim strRptURL As String
		Dim arrstrNew(3) As String
		Dim arrstrTranInst(2) As String
		Dim dsOld As New DataSet
		Dim strReceiptNo As String = ""
		Dim arrstrViewStr(2) As String
		Dim StrArrPrint(2) As String
		Dim strRepParamArr() As String
		Dim strRepFldArr() As String
		Dim strRepTblArr() As String
		Dim strArrFetchApprDet(2) As String
		Dim strExpMsg As String

		Try
			objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
			strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
			strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
			strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
			strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
			strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
			strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
			Dim strBrId As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")

			strConn = objBConfg.GetCnStr
			objTxn.FuncCreateConnection(strUnqID, strConn)

			Dim strRptId As String = "VchrLst"
			Dim StrInput As String
			StrInput = objTTDepr.FnDSToXML(dsOM)

			Dim dstblcont As New DataSet
			' The second column of TBLCONTROL holds XML that becomes the parameter source table.
			' Voucher date, type "JVP", option "ALL" and the transaction ID as FromNo are written
			' into its first two rows, so it must have at least two.
			dstblcont = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item(1), "")
			dstblcont.Tables(0).TableName = "TBLCONTROL"
			dstblcont.Tables(0).Columns.Add("VchrDt")
			dstblcont.Tables(0).Columns.Add("VchrType")
			dstblcont.Tables(0).Columns.Add("FromDate")
			dstblcont.Tables(0).Columns.Add("OptionType")
			dstblcont.Tables(0).Columns.Add("ToDate")
			dstblcont.Tables(0).Columns.Add("FromNo")
			dstblcont.Tables(0).Columns.Add("ToNo")
			dstblcont.Tables(0).Rows(0).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
			dstblcont.Tables(0).Rows(0).Item("VchrType") = "JVP"
			dstblcont.Tables(0).Rows(0).Item("FromDate") = ""
			dstblcont.Tables(0).Rows(0).Item("OptionType") = "ALL"
			dstblcont.Tables(0).Rows(0).Item("ToDate") = ""
			dstblcont.Tables(0).Rows(0).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
			dstblcont.Tables(0).Rows(0).Item("ToNo") = ""
			dstblcont.Tables(0).Rows(1).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
			dstblcont.Tables(0).Rows(1).Item("VchrType") = "JVP"
			dstblcont.Tables(0).Rows(1).Item("FromDate") = ""
			dstblcont.Tables(0).Rows(1).Item("OptionType") = "ALL"
			dstblcont.Tables(0).Rows(1).Item("ToDate") = ""
			dstblcont.Tables(0).Rows(1).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
			dstblcont.Tables(0).Rows(1).Item("ToNo") = ""

			If Not AllowOverride = True Then
				arrstrNew = objbr.FnBrValidation(strMnuID, StrInput, strOPRTN, strUnqID, strLang, False, "", "", "", "", "")
			Else
				arrstrNew(0) = "-1"
			End If
			' A validation result of "0" is returned as it is, with its own message XML, and no
			' report is produced.
			If arrstrNew(0) = 0 Then 'In this Case Nothing Has To Be done
			Else
				arrstrNew(0) = "-1"
				arrstrNew = objReports.FnGetParamByOrder(strUnqID, strRptId)
				If arrstrNew(0) = "-1" Then
					dsRptParams = objTTDepr.FnXMLToDS(arrstrNew(1), "")
					ReDim strRepParamArr(dsRptParams.Tables(0).Rows.Count - 1)
					ReDim strRepFldArr(dsRptParams.Tables(0).Rows.Count - 1)
					ReDim strRepTblArr(dsRptParams.Tables(0).Rows.Count - 1)
					Dim i As Integer
					For i = 0 To dsRptParams.Tables(0).Rows.Count - 1
						strRepParamArr(i) = dsRptParams.Tables(0).Rows(i).Item("ParameterName")
						strRepTblArr(i) = dsRptParams.Tables(0).Rows(i).Item("ParamTblName")
						strRepFldArr(i) = dsRptParams.Tables(0).Rows(i).Item("ParameterField")
						StrInput = dsRptParams.Tables(0).Rows(i).Item("ParamSection")

						' Parameter section codes: D reads a field from the prepared control
						' table, H reads an entity variable, X uses the transaction ID and V uses
						' the stored literal. Each entry ends up as "Name=value".
						If StrInput = "D" Then
							strRepParamArr(i) = strRepParamArr(i) & "=" & FnGetFldValues(dstblcont, strRepTblArr(i), strRepFldArr(i))
						ElseIf StrInput = "H" Then
							strRepParamArr(i) = strRepParamArr(i) & "=" & objBSyGen.FnRtnEntColValue(ColnEntVar, strRepFldArr(i))
						ElseIf StrInput = "X" Then
							strRepParamArr(i) = strRepParamArr(i) & "=" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
						ElseIf StrInput = "V" Then
							strRepParamArr(i) = strRepParamArr(i) + "=" + dsRptParams.Tables(0).Rows(i).Item("ParamValue")
						End If
					Next i

					' The connection is closed before the report is rendered; Finally closes the
					' same key again.
					objTxn.FuncCloseConnection(strUnqID)
					strRptURL = objViewReport.ViewReport(strUnqID, strRptId, strUsrID, strRepParamArr, Nothing, Nothing)
					arrstrNew(0) = "-1"
					dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("URL") = strRptURL
					strReceiptNo = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString
					StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " & strReceiptNo & "", "")
					arrstrNew(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
				Else
					arrstrNew(0) = "0"
					StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"), "")
					arrstrNew(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
				End If
			End If
			Return arrstrNew
		Finally
			objTxn.FuncCloseConnection(strUnqID)
		End Try
	End Function

	''' <summary>
	''' Returns row 0 of the first table with the given name, field FieldName. A blank value becomes
	''' the literal text "Null", so a report parameter is never empty. If no table matches, the
	''' function ends without a value and returns Nothing.
	''' </summary>
	Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String

		Dim i As Integer
		Dim RowVal As Object
		Dim Exp As Exception
		Try
			For i = 0 To Ds.Tables.Count - 1
				If Ds.Tables(i).TableName = TableName Then
					RowVal = Ds.Tables(i).Rows(0).Item(FieldName)
					If Len(Trim(RowVal)) = 0 Then
						RowVal = ("Null")
					End If
					Return RowVal
				End If
			Next
		Catch Exp
			Throw
		End Try
	End Function

	''' <summary>
	''' Loads a saved record for view or modify. V shows the stored detail grid and record status. M
	''' shows the pending unauthorized copy, if any, even when the main table returns "0". Status
	''' "6" and other failures become messages P009, P019 or V017.
	''' </summary>
	Private Function FnFetchDetls(ByVal XMLstr As String) As String()
		Try
			Dim strArrVIEW(2) As String
			Dim strArrRetStatus(2) As String

			' The local strDispFld hides the class field and is passed unset to the selection
			' call.
			Dim strFASTxnID, strIBTNo, strBusnDt, strDispFld As String
			Dim dsTemp As New DataSet

			Dim objScrDAL As DAL_ServiceTaxTxn = objDAL

			objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
			strTxnFlg = "Y"

			If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
				dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
			End If
			strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
			strFASTxnID = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
			strBusnDt = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")

			strArrVIEW = objScrDAL.FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strFASTxnID, strDispFld, strBusnDt, "0")
			If strArrVIEW(0) = "-1" Then
				If strOPRTN = "V" Then
					dsTemp = objTTDepr.FnXMLToDS(strArrVIEW(1), "")
					dsTemp.Tables(0).TableName = "ITEMDET"
					' The key columns are removed from the grid rows, since the header already
					' shows them.
					dsTemp.Tables(0).Columns.Remove("FASTxnID")
					dsTemp.Tables(0).Columns.Remove("BusnDt")
					dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsTemp)
					strScrMVal = strIBTNo & "|" & strFASTxnID & "|" & strBusnDt
					' The last two arguments differ from the "N","N" used in FnChkRtnDS.
					Call objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
					strArrVIEW(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
				ElseIf strOPRTN = "M" And strArrVIEW(0) = "-1" Then

					strScrMVal = strIBTNo & "|" & strFASTxnID & "|" & strBusnDt
					strArrVIEW = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)

					If strArrVIEW(0) = "-1" Then
						strArrVIEW = FnChkRtnDS(objTTDepr.FnXMLToDS(strArrVIEW(1), ""), XMLstr)
					End If
				Else
					strArrVIEW(0) = "0"
					StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", objTTDepr.FNReadResource("V038", strLang, "MSG"), "")
					strArrVIEW(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
					strArrVIEW(2) = "0"
				End If
			ElseIf strOPRTN = "M" And strArrVIEW(0) = "0" Then

				strScrMVal = strIBTNo & "|" & strFASTxnID & "|" & strBusnDt
				strArrVIEW = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
				If strArrVIEW(0) = "-1" Then
					strArrVIEW = FnChkRtnDS(objTTDepr.FnXMLToDS(strArrVIEW(1), ""), XMLstr)
				End If
			End If

			If strArrVIEW(0) = "-1" Then
				strArrRetStatus(0) = "-1"
				strArrRetStatus(1) = strArrVIEW(1)
			ElseIf strArrVIEW(0) = "6" Then
				strArrRetStatus(0) = "0"
				StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
				strArrRetStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
			Else
				' Element 2 set to "0" means element 1 already holds the reply XML with its
				' message, so it is passed on without adding another message.
				If strArrVIEW(2) = "0" Then
					strArrRetStatus(0) = "0"
					strArrRetStatus(1) = strArrVIEW(1)
				Else
					strArrRetStatus(0) = "0"
					If strOPRTN = "V" Then
						StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
					Else
						StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
					End If
					strArrRetStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
				End If
			End If
			Return strArrRetStatus
		Catch
			Throw
		End Try
	End Function

	''' <summary>
	''' Loads a draft (G) or an unauthorized record (U) by the HDU key from TBLCONTROLDEF. With no
	''' key, or when the fetch fails, it appends Err012, Err011 or Err013 and returns the request
	''' data again.
	''' </summary>
	Private Function FnFetchHDU(ByVal XMLstr As String) As String()
		Try
			Dim strArrHDU(2) As String
			Dim strArrRetStatus(2) As String
			Dim dsTemp As New DataSet
			Dim dsView As New DataSet
			Dim dtHDR As New DataTable(strTNameHdr)
			Dim dtCNTR As New DataTable("TBLCONTROL")
			Dim dtCNTRDef As New DataTable("TBLCONTROLDEF")
			Dim dtDayTrn As New DataTable("FAS_tDayTrans")

			objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
			strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
			strTxnFlg = "Y"
			If Not strKeyID = "" Then
				If strOPRTN = "G" Then
					strArrHDU = objDrafts.FnGetDraft(strUnqID, strKeyID)
					If strArrHDU(0) = "-1" Then
						strArrHDU = FnChkRtnDS(objTTDepr.FnXMLToDS(strArrHDU(1), ""), XMLstr, strOPRTN)
					End If
				ElseIf strOPRTN = "U" Then
					strArrHDU = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
					If strArrHDU(0) = "-1" Then
						strArrHDU = FnChkRtnDS(objTTDepr.FnXMLToDS(strArrHDU(1), ""), XMLstr, strOPRTN)
					End If
				ElseIf strOPRTN = "H" Then

				End If
			Else
				strArrHDU(0) = "0"
				strArrHDU(1) = XMLstr
			End If

			If Not strArrHDU(0) = "-1" Then
				If strOPRTN = "G" Then
					StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error", objTTDepr.FNReadResource("Err012", strLang, "MSG"), "")
				ElseIf strOPRTN = "H" Then
					StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error", objTTDepr.FNReadResource("Err013", strLang, "MSG"), "")
				ElseIf strOPRTN = "U" Then
					StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error", objTTDepr.FNReadResource("Err011", strLang, "MSG"), "")
				End If
				strArrHDU(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
			End If
			Return strArrHDU
		Catch
			Throw
		End Try
	End Function

	''' <summary>
	''' Saves the screen XML as an unauthorized record for approval. For MC an existing record under
	''' the same key is updated; otherwise a new one is inserted. When a parent menu is set and has
	''' no record for the key, the parent record (with _ParentXML) is inserted first, and a failure
	''' there prevents the child insert.
	''' </summary>
	Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
		Try
			Dim strArrUnAuth(2) As String
			Dim strArrTemp(2) As String
			Dim iTotDelRows As Integer
			Dim objUA As TTUnAuthorized = objUnAuth
			objUA.FuncInitComp()
			If Oprtn = "MC" Then
				strArrUnAuth = objUA.FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
				If strArrUnAuth(0) = "0" Then
					If Not _ParentMnuId = "" Then
						strArrUnAuth = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
						If strArrUnAuth(0) = "0" Then
							strArrUnAuth = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
							If strArrUnAuth(0) = "-1" Then
								strArrUnAuth = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
								' Any non-success from an insert becomes "0", so the caller's "0"
								' test catches every failure code.
								If Not strArrUnAuth(0) = "-1" Then
									strArrUnAuth(0) = "0"
								End If
							Else
								strArrUnAuth(0) = "0"
							End If
						Else
							strArrUnAuth = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
							If Not strArrUnAuth(0) = "-1" Then
								strArrUnAuth(0) = "0"
							End If
						End If
					Else
						strArrUnAuth = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
						If Not strArrUnAuth(0) = "-1" Then
							strArrUnAuth(0) = "0"
						End If
					End If
				Else
					strArrUnAuth = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
				End If
			Else  'Authorize AddMode
				If Not _ParentMnuId = "" Then
					strArrUnAuth = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
					If strArrUnAuth(0) = "0" Then
						strArrUnAuth = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
						If strArrUnAuth(0) = "-1" Then
							strArrUnAuth = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
							If Not strArrUnAuth(0) = "-1" Then
								strArrUnAuth(0) = "0"
							End If
						Else
							strArrUnAuth(0) = "0"
						End If
					Else
						strArrUnAuth = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
						If Not strArrUnAuth(0) = "-1" Then
							strArrUnAuth(0) = "0"
						End If
					End If
				Else
					strArrUnAuth = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
					If Not strArrUnAuth(0) = "-1" Then
						strArrUnAuth(0) = "0"
					End If
				End If
			End If
			objUA = Nothing
			Return strArrUnAuth
		Catch
			Throw
		End Try
	End Function

	''' <summary>
	''' Saves the whole screen as a draft: an insert when there is no HDU key yet, an update of that
	''' draft otherwise. It runs in its own transaction, commits with P005 or rolls back with P026,
	''' and closes the connection itself before FnSetToDB closes it again.
	''' </summary>
	Private Function FnSetDraft(ByVal Xmlstr As String) As String()
		Try
			Dim strArrDraft(2) As String
			Dim strTempKeyID As String
			Dim strDraftValues As String

			objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
			strDraftValues = objTTDepr.FnDSToXML(dsOM)

			strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
			strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
			strDispFld = ""
			objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
			strTxnFlg = "Y"
			strTempKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
			With objDrafts
				If strTempKeyID = "" Then
					strArrDraft = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, strDraftValues, strUsrID, strLogDtTime)
				Else
					strArrDraft = .FnUpdateDraft(strUnqID, strTempKeyID, strDispFld, strDraftValues, strUsrID, strLogDtTime)
				End If
			End With

			If strArrDraft(0) = "-1" Then
				objTxn.FuncCommitTransaction(strUnqId)
				StrErrMsg = Objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
				strArrDraft(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
			Else
				objTxn.FuncRollbackTransaction(strUnqID)
				StrErrMsg = Objxmlmsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
				strArrDraft(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
			End If
			objTxn.FuncCloseConnection(strUnqID)
			Return strArrDraft
		Catch
			If strTxnFlg = "Y" Then
				objTxn.FuncRollbackTransaction(strUnqId)
			End If
			Throw
		End Try
	End Function

	''' <summary>
	''' DS holds a stored record whose first cell of the first row is the full screen dataset as
	''' XML. That XML replaces dsOM, and the current HDU key is put back so later saves update the
	''' same record. When DS has no tables or rows, the array is returned with no values set.
	''' </summary>
	Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
		Try
			Dim strArrRetStatus(2) As String
			Dim dsTemp As New DataSet
			Dim strHDUPKID, strReturnStr As String
			objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
			strHDUPKID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

			If DS.Tables.Count > 0 Then
				If DS.Tables(0).Rows.Count > 0 Then
					strReturnStr = DS.Tables(0).Rows(0).Item(0)
					DS = New DataSet
					DS = objTTDepr.FnXMLToDS(strReturnStr, "")
					If DS.Tables.Count > 0 Then
						If DS.Tables(0).Rows.Count > 0 Then
							dsOM = New DataSet
							dsOM = DS.Copy
							dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strHDUPKID
							strArrRetStatus(0) = "-1"
							' In the U path the unauthorized record is identified by its HDU key,
							' so the record key is taken from it before the status lookup.
							If strOPRTN = "U" Then strScrMVal = strHDUPKID
							If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
								Call objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
							End If
							strArrRetStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
						Else
							strArrRetStatus(0) = "0"
							strArrRetStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
						End If
					Else
						strArrRetStatus(0) = "0"
						strArrRetStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
					End If
				End If
			End If

			Return strArrRetStatus
		Catch
			Throw
		End Try
	End Function

	''' <summary>
	''' Layout of the FAS voucher lines (TransactionDetails) posted with the ledger when a record is
	''' approved.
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
		Catch exp As Exception
			Throw
		End Try
	End Function

	''' <summary>
	''' Builds one FAS voucher line per grid row. Each line gets a voucher type by position, account
	''' data from the row, AvalDt set to the business date and InitFrom "STTDS". Both DrAmt and
	''' CrAmt are copied as they are.
	''' </summary>
	Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
		Try
			Dim Detdr As DataRow
			Dim i As Integer
			For i = 0 To dsTranDet.Tables(0).Rows.Count - 1
				Detdr = DsFas.Tables("TransactionDetails").NewRow
				DsFas.Tables("TransactionDetails").Rows.Add(Detdr)
				With DsFas.Tables(0).Rows(i)
					.Item("OprtngBrID") = strBrId

					' With exactly five rows, rows 0–2 are "BPV" and rows 3–4 "JV". With any other
					' count, rows 0–1 are "BPV" and 2–3 "JV", and rows from index 4 on get no
					' voucher type.
					If dsTranDet.Tables(0).Rows.Count = 5 Then
						If i = 0 Or i = 1 Or i = 2 Then
							.Item("VchType") = "BPV"
						End If
						If i = 3 Or i = 4 Then
							.Item("VchType") = "JV"
						End If
					End If
					If Not dsTranDet.Tables(0).Rows.Count = 5 Then
						If i = 0 Or i = 1 Then
							.Item("VchType") = "BPV"
						End If
						If i = 2 Or i = 3 Then
							.Item("VchType") = "JV"
						End If
					End If
					.Item("VchNo") = ""
					.Item("PrdID") = dsTranDet.Tables(0).Rows(i).Item("PrdID")
					.Item("GLHeadID") = dsTranDet.Tables(0).Rows(i).Item("GLHeadId")
					.Item("AcctID") = dsTranDet.Tables(0).Rows(i).Item("AcctID")
					.Item("AcctBrID") = dsTranDet.Tables(0).Rows(i).Item("BrID")
					.Item("ValDt") = dsTranDet.Tables(0).Rows(i).Item("ValueDt")
					.Item("AvalDt") = strBusnsDt
					.Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Debit", "D", "C")
					.Item("DrAmt") = dsTranDet.Tables(0).Rows(i).Item("DrAmt")
					.Item("CrAmt") = dsTranDet.Tables(0).Rows(i).Item("CrAmt")
					.Item("CyID") = strCyId
					.Item("Narration") = dsTranDet.Tables(0).Rows(i).Item("Narration")
					.Item("InitFrom") = "STTDS"
				End With
			Next
			Dim strFAS As String
			strFAS = objTTDepr.FnXMLInAttrFrmt(DsFas)
			Return strFAS
		Catch
			Throw
		End Try
	End Function

	''' <summary>
	''' Reads the next sequence value for a purpose and branch without storing it back. If the reply
	''' has no rows, the function ends without a value.
	''' </summary>
	Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strBrID As String)
		Try
			Dim ds As New DataSet
			Dim retDs As New DataSet
			Dim strRetString As String
			With objSeqGen
				ds = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID), "")
				If ds.Tables.Count > 0 Then
					If ds.Tables(0).Rows.Count > 0 Then
						strRetString = ds.Tables(0).Rows(0).Item("Value")
						FnGenID = strRetString
						Exit Function
					End If
				End If
			End With
		Catch
			Throw
		End Try
	End Function

	''' <summary>
	''' Stores strCurVal as the sequence value. When the reply's Changed flag is not "0", the
	''' sequence returns a different value and that value is used.
	''' </summary>
	Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBrID As String)
		Try
			Dim ds As New DataSet
			Dim retDs As New DataSet
			Dim strRetString As String
			With objSeqGen
				ds = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
				If ds.Tables(0).Rows(0).Item("Changed") <> "0" Then
					strRetString = ds.Tables(0).Rows(0).Item("Value")
				Else
					strRetString = strCurVal
				End If
			End With
			Return strRetString
		Catch
			Throw
		End Try
	End Function

	''' <summary>
	''' Takes the next sequence value and immediately stores it back so the number is used up. If
	''' the sequence reports Changed = "1", its adjusted value is returned instead. It uses the
	''' strUnqID field, so it must run after an entry point has set it.
	''' </summary>
	Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBrID As String)
		Try
			Dim ds As New DataSet
			Dim retDs As New DataSet
			Dim strRetString As String
			With objSeqGen
				ds = objTTDepr.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
				If ds.Tables.Count > 0 Then
					If ds.Tables(0).Rows.Count > 0 Then
						strRetString = ds.Tables(0).Rows(0).Item("Value")
						retDs = objTTDepr.FnXMLToDS(.SetNextValue(strUnqID, strRetString, strPurpose, "", strBrID), "")
						If retDs.Tables(0).Rows(0).Item("Changed") = "1" Then
							Return retDs.Tables(0).Rows(0).Item("Value")
						Else
							Return strRetString
						End If
					End If
				End If
			End With
		Catch exp As Exception
			Throw
		End Try
	End Function

	''' <summary>
	''' Sets a column on every row of the first table and creates the column as a string if needed.
	''' An empty value adds the column but writes nothing. DataTable matches column names regardless
	''' of case, so names written here in upper case are read later under mixed-case names such as
	''' LstApprvdBy.
	''' </summary>
	Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
		Try
			If Not DSet.Tables(0).Columns.Contains(ItmName) Then
				DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
			End If
			Dim i As Integer
			For i = 0 To DSet.Tables(0).Rows.Count - 1
				If Not ItmVal = "" Then
					DSet.Tables(0).Rows(i).Item(ItmName) = ItmVal.ToString
				End If
			Next
		Catch exp As Exception
			Throw
		End Try
	End Function

	''' <summary>
	''' Builds a one-row HeaderDetail XML for approval, with menu, branch, group ID, business date,
	''' creator and source "MISCELLANEOUS TRANSACTION". Cheque and transfer columns are created but
	''' left empty.
	''' </summary>
	Private Function FnRtnXMLForApprvl() As String
		Try
			Dim dtHdr, dtControl As DataRow
			Dim strXml As String
			Dim arrstrParam(2) As String
			Dim dtColumns As DataColumnCollection
			dsApproval = New DataSet

			With dsApproval
				.DataSetName = "DETAIL"
				.Tables.Add("Table")
				dtColumns = .Tables(0).Columns
				.Tables(0).TableName = "HeaderDetail"
			End With

			With dtColumns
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

			dtHdr = dsApproval.Tables(0).NewRow
			dsApproval.Tables(0).Rows.Add(dtHdr)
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
			strXml = objTTDepr.FnDSToXML(dsApproval)
			Return strXml
		Catch
			Throw
		End Try
	End Function

	''' <summary>
	''' For N and NC it sets evTASKNAME from TaskGrp followed by "HideKeyFlds"; TaskGrp is never
	''' assigned, so the value written is "HideKeyFlds". The dataset is returned unchanged.
	''' </summary>
	Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
		Try
			Dim TaskGrp As String
			Dim strMiscSys As String = "INT_tMiscTxnDet"
			If strOPRTN = "N" Or strOPRTN = "NC" Then
				Call objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", TaskGrp & "HideKeyFlds")
			End If
			Return dsOM
		Catch exp As Exception
			Throw
		End Try
	End Function

End Class
