Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTXMLMessage

Namespace BL_ARC

    ''' <summary>
    ''' Business rules of the ARC filing screen: the branch, product and account keyed, and whether
    ''' the account is already filed with an ARC. Each check returns "-1" when it holds, or another
    ''' code and an ERRMSG.
    ''' </summary>
    Public Class clsBL_ARCFiling

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        Private objDB As New DAComCon
        Private objXMLMsg As New clsXMLMessage

        ''' <summary>
        ''' Checks strValue as the branch (intWhat 1 or 11), as a product of strBrID (2 or 22) or as an
        ''' account of strBrID and strPrdID (3 or 33): "0" and ERRMSG (V002 naming the field) when
        ''' it does not exist, else "-1".
        ''' </summary>
        Public Function FnChk_BrdPrdAcct(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strValue As String, ByVal strErrMsg As String, ByVal strLang As String, ByVal intWhat As Integer) As String()
            Dim strSql, strField As String
            Select Case intWhat
                Case 1, 11
                    strSql = "SELECT 1 FROM ""SAM_tBrMst"" WHERE ""BrID"" = @p3"
                    strField = "BrID"
                Case 2, 22
                    strSql = "SELECT 1 FROM ""SAM_tProductMst"" WHERE ""BrID"" = @p1 AND ""PrdID"" = @p3"
                    strField = "PrdID"
                Case Else
                    strSql = "SELECT 1 FROM ""LON_tAcctMst""" & KEYWHERE
                    strField = "AcctID"
            End Select
            If objDB.FuncGetDataSet(strUnqID, strSql, DAComCon.FnColln(strBrID, strPrdID, strValue)).Tables(0).Rows.Count > 0 Then Return New String() {"-1", strErrMsg}
            Return New String() {"0", objXMLMsg.FuncAppendMessage(strErrMsg, "V002", "VALIDATION", objXMLMsg.FnGetMsg("V002", strLang, strField, "ARC_tFileDetl", ScrXmlCaption), "")}
        End Function

        ''' <summary>
        ''' "-1" when the account is already filed with an ARC, "0" when not; item 1 is the message
        ''' that stops strMode: already filed (V275) for a new filing, not filed (V274) otherwise.
        ''' </summary>
        Public Function FnChkARCAcctID(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strErrMsg As String, ByVal strLang As String, ByVal strMode As String) As String()
            Dim blnFiled As Boolean = objDB.FuncGetDataSet(strUnqID, "SELECT 1 FROM ""ARC_tFileDetl""" & KEYWHERE, DAComCon.FnColln(strBrID, strPrdID, strAcctID)).Tables(0).Rows.Count > 0
            Dim strCode As String = If(blnFiled, "V275", "V274")
            Return New String() {If(blnFiled, "-1", "0"), FnAppendMsg(strErrMsg, strCode, "VALIDATION", strLang)}
        End Function

    End Class

End Namespace
