Public Class DAL_OTSDetail
    Public Property ScrXmlSchema As String
    Public Function FuncFetchOTSDetail(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strDateCutoff As String) As String()
        Throw New NotImplementedException()
    End Function
    Public Function FuncOTS_DetailInsert(ByVal strXml As String, ByVal strRecStatus As String, ByVal strUnqID As String, ByVal strAllowOverride As String) As String()
        Throw New NotImplementedException()
    End Function
    Public Function FuncOTS_SDetailUpdate(ByVal strUnqID As String, ByVal strXml As String, ByVal strAllowOverride As String, ByVal strModStatus As String, ByVal strSend As String) As String()
        Throw New NotImplementedException()
    End Function
    Public Function FuncOTS_SDetailUpdate1(ByVal strUnqID As String, ByVal strXml As String, ByVal strAllowOverride As String, ByVal strRecStatus As String, ByVal strModStatus As String) As String()
        Throw New NotImplementedException()
    End Function
    Public Function FuncOTS_SDetailUpdate2(ByVal strUnqID As String, ByVal strXml As String, ByVal strAllowOverride As String, ByVal strModStatus As String, ByVal strRecStatus As String) As String()
        Throw New NotImplementedException()
    End Function
    Public Function FuncSel_sOTSDetail1(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
        Throw New NotImplementedException()
    End Function
    Public Function FuncSel_sOTSDetail(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
        Throw New NotImplementedException()
    End Function
    Public Function FnKeyFiledValdtion(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
        Throw New NotImplementedException()
    End Function
    Public Function FnGetHist(ByVal strUnqID As String, ByVal strPKID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
        Throw New NotImplementedException()
    End Function
    Public Function FnFetchRecStat(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
        Throw New NotImplementedException()
    End Function
    Public Function FnFetchUnRecStat(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
        Throw New NotImplementedException()
    End Function
    Public Function FnsDelOTSDetail(ByVal strUnqID As String, ByVal strScrID As String, ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strOther As String, ByVal strModStatus As String, ByVal strSend As String, ByVal strMode As String, ByVal strLang As String) As String()
        Throw New NotImplementedException()
    End Function
End Class
