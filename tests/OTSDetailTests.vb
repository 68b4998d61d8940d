Imports THEMEPROCBS

Public Class OTSDetailTests

    Private Shared Function FnReqFor(ByVal strMode As String, ByVal strAcctID As String, Optional ByVal strPKID As String = "", Optional ByVal strEv As String = "", Optional ByVal strCtrl As String = "") As String
        Return FnReq("evMnuId=OTS01;evScrId=OTS01;evOprtnTag=" & strMode & ";" & strEv, "OTS_tAcctDetl:BrID=001;PrdID=HL;AcctID=" & strAcctID,
                     "TBLCONTROL:OprBrID=001;BusinessDt=2026-12-16;DateCutoff=2026-12-01;NPADt=;ROII=;NPAC=;OTint=;OTAmRec=;coll=;PrincipalDue=;InterestDue=;OtherDues=" & strCtrl,
                     "LON_tAcctIRDetl:ROI=", "LON_tAcctBaln:TotOS=", "TBLCONTROLDEF:HDU_PK_ID=" & strPKID, TASK)
    End Function

    <Fact>
    Public Sub InitPage_fills_branch_and_business_date()
        Dim StrRet() As String = New OM_OTSDetail().FnInitPage(FnReqFor("N", ""), False)
        Dim ds As DataSet = FnDS(StrRet(1))
        Assert.Equal("-1", StrRet(0))
        Assert.Equal("001", CStr(ds.Tables("OTS_tAcctDetl").Rows(0)("BrID")))
        Assert.Equal("2026-12-16", CStr(ds.Tables("TBLCONTROL").Rows(0)("BusinessDt")))
        Assert.Equal("LowLevel", FnEv(StrRet(1), "evTASKNAME"))
    End Sub

    <Fact>
    Public Sub RtnListItem_gives_the_items_for_every_menu()
        FnSql("INSERT INTO ""SAM_tListItem"" VALUES ('NPAClass', NULL, NULL, 'SS', 'Substandard', 1), ('NPAClass', 'OTS01', NULL, 'D1', 'Doubtful 1', 2)")
        Dim ds As DataSet = FnDS("<SCRMSG>" & New OM_OTSDetail().FnRtnListItem("NPAClass", FnReqFor("N", "")) & "</SCRMSG>")
        Assert.Equal({"SS"}, ds.Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("ItemValue"))).ToArray())
    End Sub

    <Fact>
    Public Sub TaskGroup_overwrites_the_last_row_or_adds_one()
        Dim ds As DataSet = FnDS(FnReqFor("N", ""))
        Dim objScreen As New OM_OTSDetail
        objScreen.FnTaskGroup(ds, "TTNOTint", "n"c, "y"c)
        objScreen.FnTaskGroup(ds, "TTNNOTAmRec", , , "y"c, , , "TXTBrID", True)
        Dim dt As DataTable = ds.Tables("TBLOMTASK")
        Assert.Equal(New Object() {"TTNOTint", "n", "y", ""}, {dt.Rows(0)("CTLID"), dt.Rows(0)("ENABLE"), dt.Rows(0)("VISIBLE"), dt.Rows(0)("FOCUSTOCTRL")})
        Assert.Equal(New Object() {"TTNNOTAmRec", "", "y", "TXTBrID"}, {dt.Rows(1)("CTLID"), dt.Rows(1)("ENABLE"), dt.Rows(1)("READONLY"), dt.Rows(1)("FOCUSTOCTRL")})
    End Sub

    <Fact>
    Public Sub CallFrmUIEvent_opens_the_IR_tool_only_for_its_button()
        Dim StrRet() As String = New OM_OTSDetail().FnCallFrmUIEvent(FnReqFor("N", "1"), "BTNIRAnalysis", "ServerClick", False)
        Assert.Equal("-1", StrRet(0))
        Assert.Contains("UL_IRTool_Add.aspx", FnEv(StrRet(1), "evOMSplValue"))
        Assert.Null(New OM_OTSDetail().FnCallFrmUIEvent(FnReqFor("N", "1"), "TXTAcctID", "TextChanged", False))
    End Sub

    <Fact>
    Public Sub Draft_saved_fetched_and_updated()
        Dim StrRet() As String = New OM_OTSDetail().FnSetToDB(FnReqFor("NF", "D200"), False)
        Assert.Equal({"P005"}, FnCodes(StrRet(1)))
        Dim strPKID As String = FnDraftID("OTS01", "001|HL|D200")
        StrRet = New OM_OTSDetail().FnFetchFrmDB(FnReqFor("G", "D200", strPKID), False)
        Assert.Equal("", CStr(FnDS(StrRet(1)).Tables("TBLCONTROL").Rows(0)("OTint")))
        Call New OM_OTSDetail().FnSetToDB(FnReqFor("GF", "D200", strPKID).Replace("<OTint></OTint>", "<OTint>1500</OTint>"), False)
        StrRet = New OM_OTSDetail().FnFetchFrmDB(FnReqFor("G", "D200", strPKID), False)
        Assert.Equal("1500", CStr(FnDS(StrRet(1)).Tables("TBLCONTROL").Rows(0)("OTint")))
    End Sub

End Class
