Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_ARC

    ''' <summary>
    ''' Data access of the ARC decree screen: the decree fields of the filed record ARC_tFileDetl and
    ''' their marking rows (ARC_tDecreeMark), and the loan data its screen events read.
    ''' </summary>
    Public Class DAL_ARCDecreeDetails

        Public Property ScrXmlSchema As String

        Private Shared ReadOnly DECREECOLS() As String = {"DecreeDt", "EPNo", "EPDt", "ARCStatus"}
        Private Shared ReadOnly ARCKEYS() As String = {"BrID", "PrdID", "AcctID"}
        Private Const SELBRPRD As String = "SELECT ""BrID"", ""BrName"" FROM ""SAM_tBrMst"" WHERE ""BrID"" = @p1;SELECT ""BrID"", ""PrdID"", ""PrdName"" FROM ""SAM_tProductMst"" WHERE ""BrID"" = @p1 AND ""PrdID"" = @p2;"

        Private objDB As New DAComCon
        Private objTdll As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip

        ' The first operation of the product; "" when it has none.
        Public Function FngetOprtnID(ByVal strUnqID As String, ByVal strPrdID As String) As String
            Dim dt As DataTable = objDB.FuncGetDataSet(strUnqID, "SELECT ""OprID"" FROM ""SAM_tOprtnMst"" WHERE ""PrdID"" = @p1 ORDER BY ""OprID"" LIMIT 1", DAComCon.FnColln(strPrdID)).Tables(0)
            Return If(dt.Rows.Count = 0, "", dt.Rows(0)(0))
        End Function

        ' The account's overdue amounts by head at the business date, for the operation strOprID.
        Public Function FngetOD(ByVal strUnqID As String, ByVal strOprID As String, ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strBusnDt As String) As DataSet
            Dim strOprtnType As String = objTdll.FnXMLToDS(FnSelOprtnType(strUnqID, strOprID)(1)).Tables(0).Rows(0)("OprtnType")
            Return objTdll.FnXMLToDS(New DALAppropriation.clsDALAppropriation().FnGetODAmt(strUnqID, strAcctID, strPrdID, strBrID, strOprID, strBusnDt, strBusnDt, strOprtnType))
        End Function

        ' "1" when the account has no ARC filing; else "-1" and its branch, product, ARC_tFileDetl
        ' and LON_tInstEnt (ARCROI left for the caller).
        Public Function Fngetdata(ByVal strScrID As String, ByVal strUnqID As String, ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim ds As DataSet = FnTables(strUnqID, SELBRPRD & "SELECT * FROM ""ARC_tFileDetl""" & KEYWHERE & ";" &
                "SELECT ""LnAmt"", ""ExpiryDt"", '' AS ""ARCROI"" FROM ""LON_tAcctMst"" LEFT JOIN ""LON_tInstEnt"" USING (""BrID"", ""PrdID"", ""AcctID"")" & KEYWHERE,
                DAComCon.FnColln(strBrID, strPrdID, strAcctID))
            If ds.Tables(2).Rows.Count = 0 Then Return New String() {"1", ""}
            Return New String() {"-1", ds.GetXml()}
        End Function

        ' The effective date of the account's rate on the business date, in the first cell.
        Public Function FngetEffDat(ByVal strScrID As String, ByVal strUnqID As String, ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strBusnDt As String) As DataSet
            Return objDB.FuncGetDataSet(strUnqID, "SELECT (SELECT max(""EffDt"") FROM ""LON_tAcctIRDetl""" & KEYWHERE & " AND ""EffDt"" <= @p4::date) AS ""EffDt""", DAComCon.FnColln(strBrID, strPrdID, strAcctID, strBusnDt))
        End Function

        ' NETROI, the account's net rate from the effective date strEffDt.
        Public Function FngetROI(ByVal strScrID As String, ByVal strUnqID As String, ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strEffDt As String) As DataSet
            Return objDB.FuncGetDataSet(strUnqID, "SELECT (SELECT ""NETROI"" FROM ""LON_tAcctIRDetl""" & KEYWHERE & " AND ""EffDt"" = @p4::date) AS ""NETROI""", DAComCon.FnColln(strBrID, strPrdID, strAcctID, strEffDt))
        End Function

        ' "1" when there is no marking row strPKID; else "-1" and its branch, product and the row
        ' as ARC_tFileDetl.
        Public Function FnGetHist(ByVal strUnqID As String, ByVal strPKID As String) As String()
            Dim dtMark As DataTable = objDB.FuncGetDataSet(strUnqID, "SELECT ""BrID"", ""PrdID"" FROM ""ARC_tDecreeMark"" WHERE ""HDU_PK_ID"" = @p1", DAComCon.FnColln(strPKID)).Tables(0)
            If dtMark.Rows.Count = 0 Then Return New String() {"1", ""}
            Dim ds As DataSet = FnTables(strUnqID, SELBRPRD & "SELECT * FROM ""ARC_tDecreeMark"" WHERE ""HDU_PK_ID"" = @p3", DAComCon.FnColln(dtMark.Rows(0)("BrID"), dtMark.Rows(0)("PrdID"), strPKID))
            Return New String() {"-1", ds.GetXml()}
        End Function

        ' "1" and the status of the newest marking row (SendToEdit "Y" while a change waits for
        ' approval, LstModBy, LstModDt); "0" when there is none.
        Public Function FnFetchRecStat(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim ds As DataSet = objDB.FuncGetDataSet(strUnqID, "SELECT ""ApprStatus"" AS ""SendToEdit"", ""MrkBy"" AS ""LstModBy"", ""MrkDt"" AS ""LstModDt"" FROM ""ARC_tDecreeMark""" & KEYWHERE & " ORDER BY ""HDU_PK_ID"" DESC LIMIT 1", DAComCon.FnColln(strBrID, strPrdID, strAcctID))
            Return New String() {If(ds.Tables(0).Rows.Count = 0, "0", "1"), ds.GetXml()}
        End Function

        ''' <summary>
        ''' Writes a marking row of the decree fields in the screen DataSet XML with the status flags
        ''' given (entry, approval, count) and, for an effective entry (strEntry "Y"), the decree
        ''' fields into ARC_tFileDetl, stamped with the user and time (and the approval stamps the
        ''' XML carries). An MC on a menu that needs approval is not yet effective: A writes it.
        ''' "-1" when the account is filed; else "0" and V274.
        ''' </summary>
        Public Function FnInsertMarking(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXml As String, ByVal strDt As String, ByVal strUsrID As String, ByVal strEntry As String, ByVal strAppr As String, ByVal intNum As Integer, ByVal strAllowOverride As String, ByVal strMode As String, ByVal strLang As String, ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim StrChk() As String = New BL_ARC.clsBL_ARCFiling().FnChkARCAcctID(strUnqID, strBrID, strPrdID, strAcctID, "", strLang, strMode)
            If StrChk(0) = "0" Then Return StrChk
            Dim ds As DataSet = objTdll.FnXMLToDS(strXml)
            For Each objField In {New With {.Name = "BrID", .Value = strBrID}, New With {.Name = "PrdID", .Value = strPrdID}, New With {.Name = "AcctID", .Value = strAcctID},
                                  New With {.Name = "EntryStatus", .Value = strEntry}, New With {.Name = "ApprStatus", .Value = strAppr}, New With {.Name = "ApprNum", .Value = CStr(intNum)},
                                  New With {.Name = "MrkMode", .Value = strMode}, New With {.Name = "MrkBy", .Value = strUsrID}, New With {.Name = "MrkDt", .Value = strDt},
                                  New With {.Name = "LstModBy", .Value = strUsrID}, New With {.Name = "LstModDt", .Value = strDt}}
                FnSetField(ds, objField.Name, objField.Value)
            Next
            FnWriteRow(strUnqID, "ARC_tDecreeMark", ds, ARCKEYS.Concat(DECREECOLS).Concat({"EntryStatus", "ApprStatus", "ApprNum", "MrkMode", "MrkBy", "MrkDt"}).ToArray())
            If strEntry = "Y" AndAlso (strMode <> "MC" OrElse New THEMEPROCBSFRW.FRW.TTUnAuthorized.TTUnAuthorized().FnChkApprv(strUnqID, strMnuID)(0) = "0") Then FnWriteRow(strUnqID, "ARC_tFileDetl", ds, DECREECOLS.Concat({"LstModBy", "LstModDt", "LstApprvdBy", "LstApprvdDt"}).ToArray(), ARCKEYS)
            Return New String() {"-1", ""}
        End Function

        ' "-1" and a row with OprtnType and PrdID of the operation; "0" when there is none.
        Public Function FnSelOprtnType(ByVal strUnqID As String, ByVal strOprID As String) As String()
            Return FnRowResult(objDB.FuncGetDataSet(strUnqID, "SELECT ""OprtnType"", ""PrdID"" FROM ""SAM_tOprtnMst"" WHERE ""OprID"" = @p1", DAComCon.FnColln(strOprID)))
        End Function

        ' "-1" and CusID, the customer of the account; "0" for no account.
        Public Function FnGetCusID(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnRowResult(objDB.FuncGetDataSet(strUnqID, "SELECT ""CusID"" FROM ""LON_tAcctMst""" & KEYWHERE, DAComCon.FnColln(strBrID, strPrdID, strAcctID)))
        End Function

        ' "-1" and the demand frequency, loan amount and expiry date of the account's instalment
        ' terms; "0" when it has none.
        Public Function Fn_LON_sChkIntrst(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strBusnDt As String) As String()
            Return FnRowResult(objDB.FuncGetDataSet(strUnqID, "SELECT ""DmdFrq"", ""LnAmt"", ""ExpiryDt"" FROM ""LON_tInstEnt""" & KEYWHERE, DAComCon.FnColln(strBrID, strPrdID, strAcctID)))
        End Function

        ' "-1" and the expiry date of the account's instalment terms; "0" when it has none.
        Public Function Fn_LON_sSelExpDt(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnRowResult(objDB.FuncGetDataSet(strUnqID, "SELECT ""ExpiryDt"" FROM ""LON_tInstEnt""" & KEYWHERE, DAComCon.FnColln(strBrID, strPrdID, strAcctID)))
        End Function

    End Class

End Namespace
