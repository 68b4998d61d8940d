Imports TTDataAccess.FRW.TTDataAccess

''' <summary>
''' Whether a loan account may be used by an operation: "0" and one row (ERRORNO, CTRL, VALUE) a
''' reason when it may not, else "-1".
''' </summary>
Public Class clsDALBusnValidation

    ' An account that does not exist (V002), is closed (V301) or frozen (V302).
    Private Const STATUSSQL As String = "SELECT 'V002' AS ""ERRORNO"", 'AcctID' AS ""CTRL"", @p3::varchar AS ""VALUE"" WHERE NOT EXISTS (SELECT 1 FROM ""LON_tAcctMst""" & KEYWHERE & ")" &
        " UNION ALL SELECT 'V301', 'AcctID', ""AcctID"" FROM ""LON_tAcctMst""" & KEYWHERE & " AND ""AcctStatus"" = 'C'" &
        " UNION ALL SELECT 'V302', 'AcctID', ""AcctID"" FROM ""LON_tAcctMst""" & KEYWHERE & " AND ""AcctStatus"" = 'F'"

    Public Function Fn_SAM_sValdnAcctStatus(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strMnuID As String, ByVal strOprBrID As String) As String()
        Return FnValidate(strUnqID, STATUSSQL, strBrID, strPrdID, strAcctID)
    End Function

    ' For a disbursement, a non-performing asset (V303) may not be used either.
    Public Function Fn_SAM_sValdnAcctStatus_Disb(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strMnuID As String, ByVal strOprBrID As String) As String()
        Return FnValidate(strUnqID, STATUSSQL & " UNION ALL SELECT 'V303', 'AcctID', ""AcctID"" FROM ""LON_tAcctMst""" & KEYWHERE & " AND ""AssetClass"" = 'N'", strBrID, strPrdID, strAcctID)
    End Function

    Private Function FnValidate(ByVal strUnqID As String, ByVal strSql As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
        Dim ds As DataSet = New DAComCon().FuncGetDataSet(strUnqID, strSql, DAComCon.FnColln(strBrID, strPrdID, strAcctID))
        If ds.Tables(0).Rows.Count = 0 Then Return New String() {"-1", ""}
        Return New String() {"0", ds.GetXml()}
    End Function

End Class
