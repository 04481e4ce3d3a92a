Namespace Global.WELNONO.FAS.BL
    ' The bank-office entry screen (OM_BOEntry) makes the voucher family's checks.
    Public Class BL_BOEntry
        Inherits BL_MiscTrans
    End Class
End Namespace
