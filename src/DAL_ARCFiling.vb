Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_ARC

    ''' <summary>
    ''' Data access of the ARC filing screen: the record ARC_tFileDetl, its history and the figures
    ''' it is filed with. Results are a code ("-1" when done or found) and XML.
    ''' </summary>
    Public Class clsDAL_ARCFiling

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        Private Shared ReadOnly ARCCOLS() As String = {"ARCCode", "BrID", "ARCDt", "PrdID", "ARCAmount", "AcctID", "GLHeadId", "Remarks"}
        Private Shared ReadOnly ARCKEYS() As String = {"BrID", "PrdID", "AcctID"}

        Private objDB As New DAComCon
        Private objTdll As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip

        ' "-1" and a row with ARCAmt, the account's outstanding balance.
        Public Function FnGetARCAmt(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnRowResult(objDB.FuncGetDataSet(strUnqID, "SELECT ""TotOS"" AS ""ARCAmt"" FROM ""LON_tAcctBaln""" & KEYWHERE, DAComCon.FnColln(strBrID, strPrdID, strAcctID)))
        End Function

        ' The account's asset class ("N" for an NPA); "" for no account.
        Public Function FnCheckAcctID(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String
            Dim dt As DataTable = objDB.FuncGetDataSet(strUnqID, "SELECT ""AssetClass"" FROM ""LON_tAcctMst""" & KEYWHERE, DAComCon.FnColln(strBrID, strPrdID, strAcctID)).Tables(0)
            Return If(dt.Rows.Count = 0, "", dt.Rows(0)(0))
        End Function

        ' "-1" and the ARC_tFileDetl record, the same for modify and view (blnView).
        Public Function FuncGetHeadStatus(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal blnView As Boolean) As String()
            Return FnRowResult(objDB.FuncGetDataSet(strUnqID, "SELECT * FROM ""ARC_tFileDetl""" & KEYWHERE, DAComCon.FnColln(strBrID, strPrdID, strAcctID)))
        End Function

        ' Inserts the record from the screen DataSet XML; strIsHistory "Y" also writes a history row.
        Public Function FnInsert(ByVal strUnqID As String, ByVal strXml As String, ByVal strScrID As String, ByVal strIsHistory As String, ByVal strUsrID As String, ByVal strDt As String) As String()
            Dim ds As DataSet = objTdll.FnXMLToDS(strXml)
            FnSetField(ds, "CrtdBy", strUsrID)
            FnSetField(ds, "CrtdDt", strDt)
            FnWriteRow(strUnqID, "ARC_tFileDetl", ds, ARCCOLS.Concat({"CrtdBy", "CrtdDt"}).ToArray())
            If strIsHistory = "Y" Then FnWriteHist(strUnqID, "ARC_tFileDetlHist", ds, ARCCOLS, strUsrID, strDt)
            Return New String() {"-1", ""}
        End Function

        ''' <summary>
        ''' Records a change by its modified status strStatus: "Y" marks the record as changed and
        ''' waiting for approval, leaving its fields; "R" marks the change rejected; "N" writes the
        ''' fields from the screen DataSet XML (with a history row when strIsHistory is "Y").
        ''' "-1" when the record was there.
        ''' </summary>
        Public Function FnUpdate(ByVal strUnqID As String, ByVal strXml As String, ByVal strScrID As String, ByVal strIsHistory As String, ByVal strUsrID As String, ByVal strDt As String, ByVal strOperation As String, ByVal strStatus As String) As String()
            Dim ds As DataSet = objTdll.FnXMLToDS(strXml)
            Dim dsMark As DataSet = ds.Copy()
            Dim arrCols() As String = {"RecModifiedStatus", "LstModBy", "LstModDt"}
            FnSetField(dsMark, "RecModifiedStatus", strStatus)
            FnSetField(dsMark, "LstModBy", strUsrID)
            FnSetField(dsMark, "LstModDt", strDt)
            If strStatus = "R" Then arrCols = {"RecModifiedStatus"}
            If strStatus = "N" Then arrCols = ARCCOLS.Except(ARCKEYS).Concat(arrCols).ToArray()
            Dim intRows As Integer = FnWriteRow(strUnqID, "ARC_tFileDetl", dsMark, arrCols, ARCKEYS)
            If intRows > 0 AndAlso strStatus = "N" AndAlso strIsHistory = "Y" Then FnWriteHist(strUnqID, "ARC_tFileDetlHist", ds, ARCCOLS, strUsrID, strDt)
            Return New String() {If(intRows > 0, "-1", "0"), ""}
        End Function

        ' "-1" and the history row strPKID as the screen's ARC_tFileDetl.
        Public Function FnSelect_H(ByVal strUnqID As String, ByVal strPKID As String) As String()
            Dim ds As DataSet = objDB.FuncGetDataSet(strUnqID, "SELECT """ & String.Join(""", """, ARCCOLS) & """ FROM ""ARC_tFileDetlHist"" WHERE ""HDU_PK_ID"" = @p1", DAComCon.FnColln(strPKID))
            ds.DataSetName = "DETAIL"
            ds.Tables(0).TableName = "ARC_tFileDetl"
            Return FnRowResult(ds)
        End Function

        Public Function FnDelete(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim intRows As Integer = objDB.FuncExecute(strUnqID, "DELETE FROM ""ARC_tFileDetl""" & KEYWHERE, DAComCon.FnColln(strBrID, strPrdID, strAcctID))
            Return New String() {If(intRows > 0, "-1", "0"), ""}
        End Function

        ' "-1" and the GL heads; with none, "0", strCode V017 and its message.
        Public Function FnGetHeadDetails(ByVal strUnqID As String, ByRef strCode As String, ByRef strErrMsg As String, ByVal strLang As String) As String()
            Dim ds As DataSet = objDB.FuncGetDataSet(strUnqID, "SELECT ""GLHeadId"", ""GLHeadName"" FROM ""SAM_tGLHead"" ORDER BY ""GLHeadId""")
            If ds.Tables(0).Rows.Count > 0 Then Return New String() {"-1", ds.GetXml()}
            strCode = "V017"
            Return New String() {"0", FnAppendMsg(strErrMsg, strCode, "VALIDATION", strLang)}
        End Function

    End Class

End Namespace
