' The start: does the web framework's part for one request. It creates the screen class
' WELNONO.FAS.OM.SCREEN, calls ENTRY with the request XML (and the extra arguments in the order
' of the entry's other parameters) and prints each element of the answer.
Public Module Program
    ''' <summary>
    ''' Expects the screen class name, the entry method name and a request XML file path, followed
    ''' by any extra arguments; it returns 2 with a usage line when fewer than three are given, and
    ''' otherwise returns 0 after printing the answer.
    ''' </summary>
    Public Function Main(ByVal args() As String) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine("usage: host SCREEN ENTRY REQUEST.xml [ARGS...]")
            Return 2
        End If
        ' With exactly three arguments the bound is -1, so the array is empty; with five arguments
        ' it gets two elements, taken from args(3) and args(4).
        Dim arrExtra(args.Length - 4) As String
        For i As Integer = 3 To args.Length - 1
            arrExtra(i - 3) = args(i)
        Next
        Dim objAnswer As Object = CallScreen(args(0), args(1), IO.File.ReadAllText(args(2)), arrExtra)
        ' Screen entries answer string arrays such as {"-1", reply, ""}, so each element is
        ' printed as "[index] value"; any other answer is printed whole.
        If TypeOf objAnswer Is String() Then
            Dim arrAnswer() As String = objAnswer
            For i As Integer = 0 To arrAnswer.Length - 1
                Console.WriteLine("[" & i & "] " & arrAnswer(i))
            Next
        Else
            Console.WriteLine(objAnswer)
        End If
        Return 0
    End Function

    Public Function CallScreen(ByVal strScreen As String, ByVal strEntry As String, ByVal strRequest As String, ByVal ParamArray arrExtra() As String) As Object
        EnsureDatabase()
        ' The class is looked up as "WELNONO.FAS.OM." plus the given name, in the assembly that
        ' holds OM_GLHeadCode; passing True makes an unknown name throw instead of yielding
        ' Nothing.
        Dim objScreen As Object = Activator.CreateInstance(GetType(WELNONO.FAS.OM.OM_GLHeadCode).Assembly.GetType("WELNONO.FAS.OM." & strScreen, True))
        Dim objMethod As MethodInfo = Nothing
        ' The first public method whose name matches exactly, case included, is used, so for an
        ' overloaded entry the pick depends on the order GetMethods returns them.
        For Each objFound As MethodInfo In objScreen.GetType().GetMethods()
            If objFound.Name = strEntry Then
                objMethod = objFound
                Exit For
            End If
        Next
        If objMethod Is Nothing Then Throw New MissingMethodException(strScreen, strEntry)
        Dim arrArgs As New List(Of Object)
        Dim intExtra As Integer = 0
        ' Parameters are filled in declaration order: a String whose name contains "xml" in any
        ' case gets the request text, a DataSet gets the parsed request, and every other parameter
        ' consumes the next extra argument.
        For Each objParam As ParameterInfo In objMethod.GetParameters()
            If objParam.Name.ToLower().Contains("xml") AndAlso objParam.ParameterType Is GetType(String) Then
                arrArgs.Add(strRequest)
            ElseIf objParam.ParameterType Is GetType(System.Data.DataSet) Then
                ' A DataSet parameter (FnGetFldValues) takes the request's DataSet.
                Dim colEnt() As Microsoft.VisualBasic.Collection = Nothing, dsReq As System.Data.DataSet = Nothing, strMsgs As String = ""
                ' The request is parsed again for each DataSet parameter, and only the DataSet is
                ' kept.
                Call New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage().FuncGetXMLString(strRequest, colEnt, dsReq, strMsgs)
                arrArgs.Add(dsReq)
            ElseIf intExtra < arrExtra.Length Then
                ' Convert.ChangeType turns the text into the parameter's type, so "5" becomes 5
                ' for an Integer, while text that cannot convert throws.
                arrArgs.Add(Convert.ChangeType(arrExtra(intExtra), objParam.ParameterType))
                intExtra += 1
            Else
                ' Once the extras run out, an Optional parameter receives Type.Missing, which
                ' OptionalParamBinding replaces with its declared default; a required one receives
                ' Nothing.
                arrArgs.Add(IIf(objParam.IsOptional, Type.Missing, Nothing))
            End If
        Next
        Return objMethod.Invoke(objScreen, BindingFlags.OptionalParamBinding, Nothing, arrArgs.ToArray(), Nothing)
    End Function

    ' Creates the configured database from src/Database (copied beside the program) when it
    ' does not exist yet.
    Public Sub EnsureDatabase()
        Dim strConn As String = New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr()
        Dim strFile As String = New SqliteConnectionStringBuilder(strConn).DataSource
        ' Only a missing database file triggers the scripts, so an existing file, even a
        ' half-built one, is never rebuilt.
        If IO.File.Exists(strFile) Then Return
        Using objConn As New SqliteConnection(strConn)
            objConn.Open()
            Dim arrFiles() As String = IO.Directory.GetFiles(IO.Path.Combine(AppContext.BaseDirectory, "Database"), "*.sql")
            ' Sorting makes the scripts run in file-name order, so a name prefix decides which
            ' tables exist first.
            Array.Sort(arrFiles)
            For Each strSql As String In arrFiles
                Using objCmd As SqliteCommand = objConn.CreateCommand()
                    objCmd.CommandText = IO.File.ReadAllText(strSql)
                    ' Each file's whole text is run as a single command.
                    objCmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub
End Module
