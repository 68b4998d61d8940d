Namespace DAL_ARC
    Public Class DAL_ARCDecreeDetails
        Public Property ScrXmlSchema As String
        Public Function FngetOprtnID(ByVal strUnqID As String, ByVal strPrdID As String) As String
            Throw New NotImplementedException()
        End Function
        Public Function FngetOD(ByVal strUnqID As String, ByVal strOprID As String, ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strBusnDt As String) As DataSet
            Throw New NotImplementedException()
        End Function
        Public Function Fngetdata(ByVal strScrID As String, ByVal strUnqID As String, ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Throw New NotImplementedException()
        End Function
        Public Function FngetEffDat(ByVal strScrID As String, ByVal strUnqID As String, ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strBusnDt As String) As DataSet
            Throw New NotImplementedException()
        End Function
        Public Function FngetROI(ByVal strScrID As String, ByVal strUnqID As String, ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strEffDt As String) As DataSet
            Throw New NotImplementedException()
        End Function
        Public Function FnGetHist(ByVal strUnqID As String, ByVal strPKID As String) As String()
            Throw New NotImplementedException()
        End Function
        Public Function FnFetchRecStat(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Throw New NotImplementedException()
        End Function
        Public Function FnInsertMarking(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXml As String, ByVal strDt As String, ByVal strUsrID As String, ByVal strEntry As String, ByVal strAppr As String, ByVal intNum As Integer, ByVal strAllowOverride As String, ByVal strMode As String, ByVal strLang As String, ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Throw New NotImplementedException()
        End Function
        Public Function FnSelOprtnType(ByVal strUnqID As String, ByVal strOprID As String) As String()
            Throw New NotImplementedException()
        End Function
        Public Function FnGetCusID(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Throw New NotImplementedException()
        End Function
        Public Function Fn_LON_sChkIntrst(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strBusnDt As String) As String()
            Throw New NotImplementedException()
        End Function
        Public Function Fn_LON_sSelExpDt(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
