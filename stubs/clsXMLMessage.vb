' Stand-in for the framework's WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage (not available). One
' message carries the entity variables, the screen's DataSet and the messages:
' <WELNONO><EntVar><evScrId>..</evScrId>..</EntVar><DS><NewDataSet>..</NewDataSet></DS>
' <Msgs><Msg Code="P002" Type="PROCESS">text</Msg></Msgs></WELNONO>
Namespace WELNONOFRW.FRW.TTXMLMessage
    Public Class clsXMLMessage
        Private objTTDepr As New TTDeveloper.StrManip
        ' Each entity variable is one Collection holding "Name" and "Value".
        Public Function FuncGetXMLString(ByVal XMLStr As String, ByRef ColnEntVar() As Collection, ByRef dsOM As DataSet, ByRef StrErrMsg As String, _
        Optional ByVal XMLSchema As String = "") As Boolean
            Dim xmlDoc As New XmlDocument
            xmlDoc.LoadXml(XMLStr)
            Dim lstEnt As New List(Of Collection)
            Dim nodEnt As XmlNode = xmlDoc.DocumentElement.SelectSingleNode("EntVar")
            If nodEnt IsNot Nothing Then
                For Each nodVar As XmlNode In nodEnt.ChildNodes
                    Dim colVar As New Collection
                    colVar.Add(nodVar.Name, "Name")
                    colVar.Add(nodVar.InnerText, "Value")
                    lstEnt.Add(colVar)
                Next
            End If
            ColnEntVar = lstEnt.ToArray()
            Dim nodDS As XmlNode = xmlDoc.DocumentElement.SelectSingleNode("DS/*")
            Dim strDS As String = ""
            If nodDS IsNot Nothing Then strDS = nodDS.OuterXml
            dsOM = objTTDepr.FnXMLToDS(strDS)
            Dim nodMsgs As XmlNode = xmlDoc.DocumentElement.SelectSingleNode("Msgs")
            If nodMsgs Is Nothing Then
                StrErrMsg = ""
            Else
                StrErrMsg = nodMsgs.InnerXml
            End If
            Return True
        End Function
        Public Function FuncSetXMLString(ByVal ColnEntVar() As Collection, ByVal dsOM As DataSet, ByVal StrErrMsg As String) As String
            Dim xmlDoc As New XmlDocument
            Dim nodRoot As XmlElement = xmlDoc.AppendChild(xmlDoc.CreateElement("WELNONO"))
            Dim nodEnt As XmlElement = nodRoot.AppendChild(xmlDoc.CreateElement("EntVar"))
            If ColnEntVar IsNot Nothing Then
                For Each colVar As Collection In ColnEntVar
                    nodEnt.AppendChild(xmlDoc.CreateElement(CStr(colVar("Name")))).InnerText = CStr(colVar("Value"))
                Next
            End If
            Dim nodDS As XmlElement = nodRoot.AppendChild(xmlDoc.CreateElement("DS"))
            If dsOM IsNot Nothing Then nodDS.InnerXml = dsOM.GetXml()
            nodRoot.AppendChild(xmlDoc.CreateElement("Msgs")).InnerXml = FnMsgNodes(StrErrMsg)
            Return xmlDoc.OuterXml
        End Function
        ' The Msg elements in StrErrMsg, wherever they stand (a DAL may hand back a whole reply).
        Private Function FnMsgNodes(ByVal StrErrMsg As String) As String
            If StrErrMsg = "" Then Return ""
            Dim xmlDoc As New XmlDocument
            xmlDoc.LoadXml("<x>" & StrErrMsg & "</x>")
            Dim strMsgs As String = ""
            For Each nodMsg As XmlNode In xmlDoc.GetElementsByTagName("Msg")
                strMsgs &= nodMsg.OuterXml
            Next
            Return strMsgs
        End Function
        Public Function FuncAppendMessage(ByVal StrErrMsg As String, ByVal strCode As String, ByVal strType As String, ByVal strText As String, Optional ByVal strParam As String = "") As String
            Dim xmlDoc As New XmlDocument
            Dim nodMsg As XmlElement = xmlDoc.CreateElement("Msg")
            nodMsg.SetAttribute("Code", strCode)
            nodMsg.SetAttribute("Type", strType)
            nodMsg.InnerText = IIf(strParam <> "", FnAssgnMsgParam(strParam, strText), strText)
            Return StrErrMsg & nodMsg.OuterXml
        End Function
        ' Puts the parameter in place of {0} in a message text.
        Public Shared Function FnAssgnMsgParam(ByVal strParam As String, ByVal strText As String) As String
            Return Replace(strText, "{0}", strParam)
        End Function
        ' The inner XML of the first element named strTag ("" when there is none).
        Public Shared Function GetTagValue(ByVal strXML As String, ByVal strTag As String) As String
            Dim xmlDoc As New XmlDocument
            xmlDoc.LoadXml(strXML)
            If xmlDoc.DocumentElement.Name = strTag Then Return xmlDoc.DocumentElement.InnerXml
            Dim nodTag As XmlNodeList = xmlDoc.GetElementsByTagName(strTag)
            If nodTag.Count = 0 Then
                Return ""
            Else
                Return nodTag(0).InnerXml
            End If
        End Function
    End Class
End Namespace
