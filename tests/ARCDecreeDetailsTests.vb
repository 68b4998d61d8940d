Imports THEMEPROCBS

''' <summary>
''' Drives OM_ARCDecreeDetails through its public entry points with screen requests for menu ARD01,
''' or ARD02 in the approval cases. Each case checks the returned status and message codes, the
''' screen DataSet, and the rows left in the tables.
''' </summary>
Public Class ARCDecreeDetailsTests

    ''' <summary>
    ''' A request for menu ARD01 in mode strMode. strEv goes after the menu ev values and strFile
    ''' after the empty ARCStatus field, so either can name a field again. The save cases expect the
    ''' later value to count: EPNo=EP/3 after EPNo= is the one stored, and APPROVAL's evMnuId=ARD02
    ''' puts pending entries under ARD02. strPKID fills TBLCONTROLDEF.HDU_PK_ID, the draft, pending
    ''' entry or mark that a G, GF, U or H request points at.
    ''' </summary>
    Private Shared Function FnReqFor(ByVal strMode As String, ByVal strAcctID As String, Optional ByVal strPKID As String = "", Optional ByVal strEv As String = "", Optional ByVal strFile As String = "") As String
        Return FnReq("evMnuId=ARD01;evScrId=ARD01;evOprtnTag=" & strMode & ";" & strEv, "Sam_tBrMst:BrID=001", "Sam_tProductMst:PrdID=HL",
                     "ARC_tFileDetl:AcctID=" & strAcctID & ";ARCDt=2026-10-01;DecreeDt=2026-11-01;EPNo=;EPDt=;ARCStatus=" & strFile,
                     "LON_tInstEnt:ARCROI=", "TBLCONTROL:OprBrID=001;BusnsDt=;BusinessDt=;ARCDate=", "TBLCONTROLDEF:HDU_PK_ID=" & strPKID, TASK)
    End Function

    ''' <summary>
    ''' Mode N with no account answers "-1". It gives back the request's branch 001 and writes the
    ''' business date 2026-12-16 to both BusnsDt and BusinessDt.
    ''' </summary>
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
        ' List EPStatus gets one item for branch 001 and one for branch 002. Only FILED comes
        ' back, so the list is cut to the request's branch 001.
        FnSql("INSERT INTO ""SAM_tListItem"" VALUES ('EPStatus', NULL, '001', 'FILED', 'Filed', 1), ('EPStatus', NULL, '002', 'OTHER', 'Other branch', 2)")
        ' The returned rows are wrapped in SCRMSG to give FnDS a single root.
        Dim ds As DataSet = FnDS("<SCRMSG>" & New OM_ARCDecreeDetails().FnRtnListItem("EPStatus", FnReqFor("N", "")) & "</SCRMSG>")
        Assert.Equal({"FILED"}, ds.Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("ItemValue"))).ToArray())
    End Sub

    <Fact>
    Public Sub TaskGroup_overwrites_the_last_row_or_adds_one()
        Dim ds As DataSet = FnDS(FnReqFor("N", ""))
        Dim objScreen As New OM_ARCDecreeDetails
        ' Arguments by position: the 2nd fills ENABLE, the 5th ROWHIDE, the 6th CLEARCTL and the
        ' 7th FOCUSTOCTRL, and the omitted ENABLE of this first call comes back as "". The first
        ' call's values land in row 0. The second call, whose last argument is True, lands in row
        ' 1, the add case.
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
        ' With NextVal 7, FuncGenDocCode reads 7 without taking it. The check with "7" takes it
        ' (NextVal becomes 8) and gives 7, as 7 was still next. The later check, still holding
        ' "7", takes 8 (NextVal 9), and the stub's SetNextValue answers Changed 1 with 8, the
        ' number taken in its place. A purpose without a TT_tSeq row gives Nothing.
        Assert.Equal("7", objScreen.FuncGenDocCode("U1", "DecreeNo"))
        Assert.Equal("7", objScreen.FuncGenDocCodeChk("U1", "7", "DecreeNo"))
        Assert.Equal("8", objScreen.FuncGenDocCode("U1", "DecreeNo"))
        Assert.Equal("8", objScreen.FuncGenDocCodeChk("U1", "7", "DecreeNo"))
        Assert.Equal("9", objScreen.FuncGenDocCode("U1", "DecreeNo"))
        Assert.Null(objScreen.FuncGenDocCode("U1", "NoSuchPurpose"))
    End Sub

    <Fact>
    Public Sub Draft_saved_fetched_and_updated()
        ' A draft save (mode NF) needs no seeded account and answers P005. The draft is found by
        ' menu and the key "BrID|PrdID|AcctID", here 001|HL|D300.
        Dim StrRet() As String = New OM_ARCDecreeDetails().FnSetToDB(FnReqFor("NF", "D300"), False)
        Assert.Equal({"P005"}, FnCodes(StrRet(1)))
        Dim strPKID As String = FnDraftID("ARD01", "001|HL|D300")
        StrRet = New OM_ARCDecreeDetails().FnFetchFrmDB(FnReqFor("G", "D300", strPKID), False)
        Assert.Equal("", CStr(FnDS(StrRet(1)).Tables("ARC_tFileDetl").Rows(0)("EPNo")))
        ' GF saves again under the same draft id with EPNo set to EP/7. The next G fetch of that
        ' id shows EP/7, so the draft is changed under its own id.
        Call New OM_ARCDecreeDetails().FnSetToDB(FnReqFor("GF", "D300", strPKID).Replace("<EPNo></EPNo>", "<EPNo>EP/7</EPNo>"), False)
        StrRet = New OM_ARCDecreeDetails().FnFetchFrmDB(FnReqFor("G", "D300", strPKID), False)
        Assert.Equal("EP/7", CStr(FnDS(StrRet(1)).Tables("ARC_tFileDetl").Rows(0)("EPNo")))
    End Sub

    ''' <summary>
    ''' Placed after the ARD01 values in FnReqFor, these take over from them. ARD02 is the menu the
    ''' approval cases mark with FnNeedApproval.
    ''' </summary>
    Private Const APPROVAL As String = "evMnuId=ARD02;evScrId=ARD02"

    ' A filed NPA account with rates, instalment terms and dues of two heads; the operations of
    ' product HL and its charges.
    Private Shared Sub FnSeedDecree(ByVal strAcctID As String, Optional ByVal blnFiled As Boolean = True)
        FnSeedAcct(strAcctID)
        ' With blnFiled False the account has no ARC_tFileDetl row. The fetch, save and delete
        ' cases expect that account to come back with V274, V002, V099 or a bare "0".
        If blnFiled Then FnSql("INSERT INTO ""ARC_tFileDetl"" (""ARCCode"", ""BrID"", ""ARCDt"", ""PrdID"", ""AcctID"") VALUES ('ARCIL', '001', '2026-10-01', 'HL', @p1)", strAcctID)
        ' Rates take effect on 2026-01-01, 2026-11-01 and 2027-01-01. On the business date
        ' 2026-12-16 the 2026-11-01 row is the latest in force, and the modify fetch expects its
        ' second rate, 9.75.
        FnSql("INSERT INTO ""LON_tAcctIRDetl"" VALUES ('001', 'HL', @p1, '2026-01-01', 9.5, 9), ('001', 'HL', @p1, '2026-11-01', 10.25, 9.75), ('001', 'HL', @p1, '2027-01-01', 11, 10.5)", strAcctID)
        FnSql("INSERT INTO ""LON_tInstEnt"" VALUES ('001', 'HL', @p1, 500000, '2030-03-31', 'N', 'N')", strAcctID)
        ' Read against the business date 2026-12-16, the cases expect PRN 100 as previous and 80
        ' as current, and INT 30 previous and 20 current. The INT due of 2027-01-05 is left out of
        ' the overdue 50 but counted in the closure screen's pending 70 (30+20+20).
        FnSql("INSERT INTO ""LON_tAcctDues"" VALUES ('001', 'HL', @p1, 'PRN', 'Principal', 1, '2026-10-05', 100), ('001', 'HL', @p1, 'PRN', 'Principal', 1, '2026-12-05', 80), " &
              "('001', 'HL', @p1, 'INT', 'Interest', 2, '2026-11-05', 30), ('001', 'HL', @p1, 'INT', 'Interest', 2, '2026-12-05', 20), ('001', 'HL', @p1, 'INT', 'Interest', 2, '2027-01-05', 20)", strAcctID)
        ' These rows carry no account, so a second FnSeedDecree in one case repeats them. ON
        ' CONFLICT DO NOTHING skips any row that clashes with a unique key instead of raising.
        FnSql("INSERT INTO ""SAM_tOprtnMst"" VALUES ('OP1COL', 'COLLECTION', 'HL'), ('OP2DSB', 'DISBURSEMENT', 'HL'), ('OP3CLS', 'CLOSURE', 'HL') ON CONFLICT DO NOTHING")
    End Sub

    Private Shared Function FnRun(ByVal strMethod As String, ByVal strMode As String, ByVal strAcctID As String, Optional ByVal strEv As String = "", Optional ByVal strPKID As String = "", Optional ByVal strFile As String = "") As String()
        ' Calls the named screen method late-bound through CallByName, on a new screen object,
        ' with the request and False. strPKID and strFile reach FnReqFor as its third and fifth
        ' arguments.
        Return CallByName(New OM_ARCDecreeDetails(), strMethod, CallType.Method, FnReqFor(strMode, strAcctID, strPKID, strEv, strFile), False)
    End Function

    Private Shared Function FnRecord(ByVal strAcctID As String) As DataRow
        Return FnSql("SELECT * FROM ""ARC_tFileDetl"" WHERE ""AcctID"" = @p1", strAcctID).Rows(0)
    End Function

    Private Shared Function FnMarks(ByVal strAcctID As String) As String()
        ' One string per decree mark in insert order, EntryStatus, ApprStatus and ApprNum joined:
        ' "YN1" after a direct save, "NY0" after one sent for approval.
        Return FnSql("SELECT ""EntryStatus"" || ""ApprStatus"" || ""ApprNum"" FROM ""ARC_tDecreeMark"" WHERE ""AcctID"" = @p1 ORDER BY ""HDU_PK_ID""", strAcctID).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))).ToArray()
    End Function

    <Fact>
    Public Sub FetchNew_stops_on_an_invalid_key()
        FnSeedDecree("R100")
        ' Product XX in place of HL gives "0" with V002 as the only message, while the same
        ' request with HL answers "-1".
        Dim StrRet() As String = New OM_ARCDecreeDetails().FnFetchFrmDB(FnReqFor("N", "R100").Replace("<PrdID>HL</PrdID>", "<PrdID>XX</PrdID>"), False)
        Assert.Equal({"0", "V002"}, {StrRet(0), FnCodes(StrRet(1)).Single()})
        Assert.Equal("-1", FnRun("FnFetchFrmDB", "N", "R100")(0))
    End Sub

    <Fact>
    Public Sub FetchModify_gives_the_record_at_the_rate_of_the_business_date_or_the_pending_change()
        FnSeedDecree("R110")
        FnSeedDecree("R111", False)
        Dim StrRet() As String = FnRun("FnFetchFrmDB", "M", "R110")
        Dim ds As DataSet = FnDS(StrRet(1))
        Assert.Equal("-1", StrRet(0))
        ' ARCDate and ARCCode come from the seeded filing row (ARCDt 2026-10-01, ARCIL). ARCROI is
        ' 9.75, the rate in force on 2026-12-16.
        Assert.Equal(New Object() {"9.75", "2026-10-01", "ARCIL"}, {ds.Tables("LON_tInstEnt").Rows(0)("ARCROI"), ds.Tables("TBLCONTROL").Rows(0)("ARCDate"), ds.Tables("ARC_tFileDetl").Rows(0)("ARCCode")})
        FnNeedApproval("ARD02")
        FnRun("FnSetToDB", "NC", "R110", APPROVAL, , ";EPNo=EP/1;EPDt=2026-11-20")
        ' Once ARD02 needs approval, the NC save only leaves a pending change. A modify fetch
        ' under ARD02 then shows that change, EP/1, with evRecModifiedStatus Y and the maker's id
        ' in evModifiedBy.
        StrRet = FnRun("FnFetchFrmDB", "M", "R110", APPROVAL)
        Assert.Equal("EP/1", CStr(FnDS(StrRet(1)).Tables("ARC_tFileDetl").Rows(0)("EPNo")))
        Assert.Equal(New Object() {"Y", "MAKER"}, {FnEv(StrRet(1), "evRecModifiedStatus"), FnEv(StrRet(1), "evModifiedBy")})
        ' R111 has no filing: the fetch answers "1" with V274 alone.
        StrRet = FnRun("FnFetchFrmDB", "M", "R111")
        Assert.Equal({"1", "V274"}, {StrRet(0), FnCodes(StrRet(1)).Single()})
    End Sub

    <Fact>
    Public Sub FetchView_Pending_and_History()
        FnSeedDecree("R120")
        FnSeedDecree("R121", False)
        FnNeedApproval("ARD02")
        FnRun("FnSetToDB", "NC", "R120", APPROVAL, , ";EPNo=EP/2;EPDt=2026-11-20")
        ' View mode reads the live record, whose EPNo stays empty while EP/2 waits for approval.
        ' Mode U with the pending entry's HDU_PK_ID shows EP/2.
        Dim StrRet() As String = FnRun("FnFetchFrmDB", "V", "R120", APPROVAL)
        Assert.Equal({"-1", ""}, {StrRet(0), CStr(FnDS(StrRet(1)).Tables("ARC_tFileDetl").Rows(0)("EPNo"))})
        StrRet = FnRun("FnFetchFrmDB", "U", "R120", APPROVAL, FnPending("ARD02", "R120")("HDU_PK_ID"))
        Assert.Equal("EP/2", CStr(FnDS(StrRet(1)).Tables("ARC_tFileDetl").Rows(0)("EPNo")))
        Dim strMark As String = FnSql("SELECT ""HDU_PK_ID"" FROM ""ARC_tDecreeMark"" WHERE ""AcctID"" = 'R120'").Rows(0)(0)
        ' History mode H takes the HDU_PK_ID of an ARC_tDecreeMark row. It gives the decree as
        ' marked, EP/2, with the branch name read from SAM_tBrMst.
        StrRet = FnRun("FnFetchFrmDB", "H", "R120", APPROVAL, strMark)
        Assert.Equal(New Object() {"-1", "EP/2", "Main branch"}, {StrRet(0), FnDS(StrRet(1)).Tables("ARC_tFileDetl").Rows(0)("EPNo"), FnDS(StrRet(1)).Tables("SAM_tBrMst").Rows(0)("BrName")})
        StrRet = FnRun("FnFetchFrmDB", "H", "R121")
        Assert.Equal({"1", "V002"}, {StrRet(0), FnCodes(StrRet(1)).Single()})
        ' The failing H requests still send the screen data back. The invalid product gives "0"
        ' with V002 and an unknown mark id gives "1" with V017, and both keep AcctID R120.
        StrRet = New OM_ARCDecreeDetails().FnFetchFrmDB(FnReqFor("H", "R120").Replace("<PrdID>HL</PrdID>", "<PrdID>XX</PrdID>"), False)
        Assert.Equal(New Object() {"0", "V002", "R120"}, {StrRet(0), FnCodes(StrRet(1)).Single(), FnDS(StrRet(1)).Tables("ARC_tFileDetl").Rows(0)("AcctID")})
        StrRet = FnRun("FnFetchFrmDB", "H", "R120", APPROVAL, "999999")
        Assert.Equal(New Object() {"1", "V017", "R120"}, {StrRet(0), FnCodes(StrRet(1)).Single(), FnDS(StrRet(1)).Tables("ARC_tFileDetl").Rows(0)("AcctID")})
    End Sub

    <Fact>
    Public Sub SaveNew_writes_the_decree_or_sends_it_for_approval()
        FnSeedDecree("R130")
        FnSeedDecree("R131")
        ' ARD01 was not marked as needing approval, so the NC save writes the record at once with
        ' P020 and mark YN1. It keeps the request's DecreeDt, EPNo and ARCStatus and puts MAKER in
        ' LstModBy.
        Dim StrRet() As String = FnRun("FnSetToDB", "NC", "R130", , , ";EPNo=EP/3;EPDt=2026-11-20;ARCStatus=FILED")
        Assert.Equal({"-1", "P020"}, {StrRet(0), FnCodes(StrRet(1)).Single()})
        Assert.Equal(New Object() {"2026-11-01", "EP/3", "FILED", "MAKER"}, {FnRecord("R130")("DecreeDt"), FnRecord("R130")("EPNo"), FnRecord("R130")("ARCStatus"), FnRecord("R130")("LstModBy")})
        Assert.Equal({"YN1"}, FnMarks("R130"))
        FnNeedApproval("ARD02")
        ' Under ARD02 with approval needed, the save answers P006 and leaves the record's EPNo
        ' empty. It writes mark NY0 and a pending entry instead.
        StrRet = FnRun("FnSetToDB", "NC", "R131", APPROVAL, , ";EPNo=EP/4;EPDt=2026-11-20")
        Assert.Equal({"-1", "P006"}, {StrRet(0), FnCodes(StrRet(1)).Single()})
        Assert.Equal("", CStr(FnRecord("R131")("EPNo")))
        Assert.Equal({"NY0"}, FnMarks("R131"))
        Assert.NotNull(FnPending("ARD02", "R131"))
    End Sub

    <Fact>
    Public Sub SaveNew_refuses_bad_dates_and_rolls_back_a_failed_step()
        FnSeedDecree("R132")
        FnSeedDecree("R133", False)
        ' A DecreeDt of 2026-12-20, after the business date 2026-12-16, gives "1" and V005.
        ' Neither the record's DecreeDt nor any mark is written.
        Dim StrRet() As String = New OM_ARCDecreeDetails().FnSetToDB(FnReqFor("NC", "R132").Replace("<DecreeDt>2026-11-01</DecreeDt>", "<DecreeDt>2026-12-20</DecreeDt>"), False)
        Assert.Equal({"1", "V005"}, {StrRet(0), FnCodes(StrRet(1)).Single()})
        Assert.Equal({"", ""}, {CStr(FnRecord("R132")("DecreeDt")), String.Concat(FnMarks("R132"))})
        ' An empty DecreeDt is not answered with a message code; the call throws.
        Assert.ThrowsAny(Of Exception)(Function() New OM_ARCDecreeDetails().FnSetToDB(FnReqFor("NC", "R132").Replace("<DecreeDt>2026-11-01</DecreeDt>", "<DecreeDt></DecreeDt>"), False))
        FnNeedApproval("ARD02")
        FnRun("FnSetToDB", "NF", "R133", APPROVAL)
        Dim strPKID As String = FnDraftID("ARD02", "001|HL|R133")
        ' GC with the draft id of unfiled R133 answers "0". Afterwards the case expects no pending
        ' entry and the draft still there under the same id.
        StrRet = FnRun("FnSetToDB", "GC", "R133", APPROVAL, strPKID)
        Assert.Equal("0", StrRet(0))
        Assert.Null(FnPending("ARD02", "R133"))
        Assert.Equal(strPKID, FnDraftID("ARD02", "001|HL|R133"))
    End Sub

    <Fact>
    Public Sub SaveModify_keeps_the_EP_date_rules()
        FnSeedDecree("R140")
        ' EPNo without EPDt gives "0" and V305. EPDt 2026-10-20, before the request's DecreeDt
        ' 2026-11-01, gives "1" and V005 and leaves the record as it was. 2026-11-20 is stored
        ' with P001.
        Dim StrRet() As String = FnRun("FnSetToDB", "MC", "R140", , , ";EPNo=EP/5")
        Assert.Equal({"0", "V305"}, {StrRet(0), FnCodes(StrRet(1)).Single()})
        StrRet = FnRun("FnSetToDB", "MC", "R140", , , ";EPNo=EP/5;EPDt=2026-10-20")
        Assert.Equal({"1", "V005"}, {StrRet(0), FnCodes(StrRet(1)).Single()})
        Assert.Equal("", CStr(FnRecord("R140")("EPNo")))
        StrRet = FnRun("FnSetToDB", "MC", "R140", , , ";EPNo=EP/5;EPDt=2026-11-20")
        Assert.Equal({"P001"}, FnCodes(StrRet(1)))
        Assert.Equal(New Object() {"EP/5", "2026-11-20"}, {FnRecord("R140")("EPNo"), FnRecord("R140")("EPDt")})
        FnSeedDecree("R141", False)
        ' R141 has no filing: "0" and no message code at all.
        StrRet = FnRun("FnSetToDB", "MC", "R141")
        Assert.Equal({"0"}, {StrRet(0)}.Concat(FnCodes(StrRet(1))).ToArray())
    End Sub

    <Fact>
    Public Sub Approve_makes_the_pending_decree_live_and_Reject_leaves_the_record()
        FnSeedDecree("R150")
        FnNeedApproval("ARD02")
        FnRun("FnSetToDB", "NC", "R150", APPROVAL, , ";EPNo=EP/6;EPDt=2026-11-20")
        ' This approve runs as MAKER, the user of the NC save, and is refused with V040. With
        ' evUsrId=CHECKER appended it goes through with P003.
        Dim StrRet() As String = FnRun("FnSetToDB", "A", "R150", APPROVAL)
        Assert.Equal({"0", "V040"}, {StrRet(0), FnCodes(StrRet(1)).Single()})
        StrRet = FnRun("FnSetToDB", "A", "R150", APPROVAL & ";evUsrId=CHECKER")
        Assert.Equal({"P003"}, FnCodes(StrRet(1)))
        ' The record now holds EP/6. A further modify under approval leaves it so and waits as a
        ' pending entry until the next approve makes EP/66 live with CHECKER in LstApprvdBy.
        StrRet = FnRun("FnSetToDB", "MC", "R150", APPROVAL, , ";EPNo=EP/66;EPDt=2026-11-20")
        Assert.Equal({"P001"}, FnCodes(StrRet(1)))
        Assert.Equal("EP/6", CStr(FnRecord("R150")("EPNo")))
        Assert.NotNull(FnPending("ARD02", "R150"))
        FnRun("FnSetToDB", "A", "R150", APPROVAL & ";evUsrId=CHECKER")
        Assert.Equal(New Object() {"EP/66", "CHECKER"}, {FnRecord("R150")("EPNo"), FnRecord("R150")("LstApprvdBy")})
        FnRun("FnSetToDB", "MC", "R150", APPROVAL, , ";EPNo=EP/67;EPDt=2026-11-20")
        ' Reject drops the pending EP/67 with P004, and EP/66 stays live.
        StrRet = FnRun("FnSetToDB", "R", "R150", APPROVAL & ";evUsrId=CHECKER")
        Assert.Equal({"P004"}, FnCodes(StrRet(1)))
        Assert.Equal("EP/66", CStr(FnRecord("R150")("EPNo")))
        Assert.Null(FnPending("ARD02", "R150"))
        ' One mark per step that went through: NC NY0, approve YN1, MC YY0, approve YN1, MC YY0,
        ' reject NY0. The refused approve by the maker left none.
        Assert.Equal({"NY0", "YN1", "YY0", "YN1", "YY0", "NY0"}, FnMarks("R150"))
        ' With nothing pending, a second reject answers "0" and E001.
        StrRet = FnRun("FnSetToDB", "R", "R150", APPROVAL & ";evUsrId=CHECKER")
        Assert.Equal({"0", "E001"}, {StrRet(0), FnCodes(StrRet(1)).Single()})
    End Sub

    <Fact>
    Public Sub Delete_marks_the_decree_removed_or_reports_no_filing()
        FnSeedDecree("R160")
        FnSeedDecree("R161", False)
        FnNeedApproval("ARD02")
        FnRun("FnSetToDB", "NC", "R160", APPROVAL)
        ' Deleting a decree whose change awaits approval answers "-1" and P002. It adds mark NR0
        ' after NY0 and drops the pending entry. R161, never filed, gives V099.
        Dim StrRet() As String = FnRun("FnDeleteFrmDB", "D", "R160", APPROVAL)
        Assert.Equal({"-1", "P002"}, {StrRet(0), FnCodes(StrRet(1)).Single()})
        Assert.Equal({"NY0", "NR0"}, FnMarks("R160"))
        Assert.Null(FnPending("ARD02", "R160"))
        StrRet = FnRun("FnDeleteFrmDB", "D", "R161")
        Assert.Equal({"V099"}, FnCodes(StrRet(1)))
    End Sub

    <Fact>
    Public Sub GetOD_gives_the_overdue_amounts_by_head()
        FnSeedDecree("R170")
        Dim objScreen As New OM_ARCDecreeDetails
        objScreen.FnInitPage(FnReqFor("N", "R170"))
        ' On business date 2026-12-16, PRN splits into 100 previous (due 2026-10-05) and 80
        ' current (due 2026-12-05), 180 in all. INT is overdue 30+20 = 50, without the 2027-01-05
        ' due, and all amounts come back with two decimals.
        Dim dt As DataTable = objScreen.fnGetOD(FnDS(FnReqFor("N", "R170"))).Tables("ApprRec")
        Assert.Equal(New Object() {"PRN", "100.00", "80.00", "180.00"}, {dt.Rows(0)("OptnTypeID"), dt.Rows(0)("PrevPendingAmt"), dt.Rows(0)("CurrPendingAmt"), dt.Rows(0)("PendAmt")})
        Assert.Equal(New Object() {"INT", "50.00"}, {dt.Rows(1)("OptnTypeID"), dt.Rows(1)("OverDueAmt")})
    End Sub

    ' A screen event of a loan screen: ledger header, control fields, tasks and instalment terms.
    Private Shared Function FnEventReq(ByVal strScrID As String, ByVal strOprID As String, ByVal strAcctID As String, Optional ByVal strControl As String = "") As String
        ' strControl goes after the empty BOXML and ActualApp fields of TBLCONTROL, so a case can
        ' pass its own BOXML or saved apportionment. RepayAmt is 100 and ValueDt is 2026-12-16.
        Return FnReq("evScrId=" & strScrID, "LON_tInstLdgrHdr:OprID=" & strOprID & ";BrID=001;PrdID=HL;AcctID=" & strAcctID & ";InsGrpID=1;ValueDt=2026-12-16",
            "TBLCONTROL:TxnSrc=;BOXML=;CHKForIDH=N;PendingApp=;ActualApp=;HdrCnt=0;GetGridRowsCnt=0;TskGrpPurp=;CusID=;IsRepayDt=;RepayAmt=100;" & strControl,
            "TBLCONTROLDEF:HDU_PK_ID=", TASK, "LON_tInstEnt:LnAmt=;ExpiryDt=;DmdStarted=Y")
    End Function

    Private Shared Function FnEvent(ByVal strScrID As String, ByVal strOprID As String, ByVal strAcctID As String, ByVal strCtrl As String, Optional ByVal strXml As String = Nothing) As String()
        ' Every event is a TextChanged of strCtrl. strXml, when given, is a whole screen message,
        ' such as an earlier event's result, which lets a case chain events.
        Return New OM_ARCDecreeDetails().FnCallFrmUIEvent(If(strXml, FnEventReq(strScrID, strOprID, strAcctID)), strCtrl, "TextChanged")
    End Function

    ' The rows of an apportionment or BOXML, each as its attributes strCols joined by "|".
    Private Shared Function FnRows(ByVal strXml As String, ByVal ParamArray strCols() As String) As String()
        ' Example: a PRN row read with OptnTypeID, PrevPendingAmt and CurrPendingAmt gives
        ' "PRN|100.00|80.00".
        Return FnDS("<SCRMSG>" & strXml & "</SCRMSG>").Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", strCols.Select(Function(c) CStr(r(c))))).ToArray()
    End Function

    <Fact>
    Public Sub AccountEvent_builds_the_apportionment_from_the_dues()
        FnSeedDecree("R180")
        ' On LS90 the account event fills CusID, sets TxnSrc to M and builds ActualApp from the
        ' dues: PRN 100.00/80.00 and INT 30.00/20.00, with the 2027-01-05 interest due left out.
        Dim StrRet() As String = FnEvent("LS90", "OP1COL", "R180", "TXTAcctID")
        Dim dr As DataRow = FnDS(StrRet(1)).Tables("TBLCONTROL").Rows(0)
        Assert.Equal("-1", StrRet(0))
        Assert.Equal("CR180", CStr(dr("CusID")))
        Assert.Equal({"PRN|100.00|80.00", "INT|30.00|20.00"}, FnRows(CStr(dr("ActualApp")), "OptnTypeID", "PrevPendingAmt", "CurrPendingAmt"))
        Assert.Equal("M", CStr(dr("TxnSrc")))
        Dim strBO As String = "BOXML=<NewDataSet><Row BrID=""001"" AcctID=""ZZ"" Purpose=""Auto"" /><Row BrID=""001"" AcctID=""R180"" Purpose=""Auto"" /></NewDataSet>"
        ' A BOXML with one row for another account, ZZ, and one for R180 comes back holding only
        ' the R180 row.
        StrRet = FnEvent("LS90", "OP1COL", "R180", "TXTAcctID", FnEventReq("LS90", "OP1COL", "R180", strBO))
        Assert.Equal({"R180"}, FnRows(CStr(FnDS(StrRet(1)).Tables("TBLCONTROL").Rows(0)("BOXML")), "AcctID"))
    End Sub

    <Fact>
    Public Sub AccountEvent_reports_every_failed_status_check()
        FnSeedDecree("R190")
        FnSql("UPDATE ""LON_tAcctMst"" SET ""AcctStatus"" = 'C' WHERE ""AcctID"" = 'R190'")
        ' A closed account (status C) under the disbursement operation fails two checks, and both
        ' are reported: "0" with V301 and V303. The message names R190, and task row 0 gets
        ' CLEARCTL Y.
        Dim StrRet() As String = FnEvent("LS90", "OP2DSB", "R190", "TXTAcctID")
        Assert.Equal({"0", "V301", "V303"}, {StrRet(0)}.Concat(FnCodes(StrRet(1))).ToArray())
        Assert.Contains("R190", StrRet(1))
        Assert.Equal("Y", CStr(FnDS(StrRet(1)).Tables("TBLOMTASK").Rows(0)("CLEARCTL")))
        Dim strXml As String = FnEventReq("LS90", "OPNONE", "R190")
        ' OPNONE is not a seeded operation, and the event throws. The case then expects
        ' FuncCloseConnection to answer False for "ARC01MAKER" plus the request's evDateTime,
        ' meaning nothing is left open under that id.
        Assert.ThrowsAny(Of Exception)(Function() FnEvent("LS90", "OPNONE", "R190", "TXTAcctID", strXml))
        Assert.False(New TTDataAccess.FRW.TTDataAccess.DAComCon().FuncCloseConnection("ARC01MAKER" & FnEv(strXml, "evDateTime")))
    End Sub

    <Fact>
    Public Sub AccountEvent_fills_what_each_loan_screen_needs()
        FnSeedDecree("R200")
        FnSql("INSERT INTO ""SAM_tChrgMst"" (""SetlmntType"", ""PrdID"", ""OptnTypeID"", ""GLHeadName"", ""ChrgAmt"", ""EffFrom"") VALUES ('BCSH', 'HL', 'CHG', 'Legal charges', 250, '2026-01-01')")
        ' LS12 takes ExpiryDt 2030-03-31 from the seeded instalment terms.
        Dim ds As DataSet = FnDS(FnEvent("LS12", "OP1COL", "R200", "TXTAcctID")(1))
        Assert.Equal("2030-03-31", CStr(ds.Tables("LON_tInstEnt").Rows(0)("ExpiryDt")))
        ' LS25 with the closure operation sets TskGrpPurp 1 and hides the TTNRepayAmt task row
        ' (row 1). It also counts every INT due: 30+20+20 = 70.
        ds = FnDS(FnEvent("LS25", "OP3CLS", "R200", "TXTAcctID")(1))
        Assert.Equal(New Object() {"1", "TTNRepayAmt", "Y"}, {ds.Tables("TBLCONTROL").Rows(0)("TskGrpPurp"), ds.Tables("TBLOMTASK").Rows(1)("CTLID"), ds.Tables("TBLOMTASK").Rows(1)("ROWHIDE")})
        Assert.Contains("INT|70.00", FnRows(CStr(ds.Tables("TBLCONTROL").Rows(0)("ActualApp")), "OptnTypeID", "PendAmt"))
        ' LS42 gives IsRepayDt N, LnAmt 500000.00 and the three task names in evTaskName.
        Dim StrRet() As String = FnEvent("LS42", "OP1COL", "R200", "TXTAcctID")
        ds = FnDS(StrRet(1))
        Assert.Equal(New Object() {"N", "500000.00"}, {ds.Tables("TBLCONTROL").Rows(0)("IsRepayDt"), ds.Tables("LON_tInstEnt").Rows(0)("LnAmt")})
        Assert.Equal("TskDmdStrt|TskDmdStrtMnth|TskEditKeyFlds", FnEv(StrRet(1), "evTaskName"))
        ' LS85 adds a CHG row, from the product's SAM_tChrgMst charge, after PRN and INT.
        ds = FnDS(FnEvent("LS85", "OP1COL", "R200", "TXTAcctID")(1))
        Assert.Equal({"PRN", "INT", "CHG"}, FnRows(CStr(ds.Tables("TBLCONTROL").Rows(0)("ActualApp")), "OptnTypeID"))
    End Sub

    <Fact>
    Public Sub RepayEvent_takes_the_amount_keyed_from_the_previous_pending_first()
        FnSeedDecree("R210")
        Dim strXml As String = FnEvent("LS90", "OP1COL", "R210", "TXTAcctID")(1)
        Dim intAt As Integer = strXml.IndexOf("OptnAmt=""0""")
        ' Sets the first OptnAmt="0" of the result, the PRN row, to 60; 11 is the length of
        ' OptnAmt="0". The repay event takes the 60 from PRN's previous pending first: 100-60 = 40
        ' previous, 80 current, 180-60 = 120 pending. INT keeps 30, 20 and 50.
        strXml = strXml.Substring(0, intAt) & "OptnAmt=""60""" & strXml.Substring(intAt + 11)
        Dim strApp As String = CStr(FnDS(FnEvent("LS90", "OP1COL", "R210", "TTNRepayAmt", strXml)(1)).Tables("TBLCONTROL").Rows(0)("ActualApp"))
        Assert.Equal({"PRN|40|80|120", "INT|30|20|50"}, FnRows(strApp, "OptnTypeID", "PrevPendingAmt", "CurrPendingAmt", "PendAmt"))
    End Sub

    <Fact>
    Public Sub RepayEvent_apportions_beside_other_accounts_or_with_nothing_saved()
        FnSeedDecree("R211")
        Dim strOther As String = "<ApprRec BrID=""001"" PrdID=""HL"" AcctID=""ZZ"" OptnTypeID=""PRN"" PrevPendingAmt=""5"" CurrPendingAmt=""0"" PendAmt=""5"" OptnAmt=""0"" />"
        Dim strOwn As String = "<ApprRec BrID=""001"" PrdID=""HL"" AcctID=""R211"" OptnTypeID=""PRN"" PrevPendingAmt=""100"" CurrPendingAmt=""80"" PendAmt=""180"" OptnAmt=""60"" />"
        ' Nothing saved: RepayAmt 100 goes on PRN (OptnAmt 100, PendAmt 180) and INT gets 0. With
        ' a saved ZZ row, that row is kept unchanged ahead of R211's rows. With R211's own saved
        ' PRN row holding 60, that row becomes 40 previous and 120 pending, still behind ZZ, and
        ' keeps OptnAmt 60.
        For Each kv In {New With {.Saved = "", .Expect = {"R211|PRN|100.00|180|100", "R211|INT|30.00|50|0"}},
                        New With {.Saved = "<Apprptn>" & strOther & "</Apprptn>", .Expect = {"ZZ|PRN|5|5|0", "R211|PRN|100.00|180|100", "R211|INT|30.00|50|0"}},
                        New With {.Saved = "<Apprptn>" & strOwn & strOther & "</Apprptn>", .Expect = {"ZZ|PRN|5|5|0", "R211|PRN|40|120|60", "R211|INT|30.00|50|0"}}}
            Dim StrRet() As String = FnEvent("LS90", "OP1COL", "R211", "TTNRepayAmt", FnEventReq("LS90", "OP1COL", "R211", "ActualApp=" & kv.Saved))
            Assert.Equal(kv.Expect, FnRows(CStr(FnDS(StrRet(1)).Tables("TBLCONTROL").Rows(0)("ActualApp")), "AcctID", "OptnTypeID", "PrevPendingAmt", "PendAmt", "OptnAmt"))
        Next
    End Sub

    <Fact>
    Public Sub HiddenButton_and_other_controls_set_the_tasks()
        FnSeedDecree("R220")
        ' btnHidden on the result of the LS42 account event gives all three task names. On a fresh
        ' request it gives only TskEditKeyFlds.
        Dim StrRet() As String = FnEvent("LS42", "OP1COL", "R220", "btnHidden", FnEvent("LS42", "OP1COL", "R220", "TXTAcctID")(1))
        Assert.Equal("TskDmdStrt|TskDmdStrtMnth|TskEditKeyFlds", FnEv(StrRet(1), "evTaskName"))
        StrRet = FnEvent("LS42", "OP1COL", "R220", "btnHidden")
        Assert.Equal("TskEditKeyFlds", FnEv(StrRet(1), "evTaskName"))
        ' TXTRemarks answers "-1", sends focus to TXTAcctID and sets all three task names.
        StrRet = FnEvent("LS42", "OP1COL", "R220", "TXTRemarks")
        Assert.Equal({"-1", "TXTAcctID", "TskDmdStrt|TskDmdStrtMnth|TskEditKeyFlds"}, {StrRet(0), CStr(FnDS(StrRet(1)).Tables("TBLOMTASK").Rows(0)("FOCUSTOCTRL")), FnEv(StrRet(1), "evTaskName")})
    End Sub

End Class
