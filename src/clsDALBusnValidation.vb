Public Class clsDALBusnValidation
    Public Function Fn_SAM_sValdnAcctStatus(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strMnuID As String, ByVal strOprBrID As String) As String()
        Throw New NotImplementedException()
    End Function
    Public Function Fn_SAM_sValdnAcctStatus_Disb(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strMnuID As String, ByVal strOprBrID As String) As String()
        Throw New NotImplementedException()
    End Function
End Class
