Namespace Global.WELNONO.FAS.DAL
    ' Declared by every screen (objAdds); no member of it is called.
    Public Class DAL_Address
    End Class
End Namespace
