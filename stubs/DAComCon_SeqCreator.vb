' Stand-in for the framework's sequence generator (THEMEPROCBSFRW.FRW.TTSeqCreator): a small working
' replacement over the table "TT_tSeq" (stubs/framework.sql), one next number a purpose.
Imports TTDataAccess.FRW.TTDataAccess

Namespace THEMEPROCBSFRW.FRW.TTSeqCreator

    Public Class DAComCon_SeqCreator

        Private objDB As New DAComCon

        ' XML whose row has "Value", the next number of the purpose; no row for an unknown purpose.
        Public Function GetNextValue(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strOther As String) As String
            Return FnOnConnection(strUnqID, "SELECT ""NextVal"" AS ""Value"" FROM ""TT_tSeq"" WHERE ""Purpose"" = @p1", DAComCon.FnColln(strPurpose))
        End Function

        ' Takes the number at save time: "Changed" "0" and strCurVal when strCurVal is still the
        ' next number, else "Changed" "1" and the number taken instead.
        Public Function SetNextValue(ByVal strUnqID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strOther1 As String, ByVal strOther2 As String) As String
            Return FnOnConnection(strUnqID, "UPDATE ""TT_tSeq"" SET ""NextVal"" = ""NextVal"" + 1 WHERE ""Purpose"" = @p1 RETURNING CASE WHEN ""NextVal"" - 1 = @p2::bigint THEN '0' ELSE '1' END AS ""Changed"", ""NextVal"" - 1 AS ""Value""", DAComCon.FnColln(strPurpose, strCurVal))
        End Function

        ' Runs on the id's connection, or on one of its own when none is open.
        Private Function FnOnConnection(ByVal strUnqID As String, ByVal strSql As String, ByVal ColVal As Collection) As String
            Dim blnOwn As Boolean = objDB.FuncOpenIfNone(strUnqID)
            Try
                Return objDB.FuncGetDataSet(strUnqID, strSql, ColVal).GetXml()
            Finally
                If blnOwn Then objDB.FuncCloseConnection(strUnqID)
            End Try
        End Function

    End Class

End Namespace
