Imports TTDataAccess.FRW.TTDataAccess

Namespace DALAppropriation

    ''' <summary>
    ''' The apportionment of a loan account's dues by head (LON_tAcctDues), as
    ''' "&lt;Apprptn&gt;&lt;ApprRec .../&gt;&lt;/Apprptn&gt;", one ApprRec a head in the order a
    ''' repayment goes to them.
    ''' </summary>
    Public Class clsDALAppropriation

        Private objTdll As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip

        ''' <summary>
        ''' The account's dues by head on the value date: previous pending (due before the value
        ''' date's month), current pending (due in that month up to the value date), their sum as
        ''' OverDueAmt and PendAmt, and OptnAmt 0; a closure takes every due, later ones too. An
        ''' account with no dues gives the single cell V304.
        ''' </summary>
        Public Function FnGetODAmt(ByVal strUnqID As String, ByVal strAcctID As String, ByVal strPrdID As String, ByVal strBrID As String, ByVal strOprID As String, ByVal strBusnDt As String, ByVal strValueDt As String, ByVal strOprtnType As String) As String
            Dim ds As DataSet = New DAComCon().FuncGetDataSet(strUnqID,
                "SELECT ""BrID"", ""PrdID"", ""AcctID"", ""OptnTypeID"", ""GLHeadName"", sum(""DueAmt"") AS ""OverDueAmt"", " &
                "coalesce(sum(""DueAmt"") FILTER (WHERE ""DueDt"" < date_trunc('month', @p4::date)), 0) AS ""PrevPendingAmt"", " &
                "coalesce(sum(""DueAmt"") FILTER (WHERE ""DueDt"" >= date_trunc('month', @p4::date)), 0) AS ""CurrPendingAmt"", " &
                "sum(""DueAmt"") AS ""PendAmt"", 0 AS ""OptnAmt"" FROM ""LON_tAcctDues""" & KEYWHERE & " AND (upper(@p5) = 'CLOSURE' OR ""DueDt"" <= @p4::date) " &
                "GROUP BY ""BrID"", ""PrdID"", ""AcctID"", ""OptnTypeID"", ""GLHeadName"", ""ApprOrd"" ORDER BY ""ApprOrd""",
                DAComCon.FnColln(strBrID, strPrdID, strAcctID, strValueDt, strOprtnType))
            ds.DataSetName = "Apprptn"
            ds.Tables(0).TableName = "ApprRec"
            If ds.Tables(0).Rows.Count = 0 Then Return "<Apprptn><ApprRec MsgCode=""V304"" /></Apprptn>"
            Return objTdll.FnXMLInAttrFrmt(ds)
        End Function

        ''' <summary>
        ''' FnGetODAmt with the repayment strRepayAmt apportioned into OptnAmt: the previous pending
        ''' amount of every head first, in order, then the current pending amounts.
        ''' </summary>
        Public Function FnGetODAmt_Colln(ByVal strUnqID As String, ByVal strAcctID As String, ByVal strPrdID As String, ByVal strBrID As String, ByVal strOprID As String, ByVal strBusnDt As String, ByVal strValueDt As String, ByVal strOprtnType As String, ByVal strRepayAmt As String) As String
            Dim strOD As String = FnGetODAmt(strUnqID, strAcctID, strPrdID, strBrID, strOprID, strBusnDt, strValueDt, strOprtnType)
            Dim ds As DataSet = objTdll.FnXMLToDS(strOD)
            If ds.Tables(0).Columns.Count = 1 Then Return strOD
            Dim decLeft As Decimal = Val(strRepayAmt)
            For Each strPart As String In {"PrevPendingAmt", "CurrPendingAmt"}
                For Each dr As DataRow In ds.Tables(0).Rows
                    Dim decTake As Decimal = Math.Min(decLeft, CDec(Val(dr(strPart))))
                    dr("OptnAmt") = (CDec(Val(dr("OptnAmt"))) + decTake).ToString(Globalization.CultureInfo.InvariantCulture)
                    decLeft -= decTake
                Next
            Next
            Return objTdll.FnXMLInAttrFrmt(ds)
        End Function

    End Class

End Namespace
