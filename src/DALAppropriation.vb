Namespace DALAppropriation
    Public Class clsDALAppropriation
        Public Function FnGetODAmt(ByVal strUnqID As String, ByVal strAcctID As String, ByVal strPrdID As String, ByVal strBrID As String, ByVal strOprID As String, ByVal strBusnDt As String, ByVal strValueDt As String, ByVal strOprtnType As String) As String
            Throw New NotImplementedException()
        End Function
        Public Function FnGetODAmt_Colln(ByVal strUnqID As String, ByVal strAcctID As String, ByVal strPrdID As String, ByVal strBrID As String, ByVal strOprID As String, ByVal strBusnDt As String, ByVal strValueDt As String, ByVal strOprtnType As String, ByVal strRepayAmt As String) As String
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
