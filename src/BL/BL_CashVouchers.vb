Namespace Global.WELNONO.FAS.BL
    ' The cash voucher screens (payment CPV / CPVSO, receipt CRV / CRVSO) run BL_MiscTrans's checks.
    Public Class BL_MiscTrans_CPV
        Inherits BL_MiscTrans
    End Class
    Public Class BL_MiscTrans_CPVSO
        Inherits BL_MiscTrans
    End Class
    Public Class BL_MiscTrans_CRV
        Inherits BL_MiscTrans
    End Class
    Public Class BL_MiscTrans_CRVSO
        Inherits BL_MiscTrans
    End Class
End Namespace
