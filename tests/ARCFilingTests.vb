Imports THEMEPROCBS

Public Class ARCFilingTests

    Private Shared Function FnFile(ByVal strAcctID As String, Optional ByVal strExtra As String = "") As String
        Return "ARC_tFileDetl:ARCCode=ARCIL;BrID=001;ARCDt=2026-12-16;PrdID=HL;ARCAmount=;AcctID=" & strAcctID & ";GLHeadId=GL01;Remarks=first" & strExtra
    End Function

    Private Shared Function FnReqFor(ByVal strMode As String, ByVal strAcctID As String, Optional ByVal strPKID As String = "", Optional ByVal strEv As String = "", Optional ByVal strFile As String = Nothing) As String
        Return FnReq("evOprtnTag=" & strMode & ";" & strEv, If(strFile, FnFile(strAcctID)), "TBLCONTROL:OprBrID=001;HdnBusnsDt=2026-12-16", "TBLCONTROLDEF:HDU_PK_ID=" & strPKID, TASK)
    End Function

    <Fact>
    Public Sub InitPage_fills_branch_and_business_date()
        Dim StrRet() As String = New OM_ARCFiling().FnInitPage(FnReqFor("N", ""), False)
        Dim ds As DataSet = FnDS(StrRet(1))
        Assert.Equal("-1", StrRet(0))
        Assert.Equal("001", CStr(ds.Tables("ARC_tFileDetl").Rows(0)("BrID")))
        Assert.Equal("2026-12-16", CStr(ds.Tables("ARC_tFileDetl").Rows(0)("ARCDt")))
        Assert.Equal("2026-12-16", CStr(ds.Tables("TBLCONTROL").Rows(0)("HdnBusnsDt")))
    End Sub

    <Fact>
    Public Sub RtnListItem_gives_the_items_of_the_purpose_for_the_menu()
        FnSql("INSERT INTO ""SAM_tListItem"" VALUES ('ARCCode', NULL, NULL, 'ARCIL', 'ARCIL Ltd', 1), ('ARCCode', 'ARC01', '001', 'EARC', 'Edelweiss ARC', 2), ('ARCCode', 'OTHER', NULL, 'XARC', 'Other menu', 3)")
        Dim ds As DataSet = FnDS("<SCRMSG>" & New OM_ARCFiling().FnRtnListItem("ARCCode", FnReqFor("N", "")) & "</SCRMSG>")
        Assert.Equal({"ARCIL", "EARC"}, ds.Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) r("ItemValue")).ToArray())
    End Sub

    <Fact>
    Public Sub TaskGroup_overwrites_the_last_row_or_adds_one()
        Dim ds As DataSet = FnDS(FnReqFor("N", ""))
        Dim objScreen As New OM_ARCFiling
        objScreen.FnTaskGroup(ds, "TXTAcctID", "Y"c, "N"c, , , , "TXTBrID")
        objScreen.FnTaskGroup(ds, "TXTGLHeadId", , "Y"c, , , , , True)
        Dim dt As DataTable = ds.Tables("TBLOMTASK")
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal(New Object() {"TXTAcctID", "Y", "N", "", "TXTBrID"}, {dt.Rows(0)("CTLID"), dt.Rows(0)("ENABLE"), dt.Rows(0)("VISIBLE"), dt.Rows(0)("READONLY"), dt.Rows(0)("FOCUSTOCTRL")})
        Assert.Equal(New Object() {"TXTGLHeadId", "", "Y"}, {dt.Rows(1)("CTLID"), dt.Rows(1)("ENABLE"), dt.Rows(1)("VISIBLE")})
    End Sub

    <Fact>
    Public Sub AppenMsgSet_adds_the_message_box_settings_only_with_a_button_type()
        Dim strWith As String = "<ERRMSG><MSG/></ERRMSG>"
        Dim strWithout As String = strWith
        Call New OM_ARCFiling().FnAppenMsgSet(strWith, "YESNO", "BTNYes", "Confirm")
        Call New OM_ARCFiling().FnAppenMsgSet(strWithout, "", "BTNYes", "Confirm")
        Assert.Equal("<ERRMSG><MSG/><MSGBOXSET><BTNTYPE>YESNO</BTNTYPE><DEFFOCUS>BTNYes</DEFFOCUS><DEFEVENT>Confirm</DEFEVENT></MSGBOXSET></ERRMSG>", strWith)
        Assert.Equal("<ERRMSG><MSG/>", strWithout)
    End Sub

    <Fact>
    Public Sub Draft_saved_fetched_and_updated()
        Dim StrRet() As String = New OM_ARCFiling().FnSetToDB(FnReqFor("NF", "D100"), False)
        Assert.Equal({"P005"}, FnCodes(StrRet(1)))
        Dim strPKID As String = FnDraftID("ARC01", "001|HL|D100")
        StrRet = New OM_ARCFiling().FnFetchFrmDB(FnReqFor("G", "D100", strPKID), False)
        Assert.Equal("first", CStr(FnDS(StrRet(1)).Tables("ARC_tFileDetl").Rows(0)("Remarks")))
        Call New OM_ARCFiling().FnSetToDB(FnReqFor("GF", "D100", strPKID, , FnFile("D100").Replace("first", "second")), False)
        StrRet = New OM_ARCFiling().FnFetchFrmDB(FnReqFor("G", "D100", FnDraftID("ARC01", "001|HL|D100")), False)
        Assert.Equal("second", CStr(FnDS(StrRet(1)).Tables("ARC_tFileDetl").Rows(0)("Remarks")))
    End Sub

End Class
