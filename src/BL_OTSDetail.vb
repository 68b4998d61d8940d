Public Class BL_OTSDetail
    Public Property ScrXmlSchema As String
    Public Property ScrXmlCaption As String
    Public Function FnChkBranch(ByVal strXml As String, ByVal strUnqID As String) As String()
        Throw New NotImplementedException()
    End Function
    Public Function FnChkPrdID(ByVal strXml As String, ByVal strUnqID As String) As String()
        Throw New NotImplementedException()
    End Function
    Public Function FnChkAcctID(ByVal strXml As String, ByVal strUnqID As String) As String()
        Throw New NotImplementedException()
    End Function
    Public Function FnChkAcctIDExists(ByVal strXml As String, ByVal strUnqID As String) As String()
        Throw New NotImplementedException()
    End Function
End Class
