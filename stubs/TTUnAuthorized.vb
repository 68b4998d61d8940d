' Stand-in for the framework's maker/checker store (THEMEPROCBSFRW.FRW.TTUnAuthorized): a small
' working replacement. One pending entry per menu and record key ("BrID|PrdID|AcctID"), holding
' the screen XML in its first column XmlStr, in the table "TT_tUnAuth" (stubs/framework.sql).
' Only a menu that needs approval (TT_tMnuApprv) gets entries: for any other, FnInsertUnAuth
' stores nothing and answers "-1".
' Every call runs on the connection and transaction of the unique id it is given.
Imports TTDataAccess.FRW.TTDataAccess

Namespace THEMEPROCBSFRW.FRW.TTUnAuthorized

    Public Class TTUnAuthorized

        Private Const SELENTRY As String = "SELECT ""XmlStr"", ""HDU_PK_ID"", ""MnuID"", ""KeyVal"", ""BrID"", ""DispFld"", ""CrtdBy"", ""CrtdDt"" FROM ""TT_tUnAuth"" "
        Private objDB As New DAComCon

        Public Sub FuncInitComp()
        End Sub

        ' "0" when the menu needs no approval, "1" when it does.
        Public Function FnChkApprv(ByVal strUnqID As String, ByVal strMnuID As String) As String()
            Dim ds As DataSet = objDB.FuncGetDataSet(strUnqID, "SELECT 1 FROM ""TT_tMnuApprv"" WHERE ""MnuID"" = @p1 AND ""ApprvReq"" = 'Y'", DAComCon.FnColln(strMnuID))
            Return New String() {If(ds.Tables(0).Rows.Count = 0, "0", "1"), ""}
        End Function

        ' A new entry for the menu and key, in place of any entry it had; none for a menu that
        ' needs no approval.
        Public Function FnInsertUnAuth(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strKey As String, ByVal strBrID As String, ByVal strDispFld As String, ByVal strUsrID As String, ByVal strDt As String, ByVal strXml As String) As String()
            If FnChkApprv(strUnqID, strMnuID)(0) = "0" Then Return New String() {"-1", ""}
            FnDeleteUnAuth(strUnqID, strMnuID, strKey, strBrID)
            objDB.FuncExecute(strUnqID, "INSERT INTO ""TT_tUnAuth"" (""MnuID"", ""KeyVal"", ""BrID"", ""DispFld"", ""XmlStr"", ""CrtdBy"", ""CrtdDt"") VALUES (@p1, @p2, @p3, @p4, @p5, @p6, @p7)", DAComCon.FnColln(strMnuID, strKey, strBrID, strDispFld, strXml, strUsrID, strDt))
            Return New String() {"-1", ""}
        End Function

        Public Function FnUpdateUnAuth(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strKey As String, ByVal strBrID As String, ByVal strDispFld As String, ByVal strXml As String, ByVal strUsrID As String, ByVal strDt As String) As String()
            Dim intRows As Integer = objDB.FuncExecute(strUnqID, "UPDATE ""TT_tUnAuth"" SET ""XmlStr"" = @p3, ""DispFld"" = @p4, ""CrtdBy"" = @p5, ""CrtdDt"" = @p6 WHERE ""MnuID"" = @p1 AND ""KeyVal"" = @p2", DAComCon.FnColln(strMnuID, strKey, strXml, strDispFld, strUsrID, strDt))
            Return New String() {If(intRows > 0, "-1", "0"), ""}
        End Function

        ' "0" when the menu and key have no entry; else "-1" and the entry row.
        Public Function FnFetchFrmUnAuth(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strKey As String, ByVal strBrID As String) As String()
            Return FnRowResult(objDB.FuncGetDataSet(strUnqID, SELENTRY & "WHERE ""MnuID"" = @p1 AND ""KeyVal"" = @p2", DAComCon.FnColln(strMnuID, strKey)))
        End Function

        Public Function FnGETUnAuth(ByVal strUnqID As String, ByVal strPKID As String) As String()
            Return FnRowResult(objDB.FuncGetDataSet(strUnqID, SELENTRY & "WHERE ""HDU_PK_ID"" = @p1", DAComCon.FnColln(strPKID)))
        End Function

        ' "1" and the entry row (XmlStr, then the approval stamps LstApprvdBy and LstApprvdDt);
        ' "3" when there is no entry, "4" when the checker is the maker.
        Public Function FnApprove(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strKey As String, ByVal strBrID As String, ByVal strUsrID As String, ByVal strDt As String) As String()
            Dim ds As DataSet = objDB.FuncGetDataSet(strUnqID, "SELECT ""XmlStr"", @p3 AS ""LstApprvdBy"", @p4 AS ""LstApprvdDt"", ""CrtdBy"" FROM ""TT_tUnAuth"" WHERE ""MnuID"" = @p1 AND ""KeyVal"" = @p2", DAComCon.FnColln(strMnuID, strKey, strUsrID, strDt))
            If ds.Tables(0).Rows.Count = 0 Then Return New String() {"3", ""}
            If String.Equals(ds.Tables(0).Rows(0)("CrtdBy"), strUsrID, StringComparison.OrdinalIgnoreCase) Then Return New String() {"4", ""}
            ds.Tables(0).Columns.Remove("CrtdBy")
            Return New String() {"1", ds.GetXml()}
        End Function

        ' Drops the entry: "-1" when there was one.
        Public Function FnReject(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strKey As String, ByVal strBrID As String) As String()
            Return New String() {If(FnDelete(strUnqID, strMnuID, strKey) > 0, "-1", "0"), ""}
        End Function

        Public Function FnDeleteUnAuth(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strKey As String, ByVal strBrID As String) As String()
            FnDelete(strUnqID, strMnuID, strKey)
            Return New String() {"-1", ""}
        End Function

        Public Function FnDelUnAuthRecs(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strKey As String, ByVal strOther As String) As String()
            FnDelete(strUnqID, strMnuID, strKey)
            Return New String() {"-1", ""}
        End Function

        Private Function FnDelete(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strKey As String) As Integer
            Return objDB.FuncExecute(strUnqID, "DELETE FROM ""TT_tUnAuth"" WHERE ""MnuID"" = @p1 AND ""KeyVal"" = @p2", DAComCon.FnColln(strMnuID, strKey))
        End Function

        Friend Shared Function FnRowResult(ByVal ds As DataSet) As String()
            If ds.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
            Return New String() {"-1", ds.GetXml()}
        End Function

    End Class

End Namespace
