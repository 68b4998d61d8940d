Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTXMLMessage

''' <summary>
''' Data access of the one-time settlement screen: the record OTS_tAcctDetl, its history and the
''' loan figures a settlement is made on. The writes take the screen XML message.
''' </summary>
Public Class DAL_OTSDetail

    Public Property ScrXmlSchema As String

    Private Shared ReadOnly OTSKEYS() As String = {"BrID", "PrdID", "AcctID"}
    Private Shared ReadOnly OTSCOLS() As String = {"DateCutoff", "NPADt", "ROII", "NPAC", "OTint", "OTAmRec", "coll"}
    Private Const SELOTS As String = "SELECT ""BrID"", ""PrdID"", ""AcctID"", ""DateCutoff"", ""NPADt"", ""ROII"", ""NPAC"", ""OTint"", ""OTAmRec"", ""coll"" FROM "

    Private objDB As New DAComCon
    Private objXMLMsg As New clsXMLMessage
    Private objGen As New THEMEPROCBSGEN.clsTHEMEPROCBSGEN

    ' The account's rate in force on the date strDateSql.
    Private Shared Function FnROISql(ByVal strDateSql As String) As String
        Return "(SELECT ""ROI"" FROM ""LON_tAcctIRDetl""" & KEYWHERE & " AND ""EffDt"" <= " & strDateSql & " ORDER BY ""EffDt"" DESC LIMIT 1)"
    End Function

    ''' <summary>
    ''' "-1" and the account's figures for a new settlement at the cutoff date: the key, the rate
    ''' then in force, the outstanding and, in TBLCONTROL, the dues, NPA date and class and the
    ''' collection; "0" and V017 for an account that does not exist.
    ''' </summary>
    Public Function FuncFetchOTSDetail(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strDateCutoff As String) As String()
        Dim ds As DataSet = FnTables(strUnqID, "SELECT ""BrID"", ""PrdID"", ""AcctID"" FROM ""LON_tAcctMst""" & KEYWHERE & ";" &
            "SELECT " & FnROISql("@p4::date") & " AS ""ROI"";" &
            "SELECT ""TotOS"" FROM ""LON_tAcctBaln""" & KEYWHERE & ";" &
            "SELECT @p4::date AS ""DateCutoff"", ""NPADate"", ""NPAClass"", ""Collection"" AS ""collection"", ""PrincipalDue"", ""InterestDue"", ""OtherDues"", " & FnROISql("@p4::date") & " AS ""ROII"", '' AS ""OTint"", '' AS ""OTAmRec"" FROM ""LON_tAcctMst"" JOIN ""LON_tAcctBaln"" USING (""BrID"", ""PrdID"", ""AcctID"")" & KEYWHERE,
            DAComCon.FnColln(strBrID, strPrdID, strAcctID, strDateCutoff), "OTS_tAcctDetl", "LON_tAcctIRDetl", "LON_tAcctBaln", "TBLCONTROL")
        If ds.Tables(0).Rows.Count = 0 Then Return FnNoRecord()
        Return New String() {"-1", ds.GetXml()}
    End Function

    ' Inserts the settlement with record status strRecStatus, and its history row.
    Public Function FuncOTS_DetailInsert(ByVal strXml As String, ByVal strRecStatus As String, ByVal strUnqID As String, ByVal strAllowOverride As String) As String()
        Dim ColnEntVar() As Collection = Nothing
        Dim ds As DataSet = FnScreenDS(strXml, ColnEntVar)
        FnSetField(ds, "RecStatus", strRecStatus)
        FnSetField(ds, "CrtdBy", objGen.FnRtnEntColValue(ColnEntVar, "evUsrId"))
        FnSetField(ds, "CrtdDt", objGen.FnRtnEntColValue(ColnEntVar, "evLogDt"))
        FnWriteRow(strUnqID, "OTS_tAcctDetl", ds, OTSKEYS.Concat(OTSCOLS).Concat({"RecStatus", "CrtdBy", "CrtdDt", "LstApprvdBy", "LstApprvdDt"}).ToArray())
        FnWriteOTSHist(strUnqID, ds, ColnEntVar)
        Dim strLang As String = objGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
        Return New String() {"-1", FnAppendMsg("", "P006", "PROCESS", strLang)}
    End Function

    ' A change: the fields, the modified status and the send flag, stamped LstModBy/LstModDt.
    Public Function FuncOTS_SDetailUpdate(ByVal strUnqID As String, ByVal strXml As String, ByVal strAllowOverride As String, ByVal strModStatus As String, ByVal strSend As String) As String()
        Return FnUpdate(strUnqID, strXml, True, OTSCOLS.Concat({"LstModBy", "LstModDt"}), "RecModifiedStatus", strModStatus, "SendToEdit", strSend)
    End Function

    ' An approval: the fields and the statuses, stamped LstApprvdBy/LstApprvdDt.
    Public Function FuncOTS_SDetailUpdate1(ByVal strUnqID As String, ByVal strXml As String, ByVal strAllowOverride As String, ByVal strRecStatus As String, ByVal strModStatus As String) As String()
        Return FnUpdate(strUnqID, strXml, True, OTSCOLS.Concat({"LstApprvdBy", "LstApprvdDt"}), "RecStatus", strRecStatus, "RecModifiedStatus", strModStatus)
    End Function

    ' A rejection: the statuses alone.
    Public Function FuncOTS_SDetailUpdate2(ByVal strUnqID As String, ByVal strXml As String, ByVal strAllowOverride As String, ByVal strModStatus As String, ByVal strRecStatus As String) As String()
        Return FnUpdate(strUnqID, strXml, False, New String() {}, "RecModifiedStatus", strModStatus, "RecStatus", strRecStatus)
    End Function

    ' "0" and the stored settlement (with the rate, the outstanding and the dues); "1" when none.
    Public Function FuncSel_sOTSDetail1(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
        Dim StrRet() As String = FuncSel_sOTSDetail(strUnqID, strBrID, strPrdID, strAcctID)
        StrRet(0) = If(StrRet(0) = "-1", "0", "1")
        Return StrRet
    End Function

    ' "-1" and the stored settlement (with the rate, the outstanding and the dues); "0" when none.
    Public Function FuncSel_sOTSDetail(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
        Dim ds As DataSet = FnTables(strUnqID, SELOTS & """OTS_tAcctDetl""" & KEYWHERE & ";" &
            "SELECT " & FnROISql("(SELECT ""DateCutoff"" FROM ""OTS_tAcctDetl""" & KEYWHERE & ")") & " AS ""ROI"";" &
            "SELECT ""TotOS"" FROM ""LON_tAcctBaln""" & KEYWHERE & ";" &
            "SELECT ""PrincipalDue"", ""InterestDue"", ""OtherDues"" FROM ""LON_tAcctBaln""" & KEYWHERE,
            DAComCon.FnColln(strBrID, strPrdID, strAcctID), "OTS_tAcctDetl", "LON_tAcctIRDetl", "LON_tAcctBaln", "TBLCONTROL")
        Return FnRowResult(ds)
    End Function

    ' "0" and V002 for an account that does not exist, "-1" when it has no settlement, else "1"
    ' and the settlement.
    Public Function FnKeyFiledValdtion(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
        Dim StrChk() As String = New BL_ARC.clsBL_ARCFiling().FnChk_BrdPrdAcct(strUnqID, strBrID, strPrdID, strAcctID, "", "en-US", 3)
        If StrChk(0) = "0" Then Return StrChk
        Dim ds As DataSet = FnTables(strUnqID, SELOTS & """OTS_tAcctDetl""" & KEYWHERE, DAComCon.FnColln(strBrID, strPrdID, strAcctID), "OTS_tAcctDetl")
        Return New String() {If(ds.Tables(0).Rows.Count = 0, "-1", "1"), ds.GetXml()}
    End Function

    ' "-1" and the history row strPKID of the account; "1" when there is none.
    Public Function FnGetHist(ByVal strUnqID As String, ByVal strPKID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
        Dim ds As DataSet = FnTables(strUnqID, SELOTS & """OTS_tAcctDetlHist""" & KEYWHERE & " AND ""HDU_PK_ID"" = @p4", DAComCon.FnColln(strBrID, strPrdID, strAcctID, strPKID), "OTS_tAcctDetl")
        Return New String() {If(ds.Tables(0).Rows.Count = 0, "1", "-1"), ds.GetXml()}
    End Function

    ' "1" and SendToEdit of the settlement; "0" when there is none.
    Public Function FnFetchRecStat(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
        Dim StrRet() As String = FnFetchUnRecStat(strUnqID, strBrID, strPrdID, strAcctID)
        StrRet(0) = If(StrRet(0) = "-1", "1", "0")
        Return StrRet
    End Function

    ' "-1" and SendToEdit of the settlement; "0" when there is none.
    Public Function FnFetchUnRecStat(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
        Return FnRowResult(objDB.FuncGetDataSet(strUnqID, "SELECT ""SendToEdit"" FROM ""OTS_tAcctDetl""" & KEYWHERE, DAComCon.FnColln(strBrID, strPrdID, strAcctID)))
    End Function

    ' Deletes the settlement and the pending entries of the screen for the key: "-1" when the
    ' settlement was there.
    Public Function FnsDelOTSDetail(ByVal strUnqID As String, ByVal strScrID As String, ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strOther As String, ByVal strModStatus As String, ByVal strSend As String, ByVal strMode As String, ByVal strLang As String) As String()
        Dim intRows As Integer = objDB.FuncExecute(strUnqID, "DELETE FROM ""OTS_tAcctDetl""" & KEYWHERE, DAComCon.FnColln(strBrID, strPrdID, strAcctID))
        Call New THEMEPROCBSFRW.FRW.TTUnAuthorized.TTUnAuthorized().FnDelUnAuthRecs(strUnqID, strScrID, strKey, strLang)
        Return New String() {If(intRows > 0, "-1", "0"), ""}
    End Function

    ' Writes arrCols and the two status fields given as name/value pairs; with blnHist, a history
    ' row too. "-1" when the settlement was there.
    Private Function FnUpdate(ByVal strUnqID As String, ByVal strXml As String, ByVal blnHist As Boolean, ByVal arrCols As IEnumerable(Of String), ByVal strStat1 As String, ByVal strVal1 As String, ByVal strStat2 As String, ByVal strVal2 As String) As String()
        Dim ColnEntVar() As Collection = Nothing
        Dim ds As DataSet = FnScreenDS(strXml, ColnEntVar)
        FnSetField(ds, strStat1, strVal1)
        FnSetField(ds, strStat2, strVal2)
        Dim intRows As Integer = FnWriteRow(strUnqID, "OTS_tAcctDetl", ds, arrCols.Concat({strStat1, strStat2}).ToArray(), OTSKEYS)
        If intRows > 0 AndAlso blnHist Then FnWriteOTSHist(strUnqID, ds, ColnEntVar)
        Return New String() {If(intRows > 0, "-1", "0"), ""}
    End Function

    Private Sub FnWriteOTSHist(ByVal strUnqID As String, ByVal ds As DataSet, ByVal ColnEntVar() As Collection)
        FnWriteHist(strUnqID, "OTS_tAcctDetlHist", ds, OTSKEYS.Concat(OTSCOLS), objGen.FnRtnEntColValue(ColnEntVar, "evUsrId"), objGen.FnRtnEntColValue(ColnEntVar, "evLogDt"))
    End Sub

    Private Function FnScreenDS(ByVal strXml As String, ByRef ColnEntVar() As Collection) As DataSet
        Dim ds As DataSet = Nothing
        objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, "", ScrXmlSchema)
        Return ds
    End Function

    Private Function FnNoRecord() As String()
        Return New String() {"0", FnAppendMsg("", "V017", "VALIDATION", "en-US")}
    End Function

End Class
