Namespace Global.WELNONO.FAS.BL
    ' The standing-order voucher screen (OM_MiscTrans_SO) makes the voucher family's checks.
    Public Class BL_MiscTrans_SO
        Inherits BL_MiscTrans
    End Class
End Namespace
