Namespace Global.WELNONO.FAS.BL
    ' The service tax vouchers' checks are the voucher's own (BL_MiscTrans).
    Public Class BL_ServiceTaxTxn
        Inherits BL_MiscTrans
    End Class
    Public Class BL_ServiceTaxTxnCPV
        Inherits BL_MiscTrans
    End Class
    Public Class BL_ServiceTaxTxn_SO
        Inherits BL_MiscTrans
    End Class
End Namespace
