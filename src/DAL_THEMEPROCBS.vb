Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_THEMEPROCBS

    ''' <summary>
    ''' Shared data access of the screens: connection string, drop-down lists, the record status
    ''' shown with a fetched record, and the charges that apply to an operation.
    ''' </summary>
    Public Class clsTHEMEPROCBS

        Private objDB As New DAComCon

        Public Sub FuncInitComp()
        End Sub

        Public Function GetCnStr() As String
            Return New THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config().GetCnStr()
        End Function

        ' The items of the drop-down strPurpose: those of every menu and branch, and those of the
        ' menu and branch given as p_MnuID and p_BrID. Runs on a connection of its own when none is
        ' open for the id.
        Public Function FnRtnListItem(ByVal strUnqID As String, ByVal strPurpose As String, ByVal ColVal As Collection, ByVal ColVar As Collection) As DataSet
            Dim ColParVal As Collection = DAComCon.FnColln(strPurpose, FnParamValue(ColVal, ColVar, "p_MnuID"), FnParamValue(ColVal, ColVar, "p_BrID"))
            Dim blnOwn As Boolean = objDB.FuncOpenIfNone(strUnqID)
            Dim ds As DataSet
            Try
                ds = objDB.FuncGetDataSet(strUnqID, "SELECT ""ItemValue"", ""ItemText"" FROM ""SAM_tListItem"" WHERE ""Purpose"" = @p_Purpose AND (""MnuID"" IS NULL OR ""MnuID"" = @p_MnuID) AND (""BrID"" IS NULL OR ""BrID"" = @p_BrID) ORDER BY ""SortOrd"", ""ItemValue""", ColParVal, DAComCon.FnColln("p_Purpose", "p_MnuID", "p_BrID"))
            Finally
                If blnOwn Then objDB.FuncCloseConnection(strUnqID)
            End Try
            ds.DataSetName = "LISTITEM"
            ds.Tables(0).TableName = strPurpose
            Return ds
        End Function

        Private Function FnParamValue(ByVal ColVal As Collection, ByVal ColVar As Collection, ByVal strName As String) As String
            If ColVar Is Nothing Then Return ""
            For intIdx As Integer = 1 To ColVar.Count
                If String.Equals(ColVar(intIdx), strName, StringComparison.OrdinalIgnoreCase) Then Return ColVal(intIdx)
            Next
            Return ""
        End Function

        ' Sets the ev values that tell the front end the record's status, read from the pending
        ' (unauthorised) store: with strRecStat "Y" whether a change waits for approval (evRecStatus
        ' "U", else "A"); with strPendBy "Y" by whom and when (evPendingBy, evPendingDt).
        Public Function FnReturnRecStatusEnt(ByVal strUnqID As String, ByVal strLang As String, ByVal strMnuID As String, ByVal strKey As String, ByVal ColnEntVar() As Collection, ByVal strMode As String, ByVal strBrID As String, Optional ByVal strRecStat As String = "Y", Optional ByVal strPendBy As String = "Y")
            Dim objGen As New THEMEPROCBSGEN.clsTHEMEPROCBSGEN
            Dim StrPend() As String = New THEMEPROCBSFRW.FRW.TTUnAuthorized.TTUnAuthorized().FnFetchFrmUnAuth(strUnqID, strMnuID, strKey, strBrID)
            Dim drPend As DataRow = If(StrPend(0) = "0", Nothing, New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(StrPend(1)).Tables(0).Rows(0))
            If strRecStat = "Y" Then objGen.FnChngEntColValues(ColnEntVar, "evRecStatus", If(drPend Is Nothing, "A", "U"))
            If strPendBy = "Y" Then
                objGen.FnChngEntColValues(ColnEntVar, "evPendingBy", If(drPend Is Nothing, "", drPend("CrtdBy")))
                objGen.FnChngEntColValues(ColnEntVar, "evPendingDt", If(drPend Is Nothing, "", drPend("CrtdDt")))
            End If
        End Function

        ' The charges of the settlement type for the product in force on the business date
        ' (OptnTypeID, GLHeadName, ChrgAmt), as XML; "" when none apply.
        Public Function Fn_SAM_sGetChrgs(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strOprID As String, ByVal strSetlmnt As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strBusnDt As String) As String
            Dim ds As DataSet = objDB.FuncGetDataSet(strUnqID, "SELECT ""OptnTypeID"", ""GLHeadName"", ""ChrgAmt"" FROM ""SAM_tChrgMst"" WHERE ""SetlmntType"" = @p1 AND ""PrdID"" = @p2 AND ""EffFrom"" <= @p3::date ORDER BY ""ChrgID""", DAComCon.FnColln(strSetlmnt, strPrdID, strBusnDt))
            Return If(ds.Tables(0).Rows.Count = 0, "", ds.GetXml())
        End Function

    End Class

End Namespace
