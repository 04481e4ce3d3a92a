Namespace Global.WELNONO.FAS.DAL
    ' The bank payment and bank receipt voucher screens call only DAL_MiscTrans's members.
    Public Class DAL_MiscTrans_BPV
        Inherits DAL_MiscTrans
    End Class
    Public Class DAL_MiscTrans_BPVRO
        Inherits DAL_MiscTrans
    End Class
    Public Class DAL_MiscTrans_BPVSO
        Inherits DAL_MiscTrans
    End Class
    Public Class DAL_MiscTrans_BRV
        Inherits DAL_MiscTrans
    End Class
    Public Class DAL_MiscTrans_BRVRO
        Inherits DAL_MiscTrans
    End Class
    Public Class DAL_MiscTrans_BRVSO
        Inherits DAL_MiscTrans
    End Class
End Namespace
