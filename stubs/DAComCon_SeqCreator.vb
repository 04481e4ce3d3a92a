' Stand-in for the framework's WELNONOFRW.FRW.TTSeqCreator (not available): sequence numbers
' per purpose and branch kept in the table TTSeqNo (a row with BrId '' serves every branch).
Namespace WELNONOFRW.FRW.TTSeqCreator
    Public Class DAComCon_SeqCreator
        Private objTTDepr As New TTDeveloper.StrManip
        Private Const strSeqRow As String = "FROM TTSeqNo WHERE Purpose=@p0 AND BrId IN (@p1,'') ORDER BY BrId DESC LIMIT 1"
        ' The next free value: a table "Table" with the column Value, no row for an unknown purpose.
        Public Function GetNextValue(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String) As String
            Return objTTDepr.FnDSToXML(DataSvc.ExecuteDataSet(strUnqID, "SELECT CAST(NextVal AS TEXT) AS Value " & strSeqRow, strPurpose, strBrID))
        End Function
        ' Takes strCurVal. When it was taken meanwhile, the next free value is taken instead and
        ' Changed is "1".
        Public Function SetNextValue(ByVal strUnqID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strPrefix As String, ByVal strBrID As String) As String
            Dim dsSeq As DataSet = DataSvc.ExecuteDataSet(strUnqID, "SELECT rowid AS RowNo, NextVal " & strSeqRow, strPurpose, strBrID)
            Dim lngNext As Long = dsSeq.Tables(0).Rows(0)("NextVal")
            Dim lngTaken As Long = IIf(CLng(strCurVal) >= lngNext, CLng(strCurVal), lngNext)
            DataSvc.ExecuteNonQuery(strUnqID, "UPDATE TTSeqNo SET NextVal=@p1 WHERE rowid=@p0", dsSeq.Tables(0).Rows(0)("RowNo"), lngTaken + 1)
            Dim dsRtn As New DataSet
            dsRtn.Tables.Add("Table").Columns.Add("Value")
            dsRtn.Tables(0).Columns.Add("Changed")
            dsRtn.Tables(0).Rows.Add(CStr(lngTaken), IIf(lngTaken = CLng(strCurVal), "0", "1"))
            Return objTTDepr.FnDSToXML(dsRtn)
        End Function
    End Class
End Namespace
