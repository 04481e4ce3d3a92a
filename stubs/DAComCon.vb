' Stand-in for the framework's TTDataAccess.FRW.TTDataAccess (not available): one open SQLite
' connection, and at most one transaction, per unique ID, shared by every call of one request.
Namespace TTDataAccess.FRW.TTDataAccess
    Public Class DAComCon
        Public Enum UdtTransactionLevel
            ReadCommitted = IsolationLevel.ReadCommitted
            TxnReadCommitted = IsolationLevel.ReadCommitted
            TTReadCommited = IsolationLevel.ReadCommitted
            RepeatableRead = IsolationLevel.RepeatableRead
            Serializable = IsolationLevel.Serializable
        End Enum
        Friend Shared colConn As New Dictionary(Of String, SqliteConnection)
        Friend Shared colTxn As New Dictionary(Of String, SqliteTransaction)
        Private Shared colUse As New Dictionary(Of String, Integer)
        Public Function FuncCreateConnection(ByVal strUnqID As String, ByVal strConn As String) As Boolean
            SyncLock colConn
                If colConn.ContainsKey(strUnqID) Then
                    colUse(strUnqID) += 1
                Else
                    Dim objConn As New SqliteConnection(strConn)
                    objConn.Open()
                    colConn(strUnqID) = objConn
                    colUse(strUnqID) = 1
                End If
            End SyncLock
            Return True
        End Function
        Public Function FuncBeginTransaction(ByVal strUnqID As String, ByVal Level As UdtTransactionLevel) As Boolean
            colTxn(strUnqID) = colConn(strUnqID).BeginTransaction(CType(Level, IsolationLevel))
            Return True
        End Function
        Public Function FuncCommitTransaction(ByVal strUnqID As String) As Boolean
            If Not colTxn.ContainsKey(strUnqID) Then Return False
            colTxn(strUnqID).Commit()
            colTxn.Remove(strUnqID)
            Return True
        End Function
        Public Function FuncRollbackTransaction(ByVal strUnqID As String) As Boolean
            If strUnqID Is Nothing OrElse Not colTxn.ContainsKey(strUnqID) Then Return False
            colTxn(strUnqID).Rollback()
            colTxn.Remove(strUnqID)
            Return True
        End Function
        ' Each FuncCreateConnection is closed by one FuncCloseConnection; the last one rolls back
        ' what was left uncommitted and closes the connection.
        Public Function FuncCloseConnection(ByVal strUnqID As String) As Boolean
            SyncLock colConn
                If strUnqID Is Nothing OrElse Not colConn.ContainsKey(strUnqID) Then Return False
                colUse(strUnqID) -= 1
                If colUse(strUnqID) > 0 Then Return True
                FuncRollbackTransaction(strUnqID)
                colConn(strUnqID).Close()
                colConn.Remove(strUnqID)
                colUse.Remove(strUnqID)
            End SyncLock
            Return True
        End Function
    End Class

    ' Runs parameterised SQL (@p0, @p1, ... in the order of arrParams) on the unique ID's
    ' connection and transaction; without one, on a connection opened for that call alone.
    Public Class DataSvc
        Private Shared Function FnCommand(ByVal strUnqID As String, ByVal strSQL As String, ByVal arrParams() As Object) As SqliteCommand
            Dim objConn As SqliteConnection
            If DAComCon.colConn.ContainsKey(strUnqID) Then
                objConn = DAComCon.colConn(strUnqID)
            Else
                objConn = New SqliteConnection(New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr())
                objConn.Open()
            End If
            Dim objCmd As SqliteCommand = objConn.CreateCommand()
            objCmd.CommandText = strSQL
            If DAComCon.colTxn.ContainsKey(strUnqID) Then objCmd.Transaction = DAComCon.colTxn(strUnqID)
            For i As Integer = 0 To arrParams.Length - 1
                objCmd.Parameters.AddWithValue("@p" & i, IIf(arrParams(i) Is Nothing OrElse TypeOf arrParams(i) Is DBNull, DBNull.Value, arrParams(i)))
            Next
            Return objCmd
        End Function
        Private Shared Sub FnDone(ByVal strUnqID As String, ByVal objCmd As SqliteCommand)
            If Not DAComCon.colConn.ContainsKey(strUnqID) OrElse DAComCon.colConn(strUnqID) IsNot objCmd.Connection Then objCmd.Connection.Close()
        End Sub
        Public Shared Function ExecuteNonQuery(ByVal strUnqID As String, ByVal strSQL As String, ByVal ParamArray arrParams() As Object) As Integer
            Dim objCmd As SqliteCommand = FnCommand(strUnqID, strSQL, arrParams)
            Try
                Return objCmd.ExecuteNonQuery()
            Finally
                FnDone(strUnqID, objCmd)
            End Try
        End Function
        Public Shared Function ExecuteScalar(ByVal strUnqID As String, ByVal strSQL As String, ByVal ParamArray arrParams() As Object) As Object
            Dim objCmd As SqliteCommand = FnCommand(strUnqID, strSQL, arrParams)
            Try
                Return objCmd.ExecuteScalar()
            Finally
                FnDone(strUnqID, objCmd)
            End Try
        End Function
        ' One DataTable ("Table", "Table1", ...) per statement; a column takes the type of its first value.
        Public Shared Function ExecuteDataSet(ByVal strUnqID As String, ByVal strSQL As String, ByVal ParamArray arrParams() As Object) As DataSet
            Dim objCmd As SqliteCommand = FnCommand(strUnqID, strSQL, arrParams)
            Dim dsRtn As New DataSet
            Try
                Using objRdr As SqliteDataReader = objCmd.ExecuteReader()
                    Do
                        Dim dtTbl As DataTable = dsRtn.Tables.Add("Table" & IIf(dsRtn.Tables.Count = 0, "", CStr(dsRtn.Tables.Count)))
                        Dim lstRows As New List(Of Object())
                        While objRdr.Read()
                            Dim arrVals(objRdr.FieldCount - 1) As Object
                            objRdr.GetValues(arrVals)
                            lstRows.Add(arrVals)
                        End While
                        For i As Integer = 0 To objRdr.FieldCount - 1
                            Dim objType As Type = GetType(String)
                            For Each arrVals As Object() In lstRows
                                If Not TypeOf arrVals(i) Is DBNull Then
                                    objType = arrVals(i).GetType()
                                    Exit For
                                End If
                            Next
                            dtTbl.Columns.Add(objRdr.GetName(i), objType)
                        Next
                        For Each arrVals As Object() In lstRows
                            For i As Integer = 0 To arrVals.Length - 1
                                If Not TypeOf arrVals(i) Is DBNull AndAlso arrVals(i).GetType() IsNot dtTbl.Columns(i).DataType Then
                                    arrVals(i) = Convert.ChangeType(arrVals(i), dtTbl.Columns(i).DataType)
                                End If
                            Next
                            dtTbl.Rows.Add(arrVals)
                        Next
                    Loop While objRdr.NextResult()
                End Using
                Return dsRtn
            Finally
                FnDone(strUnqID, objCmd)
            End Try
        End Function
    End Class
End Namespace
