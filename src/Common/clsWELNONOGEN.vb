Namespace Global.WELNONO.WELNONOGEN
    ' The entity variables (ev*) of a request: each one Collection holding "Name" and "Value".
    Public Class clsWELNONOGEN
        ' The value of the named variable ("" when the request has none); names match in any case.
        Public Function FnRtnEntColValue(ByVal ColnEntVar() As Collection, ByVal strName As String) As String
            If ColnEntVar IsNot Nothing Then
                For Each colVar As Collection In ColnEntVar
                    If String.Equals(colVar("Name"), strName, StringComparison.OrdinalIgnoreCase) Then Return colVar("Value")
                Next
            End If
            Return ""
        End Function
        Public Sub FnChngEntColValues(ByRef ColnEntVar() As Collection, ByVal strName As String, ByVal strValue As String)
            For Each colVar As Collection In ColnEntVar
                If String.Equals(colVar("Name"), strName, StringComparison.OrdinalIgnoreCase) Then
                    colVar.Remove("Value")
                    colVar.Add(strValue, "Value")
                    Return
                End If
            Next
            Dim colNew As New Collection
            colNew.Add(strName, "Name")
            colNew.Add(strValue, "Value")
            ReDim Preserve ColnEntVar(ColnEntVar.Length)
            ColnEntVar(ColnEntVar.Length - 1) = colNew
        End Sub
    End Class
End Namespace
