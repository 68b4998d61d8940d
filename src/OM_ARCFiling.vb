Partial Public Class OM_ARCFiling
#Region "Variables"

    ''' <summary>
    ''' Starts as an empty ERRMSG element. FuncAppendMessage calls add entries to it and
    ''' FuncSetXMLString embeds it in each reply. Because it is an instance field, the methods here
    ''' build on whatever value it already holds, and some branches replace it outright with the
    ''' message text a check returned.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' Schema text passed to every schema-aware FuncGetXMLString parse and copied onto ObjBL and
    ''' objDAL before their calls, so the caller sets ScrXmlSchema before using any entry point.
    ''' </summary>
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String

    ' Variables declared for Assigning Parentmenu/screen
    ' id and parent xml. Added as precautiionary measure
    ' 20080125
    Private _ParentMnuId As String
    Private _ParentScrId As String
    ''' <summary>
    ''' _ParentXML is the payload FnInsert stores under _ParentMnuId when that parent menu has no
    ''' unauthorised record for the same key yet. A non-empty _ParentMnuId is what switches that
    ''' extra write on.
    ''' </summary>
    Private _ParentXML As String
    ' End 20080125

    Private StrMsgId As String
    ''' <summary>
    ''' Set in FnSetToDB from TBLCONTROLDEF.HDU_PK_ID and later read by FnDraftConfirm to delete the
    ''' draft. FnFetchFrmDB declares a local of the same name, so its value does not reach this
    ''' field.
    ''' </summary>
    Private strPKID As String
    Private StrMnuId As String
    Private StrScrId As String
    Private StrCtdBy As String
    Private StrCtdDt As String
    Private StrBrId As String
    ''' <summary>
    ''' evOprtnTag of the request being saved. FnSetToDB branches on it, and FnUpdate, FnReject and
    ''' FnApprove pass it on to objDAL.FnUpdate.
    ''' </summary>
    Private Operation As String
    ''' <summary>
    ''' Connection and transaction key that FnSetToDB shares with FnInsert, FnUpdate, the draft
    ''' helpers, FnReject and FnApprove, so those helpers work only after FnSetToDB has assigned it
    ''' and begun the transaction. FnDeleteFrmDB, FnInitPage and FnCallFrmUIEvent use locals of the
    ''' same name instead.
    ''' </summary>
    Private UniqueId As String
    Private ConStr As String
    Private StrLang As String
    Private XMLString As String
    ''' <summary>
    ''' Declared as String but assigned and compared as the number 0 or 1 through implicit
    ''' conversion. FnSetToDB clears it, FnInsert sets it to 1 when the data layer insert returns
    ''' "0", and FnSetToDB then rolls back instead of committing.
    ''' </summary>
    Private ErrorFlag As String
    ''' <summary>
    ''' Two-slot result used by FnSetToDB. Slot 0 is the status ("-1" success, "0" failure, or a
    ''' code passed through from a check) and slot 1 is the reply XML.
    ''' </summary>
    Private ReturnString(2) As String

    Private ds As DataSet
    Private dsobj As DataSet
    Private dsRtn As DataSet
    ''' <summary>
    ''' Parsed request dataset of the current save. FnInsert, FnUpdate, FnInsertDraft, FnReject and
    ''' FnApprove read it directly, so FnSetToDB must fill it first.
    ''' </summary>
    Private Detailds As New DataSet
    ''' <summary>
    ''' Envelope values parsed from the request; FnRtnEntColValue looks entries up by name, such as
    ''' evMnuId, evUsrId or evOprtnTag.
    ''' </summary>
    Private ColnEntVar() As Collection
    ''' <summary>
    ''' Second envelope collection, filled by the parses in FnFetchFrmDB, FnSetToDB and
    ''' FnCallFrmUIEvent and handed back to FuncSetXMLString so that replies carry the same header.
    ''' </summary>
    Private HeaderCol() As Collection

    '//Added on 20090409
    Private StrRet(2) As String
    ''' <summary>
    ''' strUnqID keys the objDATxn connection and in this class is assigned only by FnRtnListItem.
    ''' strConn is assigned in FnCallFrmUIEvent and read by FnSetToDB. strOPRTN holds the operation
    ''' tag read by FnFetchFrmDB, FnDeleteFrmDB and FnCallFrmUIEvent.
    ''' </summary>
    Private strTblName, strUnqID, strConn, strOPRTN As String
    Private strLclRet(2) As String
    Private Ret(2) As String
    Private _XMLSchema As String


    ' '' ''Changes Starts for Modified UI Security Development
    '' ''Added these variables because CLSUISCHEME.vb will not inherit this form


    Private dsOM As DataSet
    Private strScrMVal As String
    Private strUsrID As String
    Private strLogDt As String

#End Region

#Region "Objects"

    ''' <summary>
    ''' Converts between request or reply XML and a header collection plus DataSet, and appends
    ''' coded messages to the ERRMSG string.
    ''' </summary>
    Dim objXMLMsg As New THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Secondary connection keyed by strUnqID, opened and closed around FnFetchFrmDB, FnSetToDB and
    ''' FnInitPage.
    ''' </summary>
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon

    ''' <summary>
    ''' Business-level checks on the three-part key; it receives the screen caption and schema
    ''' before each use.
    ''' </summary>
    Dim ObjBL As New THEMEPROCBS.BL_ARC.clsBL_ARCFiling
    'DB ObjectInstance
    Dim ObjDB As New TTDataAccess.FRW.TTDataAccess.DAComCon
    ''' <summary>
    ''' Draft store used by the G fetch and by the NF, GF and GC saves.
    ''' </summary>
    Dim objDraft As New THEMEPROCBSFRW.FRW.TTDraft.DAL_Draft
    Private objBSyGen As New THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN
    Private objDALBSy As New THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS
    Dim objBConfg As New THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Data layer for the filing rows: insert, update, delete, head status, history and amount
    ''' lookups.
    ''' </summary>
    Dim objDAL As New THEMEPROCBS.DAL_ARC.clsDAL_ARCFiling
    ''' <summary>
    ''' Store of records awaiting authorisation, addressed by a menu or screen id plus the
    ''' pipe-joined key and the branch id.
    ''' </summary>
    Dim objAuth As New THEMEPROCBSFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objBLValdn As New clsDALBusnValidation
    ''Added new Object 
    Dim objthedll As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
    Dim objuna As New THEMEPROCBSFRW.FRW.TTUnAuthorized.TTUnAuthorized()
    Private objSeqGen As New THEMEPROCBSFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objUnAuth As New THEMEPROCBSFRW.FRW.TTUnAuthorized.TTUnAuthorized

    Dim objTTDepr As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip

#End Region

    Public Property ScrXmlSchema() As String
        Get
            ScrXmlSchema = _ScrXmlSchema
        End Get
        Set(ByVal Val As String)
            _ScrXmlSchema = Val
        End Set
    End Property

    Public Property ScrXmlCaption() As String
        Get
            ScrXmlCaption = _ScrXmlCaption
        End Get
        Set(ByVal Val As String)
            _ScrXmlCaption = Val
        End Set
    End Property



    ''' <summary>
    ''' Loads data for a screen according to evOprtnTag (N, M, U, V, H or G) and returns a two-slot
    ''' array: slot 0 is the status ("-1" success, "0" failure, or a code passed through) and slot 1
    ''' is the reply XML. Failed checks echo the request's own dataset with the message. Successful
    ''' branches return data from the filing table, the unauthorised store, the history or a draft.
    ''' Unhandled tags, and N requests that pass every check but get no amount, fall through to a
    ''' reply built from the first parse.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXmlMsg As String, ByVal blnAllowOverride As Boolean) As String()

        Dim ConStr, strUniqueId As String
        Dim dsTtl As New DataSet
        Dim objlocBSyGen As New THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN
        Dim objlocDAL2, objlocDALTHEMEPROCBS As New THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS
        Dim dsTrn As New DataSet
        Dim StrMnuId, StrCtdBy, StrCtdDt, StrBrId, strPKID As String
        Dim PrnSpplyCol(2), ReturnString(2), DDLStr(2), LastDs(2), Head(2) As String
        Dim StrDtTime As String
        Dim StrOp(2), StrQeryR(2) As String

        Try
            ' The first parse keeps ColnEntVar and dsRtn untouched for the fall-through reply at
            ' the end, while the second parse below gives the working copy ds.
            objXMLMsg.FuncGetXMLString(strXmlMsg, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            ConStr = objBConfg.GetCnStr
            ' Opens objDATxn under strUnqID; it is closed in Finally together with ObjDB.
            objDATxn.FuncCreateConnection(strUnqID, ConStr)

            objXMLMsg.FuncGetXMLString(strXmlMsg, HeaderCol, ds, StrErrMsg, _ScrXmlSchema)
            ' HDU_PK_ID is the record key the U, H and G branches fetch by. A missing
            ' TBLCONTROLDEF table or an empty row set throws here, before any branch runs.
            strPKID = CStr(ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"))

            StrMnuId = objBSyGen.FnRtnEntColValue(HeaderCol, "evMnuId")
            StrCtdBy = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objBSyGen.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evBrId")
            StrScrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evScrId")
            StrDtTime = objBSyGen.FnRtnEntColValue(HeaderCol, "evDateTime")
            ' Key for the ObjDB connection: menu id, user id and request date-time joined with no
            ' separator, so menu "M1", user "U7" and time "1200" give "M1U71200".
            strUniqueId = StrMnuId & StrCtdBy & StrDtTime
            StrLang = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")

            ObjDB.FuncCreateConnection(strUniqueId, ConStr)
            objAuth.FuncInitComp()
            Dim strBrdID, strHdID, strPrdID, strLinkTable, Action As String
            ' The three key parts are read by column positions 1, 3 and 5 of the first
            ' ARC_tFileDetl row, so the schema's column order decides which values form the key.
            strBrdID = ds.Tables("ARC_tFileDetl").Rows(0).Item(1)
            strPrdID = ds.Tables("ARC_tFileDetl").Rows(0).Item(3)
            strHdID = ds.Tables("ARC_tFileDetl").Rows(0).Item(5)
            ' Pipe-joined key used by the unauthorised store; for example, parts "10", "20" and
            ' "30" give "10|20|30".
            Dim strRCReconID As String = strBrdID & "|" & strPrdID & "|" & strHdID
            ObjBL.ScrXmlCaption = _ScrXmlCaption
            ObjBL.ScrXmlSchema = _ScrXmlSchema
            ' Each branch returns on its own, except N when the amount lookup does not succeed,
            ' which continues to the shared fall-through after the Select.
            Select Case strOPRTN
                Case "N"
                    ' Three FnChk_BrdPrdAcct calls check each key part in turn, passing the part
                    ' as the fourth argument and a selector as the last. N uses 11, 22 and 33,
                    ' while M and V use 1, 2 and 3. A "0" in slot 0 stops the request, and slot
                    ' 1's message becomes StrErrMsg in a reply that echoes ds.
                    DDLStr = ObjBL.FnChk_BrdPrdAcct(strUniqueId, strBrdID, strPrdID, strBrdID, StrErrMsg, StrLang, 11)
                    If DDLStr(0) = "0" Then
                        StrErrMsg = DDLStr(1)
                        DDLStr(0) = "0"
                        DDLStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        Return DDLStr
                    End If
                    DDLStr = ObjBL.FnChk_BrdPrdAcct(strUniqueId, strBrdID, strPrdID, strPrdID, StrErrMsg, StrLang, 22)
                    If DDLStr(0) = "0" Then
                        StrErrMsg = DDLStr(1)
                        DDLStr(0) = "0"
                        DDLStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        Return DDLStr
                    End If

                    DDLStr = ObjBL.FnChk_BrdPrdAcct(strUniqueId, strBrdID, strPrdID, strHdID, StrErrMsg, StrLang, 33)
                    If DDLStr(0) = "0" Then
                        StrErrMsg = DDLStr(1)
                        DDLStr(0) = "0"
                        DDLStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)

                        Return DDLStr
                    End If

                    ' In this N branch a "-1" from FnChkARCAcctID stops the request, whereas the M
                    ' and V branches stop on "0"; the call receives the operation tag as its last
                    ' argument.
                    DDLStr = ObjBL.FnChkARCAcctID(strUniqueId, strBrdID, strPrdID, strHdID, StrErrMsg, StrLang, strOPRTN)
                    If DDLStr(0) = "-1" Then
                        StrErrMsg = DDLStr(1)
                        DDLStr(0) = "0"
                        DDLStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)

                        Return DDLStr
                    End If
                    ' On success ("-1") the amount XML is parsed, and its first row's ARCAmt is
                    ' copied into ARCAmount of the working ds before the reply is built.
                    DDLStr = objDAL.FnGetARCAmt(strUniqueId, strBrdID, strPrdID, strHdID)

                    If DDLStr(0) = "-1" Then
                        Dim dtTrn As DataSet
                        dtTrn = objthedll.FnXMLToDS(DDLStr(1))
                        ds.Tables("ARC_tFileDetl").Rows(0).Item("ARCAmount") = dtTrn.Tables(0).Rows(0).Item("ARCAmt")

                        ' Builds the reply from ColnEntVar rather than HeaderCol; both were parsed
                        ' from the same request.
                        DDLStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        DDLStr(0) = "-1"
                        Return DDLStr
                    End If

                Case "M"
                    DDLStr = ObjBL.FnChk_BrdPrdAcct(strUniqueId, strBrdID, strPrdID, strBrdID, StrErrMsg, StrLang, 1)
                    If DDLStr(0) = "0" Then
                        StrErrMsg = DDLStr(1)
                        DDLStr(0) = "0"
                        DDLStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)

                        Return DDLStr
                    End If
                    DDLStr = ObjBL.FnChk_BrdPrdAcct(strUniqueId, strBrdID, strPrdID, strPrdID, StrErrMsg, StrLang, 2)
                    If DDLStr(0) = "0" Then
                        StrErrMsg = DDLStr(1)
                        DDLStr(0) = "0"
                        DDLStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)

                        Return DDLStr
                    End If

                    DDLStr = ObjBL.FnChk_BrdPrdAcct(strUniqueId, strBrdID, strPrdID, strHdID, StrErrMsg, StrLang, 3)
                    If DDLStr(0) = "0" Then
                        StrErrMsg = DDLStr(1)
                        DDLStr(0) = "0"
                        DDLStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)

                        Return DDLStr
                    End If

                    DDLStr = ObjBL.FnChkARCAcctID(strUniqueId, strBrdID, strPrdID, strHdID, StrErrMsg, StrLang, strOPRTN)
                    If DDLStr(0) = "0" Then
                        StrErrMsg = DDLStr(1)
                        DDLStr(0) = "0"
                        DDLStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)

                        Return DDLStr
                    End If

                    ' After the checks, the pending unauthorised record for the key decides what M
                    ' shows. Code "6" adds the P009 message, any other non-"0" code shows the
                    ' pending data, and "0" shows the authorised row from FuncGetHeadStatus.
                    DDLStr = objAuth.FnFetchFrmUnAuth(strUniqueId, StrMnuId, strRCReconID, StrBrId)
                    ' The reply keeps "6" in slot 0 and carries the P009 text in its message
                    ' block.
                    If DDLStr(0) = "6" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", StrLang), "")
                        DDLStr(1) = StrErrMsg
                        DDLStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    ElseIf DDLStr(0) <> "0" Then
                        Head = objDAL.FuncGetHeadStatus(strUniqueId, strBrdID, strPrdID, strHdID, False)
                        If Head(0) = "-1" Then
                            dsTrn = objthedll.FnXMLToDS(Head(1))
                            dsTrn = Nothing

                        End If

                        ' The pending payload is wrapped twice: the outer XML holds an XmlStr
                        ' column whose first-row value is the saved screen XML, so two conversions
                        ' are needed to reach the screen dataset.
                        ds = objthedll.FnXMLToDS(DDLStr(1))
                        ds = objthedll.FnXMLToDS(ds.Tables(0).Rows(0).Item("XmlStr"))
                        ' Receives HeaderCol before the reply is serialised from it on the next
                        ' line, so whatever it records there reaches the caller.
                        objlocDAL2.FnReturnRecStatusEnt(strUniqueId, StrLang, StrMnuId, strRCReconID, HeaderCol, strOPRTN, StrBrId)
                        DDLStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    Else
                        ' FuncGetHeadStatus is called with False here and with True in the V
                        ' branch.
                        Head = objDAL.FuncGetHeadStatus(strUniqueId, strBrdID, strPrdID, strHdID, False)
                        If Head(0) = "-1" Then

                            dsTrn = objTTDepr.FnXMLToDS(Head(1))
                            ' The returned row is renamed to the DETAIL dataset and ARC_tFileDetl
                            ' table names the screen schema uses, and a copy of the request's
                            ' TBLCONTROLDEF is added so that the reply keeps its control values.
                            dsTrn.DataSetName = "DETAIL"
                            dsTrn.Tables(0).TableName = "ARC_tFileDetl"
                            Dim objTDS As DataTable
                            ' A copy is needed because a DataTable can belong to only one DataSet;
                            ' adding ds's own table would throw.
                            objTDS = ds.Tables("TBLCONTROLDEF").Copy()
                            dsTrn.Tables.Add(objTDS)
                            DDLStr(0) = "-1"
                            DDLStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, dsTrn, StrErrMsg)

                        Else
                            ' No authorised row exists for the key, so V274 is reported with slot
                            ' 0 set to "0" and the request's ds echoed.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V274", "VALIDATION", objthedll.FNReadResource("V274", StrLang), "")
                            DDLStr(0) = "0"
                            DDLStr(1) = StrErrMsg
                            DDLStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)

                        End If
                    End If
                    Return DDLStr

                Case "U"
                    ' U fetches the pending record by HDU_PK_ID, not by the pipe key, and returns
                    ' slot 0 exactly as FnGETUnAuth gave it.
                    DDLStr = objAuth.FnGETUnAuth(strUniqueId, strPKID)
                    ds = objthedll.FnXMLToDS(DDLStr(1))
                    ds = objthedll.FnXMLToDS(ds.Tables(0).Rows(0).Item("XmlStr"))
                    objlocDAL2.FnReturnRecStatusEnt(strUniqueId, StrLang, StrMnuId, strRCReconID, HeaderCol, strOPRTN, StrBrId)
                    DDLStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    Return DDLStr

                Case "V"
                    ' V repeats M's checks with selectors 1, 2 and 3, but skips the pending-record
                    ' lookup and reads the head status with True; a missing row reports P019.
                    DDLStr = ObjBL.FnChk_BrdPrdAcct(strUniqueId, strBrdID, strPrdID, strBrdID, StrErrMsg, StrLang, 1)
                    If DDLStr(0) = "0" Then
                        StrErrMsg = DDLStr(1)
                        DDLStr(0) = "0"
                        DDLStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        Return DDLStr
                    End If
                    DDLStr = ObjBL.FnChk_BrdPrdAcct(strUniqueId, strBrdID, strPrdID, strPrdID, StrErrMsg, StrLang, 2)
                    If DDLStr(0) = "0" Then
                        StrErrMsg = DDLStr(1)
                        DDLStr(0) = "0"
                        DDLStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        Return DDLStr
                    End If

                    DDLStr = ObjBL.FnChk_BrdPrdAcct(strUniqueId, strBrdID, strPrdID, strHdID, StrErrMsg, StrLang, 3)
                    If DDLStr(0) = "0" Then
                        StrErrMsg = DDLStr(1)
                        DDLStr(0) = "0"
                        DDLStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        Return DDLStr
                    End If

                    DDLStr = ObjBL.FnChkARCAcctID(strUniqueId, strBrdID, strPrdID, strHdID, StrErrMsg, StrLang, strOPRTN)
                    If DDLStr(0) = "0" Then
                        StrErrMsg = DDLStr(1)
                        DDLStr(0) = "0"
                        DDLStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)

                    Else
                        Head = objDAL.FuncGetHeadStatus(strUniqueId, strBrdID, strPrdID, strHdID, True)
                        If Head(0) = "-1" Then
                            dsTrn = objTTDepr.FnXMLToDS(Head(1))

                            dsTrn.DataSetName = "DETAIL"
                            dsTrn.Tables(0).TableName = "ARC_tFileDetl"
                            Dim objTT As DataTable
                            objTT = ds.Tables("TBLCONTROLDEF").Copy()
                            dsTrn.Tables.Add(objTT)
                            DDLStr(0) = "-1"
                            DDLStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, dsTrn, StrErrMsg)
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", StrLang), "")
                            DDLStr(0) = "0"
                            DDLStr(1) = StrErrMsg
                            DDLStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        End If
                    End If
                    Return DDLStr

                Case "H"
                    Dim xmlDOc As New DataSet
                    Dim dthis As New DataSet
                    Dim Dthistable As New DataTable
                    Dim StrRCF(2) As String
                    ' H reads the history by HDU_PK_ID. If slot 0 is not "-1", DDLStr is returned
                    ' with the empty elements it was declared with, while FnReturnRecStatusEnt
                    ' still runs.
                    StrRCF = objDAL.FnSelect_H(strUniqueId, strPKID)
                    If StrRCF(0) = "-1" Then
                        dthis = objthedll.FnXMLToDS(StrRCF(1))
                        Dthistable = ds.Tables("TBLCONTROLDEF").Copy()
                        dthis.Tables.Add(Dthistable)
                        DDLStr(0) = "-1"
                        DDLStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, dthis, StrErrMsg)
                    End If
                    objlocDAL2.FnReturnRecStatusEnt(strUniqueId, StrLang, StrMnuId, strRCReconID, HeaderCol, strOPRTN, StrBrId)
                    Return DDLStr

                Case "G"
                    DDLStr = objDraft.FnGetDraft(strUniqueId, strPKID)
                    ds = objthedll.FnXMLToDS(DDLStr(1))
                    ds = objthedll.FnXMLToDS(ds.Tables(0).Rows(0).Item("XmlStr"))
                    ' Writes the draft key back into HDU_PK_ID so that a later save of this screen
                    ' sends the same key, which FnInsertDraft and FnDraftConfirm use to delete the
                    ' draft.
                    ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                    DDLStr(0) = "-1"
                    DDLStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    Return DDLStr

            End Select

            ' Fall-through reply built from the first parse; only slot 1 is set here.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)

            Return StrRet


        Catch Exp As Exception

            ' Throw without an argument rethrows the exception with its original stack trace.
            Throw
        Finally
            ' Finally also runs on every early Return, so both connections are closed whichever
            ' branch answers.
            ObjDB.FuncCloseConnection(strUniqueId)
            objDATxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Removes the filing row for the three-part key inside a transaction on a local ObjDB, which
    ''' shadows the field of the same name. Pending unauthorised records for the key are deleted
    ''' first, and only when that returns "-1" is the row deleted and P002 reported. Otherwise slot
    ''' 0 is "0" and slot 1's text becomes the message. The transaction commits on both paths and
    ''' rolls back only when an exception escapes.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXmlMsg As String, ByVal blnAllowOverride As Boolean) As String()
        Dim ColnEntVar() As Collection
        Dim dsTemp As New DataSet
        Dim ReturnString(2) As String
        Dim ObjDB As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Dim ConStr, UniqueId, StrDtTime As String
        Try
            Dim strBrdID, strHdID, strPrdID, strLinkTable, Action As String
            Dim StrMnuId, StrCtdBy, StrCtdDt, StrBrId As String

            ' Reads the envelope and the key from a single parse, into the local ColnEntVar and
            ' the shared ds field.
            objXMLMsg.FuncGetXMLString(strXmlMsg, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            StrCtdBy = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            StrCtdDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            StrDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            StrScrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' Menu id, user id and date-time, joined as in FnFetchFrmDB.
            UniqueId = StrMnuId & StrCtdBy & StrDtTime
            StrLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            ' Key parts come from column positions 1, 3 and 5 of the first table, so that table
            ' must be ARC_tFileDetl.
            strBrdID = ds.Tables(0).Rows(0).Item(1)
            strPrdID = ds.Tables(0).Rows(0).Item(3)
            strHdID = ds.Tables(0).Rows(0).Item(5)


            Dim strRCReconID As String = strBrdID & "|" & strPrdID & "|" & strHdID

            ConStr = objBConfg.GetCnStr
            ObjDB.FuncCreateConnection(UniqueId, ConStr)
            ' Begins only after the connection exists under the same UniqueId.
            ObjDB.FuncBeginTransaction(UniqueId)

            objDAL.ScrXmlSchema = ScrXmlSchema


            ReturnString = objAuth.FnDelUnAuthRecs(UniqueId, StrMnuId, strRCReconID, StrBrId)
            If ReturnString(0) = "-1" Then
                objDAL.FnDelete(UniqueId, strBrdID, strPrdID, strHdID)
                ReturnString(0) = "-1"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "Process", objthedll.FNReadResource("P002", StrLang), "")
                ReturnString(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            Else
                ReturnString(0) = "0"
                StrErrMsg = ReturnString(1)
                ReturnString(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            End If
            ' The commit also runs on the "0" path, so any change FnDelUnAuthRecs made there is
            ' kept.
            ObjDB.FuncCommitTransaction(UniqueId)
            Return ReturnString
        Catch Exp As Exception
            ' Undoes the work done under UniqueId before the exception propagates.
            ObjDB.FuncRollbackTransaction(UniqueId)
            Throw
        Finally
            ObjDB.FuncCloseConnection(UniqueId)
        End Try
    End Function

    ''' <summary>
    ''' Saves a screen inside one transaction on the UniqueId field, branching on evOprtnTag. NC, MC
    ''' and GC run the key checks and then insert, update or confirm a draft. NF and GF store a
    ''' draft, and R and A reject or approve a pending record. The helpers read the fields this
    ''' method fills (Detailds, UniqueId, StrMnuId, StrScrId, StrCtdBy, StrCtdDt, StrBrId, StrLang,
    ''' Operation), so they depend on running through it. ErrorFlag decides commit or rollback, and
    ''' the reply echoes Detailds with the accumulated messages.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXmlMsg As String, ByVal blnAllowOverride As Boolean) As String()
        Dim dtTrn As New DataSet
        Dim CrID, Head, TrnTbl, LnkTbl, StrCUCode, StrDtTime As String
        Dim ColnEntVar() As Collection
        Try

            StrRet(0) = "-1"
            StrDtTime = "-1"
            ' Reset on each call because FnInsert sets it to 1 and nothing else here clears it.
            ErrorFlag = 0


            ' Parses into the HeaderCol and Detailds fields rather than locals, because the
            ' helpers read them.
            objXMLMsg.FuncGetXMLString(strXmlMsg, HeaderCol, Detailds, StrErrMsg, _ScrXmlSchema)
            StrMnuId = objBSyGen.FnRtnEntColValue(HeaderCol, "evMnuId")
            StrScrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evScrId")
            StrCtdBy = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objBSyGen.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evBrId")
            StrDtTime = objBSyGen.FnRtnEntColValue(HeaderCol, "evDateTime")
            Operation = objBSyGen.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            StrLang = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")
            Dim strBrdID, strHdID, strPrdID, strLinkTable, StrRCReconID As String

            strBrdID = Detailds.Tables(0).Rows(0).Item(1)
            strPrdID = Detailds.Tables(0).Rows(0).Item(3)
            strHdID = Detailds.Tables(0).Rows(0).Item(5)
            StrRCReconID = strBrdID & "|" & strPrdID & "|" & strHdID
            'Parent menu parameter checking for handling modified save..
            strPKID = CStr(Detailds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"))

            ' Unlike the other entry points, this key starts with the screen id, not the menu id.
            UniqueId = StrScrId & StrCtdBy & StrDtTime
            ConStr = objBConfg.GetCnStr

            ObjDB.FuncCreateConnection(UniqueId, ConStr)
            ' The data-layer calls below all pass UniqueId, so they share this transaction.
            ObjDB.FuncBeginTransaction(UniqueId)
            ' Success is the default; NF, GF, R and A leave it at "-1" unless ErrorFlag forces
            ' "0".
            ReturnString(0) = "-1"
            ObjBL.ScrXmlCaption = _ScrXmlCaption
            ObjBL.ScrXmlSchema = _ScrXmlSchema
            ' Opened with the strUnqID and strConn fields, which hold whatever FnRtnListItem and
            ' FnCallFrmUIEvent last stored on this instance.
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            Select Case Operation
                Case "NC"

                    ' Early Returns in the check sequences skip the commit-or-rollback step, so
                    ' only Finally runs and closes both connections. Slot 0 keeps the "0" the
                    ' check returned.
                    ReturnString = ObjBL.FnChk_BrdPrdAcct(UniqueId, strBrdID, strPrdID, strBrdID, StrErrMsg, StrLang, 11)
                    If ReturnString(0) = "0" Then
                        StrErrMsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)

                        Return ReturnString
                    End If
                    ReturnString = ObjBL.FnChk_BrdPrdAcct(UniqueId, strBrdID, strPrdID, strPrdID, StrErrMsg, StrLang, 22)
                    If ReturnString(0) = "0" Then
                        StrErrMsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)

                        Return ReturnString
                    End If

                    ReturnString = ObjBL.FnChk_BrdPrdAcct(UniqueId, strBrdID, strPrdID, strHdID, StrErrMsg, StrLang, 33)
                    If ReturnString(0) = "0" Then
                        StrErrMsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)

                        Return ReturnString
                    End If

                    ' As in FnFetchFrmDB's N branch, a "-1" from FnChkARCAcctID stops NC and GC,
                    ' with slot 0 set to "0".
                    ReturnString = ObjBL.FnChkARCAcctID(UniqueId, strBrdID, strPrdID, strHdID, StrErrMsg, StrLang, Operation)
                    If ReturnString(0) = "-1" Then
                        StrErrMsg = ReturnString(1)
                        ReturnString(0) = "0"
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)

                        Return ReturnString
                    End If
                    ' FnCheckAcctID must return "N" for the insert to proceed. Any other value
                    ' reports P031 with fixed text, and slot 0 keeps the non-"-1" value
                    ' FnChkARCAcctID left.
                    StrCUCode = objDAL.FnCheckAcctID(UniqueId, strBrdID, strPrdID, strHdID)

                    If StrCUCode <> "N" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P031", _
                                                                    "Error", "Not an NPA Account ID")
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                        Return ReturnString
                    End If

                    ' FnInsert signals failure only through ErrorFlag, so P006 is added only while
                    ' ErrorFlag is still 0.
                    FnInsert()
                    ReturnString(0) = "-1"
                    If ErrorFlag = 0 Then StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", StrLang), "")
                Case "MC"

                    ReturnString = ObjBL.FnChk_BrdPrdAcct(UniqueId, strBrdID, strPrdID, strBrdID, StrErrMsg, StrLang, 1)
                    If ReturnString(0) = "0" Then
                        StrErrMsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)

                        Return ReturnString
                    End If
                    ReturnString = ObjBL.FnChk_BrdPrdAcct(UniqueId, strBrdID, strPrdID, strPrdID, StrErrMsg, StrLang, 2)
                    If ReturnString(0) = "0" Then
                        StrErrMsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)

                        Return ReturnString
                    End If

                    ReturnString = ObjBL.FnChk_BrdPrdAcct(UniqueId, strBrdID, strPrdID, strHdID, StrErrMsg, StrLang, 3)
                    If ReturnString(0) = "0" Then
                        StrErrMsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)

                        Return ReturnString
                    End If

                    ReturnString = ObjBL.FnChkARCAcctID(UniqueId, strBrdID, strPrdID, strHdID, StrErrMsg, StrLang, Operation)
                    ' MC stops on "0", and on "-1" it updates and reports P001. Any other code
                    ' skips the update yet still reaches the commit with that code in slot 0.
                    If ReturnString(0) = "0" Then
                        StrErrMsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)

                        Return ReturnString
                    ElseIf ReturnString(0) = "-1" Then
                        FnUpdate()
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", StrLang), "")
                        ReturnString(0) = "-1"
                    End If

                Case "GC"
                    'Changes Starts for Structuring the Modified Save 
                    ReturnString = ObjBL.FnChk_BrdPrdAcct(UniqueId, strBrdID, strPrdID, strBrdID, StrErrMsg, StrLang, 11)
                    If ReturnString(0) = "0" Then
                        StrErrMsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)

                        Return ReturnString
                    End If
                    ReturnString = ObjBL.FnChk_BrdPrdAcct(UniqueId, strBrdID, strPrdID, strPrdID, StrErrMsg, StrLang, 22)
                    If ReturnString(0) = "0" Then
                        StrErrMsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)

                        Return ReturnString
                    End If

                    ReturnString = ObjBL.FnChk_BrdPrdAcct(UniqueId, strBrdID, strPrdID, strHdID, StrErrMsg, StrLang, 33)
                    If ReturnString(0) = "0" Then
                        StrErrMsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)

                        Return ReturnString
                    End If

                    ReturnString = ObjBL.FnChkARCAcctID(UniqueId, strBrdID, strPrdID, strHdID, StrErrMsg, StrLang, Operation)
                    If ReturnString(0) = "-1" Then
                        StrErrMsg = ReturnString(1)
                        ReturnString(0) = "0"
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)

                        Return ReturnString
                    End If
                    'Changes Ends
                    FnDraftConfirm()
                    ' GC has no FnCheckAcctID step; FnDraftConfirm inserts the row and then
                    ' removes the draft.
                    ReturnString(0) = "-1"
                    If ErrorFlag = 0 Then StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", StrLang), "")

                Case "NF"
                    ' NF and GF both end in FnInsertDraft, which replaces any existing draft for
                    ' the key.
                    FnInsertDraft()
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", StrLang), "")
                Case "GF"
                    FnUpdateDraft()
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", StrLang), "")
                Case "R"
                    ' FnReject and FnApprove append their own messages and do not touch ErrorFlag,
                    ' so these paths commit.
                    FnReject()
                Case "A"
                    FnApprove()
            End Select
            ' In this class only FnInsert sets ErrorFlag, so a rollback here happens only for NC
            ' and GC inserts that fail in the data layer.
            If ErrorFlag = 0 Then
                ObjDB.FuncCommitTransaction(UniqueId)
            Else
                ObjDB.FuncRollbackTransaction(UniqueId)
                ReturnString(0) = "0"
            End If
            ' The reply is rebuilt from Detailds on every path that reaches this point; FnApprove
            ' may replace the ds field but not Detailds.
            ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
            Return ReturnString

        Catch Ex As Exception
            ' Rolls back the shared transaction and then rethrows.
            ObjDB.FuncRollbackTransaction(UniqueId)
            Throw
        Finally
            ObjDB.FuncCloseConnection(UniqueId)
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Prepares a new screen. It fills ARC_tFileDetl.BrID and ARCDt, and their TBLCONTROL copies
    ''' OprBrID and HdnBusnsDt, from the branch id and business date in the envelope, then returns
    ''' "-1" with the serialised dataset through the StrRet field.
    ''' </summary>
    Public Function FnInitPage(ByVal strXmlMsg As String, ByVal blnAllowOverride As Boolean) As String()
        Dim dsIntl As New DataSet
        Try
            objXMLMsg.FuncGetXMLString(strXmlMsg, ColnEntVar, dsobj, StrErrMsg, _ScrXmlSchema)
            ' A four-argument overload with a DataSet in place of the collection; the reply is
            ' built from dsobj alone.
            objXMLMsg.FuncGetXMLString(strXmlMsg, dsIntl, ds, StrErrMsg)

            ' Both values come from the envelope, so a new filing starts on the caller's branch
            ' and business date.
            dsobj.Tables("ARC_tFileDetl").Rows(0).Item("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsobj.Tables("ARC_tFileDetl").Rows(0).Item("ARCDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

            dsobj.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsobj.Tables("TBLCONTROL").Rows(0).Item("HdnBusnsDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")


            Dim strConStr As String = objBConfg.GetCnStr
            objDATxn.FuncCreateConnection(strUnqID, strConStr)


            Dim StrMnuId, StrCtdBy, StrDtTime, UniqueId As String

            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            StrCtdBy = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            StrDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            UniqueId = StrMnuId & StrCtdBy & StrDtTime

            StrRet(0) = "-1"

            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)

            Return StrRet

        Catch Exp As Exception
            Throw

        Finally
            objDATxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Returns list items as XML. strPurpose selects the list, and the menu and branch ids from the
    ''' envelope go to objDALBSy.FnRtnListItem as named parameters. As a side effect it sets the
    ''' strUnqID, strUsrID, StrMnuId and strLogDt fields.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strXml As String) As String

        Try

            Dim DsSet As New DataSet
            Dim ColVal As New Collection
            Dim ColVar As New Collection
            Dim strXmlDoc As String

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, DsSet, StrErrMsg, _ScrXmlSchema)
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' The key order here is user, menu, date-time, unlike the menu-user-time order
            ' elsewhere. It is stored in the strUnqID field, which later objDATxn calls reuse.
            strUnqID = strUsrID & StrMnuId & strLogDt

            ' Values and names are matched by position: the first value goes with p_MnuID and the
            ' second with p_BrID, so both collections must keep the same order.
            ColVal.Add(objBSyGen.FnRtnEntColValue(ColnEntVar, "EVMNUID"))
            ColVal.Add(objBSyGen.FnRtnEntColValue(ColnEntVar, "EVBRID"))

            ColVar.Add("p_MnuID")
            ColVar.Add("p_BrID")

            ' FuncInitComp runs on the same object before the list query.
            objDALBSy.FuncInitComp()

            DsSet = objDALBSy.FnRtnListItem(strUnqID, strPurpose, ColVal, ColVar)

            strXmlDoc = objthedll.FnDSToXML(DsSet)

            FnRtnListItem = strXmlDoc

        Catch Exp As Exception
            Throw
        End Try


    End Function

    ''' <summary>
    ''' Adds dialog settings in place, through ByRef, to an ERRMSG string by removing its closing
    ''' tag and re-adding it after a MSGBOXSET block. For example, "&lt;ERRMSG&gt;&lt;/ERRMSG&gt;"
    ''' with type "YN", focus "1" and event "Ev" becomes
    ''' "&lt;ERRMSG&gt;&lt;MSGBOXSET&gt;&lt;BTNTYPE&gt;YN&lt;/BTNTYPE&gt;&lt;DEFFOCUS&gt;1&lt;/DEFFOCUS&gt;&lt;DEFEVENT&gt;Ev&lt;/DEFEVENT&gt;&lt;/MSGBOXSET&gt;&lt;/ERRMSG&gt;".
    ''' An empty button type leaves the string unchanged; the function itself returns nothing.
    ''' </summary>
    Public Function FnAppenMsgSet(ByRef StrXML As String, ByVal StrBtnType As String, ByVal StrDefFocus As String, ByVal StrDefEvent As String)
        Try
            If StrBtnType <> "" Then
                ' Replace drops every closing ERRMSG tag, so the input should contain exactly one.
                StrXML = Replace(StrXML, "</ERRMSG>", "")
                StrXML = StrXML & "<MSGBOXSET><BTNTYPE>" & StrBtnType & "</BTNTYPE><DEFFOCUS>" & StrDefFocus & "</DEFFOCUS><DEFEVENT>" & StrDefEvent & "</DEFEVENT></MSGBOXSET></ERRMSG>"
            End If
        Catch exp As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Maintains two XML strings in TBLCONTROL. PendingApp gets a default single-record document
    ''' when it is empty. ActualApp receives DsSet's rows in attribute form, either as a new
    ''' document or merged into the existing one when no row matches the account, product and branch
    ''' of the first table's first row.
    ''' </summary>
    Private Function FnFetchAppropDet() As String
        Try
            Dim DsSet As New DataSet
            Dim dsApp As New DataSet
            Dim dsmain As New DataSet
            Dim dsfilt As DataView

            Dim StrPendApp, StrActualApp As String

            StrPendApp = dsmain.Tables("TBLCONTROL").Rows(0).Item("PendingApp")
            StrActualApp = dsmain.Tables("TBLCONTROL").Rows(0).Item("ActualApp")
            If StrPendApp = "" Then
                StrPendApp = "<Apprptn><ApprRec GLHeadName="" OverDueAmt="" PendAmt="" /></Apprptn>"
            End If

            If StrActualApp <> "" Then
                dsApp = objthedll.FnXMLToDS(StrActualApp)
                dsfilt = New DataView(dsApp.Tables(0))


                ' The filter is set on the table's DefaultView, and the count tested next reads
                ' that same view, not dsfilt itself.
                dsfilt.Table.DefaultView.RowFilter = "AcctID='" & dsmain.Tables(0).Rows(0)("AcctNo") & _
                                                    "' and PrdID='" & dsmain.Tables(0).Rows(0)("PrdID") & _
                                                    "' and BrID='" & dsmain.Tables(0).Rows(0)("BrID") & "'"

                If dsfilt.Table.DefaultView.Count = 0 Then
                    If StrActualApp = "" Then
                        StrActualApp = StrActualApp & objthedll.FnXMLInAttrFrmt(DsSet)

                    Else
                        ' The merge strips the new document's opening root and places its body
                        ' before the existing closing root, so "<Apprptn><A/></Apprptn>" plus
                        ' "<Apprptn><B/></Apprptn>" gives "<Apprptn><A/><B/></Apprptn>".
                        Dim StrTmp As String = objthedll.FnXMLInAttrFrmt(DsSet).Replace("<Apprptn>", "")
                        StrActualApp = StrActualApp.Replace("</Apprptn>", StrTmp)
                    End If
                End If
            Else
                If (DsSet.Tables.Count <> 0) Then
                    If DsSet.Tables(0).Rows.Count <> 0 Then
                        StrActualApp = objthedll.FnXMLInAttrFrmt(DsSet)
                    End If
                End If

            End If
            dsmain.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = StrPendApp
            dsmain.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = StrActualApp
        Catch Exp As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes one row of TBLOMTASK naming a control and its ENABLE, VISIBLE, READONLY, ROWHIDE,
    ''' CLEARCTL and FOCUSTOCTRL values. By default the last existing row is overwritten, while
    ''' IsNewDataRow appends a row first. Flags left at Nothing are written as empty strings rather
    ''' than keeping the row's previous values.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = "", _
                                                                  Optional ByVal yRnVisible As Char = "", _
                                                                  Optional ByVal yRnReadOnly As Char = "", _
                                                                  Optional ByVal yRnRowHide As Char = "", _
                                                                  Optional ByVal yRnClearCtl As Char = "", _
                                                                  Optional ByVal FocusToCtlID As String = vbNullString, _
                                                                  Optional ByVal IsNewDataRow As Boolean = False)
        ' BY default the function update the specified control id last data row of the ds
        Try

            Dim CtlRwIdx As Integer
            ' Index of the last row: with 3 rows it is 2. On an empty table without IsNewDataRow
            ' it is -1, and the row access below throws.
            CtlRwIdx = dsTask.Tables("TBLOMTASK").Rows.Count - 1

            If IsNewDataRow Then
                ' With 3 rows the index becomes 3 and Count 3 <= 3 holds, so one new row is added
                ' and receives the values.
                CtlRwIdx = CtlRwIdx + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= CtlRwIdx Then
                    Dim dr As DataRow
                    dr = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(dr)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(CtlRwIdx).Item("CTLID") = CtlID

            ' A Char equals Nothing when it is Chr(0), so only a real character is written.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(CtlRwIdx).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(CtlRwIdx).Item("ENABLE") = ""
            End If

            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(CtlRwIdx).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(CtlRwIdx).Item("VISIBLE") = ""
            End If
            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(CtlRwIdx).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(CtlRwIdx).Item("READONLY") = ""
            End If
            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(CtlRwIdx).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(CtlRwIdx).Item("ROWHIDE") = ""
            End If
            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(CtlRwIdx).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(CtlRwIdx).Item("CLEARCTL") = ""
            End If
            ' VB string comparison treats vbNullString and "" as equal, so an empty focus id also
            ' writes "".
            If FocusToCtlID <> vbNullString Then
                dsTask.Tables("TBLOMTASK").Rows(CtlRwIdx).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(CtlRwIdx).Item("FOCUSTOCTRL") = ""
            End If
        Catch Exp As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds a String column to the first table and sets it on the first row. A column name already
    ''' present throws DuplicateNameException, and a table with no rows throws on the row access.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch exp As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Set the parent properties before FnSetToDB so that FnInsert can also create the pending
    ''' record under the parent menu.
    ''' </summary>
    Public Property ParentScrId() As String
        Get
            ParentScrId = _ParentScrId
        End Get
        Set(ByVal Val As String)
            _ParentScrId = Val
        End Set
    End Property

    Public Property ParentMnuId() As String
        Get
            ParentMnuId = _ParentMnuId
        End Get
        Set(ByVal Val As String)
            _ParentMnuId = Val
        End Set
    End Property
    Public Property ParentXML() As String
        Get
            ParentXML = _ParentXML
        End Get
        Set(ByVal Val As String)
            _ParentXML = Val
        End Set
    End Property

    ''' <summary>
    ''' Handles a UI event. Only TextChanged on TXTGLHeadId queries the data layer; every other
    ''' control or event returns "-1" with the request XML unchanged. For that event, a "-1" from
    ''' FnGetHeadDetails returns ds reserialised. Otherwise an empty objScrCUCode still yields "-1",
    ''' and a non-empty one yields "0" with slot 1's text as the message.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal strXmlMsg As String, ByVal ctrlName As String, _
                                         ByVal EventName As String, Optional ByVal CtrlSpecValue As String = "") As String()

        Dim dsTtl As New DataSet
        Dim UniqueId, objScrCUCode As String

        Try
            Dim StrMnuId, StrCtdBy, StrCtdDt, StrDtTime As String
            Dim DDLStr(2) As String
            objXMLMsg.FuncGetXMLString(strXmlMsg, HeaderCol, ds, StrErrMsg, _ScrXmlSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            ' Stored in the strConn field, which FnSetToDB later also uses for objDATxn.
            strConn = objBConfg.GetCnStr
            StrMnuId = objBSyGen.FnRtnEntColValue(HeaderCol, "evMnuId")
            StrCtdBy = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objBSyGen.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evBrId")
            StrDtTime = objBSyGen.FnRtnEntColValue(HeaderCol, "evDateTime")
            UniqueId = StrMnuId & StrCtdBy & StrDtTime
            StrLang = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")
            ' ObjDB connection under the local UniqueId, closed in Finally.
            ObjDB.FuncCreateConnection(UniqueId, strConn)
            objDAL.ScrXmlCaption = ScrXmlCaption
            objDAL.ScrXmlSchema = ScrXmlSchema

            ' VB's And evaluates both comparisons, and both must match for the lookup to run.
            If ctrlName = "TXTGLHeadId" And EventName = "TextChanged" Then

                DDLStr = objDAL.FnGetHeadDetails(UniqueId, objScrCUCode, StrErrMsg, StrLang)

                If DDLStr(0) = "-1" Then
                    dsTtl = objthedll.FnXMLToDS(DDLStr(1))
                    DDLStr(0) = "-1"
                    DDLStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                Else

                    If Len(objScrCUCode) = 0 Then
                        DDLStr(0) = "-1"
                        DDLStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    Else

                        DDLStr(0) = "0"
                        StrErrMsg = DDLStr(1)
                        DDLStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)

                    End If

                End If
            Else
                DDLStr(0) = "-1"
                ' Returns the original request XML, not a reserialised copy.
                DDLStr(1) = strXmlMsg
            End If
            Return DDLStr

        Catch Exp As Exception
            Throw
        Finally
            ObjDB.FuncCloseConnection(UniqueId)
        End Try

    End Function

#Region "Insert/Update"

    ''' <summary>
    ''' Inserts the filing row of the current save and records it as pending. It reads Detailds and
    ''' the envelope fields set by FnSetToDB and shares that method's UniqueId transaction. A "0"
    ''' from the data layer sets ErrorFlag to 1 and stops before any pending record is written. The
    ''' return value is never set, so callers rely on ErrorFlag.
    ''' </summary>
    Public Function FnInsert() As String

        Try

            Dim LastDs(3) As String
            Dim DDLStr(2) As String
            Dim AutoStatus, XMLString, StrRCReconID, UID As String
            Dim UnAuthDs(2) As String



            XMLString = objthedll.FnDSToXML(Detailds)
            ' "+" joins the three key parts like "&" when the items are strings, giving for
            ' example "10|20|30".
            StrRCReconID = Detailds.Tables("ARC_tFileDetl").Rows(0).Item(1) + "|" + Detailds.Tables("ARC_tFileDetl").Rows(0).Item(3) + "|" + Detailds.Tables("ARC_tFileDetl").Rows(0).Item(5)

            ' A "0" from FnChkApprv lets FnIsHistory choose the stored status; any other result
            ' stores "N".
            LastDs = objAuth.FnChkApprv(UniqueId, StrMnuId) 'Function to Check the Status of the Task
            If LastDs(0) = "0" Then
                AutoStatus = FnIsHistory(UniqueId, StrScrId, StrMnuId)
            Else
                AutoStatus = "N" 'Default
            End If
            DDLStr = objDAL.FnInsert(UniqueId, XMLString, StrScrId, AutoStatus, StrCtdBy, StrCtdDt)
            If DDLStr(0) = "0" Then
                ErrorFlag = 1  'Some error has occured
                Exit Function
            End If

            ' This pending record is keyed by the screen id; the ones below are keyed by menu ids.
            objAuth.FnInsertUnAuth(UniqueId, StrScrId, StrRCReconID, StrBrId, "", StrCtdBy, StrCtdDt, XMLString)


            ' When a parent menu is set and has no pending record for the key, one is created from
            ' _ParentXML, and a record under this menu follows only if that insert returns "-1".
            ' If the parent already has one, the record under this menu is written directly.
            ' Without a parent menu nothing more is written.
            If _ParentMnuId <> "" Then
                UnAuthDs = objAuth.FnFetchFrmUnAuth(UniqueId, _ParentMnuId, StrRCReconID, StrBrId)
                If UnAuthDs(0) = "0" Then
                    UnAuthDs = objAuth.FnInsertUnAuth(UniqueId, _ParentMnuId, StrRCReconID, StrBrId, "", StrCtdBy, StrCtdDt, _ParentXML)
                    If UnAuthDs(0) = "-1" Then
                        UnAuthDs = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, StrRCReconID, StrBrId, "", StrCtdBy, StrCtdDt, XMLString)
                        If UnAuthDs(0) <> "-1" Then
                            Dim strHdId As String

                            strHdId = "0"

                        End If
                    Else
                        Dim strHdId As String

                        strHdId = "0"
                    End If
                Else
                    UnAuthDs = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, StrRCReconID, StrBrId, "", StrCtdBy, StrCtdDt, XMLString)
                    If UnAuthDs(0) <> "-1" Then
                        Dim strHdId As String
                        strHdId = "0"

                    End If

                End If
            Else
                If UnAuthDs(0) <> "-1" Then
                    Dim strHdId As String
                    strHdId = "0"
                End If
            End If

        Catch exp As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Updates the filing row of the current save. When FnChkApprv returns anything but "0", the
    ''' XML is first stored as pending under the menu id (inserted if FnFetchFrmUnAuth finds none,
    ''' updated otherwise), and the row is updated with status "N" and flag "Y". On "0" the row is
    ''' updated directly with the FnIsHistory status and flag "N".
    ''' </summary>
    Public Function FnUpdate() As String
        Try

            Dim DDLStr(3) As String
            Dim AutoStatus, XMLString, StrRCReconID As String
            Dim UID As String


            AutoStatus = FnIsHistory(UniqueId, StrScrId, StrMnuId)
            XMLString = objthedll.FnDSToXML(Detailds)
            StrRCReconID = Detailds.Tables("ARC_tFileDetl").Rows(0).Item(1) + "|" + Detailds.Tables("ARC_tFileDetl").Rows(0).Item(3) + "|" + Detailds.Tables("ARC_tFileDetl").Rows(0).Item(5)

            DDLStr = objAuth.FnChkApprv(UniqueId, StrMnuId)
            If DDLStr(0) <> "0" Then
                Dim LastDs() As String

                LastDs = objAuth.FnFetchFrmUnAuth(UniqueId, StrMnuId, StrRCReconID, StrBrId)
                If LastDs(0) = "0" Then
                    ' FnInsertUnAuth takes the XML last, while FnUpdateUnAuth takes it before the
                    ' user and date, so the two argument orders differ.
                    objAuth.FnInsertUnAuth(UniqueId, StrMnuId, StrRCReconID, StrBrId, "", StrCtdBy, StrCtdDt, XMLString)
                Else
                    objAuth.FnUpdateUnAuth(UniqueId, StrMnuId, StrRCReconID, StrBrId, "", XMLString, StrCtdBy, StrCtdDt)
                End If
                AutoStatus = "N" 'Default
                objDAL.FnUpdate(UniqueId, XMLString, StrScrId, AutoStatus, StrCtdBy, StrCtdDt, Operation, "Y")
            Else
                objDAL.FnUpdate(UniqueId, XMLString, StrScrId, AutoStatus, StrCtdBy, StrCtdDt, Operation, "N")
            End If

        Catch exp As Exception
            Throw
        End Try
    End Function

    'Method added for implementing modified save
    Public Function FnDraftConfirm() As String
        ' Confirms a draft by running FnInsert first and then deleting the draft under strPKID,
        ' the HDU_PK_ID that FnSetToDB read, using the same UniqueId.
        FnInsert()
        objDraft.FnDeleteDraft(UniqueId, strPKID)
    End Function

    'Method added for Insert Draft for a Exception
    Public Function FnInsertDraft() As String
        Dim strSeqDraftKeyStr, strSeqUnAuthKeyStr As String
        Dim LastDs(3) As String
        ' The draft key comes from HDU_PK_ID. Deleting it before inserting means a repeated draft
        ' save replaces the old draft instead of adding a second one.
        strSeqDraftKeyStr = Detailds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
        strSeqUnAuthKeyStr = Detailds.Tables(0).Rows(0).Item(1) + "|" + Detailds.Tables(0).Rows(0).Item(3) + "|" + Detailds.Tables("ARC_tFileDetl").Rows(0).Item(5)
        objDraft.FnDeleteDraft(UniqueId, strSeqDraftKeyStr)
        ' The new draft is stored under the menu id and the pipe-joined key, with the full
        ' Detailds XML as its payload.
        LastDs = objDraft.FnInsertDraft(UniqueId, StrMnuId, strSeqUnAuthKeyStr, StrBrId, "", objthedll.FnDSToXML(Detailds), StrCtdBy, StrCtdDt)
    End Function

    'updateDraft method added for Modified Save
    Public Function FnUpdateDraft() As String
        ' Reuses FnInsertDraft's delete-then-insert.
        FnInsertDraft()
    End Function

    'FnDraftUpdate method added for Modified Save
    Public Function FnDraftUpdate() As String
        ' Same delegation as FnUpdateDraft.
        FnInsertDraft()
    End Function

#End Region

#Region "Reject/Approve"

    'Function for Reject
    Public Function FnReject() As String
        ' Rejects the pending record in three steps: objAuth.FnReject, then a row update with flag
        ' "R", then deletion of the pending data. The message is P004 when the update returns "-1"
        ' and E001 otherwise, so it depends only on the update's result.
        Dim AutoStatus, IsHistoy, StrRCReconID As String
        Dim LastDs(3) As String

        StrRCReconID = Detailds.Tables("ARC_tFileDetl").Rows(0).Item(1) + "|" + Detailds.Tables("ARC_tFileDetl").Rows(0).Item(3) + "|" + Detailds.Tables("ARC_tFileDetl").Rows(0).Item(5)
        IsHistoy = FnIsHistory(UniqueId, StrScrId, StrMnuId)
        LastDs = objAuth.FnReject(UniqueId, StrMnuId, StrRCReconID, StrBrId)        'REMOVE THE UNAUTH_TXN

        LastDs = objDAL.FnUpdate(UniqueId, objthedll.FnDSToXML(Detailds), StrScrId, IsHistoy, StrCtdBy, StrCtdDt, Operation, "R")

        'DELETE THE UNAUTH DATA
        objAuth.FnDeleteUnAuth(UniqueId, StrMnuId, StrRCReconID, StrBrId)

        If LastDs(0) = "-1" Then
            StrMsgId = "P004"
        Else
            StrMsgId = "E001"
        End If

        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrMsgId, "PROCESS", objthedll.FNReadResource(StrMsgId, StrLang), "")

    End Function

    'Function for approve
    Public Function FnApprove() As String
        ' Approves the pending record according to the code objAuth.FnApprove returns. On "1", the
        ' pending XML in slot 1 is written to the row with flag "N" and the pending record is
        ' removed, reporting P003 or E014 by the update's result. "2" reports P003, "3" and "5"
        ' report P007, and "4" reports P008. Any other code keeps the StrMsgId field's earlier
        ' value.
        Dim AutoStatus, IsHistoy, StrRCReconID As String
        Dim LastDs(3) As String

        Try
            StrRCReconID = Detailds.Tables("ARC_tFileDetl").Rows(0).Item(1) + "|" + Detailds.Tables("ARC_tFileDetl").Rows(0).Item(3) + "|" + Detailds.Tables("ARC_tFileDetl").Rows(0).Item(5)
            IsHistoy = FnIsHistory(UniqueId, StrScrId, StrMnuId)
            LastDs = objAuth.FnApprove(UniqueId, StrMnuId, StrRCReconID, StrBrId, StrCtdBy, StrCtdDt) 'CHECK AUTHENTICATION OF CURRENT USER
            If LastDs(0) = "1" Then
                ' The payload is wrapped twice: the outer dataset's first row and column hold the
                ' screen XML, which is parsed again, and the result replaces the shared ds field.
                ds = objthedll.FnXMLToDS(LastDs(1))
                ds = objthedll.FnXMLToDS(ds.Tables(0).Rows(0).Item(0))
                LastDs = objDAL.FnUpdate(UniqueId, objthedll.FnDSToXML(ds), StrScrId, IsHistoy, StrCtdBy, StrCtdDt, Operation, "N")
                objAuth.FnDeleteUnAuth(UniqueId, StrMnuId, StrRCReconID, StrBrId)    'REMOVE THE UNAUTH_TXN

                If LastDs(0) = "-1" Then
                    StrMsgId = "P003"
                Else
                    StrMsgId = "E014"
                End If

            ElseIf LastDs(0) = "2" Then
                StrMsgId = "P003"
                LastDs(0) = "-1"
            ElseIf LastDs(0) = "3" Then
                StrMsgId = "P007"
            ElseIf LastDs(0) = "4" Then
                StrMsgId = "P008"
            ElseIf LastDs(0) = "5" Then
                StrMsgId = "P007"
            End If

            ' Only the message reaches FnSetToDB. LastDs is local and ErrorFlag is untouched, so
            ' the save commits whatever the code.
            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrMsgId, "PROCESS", objthedll.FNReadResource(StrMsgId, StrLang), "")

        Catch exp As Exception
            Throw
        End Try

    End Function

#End Region

End Class
