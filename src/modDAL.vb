Imports TTDataAccess.FRW.TTDataAccess

''' <summary>
''' Writes the screens' records from their DataSets for the DAL classes.
''' </summary>
Friend Module modDAL

    ''' <summary>The condition on a record's key: branch @p1, product @p2, account @p3.</summary>
    Friend Const KEYWHERE As String = " WHERE ""BrID"" = @p1 AND ""PrdID"" = @p2 AND ""AcctID"" = @p3"

    ''' <summary>
    ''' Writes one row of strTable from the screen DataSet ds: each column of arrCols takes its value
    ''' from the first table of ds that holds that column (a column no table holds is left out).
    ''' With arrKeys, an UPDATE of the row those key columns name; without, an INSERT. Returns the
    ''' rows written.
    ''' </summary>
    Friend Function FnWriteRow(ByVal strUnqID As String, ByVal strTable As String, ByVal ds As DataSet, ByVal arrCols() As String, Optional ByVal arrKeys() As String = Nothing) As Integer
        Dim ColVal As New Collection
        Dim lstCols As New List(Of String)
        For Each strCol As String In arrCols.Concat(If(arrKeys, New String() {}))
            Dim dt As DataTable = ds.Tables.Cast(Of DataTable)().FirstOrDefault(Function(t) t.Columns.Contains(strCol) AndAlso t.Rows.Count > 0)
            If dt IsNot Nothing Then
                lstCols.Add(strCol)
                ColVal.Add(dt.Rows(0)(strCol))
            End If
        Next
        Dim arrPar() As String = lstCols.Select(Function(c, i) """" & c & """ = @p" & (i + 1)).ToArray()
        Dim strSql As String
        If arrKeys Is Nothing Then
            strSql = "INSERT INTO """ & strTable & """ (""" & String.Join(""", """, lstCols) & """) VALUES (" & String.Join(", ", lstCols.Select(Function(c, i) "@p" & (i + 1))) & ")"
        Else
            Dim intSet As Integer = lstCols.Count - arrKeys.Length
            If Not arrKeys.SequenceEqual(lstCols.Skip(intSet)) Then Throw New ArgumentException("The screen data lacks a key of " & strTable)
            strSql = "UPDATE """ & strTable & """ SET " & String.Join(", ", arrPar.Take(intSet)) & " WHERE " & String.Join(" AND ", arrPar.Skip(intSet))
        End If
        Return New DAComCon().FuncExecute(strUnqID, strSql, ColVal)
    End Function

    ''' <summary>
    ''' Writes a history row of strTable from the screen DataSet ds: the columns arrCols, stamped
    ''' HistBy strUsrID and HistDt strDt.
    ''' </summary>
    Friend Sub FnWriteHist(ByVal strUnqID As String, ByVal strTable As String, ByVal ds As DataSet, ByVal arrCols As IEnumerable(Of String), ByVal strUsrID As String, ByVal strDt As String)
        Dim dsHist As DataSet = ds.Copy()
        FnSetField(dsHist, "HistBy", strUsrID)
        FnSetField(dsHist, "HistDt", strDt)
        FnWriteRow(strUnqID, strTable, dsHist, arrCols.Concat({"HistBy", "HistDt"}).ToArray())
    End Sub

    ''' <summary>
    ''' Sets a field on the first table of ds, adding the column when it is not there.
    ''' </summary>
    Friend Sub FnSetField(ByVal ds As DataSet, ByVal strCol As String, ByVal strValue As String)
        If Not ds.Tables(0).Columns.Contains(strCol) Then ds.Tables(0).Columns.Add(strCol, GetType(String))
        ds.Tables(0).Rows(0)(strCol) = strValue
    End Sub

    ''' <summary>
    ''' Runs strSql (one statement a table) and names the tables of the result in order, as the
    ''' screen DataSet "DETAIL".
    ''' </summary>
    Friend Function FnTables(ByVal strUnqID As String, ByVal strSql As String, ByVal ColVal As Collection, ByVal ParamArray arrNames() As String) As DataSet
        Dim ds As DataSet = New DAComCon().FuncGetDataSet(strUnqID, strSql, ColVal)
        ds.DataSetName = "DETAIL"
        For intIdx As Integer = 0 To arrNames.Length - 1
            ds.Tables(intIdx).TableName = arrNames(intIdx)
        Next
        Return ds
    End Function

    ''' <summary>"0" when the first table has no row; else "-1" and the DataSet XML.</summary>
    Friend Function FnRowResult(ByVal ds As DataSet) As String()
        If ds.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
        Return New String() {"-1", ds.GetXml()}
    End Function

    ''' <summary>strErrMsg with the message strCode, its text read in strLang.</summary>
    Friend Function FnAppendMsg(ByVal strErrMsg As String, ByVal strCode As String, ByVal strType As String, ByVal strLang As String) As String
        Return New THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage().FuncAppendMessage(strErrMsg, strCode, strType, New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip().FNReadResource(strCode, strLang), "")
    End Function

End Module
