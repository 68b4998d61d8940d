Imports TTDataAccess.FRW.TTDataAccess

Partial Public Class OM_ARCFiling

    ''' <summary>
    ''' "Y" when the screen keeps a history of its records (the per-screen setting
    ''' SAM_tScrSetting.KeepHist), else "N".
    ''' </summary>
    Public Function FnIsHistory(ByVal strUnqID As String, ByVal strScrID As String, ByVal strMnuID As String) As String
        Dim dt As DataTable = ObjDB.FuncGetDataSet(strUnqID, "SELECT ""KeepHist"" FROM ""SAM_tScrSetting"" WHERE ""ScrID"" = @p1", DAComCon.FnColln(strScrID)).Tables(0)
        Return If(dt.Rows.Count > 0 AndAlso dt.Rows(0)(0) = "Y", "Y", "N")
    End Function

End Class
