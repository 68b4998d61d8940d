Imports THEMEPROCBS

Public Class ARCFilingTests

    ''' <summary>
    ''' Builds the ARC_tFileDetl section of a request in FnReq's "Table:Col=Val;..." form, with
    ''' ARCAmount left empty and Remarks set to "first". Tests change Remarks by replacing the text
    ''' "first", and that text appears only in the Remarks value. strExtra is glued onto the end, so
    ''' it must start with ";" to form a new entry.
    ''' </summary>
    Private Shared Function FnFile(ByVal strAcctID As String, Optional ByVal strExtra As String = "") As String
        Return "ARC_tFileDetl:ARCCode=ARCIL;BrID=001;ARCDt=2026-12-16;PrdID=HL;ARCAmount=;AcctID=" & strAcctID & ";GLHeadId=GL01;Remarks=first" & strExtra
    End Function

    ''' <summary>
    ''' If(strFile, ...) falls back to FnFile only when strFile is Nothing. An empty string would be
    ''' sent as an empty file section. The TBLCONTROL section fixes branch 001 and business date
    ''' 2026-12-16, which the InitPage test expects to see copied into the screen. strEv is appended
    ''' after evOprtnTag, so extra event values such as the approval menu ride along in the same
    ''' section.
    ''' </summary>
    Private Shared Function FnReqFor(ByVal strMode As String, ByVal strAcctID As String, Optional ByVal strPKID As String = "", Optional ByVal strEv As String = "", Optional ByVal strFile As String = Nothing) As String
        Return FnReq("evOprtnTag=" & strMode & ";" & strEv, If(strFile, FnFile(strAcctID)), "TBLCONTROL:OprBrID=001;HdnBusnsDt=2026-12-16", "TBLCONTROLDEF:HDU_PK_ID=" & strPKID, TASK)
    End Function

    <Fact>
    Public Sub InitPage_fills_branch_and_business_date()
        ' Mode "N" with an empty account is enough for FnInitPage. The result array's first
        ' element is the status, where "-1" is the success value asserted throughout, and the
        ' second is the screen XML.
        Dim StrRet() As String = New OM_ARCFiling().FnInitPage(FnReqFor("N", ""), False)
        Dim ds As DataSet = FnDS(StrRet(1))
        Assert.Equal("-1", StrRet(0))
        ' The branch and date come from the TBLCONTROL values (OprBrID=001,
        ' HdnBusnsDt=2026-12-16), because the ARC_tFileDetl section sent by FnFile has its own
        ' BrID and ARCDt.
        Assert.Equal("001", CStr(ds.Tables("ARC_tFileDetl").Rows(0)("BrID")))
        Assert.Equal("2026-12-16", CStr(ds.Tables("ARC_tFileDetl").Rows(0)("ARCDt")))
        Assert.Equal("2026-12-16", CStr(ds.Tables("TBLCONTROL").Rows(0)("HdnBusnsDt")))
    End Sub

    <Fact>
    Public Sub RtnListItem_gives_the_items_of_the_purpose_for_the_menu()
        ' Three list rows for ARCCode: one with NULL in both leading columns, one tagged ARC01
        ' with branch 001, and one tagged OTHER. Their sort values are 1, 2 and 3.
        FnSql("INSERT INTO ""SAM_tListItem"" VALUES ('ARCCode', NULL, NULL, 'ARCIL', 'ARCIL Ltd', 1), ('ARCCode', 'ARC01', '001', 'EARC', 'Edelweiss ARC', 2), ('ARCCode', 'OTHER', NULL, 'XARC', 'Other menu', 3)")
        Dim ds As DataSet = FnDS("<SCRMSG>" & New OM_ARCFiling().FnRtnListItem("ARCCode", FnReqFor("N", "")) & "</SCRMSG>")
        ' Only the untagged row and the ARC01/001 row come back, in sort order. Assert.Equal on
        ' arrays also checks order, so ARCIL must precede EARC. The reply is wrapped in SCRMSG so
        ' that FnDS can read it as a DataSet.
        Assert.Equal({"ARCIL", "EARC"}, ds.Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) r("ItemValue")).ToArray())
    End Sub

    <Fact>
    Public Sub TaskGroup_overwrites_the_last_row_or_adds_one()
        Dim ds As DataSet = FnDS(FnReqFor("N", ""))
        Dim objScreen As New OM_ARCFiling
        ' Positional arguments: control id, ENABLE, VISIBLE, then three skipped slots, and
        ' FOCUSTOCTRL as the eighth. Without the final flag this call overwrites the row already
        ' in TBLOMTASK instead of adding one.
        objScreen.FnTaskGroup(ds, "TXTAcctID", "Y"c, "N"c, , , , "TXTBrID")
        ' The ninth argument True appends a new row, which is why the table ends with exactly two
        ' rows.
        objScreen.FnTaskGroup(ds, "TXTGLHeadId", , "Y"c, , , , , True)
        Dim dt As DataTable = ds.Tables("TBLOMTASK")
        Assert.Equal(2, dt.Rows.Count)
        ' Character arguments that were left out come back as empty strings (READONLY here), not
        ' as DBNull.
        Assert.Equal(New Object() {"TXTAcctID", "Y", "N", "", "TXTBrID"}, {dt.Rows(0)("CTLID"), dt.Rows(0)("ENABLE"), dt.Rows(0)("VISIBLE"), dt.Rows(0)("READONLY"), dt.Rows(0)("FOCUSTOCTRL")})
        Assert.Equal(New Object() {"TXTGLHeadId", "", "Y"}, {dt.Rows(1)("CTLID"), dt.Rows(1)("ENABLE"), dt.Rows(1)("VISIBLE")})
    End Sub

    <Fact>
    Public Sub AppenMsgSet_adds_the_message_box_settings_only_with_a_button_type()
        Dim strWith As String = "<ERRMSG><MSG/></ERRMSG>"
        Dim strWithout As String = strWith
        ' FnAppenMsgSet changes the string passed to it in place, so strWith and strWithout are
        ' compared after the calls. "Call" is required to invoke a method directly on a New
        ' expression as a statement.
        Call New OM_ARCFiling().FnAppenMsgSet(strWith, "YESNO", "BTNYes", "Confirm")
        Call New OM_ARCFiling().FnAppenMsgSet(strWithout, "", "BTNYes", "Confirm")
        ' The MSGBOXSET block is inserted just before the closing ERRMSG tag, holding the button
        ' type, default focus and default event in that order.
        Assert.Equal("<ERRMSG><MSG/><MSGBOXSET><BTNTYPE>YESNO</BTNTYPE><DEFFOCUS>BTNYes</DEFFOCUS><DEFEVENT>Confirm</DEFEVENT></MSGBOXSET></ERRMSG>", strWith)
        Assert.Equal("<ERRMSG><MSG/></ERRMSG>", strWithout)
    End Sub

    <Fact>
    Public Sub Draft_saved_fetched_and_updated()
        ' Mode "NF" stores a draft rather than a filing.
        Dim StrRet() As String = New OM_ARCFiling().FnSetToDB(FnReqFor("NF", "D100"), False)
        Assert.Equal({"P005"}, FnCodes(StrRet(1)))
        ' The draft is found by menu ARC01 and a key built as BrID|PrdID|AcctID, here
        ' "001|HL|D100".
        Dim strPKID As String = FnDraftID("ARC01", "001|HL|D100")
        StrRet = New OM_ARCFiling().FnFetchFrmDB(FnReqFor("G", "D100", strPKID), False)
        Assert.Equal("first", CStr(FnDS(StrRet(1)).Tables("ARC_tFileDetl").Rows(0)("Remarks")))
        ' Mode "GF" rewrites the draft whose HDU_PK_ID is passed, this time with Remarks "second".
        Call New OM_ARCFiling().FnSetToDB(FnReqFor("GF", "D100", strPKID, , FnFile("D100").Replace("first", "second")), False)
        ' The draft id is looked up again by the same key, so the fetch reads back whatever is now
        ' stored under that key.
        StrRet = New OM_ARCFiling().FnFetchFrmDB(FnReqFor("G", "D100", FnDraftID("ARC01", "001|HL|D100")), False)
        Assert.Equal("second", CStr(FnDS(StrRet(1)).Tables("ARC_tFileDetl").Rows(0)("Remarks")))
    End Sub

    Private Shared Function FnRun(ByVal strMethod As String, ByVal strMode As String, ByVal strAcctID As String, Optional ByVal strEv As String = "", Optional ByVal strRemarks As String = "first", Optional ByVal strPKID As String = "") As String()
        Dim strXml As String = FnReqFor(strMode, strAcctID, strPKID, strEv, FnFile(strAcctID).Replace("first", strRemarks))
        ' CallByName invokes the named method late-bound with the request XML and False. The
        ' Object it returns is assigned to String() by callers, which needs implicit conversion.
        Return CallByName(New OM_ARCFiling(), strMethod, CallType.Method, strXml, False)
    End Function

    Private Shared Function FnRecord(ByVal strAcctID As String) As DataRow
        ' Returns Nothing when no row matches, which the Assert.Null checks depend on. Branch and
        ' product are fixed at 001/HL, the same values FnFile sends.
        Return FnSql("SELECT * FROM ""ARC_tFileDetl"" WHERE ""BrID"" = '001' AND ""PrdID"" = 'HL' AND ""AcctID"" = @p1", strAcctID).Rows.Cast(Of DataRow)().FirstOrDefault()
    End Function

    ''' <summary>
    ''' Appending these values after evOprtnTag moves the request to menu and screen ARC02, which
    ''' the approval tests register through FnNeedApproval.
    ''' </summary>
    Private Const APPROVAL As String = "evMnuId=ARC02;evScrId=ARC02"

    <Fact>
    Public Sub FetchNew_fills_the_amount_and_stops_on_a_bad_branch_or_a_filed_account()
        FnSeedAcct("F100", "N", 76543.21D)
        Dim StrRet() As String = FnRun("FnFetchFrmDB", "N", "F100")
        Assert.Equal("-1", StrRet(0))
        ' The empty ARCAmount in the request is filled from the seeded account amount, 76543.21.
        Assert.Equal("76543.21", CStr(FnDS(StrRet(1)).Tables("ARC_tFileDetl").Rows(0)("ARCAmount")))
        ' The Replace works only if the request XML holds the branch as the element
        ' <BrID>001</BrID>. A branch of 999 then fails with status "0" and the single code V002.
        StrRet = New OM_ARCFiling().FnFetchFrmDB(FnReqFor("N", "F100").Replace("<BrID>001</BrID>", "<BrID>999</BrID>"), False)
        Assert.Equal({"0", "V002"}, {StrRet(0), FnCodes(StrRet(1)).Single()})
        ' After the account is filed with "NC", a new fetch for it is refused with V275.
        FnRun("FnSetToDB", "NC", "F100")
        StrRet = FnRun("FnFetchFrmDB", "N", "F100")
        Assert.Equal({"0", "V275"}, {StrRet(0), FnCodes(StrRet(1)).Single()})
    End Sub

    <Fact>
    Public Sub SaveNew_files_an_NPA_account_and_refuses_another()
        FnSeedAcct("F110")
        ' The second seed argument "S" marks an account the save refuses further down with P031.
        FnSeedAcct("F111", "S")
        Dim StrRet() As String = FnRun("FnSetToDB", "NC", "F110")
        Assert.Equal({"-1", "P006"}, {StrRet(0), FnCodes(StrRet(1)).Single()})
        Assert.Equal("first", CStr(FnRecord("F110")("Remarks")))
        StrRet = FnRun("FnFetchFrmDB", "M", "F110")
        Assert.Equal("first", CStr(FnDS(StrRet(1)).Tables("ARC_tFileDetl").Rows(0)("Remarks")))
        StrRet = FnRun("FnSetToDB", "NC", "F111")
        Assert.Equal({"P031"}, FnCodes(StrRet(1)))
        Assert.Null(FnRecord("F111"))
        FnSeedAcct("F112")
        ' The extra entry adds a second ARCAmount with a non-numeric value. The save is expected
        ' to throw, and the record check that follows confirms nothing was written.
        Assert.ThrowsAny(Of Exception)(Function() New OM_ARCFiling().FnSetToDB(FnReqFor("NC", "F112", , , FnFile("F112", ";ARCAmount=abc")), False))
        Assert.Null(FnRecord("F112"))
        FnNeedApproval("ARC02")
        FnNeedApproval("ARC09")
        ' With ParentMnuId and ParentXML set and approval needed on both ARC09 and ARC02, the save
        ' leaves two pending entries. The ARC09 entry holds ParentXML verbatim, and the ARC02
        ' entry holds the screen's own XML, which contains the account id.
        Dim objScreen As New OM_ARCFiling With {.ParentMnuId = "ARC09", .ParentXML = "<parent/>"}
        objScreen.FnSetToDB(FnReqFor("NC", "F112", , APPROVAL), False)
        Assert.Equal("<parent/>", CStr(FnPending("ARC09", "F112")("XmlStr")))
        Assert.Contains("F112", CStr(FnPending("ARC02", "F112")("XmlStr")))
    End Sub

    <Fact>
    Public Sub FetchModify_and_View_give_the_live_record_or_the_pending_change()
        FnSeedAcct("F120")
        FnSeedAcct("F121")
        ' A live record is inserted directly, so the M and V fetches have something to return
        ' without going through a save.
        FnSql("INSERT INTO ""ARC_tFileDetl"" (""ARCCode"", ""BrID"", ""PrdID"", ""AcctID"", ""Remarks"") VALUES ('ARCIL', '001', 'HL', 'F120', 'live')")
        Dim StrRet() As String = FnRun("FnFetchFrmDB", "M", "F120", APPROVAL)
        Assert.Equal("live", CStr(FnDS(StrRet(1)).Tables("ARC_tFileDetl").Rows(0)("Remarks")))
        StrRet = FnRun("FnFetchFrmDB", "V", "F120", APPROVAL)
        Assert.Equal({"-1", "live"}, {StrRet(0), CStr(FnDS(StrRet(1)).Tables("ARC_tFileDetl").Rows(0)("Remarks"))})
        ' View mode checks the branch the same way as new mode, returning status "0" and V002 for
        ' branch 999.
        StrRet = New OM_ARCFiling().FnFetchFrmDB(FnReqFor("V", "F120").Replace("<BrID>001</BrID>", "<BrID>999</BrID>"), False)
        Assert.Equal({"0", "V002"}, {StrRet(0), FnCodes(StrRet(1)).Single()})
        FnNeedApproval("ARC02")
        ' Under ARC02 approval, "MC" stores the change as pending. The next M fetch returns the
        ' pending Remarks "changed" and marks it with evRecStatus "U".
        FnRun("FnSetToDB", "MC", "F120", APPROVAL, "changed")
        StrRet = FnRun("FnFetchFrmDB", "M", "F120", APPROVAL)
        Assert.Equal("changed", CStr(FnDS(StrRet(1)).Tables("ARC_tFileDetl").Rows(0)("Remarks")))
        Assert.Equal("U", FnEv(StrRet(1), "evRecStatus"))
        ' F121 has a seeded account but no ARC record, so M stops with V274.
        StrRet = FnRun("FnFetchFrmDB", "M", "F121", APPROVAL)
        Assert.Equal({"0", "V274"}, {StrRet(0), FnCodes(StrRet(1)).Single()})
    End Sub

    <Fact>
    Public Sub FetchPending_and_History_by_their_HDU_PK_ID()
        FnSeedAcct("F130")
        FnSeedAcct("F131")
        ' ON CONFLICT DO NOTHING lets the insert run even when the ARC01 setting row already
        ' exists. The history lookup just below expects a row in ARC_tFileDetlHist after this
        ' save.
        FnSql("INSERT INTO ""SAM_tScrSetting"" VALUES ('ARC01', 'Y') ON CONFLICT DO NOTHING")
        FnRun("FnSetToDB", "NC", "F130")
        ' The first column of the first row is converted implicitly to String for use as the
        ' H-mode HDU_PK_ID.
        Dim strHist As String = FnSql("SELECT ""HDU_PK_ID"" FROM ""ARC_tFileDetlHist"" WHERE ""AcctID"" = 'F130'").Rows(0)(0)
        Dim StrRet() As String = FnRun("FnFetchFrmDB", "H", "F130", , , strHist)
        Assert.Equal({"-1", "first"}, {StrRet(0), CStr(FnDS(StrRet(1)).Tables("ARC_tFileDetl").Rows(0)("Remarks"))})
        FnNeedApproval("ARC02")
        FnRun("FnSetToDB", "NC", "F131", APPROVAL)
        ' Mode "U" reads the pending entry named by its HDU_PK_ID, so it returns the Remarks that
        ' were submitted for approval.
        StrRet = FnRun("FnFetchFrmDB", "U", "F131", APPROVAL, , FnPending("ARC02", "F131")("HDU_PK_ID"))
        Assert.Equal("first", CStr(FnDS(StrRet(1)).Tables("ARC_tFileDetl").Rows(0)("Remarks")))
    End Sub

    <Fact>
    Public Sub SaveModify_changes_the_record_that_M_then_gives_or_waits_for_approval()
        FnSeedAcct("F140")
        FnSeedAcct("F141")
        FnRun("FnSetToDB", "NC", "F140")
        ' Without approval, "MC" writes straight to the record and returns "-1" with P001.
        Dim StrRet() As String = FnRun("FnSetToDB", "MC", "F140", , "second")
        Assert.Equal({"-1", "P001"}, {StrRet(0), FnCodes(StrRet(1)).Single()})
        Assert.Equal("second", CStr(FnRecord("F140")("Remarks")))
        StrRet = FnRun("FnFetchFrmDB", "M", "F140")
        Assert.Equal("second", CStr(FnDS(StrRet(1)).Tables("ARC_tFileDetl").Rows(0)("Remarks")))
        ' A change applied directly is not flagged with evRecStatus "U" on the next M fetch,
        ' unlike the pending case above.
        Assert.NotEqual("U", FnEv(StrRet(1), "evRecStatus"))
        FnNeedApproval("ARC02")
        FnRun("FnSetToDB", "NC", "F141", APPROVAL)
        FnRun("FnSetToDB", "MC", "F141", APPROVAL, "second")
        ' With approval, the live record keeps "first" and gets RecModifiedStatus "Y", while the
        ' pending entry carries "second".
        Assert.Equal(New Object() {"first", "Y"}, {FnRecord("F141")("Remarks"), FnRecord("F141")("RecModifiedStatus")})
        Assert.Contains("second", CStr(FnPending("ARC02", "F141")("XmlStr")))
    End Sub

    <Fact>
    Public Sub SaveDraft_confirms_the_draft_and_removes_it()
        FnSeedAcct("F150")
        FnRun("FnSetToDB", "NF", "F150")
        Dim strPKID As String = FnDraftID("ARC01", "001|HL|F150")
        ' "GC" with the draft's HDU_PK_ID files the record and deletes the draft row.
        Dim StrRet() As String = FnRun("FnSetToDB", "GC", "F150", , , strPKID)
        Assert.Equal({"P006"}, FnCodes(StrRet(1)))
        Assert.NotNull(FnRecord("F150"))
        Assert.Empty(FnSql("SELECT 1 FROM ""TT_tDraft"" WHERE ""HDU_PK_ID"" = @p1", strPKID).Rows)
    End Sub

    <Fact>
    Public Sub Approve_applies_the_pending_change_when_another_user_approves()
        FnSeedAcct("F160")
        FnNeedApproval("ARC02")
        FnRun("FnSetToDB", "NC", "F160", APPROVAL)
        FnRun("FnSetToDB", "MC", "F160", APPROVAL, "second")
        ' An approval sent by the default request user returns P008, and the change is left
        ' pending.
        Dim StrRet() As String = FnRun("FnSetToDB", "A", "F160", APPROVAL)
        Assert.Equal({"P008"}, FnCodes(StrRet(1)))
        ' Appending evUsrId=CHECKER after APPROVAL makes a different user approve. This applies
        ' "second", resets RecModifiedStatus to "N" and clears the pending entry.
        StrRet = FnRun("FnSetToDB", "A", "F160", APPROVAL & ";evUsrId=CHECKER")
        Assert.Equal({"-1", "P003"}, {StrRet(0), FnCodes(StrRet(1)).Single()})
        Assert.Equal(New Object() {"second", "N"}, {FnRecord("F160")("Remarks"), FnRecord("F160")("RecModifiedStatus")})
        Assert.Null(FnPending("ARC02", "F160"))
        ' Once nothing is pending, another approval returns P007.
        StrRet = FnRun("FnSetToDB", "A", "F160", APPROVAL & ";evUsrId=CHECKER")
        Assert.Equal({"P007"}, FnCodes(StrRet(1)))
    End Sub

    <Fact>
    Public Sub Reject_drops_the_pending_change()
        FnSeedAcct("F170")
        FnNeedApproval("ARC02")
        FnRun("FnSetToDB", "NC", "F170", APPROVAL)
        FnRun("FnSetToDB", "MC", "F170", APPROVAL, "second")
        ' Rejection by CHECKER returns P004. It leaves the live Remarks at "first", sets
        ' RecModifiedStatus to "R" and removes the pending entry.
        Dim StrRet() As String = FnRun("FnSetToDB", "R", "F170", APPROVAL & ";evUsrId=CHECKER", "second")
        Assert.Equal({"-1", "P004"}, {StrRet(0), FnCodes(StrRet(1)).Single()})
        Assert.Equal(New Object() {"first", "R"}, {FnRecord("F170")("Remarks"), FnRecord("F170")("RecModifiedStatus")})
        Assert.Null(FnPending("ARC02", "F170"))
    End Sub

    <Fact>
    Public Sub Delete_removes_the_record_and_its_pending_entries()
        FnSeedAcct("F180")
        FnNeedApproval("ARC02")
        FnRun("FnSetToDB", "NC", "F180", APPROVAL)
        Assert.NotNull(FnPending("ARC02", "F180"))
        ' FnDeleteFrmDB deletes the filed record and also clears its ARC02 pending entry.
        Dim StrRet() As String = FnRun("FnDeleteFrmDB", "D", "F180", APPROVAL)
        Assert.Equal({"-1", "P002"}, {StrRet(0), FnCodes(StrRet(1)).Single()})
        Assert.Null(FnRecord("F180"))
        Assert.Null(FnPending("ARC02", "F180"))
    End Sub

    <Fact>
    Public Sub UIEvent_reads_the_GL_heads_and_returns_other_controls_as_they_came()
        FnSql("INSERT INTO ""SAM_tGLHead"" VALUES ('GL01', 'ARC receivable') ON CONFLICT DO NOTHING")
        Dim strXml As String = FnReqFor("N", "F190")
        ' TextChanged on TXTGLHeadId reads the GL head seeded above, and the GLHeadId GL01 comes
        ' back in the screen data.
        Dim StrRet() As String = New OM_ARCFiling().FnCallFrmUIEvent(strXml, "TXTGLHeadId", "TextChanged")
        Assert.Equal("-1", StrRet(0))
        Assert.Equal("GL01", CStr(FnDS(StrRet(1)).Tables("ARC_tFileDetl").Rows(0)("GLHeadId")))
        StrRet = New OM_ARCFiling().FnCallFrmUIEvent(strXml, "TXTRemarks", "TextChanged")
        ' For any other control the method returns status "-1" and the request XML unchanged. Only
        ' the first two elements are compared.
        Assert.Equal({"-1", strXml}, StrRet.Take(2).ToArray())
    End Sub

End Class
