Namespace Global.WELNONO.FAS.DAL
    ' The cash voucher screens (payment CPV / CPVSO, receipt CRV / CRVSO) call only DAL_MiscTrans's members.
    Public Class DAL_MiscTrans_CPV
        Inherits DAL_MiscTrans
    End Class
    Public Class DAL_MiscTrans_CPVSO
        Inherits DAL_MiscTrans
    End Class
    Public Class DAL_MiscTrans_CRV
        Inherits DAL_MiscTrans
    End Class
    Public Class DAL_MiscTrans_CRVSO
        Inherits DAL_MiscTrans
    End Class
End Namespace
