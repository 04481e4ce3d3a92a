
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Each test runs on a fresh database and calls the screens as the host does.
Public MustInherit Class ScreenTest
    Protected Sub New()
        Environment.SetEnvironmentVariable("WELNONO_CNSTR", "Data Source=" & IO.Path.Combine(IO.Path.GetTempPath(), "welnono-test-" & Guid.NewGuid().ToString("N") & ".db"))
    End Sub

    ' The sample request host/samples/NAME.xml, with the text of every element named by a pair's
    ' first string set to its second.
    Protected Shared Function Req(ByVal strName As String, ByVal ParamArray arrPairs() As String) As String
        Return Again(IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "Requests", strName & ".xml")), arrPairs)
    End Function

    ' A reply (or request) with the text of the named elements changed, to be sent again.
    Protected Shared Function Again(ByVal strXml As String, ByVal ParamArray arrPairs() As String) As String
        Dim xmlDoc As New XmlDocument
        xmlDoc.LoadXml(strXml)
        For i As Integer = 0 To arrPairs.Length - 2 Step 2
            For Each nodSet As XmlNode In xmlDoc.GetElementsByTagName(arrPairs(i))
                nodSet.InnerText = arrPairs(i + 1)
            Next
        Next
        Return xmlDoc.OuterXml
    End Function

    Protected Shared Function CallScreen(ByVal strScreen As String, ByVal strEntry As String, ByVal strRequest As String, ByVal ParamArray arrExtra() As String) As Object
        Return WELNONO.Host.Program.CallScreen(strScreen, strEntry, strRequest, arrExtra)
    End Function

    ' The text of the first node the XPath finds in a reply ("" when none).
    Protected Shared Function Pick(ByVal strReply As String, ByVal strXPath As String) As String
        Dim xmlDoc As New XmlDocument
        xmlDoc.LoadXml(strReply)
        Dim nodFound As XmlNode = xmlDoc.SelectSingleNode(strXPath)
        If nodFound Is Nothing Then
            Return ""
        End If
        Return nodFound.InnerText
    End Function

    ' The codes of the reply's messages, space separated.
    Protected Shared Function Codes(ByVal strReply As String) As String
        Dim xmlDoc As New XmlDocument
        xmlDoc.LoadXml(strReply)
        Dim strCodes As String = ""
        For Each nodMsg As XmlElement In xmlDoc.SelectNodes("//Msgs/Msg")
            strCodes = strCodes & " " & nodMsg.GetAttribute("Code")
        Next
        Return Mid(strCodes, 2)
    End Function

    ' The first field of the first row as text ("" when there is none).
    Protected Shared Function Sql(ByVal strSql As String, ByVal ParamArray arrParams() As Object) As String
        WELNONO.Host.Program.EnsureDatabase()
        Using objConn As New SqliteConnection(New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr())
            objConn.Open()
            Using objCmd As SqliteCommand = objConn.CreateCommand()
                objCmd.CommandText = strSql
                For i As Integer = 0 To arrParams.Length - 1
                    objCmd.Parameters.AddWithValue("@p" & i, arrParams(i))
                Next
                Return Convert.ToString(objCmd.ExecuteScalar())
            End Using
        End Using
    End Function
End Class
