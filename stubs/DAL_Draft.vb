' Stand-in for the framework's draft store (THEMEPROCBSFRW.FRW.TTDraft.DAL_Draft): a small working
' replacement over the table "TT_tDraft" (stubs/framework.sql); HDU_PK_ID is a draft's own key.
' Every call runs on the connection and transaction of the unique id it is given.
Imports TTDataAccess.FRW.TTDataAccess

Namespace THEMEPROCBSFRW.FRW.TTDraft

    Public Class DAL_Draft

        Private objDB As New DAComCon

        ' "-1" and the new draft's HDU_PK_ID.
        Public Function FnInsertDraft(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strKey As String, ByVal strBrID As String, ByVal strDispFld As String, ByVal strXml As String, ByVal strUsrID As String, ByVal strDt As String) As String()
            Dim ds As DataSet = objDB.FuncGetDataSet(strUnqID, "INSERT INTO ""TT_tDraft"" (""MnuID"", ""KeyVal"", ""BrID"", ""DispFld"", ""XmlStr"", ""CrtdBy"", ""CrtdDt"") VALUES (@p1, @p2, @p3, @p4, @p5, @p6, @p7) RETURNING ""HDU_PK_ID""", DAComCon.FnColln(strMnuID, strKey, strBrID, strDispFld, strXml, strUsrID, strDt))
            Return New String() {"-1", ds.Tables(0).Rows(0)(0)}
        End Function

        Public Function FnUpdateDraft(ByVal strUnqID As String, ByVal strPKID As String, ByVal strDispFld As String, ByVal strXml As String, ByVal strUsrID As String, ByVal strDt As String) As String()
            Dim intRows As Integer = objDB.FuncExecute(strUnqID, "UPDATE ""TT_tDraft"" SET ""DispFld"" = @p2, ""XmlStr"" = @p3, ""CrtdBy"" = @p4, ""CrtdDt"" = @p5 WHERE ""HDU_PK_ID"" = @p1", DAComCon.FnColln(strPKID, strDispFld, strXml, strUsrID, strDt))
            Return New String() {If(intRows > 0, "-1", "0"), ""}
        End Function

        Public Function FnDeleteDraft(ByVal strUnqID As String, ByVal strPKID As String) As String()
            Dim intRows As Integer = objDB.FuncExecute(strUnqID, "DELETE FROM ""TT_tDraft"" WHERE ""HDU_PK_ID"" = @p1", DAComCon.FnColln(strPKID))
            Return New String() {If(intRows > 0, "-1", "0"), ""}
        End Function

        ' "-1" and the draft row (XmlStr first); "0" when there is none.
        Public Function FnGetDraft(ByVal strUnqID As String, ByVal strPKID As String) As String()
            Return TTUnAuthorized.TTUnAuthorized.FnRowResult(objDB.FuncGetDataSet(strUnqID, "SELECT ""XmlStr"", ""HDU_PK_ID"", ""MnuID"", ""KeyVal"", ""BrID"", ""DispFld"", ""CrtdBy"", ""CrtdDt"" FROM ""TT_tDraft"" WHERE ""HDU_PK_ID"" = @p1", DAComCon.FnColln(strPKID)))
        End Function

    End Class

End Namespace
