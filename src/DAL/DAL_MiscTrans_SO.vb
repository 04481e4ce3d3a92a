Namespace Global.WELNONO.FAS.DAL
    ' The standing-order voucher screen (OM_MiscTrans_SO) uses the voucher family's data access.
    Public Class DAL_MiscTrans_SO
        Inherits DAL_MiscTrans
    End Class
End Namespace
