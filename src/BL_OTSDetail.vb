Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTXMLMessage

''' <summary>
''' Business rules of the one-time settlement screen, each on the screen XML it is given: the
''' branch, product and account keyed, and whether the account has a settlement already. A check
''' returns "-1" when it holds, or "0" and an ERRMSG.
''' </summary>
Public Class BL_OTSDetail

    Public Property ScrXmlSchema As String
    Public Property ScrXmlCaption As String

    Private objXMLMsg As New clsXMLMessage

    Public Function FnChkBranch(ByVal strXml As String, ByVal strUnqID As String) As String()
        Return FnChkKey(strXml, strUnqID, 1, "BrID")
    End Function

    Public Function FnChkPrdID(ByVal strXml As String, ByVal strUnqID As String) As String()
        Return FnChkKey(strXml, strUnqID, 2, "PrdID")
    End Function

    Public Function FnChkAcctID(ByVal strXml As String, ByVal strUnqID As String) As String()
        Return FnChkKey(strXml, strUnqID, 3, "AcctID")
    End Function

    ' "0" and V276 when a settlement is recorded for the account, "-1" and V017 when none.
    Public Function FnChkAcctIDExists(ByVal strXml As String, ByVal strUnqID As String) As String()
        Dim ColnEntVar() As Collection = Nothing
        Dim dr As DataRow = FnKeyRow(strXml, ColnEntVar)
        Dim dt As DataTable = New DAComCon().FuncGetDataSet(strUnqID, "SELECT 1 FROM ""OTS_tAcctDetl""" & KEYWHERE, DAComCon.FnColln(dr("BrID"), dr("PrdID"), dr("AcctID"))).Tables(0)
        Dim strLang As String = New THEMEPROCBSGEN.clsTHEMEPROCBSGEN().FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
        If dt.Rows.Count = 0 Then Return New String() {"-1", FnAppendMsg("", "V017", "VALIDATION", strLang)}
        Return New String() {"0", FnAppendMsg("", "V276", "VALIDATION", strLang)}
    End Function

    ' The branch, product and account checks of the filing screen, on the keyed OTS_tAcctDetl.
    Private Function FnChkKey(ByVal strXml As String, ByVal strUnqID As String, ByVal intWhat As Integer, ByVal strField As String) As String()
        Dim ColnEntVar() As Collection = Nothing
        Dim dr As DataRow = FnKeyRow(strXml, ColnEntVar)
        Dim objChk As New BL_ARC.clsBL_ARCFiling With {.ScrXmlCaption = ScrXmlCaption}
        Return objChk.FnChk_BrdPrdAcct(strUnqID, dr("BrID"), dr("PrdID"), dr(strField), clsXMLMessage.EMPTYERRMSG, New THEMEPROCBSGEN.clsTHEMEPROCBSGEN().FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"), intWhat)
    End Function

    Private Function FnKeyRow(ByVal strXml As String, ByRef ColnEntVar() As Collection) As DataRow
        Dim ds As DataSet = Nothing
        objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, "", ScrXmlSchema)
        Return ds.Tables("OTS_tAcctDetl").Rows(0)
    End Function

End Class
