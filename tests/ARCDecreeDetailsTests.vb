Imports THEMEPROCBS

Public Class ARCDecreeDetailsTests

    Private Shared Function FnReqFor(ByVal strMode As String, ByVal strAcctID As String, Optional ByVal strPKID As String = "", Optional ByVal strEv As String = "", Optional ByVal strFile As String = "") As String
        Return FnReq("evMnuId=ARD01;evScrId=ARD01;evOprtnTag=" & strMode & ";" & strEv, "Sam_tBrMst:BrID=001", "Sam_tProductMst:PrdID=HL",
                     "ARC_tFileDetl:AcctID=" & strAcctID & ";ARCDt=2026-10-01;DecreeDt=2026-11-01;EPNo=;EPDt=;ARCStatus=" & strFile,
                     "LON_tInstEnt:ARCROI=", "TBLCONTROL:OprBrID=001;BusnsDt=;BusinessDt=;ARCDate=", "TBLCONTROLDEF:HDU_PK_ID=" & strPKID, TASK)
    End Function

    <Fact>
    Public Sub InitPage_fills_branch_and_business_date()
        Dim StrRet() As String = New OM_ARCDecreeDetails().FnInitPage(FnReqFor("N", ""))
        Dim ds As DataSet = FnDS(StrRet(1))
        Assert.Equal("-1", StrRet(0))
        Assert.Equal("001", CStr(ds.Tables("Sam_tBrMst").Rows(0)("BrID")))
        Assert.Equal("2026-12-16", CStr(ds.Tables("TBLCONTROL").Rows(0)("BusnsDt")))
        Assert.Equal("2026-12-16", CStr(ds.Tables("TBLCONTROL").Rows(0)("BusinessDt")))
    End Sub

    <Fact>
    Public Sub RtnListItem_gives_the_items_of_the_branch()
        FnSql("INSERT INTO ""SAM_tListItem"" VALUES ('EPStatus', NULL, '001', 'FILED', 'Filed', 1), ('EPStatus', NULL, '002', 'OTHER', 'Other branch', 2)")
        Dim ds As DataSet = FnDS("<SCRMSG>" & New OM_ARCDecreeDetails().FnRtnListItem("EPStatus", FnReqFor("N", "")) & "</SCRMSG>")
        Assert.Equal({"FILED"}, ds.Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("ItemValue"))).ToArray())
    End Sub

    <Fact>
    Public Sub TaskGroup_overwrites_the_last_row_or_adds_one()
        Dim ds As DataSet = FnDS(FnReqFor("N", ""))
        Dim objScreen As New OM_ARCDecreeDetails
        objScreen.FnTaskGroup(ds, "TXTAcctID", , , , , "Y"c, "TXTAcctID")
        objScreen.FnTaskGroup(ds, "TTNRepayAmt", "N"c, "N"c, "N"c, "Y"c, "N"c, "", True)
        Dim dt As DataTable = ds.Tables("TBLOMTASK")
        Assert.Equal(New Object() {"TXTAcctID", "", "Y", "TXTAcctID"}, {dt.Rows(0)("CTLID"), dt.Rows(0)("ENABLE"), dt.Rows(0)("CLEARCTL"), dt.Rows(0)("FOCUSTOCTRL")})
        Assert.Equal(New Object() {"TTNRepayAmt", "N", "Y", ""}, {dt.Rows(1)("CTLID"), dt.Rows(1)("ENABLE"), dt.Rows(1)("ROWHIDE"), dt.Rows(1)("FOCUSTOCTRL")})
    End Sub

    <Fact>
    Public Sub GenDocCode_keeps_the_number_or_gives_the_one_taken()
        FnSql("INSERT INTO ""TT_tSeq"" VALUES ('DecreeNo', 7)")
        Dim objScreen As New OM_ARCDecreeDetails
        Assert.Equal("7", objScreen.FuncGenDocCode("U1", "DecreeNo"))
        Assert.Equal("7", objScreen.FuncGenDocCodeChk("U1", "7", "DecreeNo"))
        Assert.Equal("8", objScreen.FuncGenDocCode("U1", "DecreeNo"))
        Assert.Equal("8", objScreen.FuncGenDocCodeChk("U1", "7", "DecreeNo"))
        Assert.Equal("9", objScreen.FuncGenDocCode("U1", "DecreeNo"))
        Assert.Null(objScreen.FuncGenDocCode("U1", "NoSuchPurpose"))
    End Sub

    <Fact>
    Public Sub Draft_saved_fetched_and_updated()
        Dim StrRet() As String = New OM_ARCDecreeDetails().FnSetToDB(FnReqFor("NF", "D300"), False)
        Assert.Equal({"P005"}, FnCodes(StrRet(1)))
        Dim strPKID As String = FnDraftID("ARD01", "001|HL|D300")
        StrRet = New OM_ARCDecreeDetails().FnFetchFrmDB(FnReqFor("G", "D300", strPKID), False)
        Assert.Equal("", CStr(FnDS(StrRet(1)).Tables("ARC_tFileDetl").Rows(0)("EPNo")))
        Call New OM_ARCDecreeDetails().FnSetToDB(FnReqFor("GF", "D300", strPKID).Replace("<EPNo></EPNo>", "<EPNo>EP/7</EPNo>"), False)
        StrRet = New OM_ARCDecreeDetails().FnFetchFrmDB(FnReqFor("G", "D300", strPKID), False)
        Assert.Equal("EP/7", CStr(FnDS(StrRet(1)).Tables("ARC_tFileDetl").Rows(0)("EPNo")))
    End Sub

End Class
