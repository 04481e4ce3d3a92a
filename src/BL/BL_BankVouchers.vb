Namespace Global.WELNONO.FAS.BL
    ' The bank payment and bank receipt voucher screens' checks are BL_MiscTrans's (OM_MiscTrans_BPVRO uses BL_MiscTrans_BPV).
    Public Class BL_MiscTrans_BPV
        Inherits BL_MiscTrans
    End Class
    Public Class BL_MiscTrans_BPVSO
        Inherits BL_MiscTrans
    End Class
    Public Class BL_MiscTrans_BRV
        Inherits BL_MiscTrans
    End Class
    Public Class BL_MiscTrans_BRVRO
        Inherits BL_MiscTrans
    End Class
    Public Class BL_MiscTrans_BRVSO
        Inherits BL_MiscTrans
    End Class
End Namespace
