Imports THEMEPROCBS

Public Class OTSDetailTests

    Private Shared Function FnReqFor(ByVal strMode As String, ByVal strAcctID As String, Optional ByVal strPKID As String = "", Optional ByVal strEv As String = "", Optional ByVal strCtrl As String = "") As String
        ' The OTS01 menu and screen are written before strEv, so APPROVAL appended later repeats
        ' evMnuId and evScrId. The approval tests rely on the later OTS02 values taking effect.
        ' The TBLCONTROL fields start empty so that fetches can fill them and tests can fill them
        ' by Replace.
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
        ' InitPage also sets evTASKNAME to "LowLevel" in the returned XML.
        Assert.Equal("LowLevel", FnEv(StrRet(1), "evTASKNAME"))
    End Sub

    <Fact>
    Public Sub RtnListItem_gives_the_items_for_every_menu()
        ' One NPAClass row is untagged and one is tagged OTS01.
        FnSql("INSERT INTO ""SAM_tListItem"" VALUES ('NPAClass', NULL, NULL, 'SS', 'Substandard', 1), ('NPAClass', 'OTS01', NULL, 'D1', 'Doubtful 1', 2)")
        Dim ds As DataSet = FnDS("<SCRMSG>" & New OM_OTSDetail().FnRtnListItem("NPAClass", FnReqFor("N", "")) & "</SCRMSG>")
        ' Only the untagged row comes back, even though the request is for menu OTS01. This
        ' differs from the ARC screen, which also returns the row tagged for its menu.
        Assert.Equal({"SS"}, ds.Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("ItemValue"))).ToArray())
    End Sub

    <Fact>
    Public Sub TaskGroup_overwrites_the_last_row_or_adds_one()
        Dim ds As DataSet = FnDS(FnReqFor("N", ""))
        Dim objScreen As New OM_OTSDetail
        ' Lowercase flags are stored exactly as given ("n", "y"), and the skipped FOCUSTOCTRL
        ' stays "".
        objScreen.FnTaskGroup(ds, "TTNOTint", "n"c, "y"c)
        ' Here the fifth argument is READONLY, the eighth is FOCUSTOCTRL, and True appends a
        ' second row.
        objScreen.FnTaskGroup(ds, "TTNNOTAmRec", , , "y"c, , , "TXTBrID", True)
        Dim dt As DataTable = ds.Tables("TBLOMTASK")
        Assert.Equal(New Object() {"TTNOTint", "n", "y", ""}, {dt.Rows(0)("CTLID"), dt.Rows(0)("ENABLE"), dt.Rows(0)("VISIBLE"), dt.Rows(0)("FOCUSTOCTRL")})
        Assert.Equal(New Object() {"TTNNOTAmRec", "", "y", "TXTBrID"}, {dt.Rows(1)("CTLID"), dt.Rows(1)("ENABLE"), dt.Rows(1)("READONLY"), dt.Rows(1)("FOCUSTOCTRL")})
    End Sub

    <Fact>
    Public Sub CallFrmUIEvent_opens_the_IR_tool_only_for_its_button()
        ' The fourth argument is False. ServerClick on BTNIRAnalysis returns "-1" and puts the IR
        ' tool page in evOMSplValue.
        Dim StrRet() As String = New OM_OTSDetail().FnCallFrmUIEvent(FnReqFor("N", "1"), "BTNIRAnalysis", "ServerClick", False)
        Assert.Equal("-1", StrRet(0))
        Assert.Contains("UL_IRTool_Add.aspx", FnEv(StrRet(1), "evOMSplValue"))
        ' Any other control gets Nothing back, unlike the ARC screen, which echoes the request.
        Assert.Null(New OM_OTSDetail().FnCallFrmUIEvent(FnReqFor("N", "1"), "TXTAcctID", "TextChanged", False))
    End Sub

    <Fact>
    Public Sub Draft_saved_fetched_and_updated()
        Dim StrRet() As String = New OM_OTSDetail().FnSetToDB(FnReqFor("NF", "D200"), False)
        Assert.Equal({"P005"}, FnCodes(StrRet(1)))
        Dim strPKID As String = FnDraftID("OTS01", "001|HL|D200")
        StrRet = New OM_OTSDetail().FnFetchFrmDB(FnReqFor("G", "D200", strPKID), False)
        ' OTint is still empty in the draft, so the Replace on the following line can match the
        ' empty element pair <OTint></OTint>. A self-closing element would not match.
        Assert.Equal("", CStr(FnDS(StrRet(1)).Tables("TBLCONTROL").Rows(0)("OTint")))
        Call New OM_OTSDetail().FnSetToDB(FnReqFor("GF", "D200", strPKID).Replace("<OTint></OTint>", "<OTint>1500</OTint>"), False)
        StrRet = New OM_OTSDetail().FnFetchFrmDB(FnReqFor("G", "D200", strPKID), False)
        Assert.Equal("1500", CStr(FnDS(StrRet(1)).Tables("TBLCONTROL").Rows(0)("OTint")))
    End Sub

    Private Const APPROVAL As String = "evMnuId=OTS02;evScrId=OTS02"

    ' An NPA account with its dues, and rates from 2026-01-01, 2026-11-01 and 2027-01-01.
    Private Shared Sub FnSeedOTS(ByVal strAcctID As String)
        ' The rate dates are chosen around the cutoff 2026-12-01. The 2026-11-01 rate (10.25) is
        ' the latest one not after the cutoff, while 2027-01-01 falls after both the cutoff and
        ' the business date.
        FnSeedAcct(strAcctID, "N", 90000D)
        FnSql("UPDATE ""LON_tAcctMst"" SET ""NPADate"" = '2026-06-30', ""NPAClass"" = 'SS' WHERE ""AcctID"" = @p1", strAcctID)
        ' 80000 + 9000 + 1000 equals the 90000 seeded above, so a TotOS of 90000.00 does not tell
        ' the seeded amount apart from the sum of dues.
        FnSql("UPDATE ""LON_tAcctBaln"" SET ""PrincipalDue"" = 80000, ""InterestDue"" = 9000, ""OtherDues"" = 1000, ""Collection"" = 2500 WHERE ""AcctID"" = @p1", strAcctID)
        FnSql("INSERT INTO ""LON_tAcctIRDetl"" VALUES ('001', 'HL', @p1, '2026-01-01', 9.5, 9.5), ('001', 'HL', @p1, '2026-11-01', 10.25, 10.25), ('001', 'HL', @p1, '2027-01-01', 11, 11)", strAcctID)
    End Sub

    Private Shared Function FnRun(ByVal strMethod As String, ByVal strMode As String, ByVal strAcctID As String, Optional ByVal strEv As String = "", Optional ByVal strPKID As String = "", Optional ByVal strOTint As String = "1500") As Object
        ' Every run fills OTint (1500 unless given) and OTAmRec (60000) by replacing their empty
        ' elements. The return is Object, so callers can assign it to String() or test it for
        ' Nothing.
        Dim strXml As String = FnReqFor(strMode, strAcctID, strPKID, strEv).Replace("<OTint></OTint>", "<OTint>" & strOTint & "</OTint>").Replace("<OTAmRec></OTAmRec>", "<OTAmRec>60000</OTAmRec>")
        Return CallByName(New OM_OTSDetail(), strMethod, CallType.Method, strXml, False)
    End Function

    Private Shared Function FnRecord(ByVal strAcctID As String) As DataRow
        Return FnSql("SELECT * FROM ""OTS_tAcctDetl"" WHERE ""AcctID"" = @p1", strAcctID).Rows.Cast(Of DataRow)().FirstOrDefault()
    End Function

    <Fact>
    Public Sub FetchNew_gives_the_figures_at_the_cutoff_and_stops_on_a_failed_check()
        FnSeedOTS("O100")
        Dim StrRet() As String = FnRun("FnFetchFrmDB", "N", "O100")
        Dim dr As DataRow = FnDS(StrRet(1)).Tables("TBLCONTROL").Rows(0)
        Assert.Equal("-1", StrRet(0))
        ' Fetched amounts come back with two decimals (2500.00, 80000.00), and ROII is 10.25, the
        ' rate from 2026-11-01.
        Assert.Equal(New Object() {"2026-06-30", "SS", "2500.00", "80000.00", "10.25", "001"}, {dr("NPADt"), dr("NPAC"), dr("coll"), dr("PrincipalDue"), dr("ROII"), dr("OprBrID")})
        Assert.Equal("90000.00", CStr(FnDS(StrRet(1)).Tables("LON_tAcctBaln").Rows(0)("TotOS")))
        ' Both a bad branch (999) and a bad product (XX) fail with V002. The Replace expects BrID
        ' and PrdID to be adjacent elements in that order.
        For Each strBad As String In {"<BrID>999</BrID><PrdID>HL</PrdID>", "<BrID>001</BrID><PrdID>XX</PrdID>"}
            StrRet = New OM_OTSDetail().FnFetchFrmDB(FnReqFor("N", "O100").Replace("<BrID>001</BrID><PrdID>HL</PrdID>", strBad), False)
            Assert.Equal({"0", "V002"}, {StrRet(0), FnCodes(StrRet(1)).Single()})
        Next
        ' O199 was never seeded, so the fetch fails with the same V002.
        StrRet = FnRun("FnFetchFrmDB", "N", "O199")
        Assert.Equal({"0", "V002"}, {StrRet(0), FnCodes(StrRet(1)).Single()})
        FnRun("FnSetToDB", "NC", "O100")
        StrRet = FnRun("FnFetchFrmDB", "N", "O100")
        ' Once the account has a saved settlement, a new fetch for it returns V276.
        Assert.Equal({"0", "V276"}, {StrRet(0), FnCodes(StrRet(1)).Single()})
    End Sub

    <Fact>
    Public Sub SaveNew_is_live_without_approval_and_pending_with_it()
        FnSeedOTS("O110")
        FnSeedOTS("O111")
        Dim StrRet() As String = FnRun("FnSetToDB", "NC", "O110")
        Assert.Equal({"-1", "P006"}, {StrRet(0), FnCodes(StrRet(1)).Single()})
        ' Without approval the record is live at once: RecStatus "Y", LstApprvdBy "AUTO", OTint
        ' stored as 1500.00, and DateCutoff taken from TBLCONTROL.
        Assert.Equal(New Object() {"Y", "AUTO", "1500.00", "2026-12-01"}, {FnRecord("O110")("RecStatus"), FnRecord("O110")("LstApprvdBy"), FnRecord("O110")("OTint"), FnRecord("O110")("DateCutoff")})
        FnNeedApproval("OTS02")
        FnRun("FnSetToDB", "NC", "O111", APPROVAL)
        ' With OTS02 approval the record is still written, but with RecStatus "N", an empty
        ' LstApprvdBy and a pending entry.
        Assert.Equal(New Object() {"N", ""}, {FnRecord("O111")("RecStatus"), FnRecord("O111")("LstApprvdBy")})
        Assert.NotNull(FnPending("OTS02", "O111"))
    End Sub

    <Fact>
    Public Sub SaveDraft_saves_and_removes_the_draft()
        FnSeedOTS("O120")
        FnRun("FnSetToDB", "NF", "O120")
        Dim strPKID As String = FnDraftID("OTS01", "001|HL|O120")
        Dim StrRet() As String = FnRun("FnSetToDB", "GC", "O120", , strPKID)
        Assert.Equal({"-1", "P006"}, {StrRet(0), FnCodes(StrRet(1)).Single()})
        Assert.NotNull(FnRecord("O120"))
        Assert.Empty(FnSql("SELECT 1 FROM ""TT_tDraft"" WHERE ""HDU_PK_ID"" = @p1", strPKID).Rows)
    End Sub

    <Fact>
    Public Sub SaveModify_writes_the_change_and_keeps_one_pending_entry()
        FnSeedOTS("O130")
        FnSeedOTS("O131")
        FnRun("FnSetToDB", "NC", "O130")
        ' A direct modify stores 1700.00, stamps LstModBy "MAKER" and sets RecModifiedStatus "Y"
        ' even without approval.
        Dim StrRet() As String = FnRun("FnSetToDB", "MC", "O130", , , "1700")
        Assert.Equal({"-1", "P001"}, {StrRet(0), FnCodes(StrRet(1)).Single()})
        Assert.Equal(New Object() {"1700.00", "MAKER", "Y"}, {FnRecord("O130")("OTint"), FnRecord("O130")("LstModBy"), FnRecord("O130")("RecModifiedStatus")})
        FnNeedApproval("OTS02")
        FnRun("FnSetToDB", "NC", "O131", APPROVAL)
        FnRun("FnSetToDB", "MC", "O131", APPROVAL, , "1700")
        FnRun("FnSetToDB", "MC", "O131", APPROVAL, , "1800")
        ' Unlike ARC, the record itself takes the latest value (1800.00) while the change also
        ' waits for approval.
        Assert.Equal("1800.00", CStr(FnRecord("O131")("OTint")))
        Assert.Contains("<OTint>1800</OTint>", CStr(FnPending("OTS02", "O131")("XmlStr")))
        ' The second change replaces the first: the key 001|HL|O131 has a single row in
        ' TT_tUnAuth, and that row holds 1800.
        Assert.Single(FnSql("SELECT 1 FROM ""TT_tUnAuth"" WHERE ""KeyVal"" = '001|HL|O131'").Rows)
    End Sub

    <Fact>
    Public Sub FetchModify_returns_the_pending_change_or_the_stored_settlement()
        FnSeedOTS("O140")
        FnSeedOTS("O141")
        FnNeedApproval("OTS02")
        FnRun("FnSetToDB", "NC", "O140", APPROVAL, , "1900")
        Dim StrRet() As String = FnRun("FnFetchFrmDB", "M", "O140", APPROVAL)
        Assert.Equal("-1", StrRet(0))
        ' With a pending entry, M returns the submitted XML value "1900" without added decimals,
        ' and evRecModifiedStatus "N".
        Assert.Equal("1900", CStr(FnDS(StrRet(1)).Tables("TBLCONTROL").Rows(0)("OTint")))
        Assert.Equal("N", FnEv(StrRet(1), "evRecModifiedStatus"))
        FnRun("FnSetToDB", "NC", "O141")
        FnRun("FnSetToDB", "MC", "O141", , , "1700")
        ' OTint is sent empty so that the value seen comes from the stored settlement (1700.00) in
        ' OTS_tAcctDetl. TBLCONTROL keeps the request's branch and business date.
        StrRet = FnRun("FnFetchFrmDB", "M", "O141", , , "")
        Dim ds As DataSet = FnDS(StrRet(1))
        Assert.Equal("-1", StrRet(0))
        Assert.Equal("1700.00", CStr(ds.Tables("OTS_tAcctDetl").Rows(0)("OTint")))
        Assert.Equal(New Object() {"001", "2026-12-16"}, {ds.Tables("TBLCONTROL").Rows(0)("OprBrID"), ds.Tables("TBLCONTROL").Rows(0)("BusinessDt")})
        Assert.Equal("N", FnEv(StrRet(1), "evRecModifiedStatus"))
        FnSeedOTS("O142")
        StrRet = FnRun("FnFetchFrmDB", "M", "O142", , , "")
        ' A seeded account with no settlement fails M with V017.
        Assert.Equal({"0", "V017"}, {StrRet(0), FnCodes(StrRet(1)).Single()})
    End Sub

    <Fact>
    Public Sub FetchView_copies_the_stored_settlement_into_the_screen()
        FnSeedOTS("O150")
        FnRun("FnSetToDB", "NC", "O150")
        Dim StrRet() As String = FnRun("FnFetchFrmDB", "V", "O150", , , "")
        Dim ds As DataSet = FnDS(StrRet(1))
        Assert.Equal("-1", StrRet(0))
        ' View copies the stored settlement into the screen tables: OTint, OTAmRec, the 10.25
        ' rate, TotOS and InterestDue, all with two decimals.
        Assert.Equal(New Object() {"1500.00", "60000.00", "10.25", "90000.00", "9000.00"}, {ds.Tables("TBLCONTROL").Rows(0)("OTint"), ds.Tables("TBLCONTROL").Rows(0)("OTAmRec"), ds.Tables("LON_tAcctIRDetl").Rows(0)("ROI"), ds.Tables("LON_tAcctBaln").Rows(0)("TotOS"), ds.Tables("TBLCONTROL").Rows(0)("InterestDue")})
        ' TBLOMTASK keeps its existing first row with an empty CTLID, followed by the two added
        ' control rows.
        Assert.Equal({"", "TTNOTint", "TTNNOTAmRec"}, ds.Tables("TBLOMTASK").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("CTLID"))).ToArray())
    End Sub

    <Fact>
    Public Sub FetchPending_and_History_by_their_HDU_PK_ID()
        FnSeedOTS("O160")
        FnNeedApproval("OTS02")
        FnRun("FnSetToDB", "NC", "O160", APPROVAL, , "2100")
        ' Mode "U" reads the pending entry by its HDU_PK_ID and returns the submitted "2100".
        Dim StrRet() As String = FnRun("FnFetchFrmDB", "U", "O160", APPROVAL, FnPending("OTS02", "O160")("HDU_PK_ID"))
        Assert.Equal("2100", CStr(FnDS(StrRet(1)).Tables("TBLCONTROL").Rows(0)("OTint")))
        Dim strHist As String = FnSql("SELECT ""HDU_PK_ID"" FROM ""OTS_tAcctDetlHist"" WHERE ""AcctID"" = 'O160'").Rows(0)(0)
        StrRet = FnRun("FnFetchFrmDB", "H", "O160", APPROVAL, strHist)
        Assert.Equal({"-1", "2100.00"}, {StrRet(0), CStr(FnDS(StrRet(1)).Tables("OTS_tAcctDetl").Rows(0)("OTint"))})
        ' An HDU_PK_ID of "0" matches no history row and returns status "1" with V017, not the "0"
        ' used by the other failed checks.
        StrRet = FnRun("FnFetchFrmDB", "H", "O160", APPROVAL, "0")
        Assert.Equal({"1", "V017"}, {StrRet(0), FnCodes(StrRet(1)).Single()})
    End Sub

    <Fact>
    Public Sub Approve_writes_the_pending_change_with_the_approval_stamps()
        FnSeedOTS("O170")
        FnNeedApproval("OTS02")
        FnRun("FnSetToDB", "NC", "O170", APPROVAL)
        Dim StrRet() As String = FnRun("FnSetToDB", "A", "O170", APPROVAL)
        ' An approval by the same user returns V040 here, where the ARC screen returns P008.
        Assert.Equal({"V040"}, FnCodes(StrRet(1)))
        ' The request's OTint of 9999 is ignored. Approval writes the pending 1500.00, and
        ' LstApprvdBy and LstApprvdDt come from evUsrId and evLogDt.
        StrRet = FnRun("FnSetToDB", "A", "O170", APPROVAL & ";evUsrId=CHECKER;evLogDt=2026-12-17", , "9999")
        Assert.Equal({"-1", "P003"}, {StrRet(0), FnCodes(StrRet(1)).Single()})
        Assert.Equal(New Object() {"1500.00", "CHECKER", "2026-12-17", "Y"}, {FnRecord("O170")("OTint"), FnRecord("O170")("LstApprvdBy"), FnRecord("O170")("LstApprvdDt"), FnRecord("O170")("RecModifiedStatus")})
        Assert.Null(FnPending("OTS02", "O170"))
    End Sub

    <Fact>
    Public Sub Reject_drops_the_pending_change_and_Exit_saves_nothing()
        FnSeedOTS("O180")
        FnNeedApproval("OTS02")
        FnRun("FnSetToDB", "NC", "O180", APPROVAL)
        Dim StrRet() As String = FnRun("FnSetToDB", "R", "O180", APPROVAL & ";evUsrId=CHECKER")
        Assert.Equal({"-1", "P004"}, {StrRet(0), FnCodes(StrRet(1)).Single()})
        Assert.Equal("R", CStr(FnRecord("O180")("RecModifiedStatus")))
        Assert.Null(FnPending("OTS02", "O180"))
        ' Mode "E" returns Nothing, and the following check shows no record was written for O181.
        Assert.Null(FnRun("FnSetToDB", "E", "O181"))
        Assert.Null(FnRecord("O181"))
    End Sub

    <Fact>
    Public Sub Delete_removes_the_settlement_and_its_pending_entries()
        FnSeedOTS("O190")
        FnNeedApproval("OTS02")
        FnRun("FnSetToDB", "NC", "O190", APPROVAL)
        Dim StrRet() As String = FnRun("FnDeleteFrmDB", "D", "O190", APPROVAL)
        Assert.Equal({"-1", "P002"}, {StrRet(0), FnCodes(StrRet(1)).Single()})
        Assert.Null(FnRecord("O190"))
        Assert.Null(FnPending("OTS02", "O190"))
        ' Deleting the same settlement a second time returns status "0" with Err003.
        StrRet = FnRun("FnDeleteFrmDB", "D", "O190", APPROVAL)
        Assert.Equal({"0", "Err003"}, {StrRet(0), FnCodes(StrRet(1)).Single()})
    End Sub

End Class
