Namespace Global.WELNONO.FAS.DAL
    ' The bank-office entry screen (OM_BOEntry) uses the voucher family's data access.
    Public Class DAL_BOEntry
        Inherits DAL_MiscTrans
    End Class
End Namespace
