Namespace BL_ARC
    Public Class BL_ARCDecreeDetails
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String
        Public Function FnKeyFiledValdtion(ByVal strUnqID As String, ByVal strXml As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Throw New NotImplementedException()
        End Function
        Public Function FnValDate(ByVal strBusnDt As String, ByVal strDecreeDt As String, ByVal strARCDt As String, ByVal strXml As String) As String()
            Throw New NotImplementedException()
        End Function
        Public Function FnEPFValDate(ByVal strEPNo As String, ByVal strEPDt As String, ByVal strEPStatus As String, ByVal strXml As String) As String()
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
