' Stand-in for the framework's WELNONOFRW.FRW.TTDeveloper.StrManip (not available): DataSet and
' XML conversions, and the message texts read from Resources/MSG.txt of the main code.
Namespace WELNONOFRW.FRW.TTDeveloper
    Public Class StrManip
        Private Shared colMsg As Dictionary(Of String, String)
        ' The DataSet with its schema, so that tables, columns and types come back as they were.
        Public Function FnDSToXML(ByVal dsIn As DataSet) As String
            Dim objWriter As New IO.StringWriter
            dsIn.WriteXml(objWriter, XmlWriteMode.WriteSchema)
            Return objWriter.ToString()
        End Function
        Public Function FnXMLToDS(ByVal strXML As String, Optional ByVal strSchema As String = "") As DataSet
            Dim dsOut As New DataSet
            If strXML <> "" Then dsOut.ReadXml(New IO.StringReader(strXML))
            FnNullToEmpty(dsOut)
            Return dsOut
        End Function
        ' Empty text fields read as "", as the screens expect.
        Private Shared Sub FnNullToEmpty(ByVal dsIn As DataSet)
            For Each dtTbl As DataTable In dsIn.Tables
                For Each dcCol As DataColumn In dtTbl.Columns
                    If dcCol.DataType Is GetType(String) Then
                        dcCol.DefaultValue = ""
                        For Each drRow As DataRow In dtTbl.Rows
                            If drRow.IsNull(dcCol) Then drRow(dcCol) = ""
                        Next
                    End If
                Next
            Next
        End Sub
        ' Each row as one element of its table, the fields as attributes.
        Public Function FnXMLInAttrFrmt(ByVal dsIn As DataSet) As String
            Dim xmlDoc As New XmlDocument
            Dim nodRoot As XmlElement = xmlDoc.AppendChild(xmlDoc.CreateElement(XmlConvert.EncodeLocalName(dsIn.DataSetName)))
            For Each dtTbl As DataTable In dsIn.Tables
                For Each drRow As DataRow In dtTbl.Rows
                    Dim nodRow As XmlElement = nodRoot.AppendChild(xmlDoc.CreateElement(XmlConvert.EncodeLocalName(dtTbl.TableName)))
                    For Each dcCol As DataColumn In dtTbl.Columns
                        If Not drRow.IsNull(dcCol) Then nodRow.SetAttribute(XmlConvert.EncodeLocalName(dcCol.ColumnName), Convert.ToString(drRow(dcCol), Globalization.CultureInfo.InvariantCulture))
                    Next
                Next
            Next
            Return xmlDoc.OuterXml
        End Function
        Public Function FNReadResource(ByVal strCode As String, ByVal strLang As String, ByVal strType As String) As String
            If colMsg Is Nothing Then
                Dim colRead As New Dictionary(Of String, String)
                For Each strLine As String In IO.File.ReadAllLines(IO.Path.Combine(AppContext.BaseDirectory, "Resources", strType & ".txt"))
                    Dim intTab As Integer = strLine.IndexOf(vbTab)
                    If intTab > 0 Then colRead(strLine.Substring(0, intTab)) = strLine.Substring(intTab + 1)
                Next
                colMsg = colRead
            End If
            If colMsg.ContainsKey(strCode) Then
                Return colMsg(strCode)
            Else
                Return strCode
            End If
        End Function
    End Class
End Namespace
