' Stand-in for the framework's WELNONOFRW.FRW.CBS_Config (not available): the connection string
' comes from the setting WELNONO_CNSTR, else a database file in the working folder.
Namespace WELNONOFRW.FRW.CBS_Config
    Public Class CBS_Config
        Public Function GetCnStr() As String
            Dim strConn As String = Environment.GetEnvironmentVariable("WELNONO_CNSTR")
            If strConn = "" Then strConn = "Data Source=" & IO.Path.Combine(Environment.CurrentDirectory, "welnono.db")
            Return strConn
        End Function
    End Class
End Namespace
