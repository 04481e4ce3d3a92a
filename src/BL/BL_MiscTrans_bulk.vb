Namespace Global.WELNONO.FAS.BL
    ' The bulk vouchers' checks are the voucher's own (BL_MiscTrans).
    Public Class BL_MiscTrans_bulk
        Inherits BL_MiscTrans
    End Class
    Public Class BL_MiscTrans_BRV_bulk
        Inherits BL_MiscTrans
    End Class
    Public Class BL_MiscTrans_CRV_bulk
        Inherits BL_MiscTrans
    End Class
End Namespace
