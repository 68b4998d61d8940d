Imports TTDataAccess
Imports DAL_ARC
Imports BL_ARC

''' <summary>
''' Callers set ScrXmlSchema and ScrXmlCaption before calling in, because each parse and each
''' validation copies them into the helpers at call time. ParentMnuId and ParentXML are optional and
''' only affect the new-record confirmation in FnSetToDB. The fetch, save, delete, init and UI-event
''' methods answer with a string array whose element 0 is a status code and whose element 1 is the
''' screen XML carrying the messages appended to StrErrMsg.
''' </summary>
Public Class OM_ARCDecreeDetails

#Region "Declarations"

    ''' <summary>
    ''' Accumulates the reply messages. FuncAppendMessage returns it with one more message added,
    ''' and several failure paths replace it with a message returned by the business or data layer.
    ''' Nothing sets it back to its starting value, so messages left by one call on an instance are
    ''' still present at the start of the next.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' Set through the ScrXmlSchema property. It is passed when the fetch, save, delete, init and
    ''' list paths parse the request, and it is copied to objBL and objDAL before they validate or
    ''' mark records.
    ''' </summary>
    Private _ScrXmlSchema As String 'Captions Schema XML
    ''' <summary>
    ''' Schema used only when the UI-event path parses its XML, in FnCallFrmUIEvent and
    ''' FnAsgnXMLToStrVar. It is kept apart from _ScrXmlSchema, which the property sets.
    ''' </summary>
    Private XMLSchema As String
    ''' <summary>
    ''' Read through the ScrXmlCaption property when a message needs a field caption, and copied to
    ''' objBL before validation.
    ''' </summary>
    Private _ScrXmlCaption As String 'Captions Current Language XML 
    ''' <summary>
    ''' Per-request strings shared between FnAssgnEvToStr and the save and delete logic.
    ''' strscreenxml holds the whole request dataset serialised back to XML, strunqid is the key
    ''' under which objDATxn keeps the connection and transaction, and strmode holds evOprtnTag,
    ''' which picks the branch of FnSetToDB. StrRet, StrLclRet and StrStatus declared with (2) have
    ''' three slots, indexes 0 to 2, of which only 0 and 1 are used.
    ''' </summary>
    Private strscreenxml, strconn, strunqid, StrRet(2), strdraft, StrLclRet(2), strchanges, struniqueid, strmode, strCrtdBy As String
    ''' <summary>
    ''' strScrMVal identifies the record to the unauthorised-record, draft and data-layer calls. The
    ''' ARC paths build it as BrID|PrdID|AcctID: for example branch 01, product LN and account 1234
    ''' give "01|LN|1234". FnAsgnXMLToStrVar replaces it with a five-part value that starts with
    ''' OprID and ends with the business date.
    ''' </summary>
    Private strScrChangXML, strScrMVal, strBrnchID As String
    ''' <summary>
    ''' strKyFlds holds the same BrID|PrdID|AcctID text as strScrMVal. strPKID holds the HDU_PK_ID
    ''' of TBLCONTROLDEF, which locates a draft, history or unauthorised record.
    ''' </summary>
    Private strVendrID, strScrID, strUsrID, strOperation, strKyFlds, strPKID As String
    ''' <summary>
    ''' strTblName is the name of the first table of the parsed request; caption lookups for
    ''' validation messages read field captions from that table.
    ''' </summary>
    Private strTblName, strid, strMsgID, strlinkid, strdoccode As String
    Private strtxnflag As String
    ''' <summary>
    ''' stropbrid is the operating branch passed to the unauthorised-record calls and to
    ''' FnInsertDraft. strDtTime is evDateTime, used both in the connection key and as the timestamp
    ''' written with marked, unauthorised and draft records.
    ''' </summary>
    Private strMnuID, strxml, stropbrid, strDtTime, strLogDt, StrStatus(2) As String
    ''' <summary>
    ''' strdispfld equals strKyFlds and is passed along with unauthorised and draft records.
    ''' strBusnDt is the business date from evBusnsDt, passed to the amount, charge and interest
    ''' lookups.
    ''' </summary>
    Private strCyID, strBusnDt, strLogDate, strdispfld As String
    ''' <summary>
    ''' colnEntVar carries the request's entry variables, such as evMnuId, evUsrId, evBrId and
    ''' evBusnsDt. Parsing fills it, FnRtnEntColValue reads a value by name and FnChngEntColValues
    ''' writes one. The writes travel back to the screen when FuncSetXMLString builds the reply from
    ''' it.
    ''' </summary>
    Private colnEntVar() As Collection, colparam As Collection, colln As Collection
    Private strBrID, strOprBrID, strPrdID, strAcctID, strClaimID As String
    Private dss As DataSet
    ''' <summary>
    ''' Datasets held as fields rather than locals. FnSetToDB's approve and reject cases and
    ''' FnDeleteFrmDB load the record into ds, and FnDeleteFrmDB and FnInitPage parse the request
    ''' into dsom, so each call replaces what an earlier call left.
    ''' </summary>
    Private DsMst, objds, dsnew, dsobj, objds1, dsapp, dsby, dsdraft, dsom, ds, dsDocType As New DataSet
    Private dsHis, dssel, ds1, dssupd As New DataSet

    ''' <summary>
    ''' True while FnSetToDB holds an open transaction. Each branch clears it once it has committed
    ''' or rolled back; if an exception escapes first, it stays True.
    ''' </summary>
    Private TxnFlag As Boolean 'Transaction Flag 
    Private tranmode1, tranmode2 As Boolean
    Private StrMsgParamD, StrMsgParamA As String
    Private StrMsgParam, strerrmsg1, strJVNo, strIDHFetch, StrtblNm, strBsnsXML As String
    Private stroprID, strScrKeyVal, OprtnType As String
    Private intInsGrp As Integer
    ''' <summary>
    ''' dsLon is the UI-event dataset. FnAsgnXMLToStrVar stores the same object it hands back
    ''' through its ByRef argument, so FnFetchAppropDet and FnFetchAppropDetColl, which change
    ''' dsLon, change the dataset FnCallFrmUIEvent sends back.
    ''' </summary>
    Private dsLon As DataSet

    ''' <summary>
    ''' Parent settings filled by the properties. When _ParentMnuId is not empty, a new-record
    ''' confirmation that goes to the unauthorised store also stores _ParentXML under the parent
    ''' menu ID, as long as the parent has no pending record yet.
    ''' </summary>
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String

    ''' <summary>
    ''' objBL validates key fields and dates and needs the schema and captions first; objDAL reads
    ''' and marks the record. Both are created with the instance and kept for its lifetime.
    ''' </summary>
    Private objBL As New BL_ARCDecreeDetails
    Private objDAL As New DAL_ARCDecreeDetails
    Private strOPRTN As String

    ''' <summary>
    ''' Framework helpers. objAuth and objuna are two instances of the same unauthorised-record
    ''' type, and objthedll, objtheysdll and objTdll are instances of the same string helper. Each
    ''' path uses the instance its own code names.
    ''' </summary>
    Dim objAuth As New THEMEPROCBSFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objDALBSy As New THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS
    Dim objxmlmsg As New THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objsys As New THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS
    Dim objBnkSysGen As New THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN
    Dim objTHEMEPROCBSGEN As New THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN
    Dim objtheysdll As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
    Dim objdraft As New THEMEPROCBSFRW.FRW.TTDraft.DAL_Draft
    Dim objuna As New THEMEPROCBSFRW.FRW.TTUnAuthorized.TTUnAuthorized


    ''' <summary>
    ''' objDATxn keeps connections and transactions by key. FuncCreateConnection registers a
    ''' connection under a key, and begin, commit, rollback and close must name that same key, so a
    ''' path has to fix its key before touching the database.
    ''' </summary>
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objthedll As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' objconfig and objBConfg both supply connection strings through GetCnStr; objsys does the
    ''' same in the fetch and MC paths.
    ''' </summary>
    Dim objconfig As New THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config
    Dim objBConfg As New THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' objSeqGen produces the values returned by FuncGenDocCode and FuncGenDocCodeChk.
    ''' </summary>
    Dim objSeqGen As New THEMEPROCBSFRW.FRW.TTSeqCreator.DAComCon_SeqCreator

    Private strLang As String
    ''' <summary>
    ''' objTxn is a second data-access object, used by the UI-event path and opened and closed there
    ''' under struniqueid.
    ''' </summary>
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objTdll As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' ObjDalBusnValdn checks account status in the UI-event path. ObjApprptn fetches the amounts
    ''' that the apportionment methods turn into ApprRec rows of ActualApp.
    ''' </summary>
    Dim ObjDalBusnValdn As New clsDALBusnValidation
    Dim ObjApprptn As New THEMEPROCBS.DALAppropriation.clsDALAppropriation
    Dim objBnkSys As New THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS
#End Region

#Region "Get OD Details "

    ''' <summary>
    ''' Returns the dataset that objDAL.FngetOD produces for the account in dsFlds. It reads its
    ''' entry values from colnEntVar, so a parse by another method must already have filled that
    ''' collection.
    ''' </summary>
    Public Function fnGetOD(ByVal dsFlds As DataSet) As DataSet
        Try
            Dim strOprtnID, strPrdID, strBrID, strAccID, strBusnDt As String
            Dim dsODDetls As New DataSet
            Dim StrCrypt(2) As String

            strScrID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evScrId") 'Mandatory
            strUsrID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId") 'Mandatory
            Dim strOprtnTag As String = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag") 'Mandatory
            strMnuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId") 'Mandatory
            Dim strDateTime As String = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime") 'Mandatory
            strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")   'Mandatory (To Return the Error Message to the FrontEnd in User Specific Language)
            Dim strOprBrID As String = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrID") 'Mandatory

            strBusnDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt") 'Mandatory

            ' The key concatenates screen ID, user ID and date-time; for example S1, U7 and a
            ' timestamp T give "S1U7T". Every objDATxn call in this method uses it.
            struniqueid = strScrID & strUsrID & strDateTime 'Mandatory
            strunqid = struniqueid
            strconn = objconfig.GetCnStr 'Mandatory
            objDATxn.FuncCreateConnection(strunqid, strconn) 'Mandatory
            ' The Catch block rolls this transaction back before rethrowing, and the Finally block
            ' closes the connection on both paths.
            objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.TXN_READCOMMITTED)
            ' Only the first row of each table is read. A missing table or row raises an
            ' exception, which rolls back and rethrows.
            strAccID = dsFlds.Tables("ARC_tFileDetl").Rows(0)("AcctID")
            strBrID = dsFlds.Tables("SAM_tBrMst").Rows(0)("BrID")
            strPrdID = dsFlds.Tables("SAM_tProductMst").Rows(0)("PrdId")
            ' The operation ID is looked up from the product first because FngetOD takes it as its
            ' first key.
            strOprtnID = objDAL.FngetOprtnID(strunqid, strPrdID)
            ' strScrMVal is passed as the record key without being recomputed, so it holds
            ' whatever the last call on this instance left.
            dsODDetls = objDAL.FngetOD(strunqid, strOprtnID, strScrMVal, strBrID, strPrdID, strAccID, strBusnDt)
            Return dsODDetls
        Catch ex As Exception
            objDATxn.FuncRollbackTransaction(strunqid)
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

#End Region

#Region "Purpose -FUNCTION TO FETCH "
    ''' <summary>
    ''' Fetches or checks a record according to evOprtnTag and returns two strings: element 0 a
    ''' status code and element 1 the reply XML. N and V validate the key fields, and V also reads
    ''' the stored record. M loads the record for editing and prefers a pending unauthorised copy. U
    ''' returns the unauthorised copy by HDU_PK_ID, H the history record, and G the saved draft.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        ' Function Used to Fetch the Record
        Dim strAcctID, strPrdID, strPKID, strBusnDt, strconn, strdate, strArcdt As String
        Dim dsobj As New DataSet
        Dim dss As New DataSet
        Dim dsout1 As New DataSet
        Dim dsode As New DataSet
        Dim strFnMstrTemp As New THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN
        Dim StrCrypt(2) As String
        ' These local arrays shadow the StrRet, StrLclRet and StrStatus fields. Each has three
        ' slots, and any slot not set before a return reaches the caller as Nothing.
        Dim StrRet(2), StrRet1(2), StrLclRet(2), StrStatus(2) As String

        Try

            ' Parsing fills colnEntVar and the local request dataset dsobj; every later step reads
            ' its values from these two.
            objxmlmsg.FuncGetXMLString(XMLStr, colnEntVar, dsobj, StrErrMsg, _ScrXmlSchema)
            'Getting DsObj Values
            strOPRTN = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag") 'Mandatory

            'Opening the DataBaseConnection
            objDATxn.FuncCreateConnection(strunqid, strconn)
            'Getting the XMl String             
            objxmlmsg.FuncGetXMLString(XMLStr, colnEntVar, dsobj, StrErrMsg, _ScrXmlSchema)


            'Getting Hdu Pk Id
            strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            'Getting the ConnString
            strconn = objsys.GetCnStr() 'Mandatory
            'Getting the values from Various Collections and assigning it to local variables .
            Dim strMnuId As String = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            Dim strUsrId As String = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            Dim strLogDate As String = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            Dim StrBrId As String = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            ' The operating branch comes from the TBLCONTROL row, not from the entry variables,
            ' and is passed to the unauthorised-record calls.
            stropbrid = dsobj.Tables("TBLCONTROL").Rows(0)("OprBrID")
            ' The menu ID serves as the screen ID, so unauthorised records and record status are
            ' looked up by menu ID.
            strScrID = strMnuId
            strdate = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            ' Menu ID, user ID and date-time form the connection key. strunqid gets the same text,
            ' and the Finally block closes the connection under it.
            Dim strUniqueId As String = strMnuId & strUsrId & strdate
            strunqid = strUniqueId

            strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")   'Mandatory (To Return the Error Message to the FrontEnd in User Specific Language)

            'Opening the DataBaseConnection
            objDATxn.FuncCreateConnection(strUniqueId, strconn)
            'Initialising the DL and Cashien Components 
            objAuth.FuncInitComp()
            ' The three key values come from the request rather than the entry variables. They are
            ' passed separately to validation and the data layer, and joined into strScrMVal.
            strBrID = dsobj.Tables("Sam_tBrMst").Rows(0).Item("BrId")
            strPrdID = dsobj.Tables("Sam_tProductmst").Rows(0).Item("PrdID")
            strAcctID = dsobj.Tables("ARC_tFileDetl").Rows(0).Item("AcctID")

            strScrMVal = strBrID & "|" & strPrdID & "|" & strAcctID
            strBusnDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")

            objDATxn.FuncCreateConnection(strunqid, strconn)

            ' The business layer receives schema and captions before validation because it builds
            ' its messages from them.
            objBL.ScrXmlSchema = _ScrXmlSchema
            objBL.ScrXmlCaption = _ScrXmlCaption
            'checking the operator        
            Select Case (strOPRTN)
                ' N only validates. A "0" result returns "0" with the validation message; any
                ' other result returns "-1" with the request echoed back and no record loaded.
                Case "N"
                    ' FnKeyFiledValdtion answers with a code in element 0 and a message in element
                    ' 1; the cases here act on "0", "-1" and "1".
                    StrLclRet = objBL.FnKeyFiledValdtion(strunqid, XMLStr, strBrID, strPrdID, strAcctID)
                    'chking userval
                    If (StrLclRet(0) = "0") Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrLclRet(0) = "0"
                        Return StrLclRet
                    End If

                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrLclRet(0) = "-1"
                    Return StrLclRet



                ' M loads the record for editing. Validation "0" returns "0", and "-1" is turned
                ' into "1" with its message. Only "1" goes on to the fetch; any other code falls
                ' to the final Else, which answers "1".
                Case "M"
                    StrLclRet = objBL.FnKeyFiledValdtion(strunqid, XMLStr, strBrID, strPrdID, strAcctID)
                    'chking userval
                    If (StrLclRet(0) = "0") Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrLclRet(0) = "0"
                        Return StrLclRet
                    End If

                    If (StrLclRet(0) = "-1") Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    If StrLclRet(0) = "1" Then

                        Dim dsDsp As New DataSet
                        ' The unauthorised store is checked first, so a change still awaiting
                        ' approval is shown instead of the stored record. A result of "6" stops
                        ' with message P009. Any other nonzero result means a pending copy was
                        ' found. "0" means there is none, and the stored record is read instead.
                        StrStatus = objuna.FnFetchFrmUnAuth(strunqid, strScrID, strScrMVal, stropbrid)
                        If StrStatus(0) = "6" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strLang, "MSG"), "")
                            StrStatus(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrStatus

                        Else
                            If StrStatus(0) <> "0" Then

                                ' The pending copy arrives wrapped: the first cell of the first
                                ' row holds the screen XML, which is parsed a second time to get
                                ' the record's own tables.
                                dss = objthedll.FnXMLToDS(StrStatus(1))
                                dsobj = objthedll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0))
                                ' When the inner XML has no rows in its first table, the raw
                                ' answer of FnFetchFrmUnAuth is returned as it is.
                                If dsobj.Tables(0).Rows.Count <= 0 Then
                                    Return StrStatus
                                Else
                                    ' Record-status entries are set first. If FnFetchRecStat
                                    ' answers "1", its SendToEdit, LstModBy and LstModDt values
                                    ' are written into the entry variables, so the reply carries
                                    ' them.
                                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strScrID, strScrMVal, colnEntVar, strOPRTN, stropbrid, "N", "N") 'GetRecStat parameter is On/Off.
                                    StrLclRet = objDAL.FnFetchRecStat(strunqid, strBrID, strPrdID, strAcctID)
                                    If StrLclRet(0) = "1" Then
                                        dss = objthedll.FnXMLToDS(StrLclRet(1))
                                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dss.Tables(0).Rows(0).Item("SendToEdit"))
                                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dss.Tables(0).Rows(0).Item("LstModBy"))
                                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dss.Tables(0).Rows(0).Item("LstModDt"))
                                    End If
                                    ' The reply is built from the pending copy and keeps the
                                    ' status code FnFetchFrmUnAuth returned.
                                    StrStatus(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    Return StrStatus
                                End If

                            Else
                                Dim strdatafetch As String()
                                ' With no pending copy, the stored record is read. An element 0 of
                                ' "1" means not found and answers "1" with V017; anything else
                                ' carries the record XML in element 1.
                                strdatafetch = objDAL.Fngetdata(strScrID, strunqid, strScrMVal, strBrID, strPrdID, strAcctID)
                                Dim dsArcField As New DataSet
                                Dim dsOD As New DataSet
                                Dim dsInstEnt As New DataSet
                                Dim dstable As New DataTable
                                Dim dsEFFDT, dsROI As DataSet
                                dsOD.DataSetName = "DETAIL"
                                If strdatafetch(0) <> "1" Then

                                    dsArcField = objthedll.FnXMLToDS(strdatafetch(1))

                                    ' The tables are renamed by position, so the data layer must
                                    ' return at least four tables in the order these names assume;
                                    ' the reply uses these names.
                                    dsArcField.Tables(0).TableName = "SAM_tBrMst"
                                    dsArcField.Tables(1).TableName = "SAM_tProductMst"
                                    dsArcField.Tables(2).TableName = "ARC_tFileDetl"
                                    dsArcField.Tables(3).TableName = "LON_tInstEnt"
                                    ' The request's TBLCONTROL is copied rather than moved because
                                    ' a DataTable can belong to only one DataSet. The copy carries
                                    ' the control fields back to the screen.
                                    dstable = dsobj.Tables("TBLCONTROL").Copy()

                                    dsArcField.Tables.Add(dstable)
                                    dsArcField.Tables("ARC_tFileDetl").Rows(0).Item("ARCDt") = dsArcField.Tables("ARC_tFileDetl").Rows(0).Item("ARCDt")
                                    strArcdt = dsArcField.Tables("ARC_tFileDetl").Rows(0).Item("ARCDt")

                                    ' ARCDt of the fetched record is copied into the control
                                    ' column ARCDate of the reply.
                                    dsArcField.Tables("TBLCONTROL").Rows(0)("ARCDate") = strArcdt


                                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strScrID, strScrMVal, colnEntVar, strOPRTN, stropbrid, "N", "N") 'GetRecStat parameter is On/Off.

                                    StrLclRet = objDAL.FnFetchRecStat(strunqid, strBrID, strPrdID, strAcctID)
                                    dsEFFDT = New DataSet
                                    dsROI = New DataSet
                                    ' The effective date is read first because its first cell is
                                    ' the date FngetROI is asked for. NETROI of the first row is
                                    ' then written as ARCROI into both the request and the reply
                                    ' datasets, so dsobj must itself hold a LON_tInstEnt row.
                                    dsEFFDT = objDAL.FngetEffDat(strScrID, strunqid, strScrMVal, strBrID, strPrdID, strAcctID, strBusnDt)
                                    dsROI = objDAL.FngetROI(strScrID, strunqid, strScrMVal, strBrID, strPrdID, strAcctID, dsEFFDT.Tables(0).Rows(0)(0))
                                    dsobj.Tables("LON_tInstEnt").Rows(0)("ARCROI") = dsROI.Tables(0).Rows(0)("NETROI")
                                    dsArcField.Tables("LON_tInstEnt").Rows(0)("ARCROI") = dsROI.Tables(0).Rows(0)("NETROI")
                                    If StrLclRet(0) = "1" Then
                                        dss = objthedll.FnXMLToDS(StrLclRet(1))

                                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dss.Tables(0).Rows(0).Item("SendToEdit"))
                                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dss.Tables(0).Rows(0).Item("LstModBy"))
                                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dss.Tables(0).Rows(0).Item("LstModDt"))
                                    End If
                                    StrStatus(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsArcField, StrErrMsg)
                                    ' "-1" tells the caller the record was found and that element
                                    ' 1 holds it.
                                    StrStatus(0) = "-1"
                                    Return StrStatus
                                Else
                                    StrStatus(0) = "1"
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                                    StrStatus(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                                    Return StrStatus
                                End If

                            End If
                        End If

                    Else
                        ' Validation codes other than "0", "-1" and "1" land here. The message is
                        ' passed on unchanged with status "1", and the method returns after the
                        ' Select.
                        StrErrMsg = StrLclRet(1)
                        StrStatus(0) = "1"
                        StrStatus(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                    End If


                ' U returns the unauthorised copy named by HDU_PK_ID without validation;
                ' FnGETUnAuth's code becomes element 0.
                Case "U"

                    StrLclRet = objAuth.FnGETUnAuth(strUniqueId, strPKID)
                    dsobj = objthedll.FnXMLToDS(StrLclRet(1))
                    ' The XmlStr column of the first row holds the screen XML, which is parsed
                    ' again before the reply is built.
                    dsobj = objthedll.FnXMLToDS((dsobj.Tables(0).Rows(0).Item("XmlStr")))
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet



                Case "V" ' for checking for validation and Date checking on His Page
                    Dim dsgrtr As New DataSet
                    Dim dslsst As New DataSet
                    Dim dtsld As New DataTable

                    ' V runs the same key validation. "0" returns at once with its message; any
                    ' other code goes on to read the stored record without looking in the
                    ' unauthorised store.
                    StrLclRet = objBL.FnKeyFiledValdtion(strunqid, XMLStr, strBrID, strPrdID, strAcctID)

                    If StrLclRet(0) = "0" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrLclRet(0) = "0"
                        Return StrLclRet
                    End If

                    If StrLclRet(0) = "0" Then
                        StrErrMsg = StrLclRet(1)
                        StrStatus(0) = "0"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Else


                        Dim strdatafetch As String()
                        strdatafetch = objDAL.Fngetdata(strScrID, strunqid, strScrMVal, strBrID, strPrdID, strAcctID)
                        Dim dsArcField As New DataSet
                        Dim dsOD As New DataSet
                        Dim dsInstEnt As New DataSet
                        dsOD.DataSetName = "DETAIL"

                        ' Unlike M, this branch adds no TBLCONTROL copy and no ARCROI, and a
                        ' missing record gives P019 instead of V017.
                        If strdatafetch(0) <> "1" Then
                            dsArcField = objthedll.FnXMLToDS(strdatafetch(1))
                            dsArcField.Tables(0).TableName = "SAM_tBrMst"
                            dsArcField.Tables(1).TableName = "SAM_tProductMst"
                            dsArcField.Tables(2).TableName = "ARC_tFileDetl"
                            dsArcField.Tables(3).TableName = "LON_tInstEnt"

                            objsys.FnReturnRecStatusEnt(strunqid, strLang, strScrID, strScrMVal, colnEntVar, strOPRTN, stropbrid, "N", "N") 'GetRecStat parameter is On/Off.
                            StrLclRet = objDAL.FnFetchRecStat(strunqid, strBrID, strPrdID, strAcctID)

                            If StrLclRet(0) = "1" Then
                                dss = objthedll.FnXMLToDS(StrLclRet(1))

                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dss.Tables(0).Rows(0).Item("SendToEdit"))
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dss.Tables(0).Rows(0).Item("LstModBy"))
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dss.Tables(0).Rows(0).Item("LstModDt"))
                            End If

                            StrStatus(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsArcField, StrErrMsg)

                            StrStatus(0) = "-1"

                        Else
                            StrStatus(0) = "1"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "VALIDATION", objthedll.FNReadResource("P019", strLang, "MSG"), "")
                            StrStatus(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        End If

                        Return StrStatus
                    End If
                    StrErrMsg = StrLclRet(1)
                    StrStatus(0) = "1"
                    StrStatus(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                ' H returns the history record named by HDU_PK_ID after validation. Validation "0"
                ' returns "0"; "-1" returns "1" with V002, whose text carries the DocCode caption
                ' of strTblName.
                Case "H"

                    Dim dtothis As New DataTable
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objBL.FnKeyFiledValdtion(strunqid, XMLStr, strBrID, strPrdID, strAcctID)
                    If StrLclRet(0) = "0" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrLclRet(0) = "0"
                        Return StrLclRet
                    End If
                    If StrLclRet(0) = "-1" Then
                        ' FnReadCaption looks up the caption of DocCode in the screen's caption
                        ' XML, and FnAssgnMsgParam places it into the V002 text.
                        StrMsgParam = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "DocCode")
                        strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                        Dim StrMsgParam1 As String = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", StrMsgParam1, "")
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    'getting the unique id
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    'assigning the return value to str set
                    StrRet1 = objDAL.FnGetHist(strunqid, strPKID)
                    Dim dshisrecords As New DataSet
                    Dim dsdatafetch As New DataSet
                    Dim dsarc As New DataSet
                    dsdatafetch.DataSetName = "DETAIL"
                    ' FnGetHist answers "1" when there is no history, which gives V017. Otherwise
                    ' its XML holds three tables, renamed here in order.
                    If StrRet1(0) <> "1" Then
                        'passing the xml string to the ds 
                        dshisrecords = objthedll.FnXMLToDS(StrRet1(1))
                        dshisrecords.Tables(0).TableName = "SAM_tBrMst"
                        dshisrecords.Tables(1).TableName = "SAM_tProductMst"
                        dshisrecords.Tables(2).TableName = "ARC_tFileDetl"
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strScrID, strScrMVal, colnEntVar, strOPRTN, stropbrid, "N", "N") 'GetRecStat parameter is On/Off.
                        StrLclRet = objDAL.FnFetchRecStat(strunqid, strBrID, strPrdID, strAcctID)
                        If StrLclRet(0) = "1" Then
                            dss = objthedll.FnXMLToDS(StrLclRet(1))
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dss.Tables(0).Rows(0).Item("SendToEdit"))
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dss.Tables(0).Rows(0).Item("LstModBy"))
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dss.Tables(0).Rows(0).Item("LstModDt"))
                        End If
                        StrStatus(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dshisrecords, StrErrMsg)
                        ' Assigning the integer -1 to a String element stores the text "-1", the
                        ' same code the other cases set as a string.
                        StrStatus(0) = -1
                        Return StrStatus

                    Else
                        StrStatus(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                        StrStatus(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrStatus
                    End If


                ' G returns the saved draft named by HDU_PK_ID, with no validation.
                Case "G"
                    Dim dsresg As New DataSet
                    Dim dsdr As New DataSet
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")


                    StrRet = objdraft.FnGetDraft(strunqid, strPKID)
                    dsresg = objthedll.FnXMLToDS(StrRet(1))
                    ' As with the unauthorised copy, the draft result is a wrapper whose first
                    ' cell holds the screen XML.
                    dsdr = objthedll.FnXMLToDS(dsresg.Tables(0).Rows(0).Item(0))
                    ' HDU_PK_ID is written back into the draft so that the following GC or GF save
                    ' can find the draft to delete or update it.
                    dsdr.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    StrStatus(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsdr, StrErrMsg)
                    StrStatus(0) = -1


            End Select
            ' Reached by the cases that do not return on their own, such as G. A tag not listed
            ' returns the untouched local array, whose three slots are Nothing.
            Return StrStatus

        Catch ex As Exception
            Throw
        Finally
            ' The connection is closed under strunqid on both the normal and the exception path.
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
#End Region

#Region "Purpose: Set the  records to Database"

    ''' <summary>
    ''' Saves, approves, rejects or drafts the record according to strmode, the operation tag read
    ''' by FnAssgnEvToStr. NC and GC confirm a new record, MC a modification; A approves a pending
    ''' change and R rejects it; NF stores a new draft and GF updates one. NC, GC and the MC "7"
    ''' stop return their own array; the other cases return the StrRet field.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        Try
            Dim strAcct As String
            Dim dss As DataSet
            Dim strStat, straction, strScrMstr As String

            dss = New DataSet
            strStat = "-1"
            ' StrRet is a field, so element 0 is reset to "-1" at the start of each call; branches
            ' that fail overwrite it.
            StrRet(0) = "-1"
            ' Must run first. It parses the request into dsobj and sets strmode, strscreenxml,
            ' strunqid, strScrMVal, strPKID and the other fields the branches below read.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)  'Mandatory

            'Opening the DataBaseConnection
            objDATxn.FuncCreateConnection(strunqid, strconn)
            'checking the mode  Insert and Update Mode 
            Select Case strmode
                ' NC and GC check the dates first. The transaction starts only after FnValDate
                ' returns "-1", so a failed date check writes nothing.
                Case "NC", "GC"

                    Dim strEntry, strAppr, strBr, strPrd As String
                    strEntry = "N"
                    strAppr = "Y"
                    Dim dsFD As New DataSet
                    Dim dsupdt As New DataSet
                    ' The request dataset is rebuilt from strscreenxml, the XML FnAssgnEvToStr
                    ' made of it, and its key values are read for the marking call.
                    dsFD = objthedll.FnXMLToDS(strscreenxml)

                    strBr = dsFD.Tables("Sam_tBrMst").Rows(0).Item("BrId")
                    strPrd = dsFD.Tables("Sam_tProductmst").Rows(0).Item("PrdID")
                    strAcct = dsFD.Tables("ARC_tFileDetl").Rows(0).Item("AcctID")

                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsFD, StrErrMsg)
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' FnValDate receives the business date and the DecreeDt and ARCDt of the first
                    ' file-detail row. "-1" passes, "0" brings its own message, and any other code
                    ' produces V002 with the DecreeDt caption.
                    StrLclRet = objBL.FnValDate(objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt"), dsFD.Tables("ARC_tFileDetl").Rows(0).Item("DecreeDt"), dsFD.Tables("ARC_tFileDetl").Rows(0).Item("ARCDt"), XMLStr)
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.TXN_READCOMMITTED)
                        TxnFlag = True
                        ' FnChkApprv picks one of two ways to save. "0" marks the record at once
                        ' with approver "Auto", entry flag Y, approval flag N and numeric argument
                        ' 1. Any other answer marks it with entry N, approval Y and 0, and stores
                        ' the request as an unauthorised record.
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID)
                        If StrRet(0) = "0" Then

                            objDAL.ScrXmlSchema = _ScrXmlSchema
                            ' FnAssignToDS adds a new string column, and DataColumnCollection.Add
                            ' raises an exception for a name already present. A request that
                            ' already carries LSTAPPRVDBY or LSTAPPRVDDT therefore fails here.
                            FnAssignToDS(dsFD, "LSTAPPRVDBY", "Auto")
                            FnAssignToDS(dsFD, "LSTAPPRVDDT", strDtTime)
                            strEntry = "Y"
                            strAppr = "N"
                            strScrMstr = objxmlmsg.FuncSetXMLString(colnEntVar, dsFD, StrErrMsg)


                            StrLclRet = objDAL.FnInsertMarking(strunqid, strMnuID, strscreenxml, strDtTime, strUsrID, strEntry, strAppr, 1, AllowOverride, strmode, strLang, strScrMVal, strBr, strPrd, strAcct) ' Inserting the records into status table 


                            ' On "-1" from marking, P020 is appended and strStat is left as it is;
                            ' any other answer sets strStat to "0", so the transaction is rolled
                            ' back.
                            If StrLclRet(0) = "-1" Then

                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objthedll.FNReadResource("P020", strLang, "MSG"), "")
                                StrRet(0) = "-1"
                            Else
                                strStat = "0"
                            End If


                        Else

                            TxnFlag = True
                            objDAL.ScrXmlSchema = _ScrXmlSchema
                            strScrMstr = objxmlmsg.FuncSetXMLString(colnEntVar, dsFD, StrErrMsg)

                            StrLclRet = objDAL.FnInsertMarking(strunqid, strMnuID, strscreenxml, strDtTime, strUsrID, strEntry, strAppr, 0, AllowOverride, strmode, strLang, strScrMVal, strBr, strPrd, strAcct) ' Inserting the records into status table 


                            If StrLclRet(0) = "-1" Then

                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG"), "")
                                StrRet(0) = "-1"
                            Else
                                strStat = "0"
                            End If


                            ' With a parent menu set, the parent's pending record is looked for
                            ' first. If the parent has none ("0"), the parent XML is stored first
                            ' and this screen's record only after that succeeds; a failed parent
                            ' insert forces a rollback. If the parent already has one, only this
                            ' screen's record is stored.
                            If _ParentMnuId <> "" Then

                                StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid)
                                If StrLclRet(0) = "0" Then

                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, _ParentXML)
                                    If StrLclRet(0) = "-1" Then

                                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                        If StrLclRet(0) <> "-1" Then
                                            strStat = "0"
                                        End If

                                    Else

                                        strStat = "0"
                                    End If


                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                    If StrLclRet(0) <> "-1" Then
                                        strStat = "0"
                                    End If
                                End If

                            Else

                                StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                If StrLclRet(0) <> "-1" Then
                                    strStat = "0"
                                End If
                            End If
                        End If

                        'Review Screen Confirmation Mode Is GC
                        'Delete Draft is Done here.
                        If strmode = "GC" Then
                            ' GC starts from a draft, so the draft named by strPKID is deleted in
                            ' the same transaction. A failed delete forces a rollback and appends
                            ' P027.
                            StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                            If StrLclRet(0) <> "-1" Then
                                strStat = "0"
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P027", "validation", objthedll.FNReadResource("P027", strLang, "MSG"), "")
                            End If

                        End If
                        ' strStat starts at "-1" and any failed step sets it to "0". The save
                        ' commits only when no step has failed, and the caller gets that code.
                        If strStat = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            StrRet(0) = "-1"
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            StrRet(0) = "0"
                            TxnFlag = False
                        End If
                        ' The result is copied into StrLclRet because this branch returns
                        ' StrLclRet, not StrRet.
                        StrLclRet(0) = StrRet(0)

                    ElseIf StrLclRet(0) = "0" Then
                        ' A "0" from FnValDate carries its own message, which replaces everything
                        ' in StrErrMsg, and the save answers "1".
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        'Date Validations


                    Else

                        ' Any other code gets V002 built from the DecreeDt caption, again
                        ' answering "1".
                        StrMsgParam = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "DecreeDt")


                        strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                        Dim StrMsgParam1 As String = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", StrMsgParam1, "")
                        StrLclRet(0) = "1"
                    End If


                    ' NC and GC return here with the request dataset and the messages, so the
                    ' shared reply code after the Select does not run for them.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet


                ' MC confirms a modification. The EPNo, EPDt and ARCStatus of the first
                ' file-detail row are checked before any transaction starts.
                Case "MC"

                    Dim strEntry, strAppr, strBr, strPrd As String
                    Dim StrRetMarking(2) As String
                    Dim num As Integer = 0
                    Dim dsUA() As String
                    Dim strMrkXML As String

                    strEntry = "Y"
                    strAppr = "Y"
                    Dim dsFD As New DataSet

                    dsFD = objthedll.FnXMLToDS(strscreenxml)

                    strBr = dsFD.Tables("Sam_tBrMst").Rows(0).Item("BrId")
                    strPrd = dsFD.Tables("Sam_tProductmst").Rows(0).Item("PrdID")
                    strAcct = dsFD.Tables("ARC_tFileDetl").Rows(0).Item("AcctID")

                    Dim strEPFNo, strEPdt, strEPFStatus As String
                    strEPFNo = dsFD.Tables("ARC_tFileDetl").Rows(0).Item("EPNo")
                    strEPdt = dsFD.Tables("ARC_tFileDetl").Rows(0).Item("EPDt")
                    strEPFStatus = dsFD.Tables("ARC_tFileDetl").Rows(0).Item("ARCStatus")

                    strMrkXML = objxmlmsg.FuncSetXMLString(colnEntVar, dsFD, StrErrMsg)
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' FnEPFValDate answers "7", which returns "0" with its message; "-1", which
                    ' goes on to save; "0", which answers "1" with its message; or any other code,
                    ' which answers "1" with V005.
                    StrRetMarking = objBL.FnEPFValDate(strEPFNo, strEPdt, strEPFStatus, XMLStr)




                    If StrRetMarking(0) = "7" Then
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrRetMarking(1))
                        Return StrLclRet
                    End If
                    If StrRetMarking(0) = "-1" Then
                        'Getting connection
                        strconn = objsys.GetCnStr()
                        objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.TXN_READCOMMITTED)
                        TxnFlag = True
                        ' If FnChkApprv answers "0", LSTMODBY and LSTMODDT are added and the
                        ' record is marked directly. Otherwise, with no pending copy the marking
                        ' is written and a new unauthorised record is added. When a pending copy
                        ' exists, that copy is updated instead and no marking is written.
                        StrRetMarking = objuna.FnChkApprv(strunqid, strMnuID)
                        strMrkXML = objthedll.FnDSToXML(dsFD)
                        If StrRetMarking(0) = "0" Then
                            FnAssignToDS(dsFD, "LSTMODBY", strUsrID)
                            FnAssignToDS(dsFD, "LSTMODDT", strDtTime)
                            ' The record is serialised again after the audit columns are added, so
                            ' the direct marking includes them; the queued path marks the version
                            ' without them.
                            strMrkXML = objthedll.FnDSToXML(dsFD)

                            StrLclRet = objDAL.FnInsertMarking(strunqid, strMnuID, strMrkXML, strDtTime, strUsrID, strEntry, strAppr, 0, AllowOverride, strmode, strLang, strScrMVal, strBr, strPrd, strAcct)
                            If StrLclRet(0) <> "-1" Then
                                strStat = "0"
                            End If
                        Else
                            dsUA = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                            If dsUA(0) = "0" Then

                                'marking record
                                StrLclRet = objDAL.FnInsertMarking(strunqid, strMnuID, strMrkXML, strDtTime, strUsrID, strEntry, strAppr, 0, AllowOverride, strmode, strLang, strScrMVal, strBr, strPrd, strAcct)
                                If StrLclRet(0) <> "-1" Then
                                    strStat = "0"
                                End If

                                'Unauthorised Record
                                StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                If StrLclRet(0) <> "-1" Then
                                    strStat = "0"
                                End If

                            Else
                                StrLclRet = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                                If StrLclRet(0) <> "-1" Then
                                    strStat = "0"
                                End If
                            End If
                        End If
                        ' A commit appends P001; a rollback answers "0".
                        If strStat = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strLang, "MSG"), "")
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                        End If
                        StrLclRet(1) = StrErrMsg
                    ElseIf StrRetMarking(0) = "0" Then
                        'Date validations
                        StrErrMsg = StrRetMarking(1)
                        StrRet(0) = "1"
                    Else
                        ' V005 takes two captions, DecreeDt and ARCDt, joined by "|", which
                        ' FnAssgnMsgParam places into the message text.
                        StrMsgParamD = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "DecreeDt")
                        StrMsgParamA = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "ARCDt")
                        strerrmsg1 = objthedll.FNReadResource("V005", strLang, "MSG")
                        Dim StrMsgParam2 As String = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParamD & "|" & StrMsgParamA, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V005", "VALIDATION", StrMsgParam2, "")
                        StrRet(0) = "1"
                    End If


                ' A approves the pending change of this record. The transaction starts before
                ' FnApprove, so the approval, the marking and the removal of the pending copy
                ' commit or roll back together.
                Case "A"

                    Dim str1 As String
                    Dim Numval As Integer
                    Dim strDraftMode As String
                    Dim strEntry, strAppr, strBr, strPrd, strBusnDt As String
                    Dim StrApprRet() As String
                    strEntry = "N"
                    Numval = 1
                    strAppr = "Y"
                    strDraftMode = "N"
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.TXN_READCOMMITTED)
                    TxnFlag = True
                    StrApprRet = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)

                    ' FnApprove's code picks the outcome. "1" returns the approved record; "2",
                    ' "3", "4" and "5" only choose a message code, and "2" is also treated as
                    ' success.
                    If StrApprRet(0) = "1" Then
                        dsom = objthedll.FnXMLToDS(StrApprRet(1))

                        ' The first cell of the result holds the record XML. The remaining columns
                        ' of that row, from index 1 on, are added to the record's first table as
                        ' string columns so they go into the marking with it.
                        ds1 = objthedll.FnXMLToDS(dsom.Tables(0).Rows(0).Item(0))
                        ds = ds1.Copy

                        For indx As Integer = 1 To dsom.Tables(0).Columns.Count - 1
                            FnAssignToDS(ds, dsom.Tables(0).Columns(indx).ToString(), dsom.Tables(0).Rows(0)(indx))
                        Next

                        objDAL.ScrXmlSchema = _ScrXmlSchema
                        ' The record goes through XML and back so that the added columns are part
                        ' of str1, the text that is marked.
                        str1 = objthedll.FnDSToXML(ds)
                        ds = objthedll.FnXMLToDS(str1)

                        strBr = ds.Tables("Sam_tBrMst").Rows(0).Item("BrId")
                        strPrd = ds.Tables("Sam_tProductmst").Rows(0).Item("PrdID")
                        strAcct = ds.Tables("ARC_tFileDetl").Rows(0).Item("AcctID")
                        strBusnDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
                        StrLclRet = objDAL.FnInsertMarking(strunqid, strMnuID, str1, strDtTime, strUsrID, strAppr, strDraftMode, Numval, AllowOverride, strmode, strLang, strScrMVal, strBr, strPrd, strAcct)

                        ' The pending copy is deleted only after marking succeeds; P003 reports
                        ' that both steps worked and E014 that one of them failed.
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        End If

                        If StrLclRet(0) = "-1" Then
                            straction = "P003"
                        Else
                            straction = "E014"
                        End If

                    ElseIf StrApprRet(0) = "2" Then
                        straction = "P014"
                        StrLclRet(0) = "-1"
                    ElseIf StrApprRet(0) = "3" Then
                        straction = "P007"
                    ElseIf StrApprRet(0) = "4" Then

                        straction = "V040"
                    ElseIf StrApprRet(0) = "5" Then
                        straction = "P008"
                    End If
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "0"
                    End If
                    ' The chosen message code is looked up in the user's language and appended as
                    ' a PROCESS message.
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, straction, "PROCESS", objthedll.FNReadResource(straction, strLang, "MSG"), "")
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)


                ' NF stores the request as a new draft under strScrMVal. A "-1" answer from
                ' FnInsertDraft appends P005 and commits; anything else appends P026 and rolls
                ' back.
                Case "NF"


                    Dim dsDraftInsert As New DataSet
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.TXN_READCOMMITTED)
                    TxnFlag = True
                    StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsDraftInsert, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P026", "validation", objthedll.FNReadResource("P026", strLang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsDraftInsert, StrErrMsg)

                    End If
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
                ' GF updates the draft named by HDU_PK_ID with the current screen XML; its codes
                ' and messages follow NF.
                Case "GF"


                    ds = New DataSet
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.TXN_READCOMMITTED)
                    TxnFlag = True

                    StrRet = objdraft.FnUpdateDraft(strunqid, strPKID, strdispfld, strscreenxml, strUsrID, strDtTime)

                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P026", "validation", objthedll.FNReadResource("P026", strLang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                    End If
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
                ' R rejects the pending change. The pending copy is removed first, and the marking
                ' is written only if that succeeded, both inside one transaction. Success appends
                ' P004; failure appends E001, rolls back and answers "0".
                Case "R"
                    Dim strEntry, strAppr, strBr, strPrd As String
                    strEntry = "N"
                    strAppr = "Y"
                    Dim numval As Integer = 0

                    ds = objthedll.FnXMLToDS(strscreenxml)

                    strBr = ds.Tables("Sam_tBrMst").Rows(0).Item("BrId")
                    strPrd = ds.Tables("Sam_tProductmst").Rows(0).Item("PrdID")
                    strAcct = ds.Tables("ARC_tFileDetl").Rows(0).Item("AcctID")

                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.TXN_READCOMMITTED)
                    TxnFlag = True
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid) ' delete From UnAuth

                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objDAL.FnInsertMarking(strunqid, strMnuID, strscreenxml, strDtTime, strUsrID, strEntry, strAppr, 0, AllowOverride, strmode, strLang, strScrMVal, strBr, strPrd, strAcct) 'Records get inserted into ApproveRecord and the status is set to 2(Reject)

                    End If

                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strLang, "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                    End If
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrLclRet(0) = "-1"
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "0"
                    End If
            End Select
            ' Every case except NC, GC and the MC "7" stop reaches this point. The reply XML is
            ' built from the request dataset dsobj with the accumulated messages.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            ' The returned array is the StrRet field itself, so the caller holds an array that the
            ' next call on this instance writes into.
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' This is also reached after an exception, which the Catch block rethrows. An open
            ' transaction is rolled back, and the connection keyed by strunqid is closed on
            ' every path.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
#End Region

#Region "Purpose:Delete the records from Database(LOGICALDELETE)"

    ''' <summary>
    ''' Logically deletes the record for tag D. It validates the key fields, removes the record's
    ''' pending unauthorised records, then writes a marking with entry N and approval R, all in one
    ''' transaction. The reply is built from the request dataset with the messages, and element 0 is
    ''' "-1" on success.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal AllowOverride As Boolean = False)
        Try
            Dim strEntry, strAppr As String
            Dim strBr, strPrd, strAcct As String
            Dim StrRet(2) As String
            Dim XMLStr As String

            ' Sets strscreenxml, strmode and the other fields read below; the entry variables are
            ' then read again directly.
            FnAssgnEvToStr(strXML, colnEntVar, dsobj)  'Mandatory

            ' A second parse fills dsom, the dataset the reply is built from.
            Call objxmlmsg.FuncGetXMLString(strXML, colnEntVar, dsom, StrErrMsg, _ScrXmlSchema)
            'Getting the values from Various Collections and assigning it to local variables .
            strScrID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evScrId") 'Mandatory
            strUsrID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId") 'Mandatory
            Dim strOprtnTag As String = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag") 'Mandatory
            strMnuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId") 'Mandatory
            Dim strDateTime As String = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime") 'Mandatory

            strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")   'Mandatory (To Return the Error Message to the FrontEnd in User Specific Language)

            Dim strOprBrID As String = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrID") 'Mandatory

            ' The key values come from strscreenxml, the request as FnAssgnEvToStr serialised it.
            ds = objthedll.FnXMLToDS(strscreenxml)

            strBr = ds.Tables("Sam_tBrMst").Rows(0).Item("BrId")
            strPrd = ds.Tables("Sam_tProductmst").Rows(0).Item("PrdID")
            strAcct = ds.Tables("ARC_tFileDetl").Rows(0).Item("AcctID")


            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            objBL.ScrXmlSchema = _ScrXmlSchema
            objBL.ScrXmlCaption = _ScrXmlCaption


            ' The key here is user, menu and date-time. The connection, the transaction and the
            ' final close all use this new value.
            strunqid = strUsrID & strMnuID & strDateTime
            strconn = objconfig.GetCnStr()
            objDATxn.FuncCreateConnection(strunqid, strconn)
            objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.TXN_READCOMMITTED)
            Dim strScrVal As String
            ' strScrMVal is rebuilt from ds, giving the same BrID|PrdID|AcctID text that
            ' FnAssgnEvToStr set.
            strScrMVal = strBr & "|" & strPrd & "|" & strAcct
            strScrVal = strScrMVal
            Select Case strOprtnTag
                Case "D"
                    strEntry = "N"
                    strAppr = "R"
                    ' Only a validation answer of "1" lets the delete go ahead; other answers
                    ' append V099.
                    StrRet = objBL.FnKeyFiledValdtion(strunqid, XMLStr, strBr, strPrd, strAcct)
                    If StrRet(0) = "1" Then
                        'to delete the unauthorised record

                        StrRet = objuna.FnDelUnAuthRecs(strunqid, strMnuID, strScrMVal, strLang)
                        If StrRet(0) = "-1" Then

                            StrRet = objDAL.FnInsertMarking(strunqid, strMnuID, strscreenxml, strDtTime, strUsrID, strEntry, strAppr, 0, AllowOverride, strmode, strLang, strScrMVal, strBr, strPrd, strAcct)
                            If StrRet(0) = "-1" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strLang, "MSG"), "")
                                StrRet(1) = StrErrMsg
                            Else
                                ' A failed marking replaces the accumulated messages with the one
                                ' it returned and answers "0".
                                StrErrMsg = StrRet(1)
                                StrRet(0) = "0"

                            End If
                        End If

                    ElseIf StrRet(0) = "1" Then
                        'to delete the unauthorised record

                        StrRet = objuna.FnDelUnAuthRecs(strunqid, strMnuID, strScrMVal, strLang)
                        If StrRet(0) = "-1" Then

                            StrRet = objDAL.FnInsertMarking(strunqid, strMnuID, strscreenxml, strDtTime, strUsrID, strEntry, strAppr, 1, AllowOverride, strmode, strLang, strScrMVal, strBr, strPrd, strAcct)
                            If StrRet(0) = "-1" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strLang, "MSG"), "")
                            Else
                                StrErrMsg = StrRet(1)
                                StrRet(0) = "0"
                            End If
                        End If
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objthedll.FNReadResource("V099", strLang, "MSG"), "")
                    End If


                    ' The transaction commits only when the last step answered "-1".
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                    End If
            End Select
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsom, StrErrMsg)
            Return StrRet
        Catch ex As Exception

            ' An exception rolls back before rethrowing; the Finally block closes the connection
            ' either way.
            objDATxn.FuncRollbackTransaction(strunqid)
            Throw

        Finally

            objDATxn.FuncCloseConnection(strunqid)

        End Try
    End Function

#End Region

#Region "Purpose :Adding a String column with its value to the first table of the Dataset "

    ''' <summary>
    ''' Adds a string column named ItmName to the first table and sets it in the first row. The
    ''' table must already have a row and must not already have a column of that name, or an
    ''' exception is raised. Callers may pass non-string values, which Visual Basic converts to
    ''' String on the call.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function



#End Region


#Region "Properties"
    ''' <summary>
    ''' Read when the fetch, save, delete and init paths parse XML, and copied into objBL and
    ''' objDAL, so it must be set before those calls.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property

    ''' <summary>
    ''' Copied into objBL before validation, and read by FnReadCaption and FnGetMsg to name fields
    ''' in messages.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property

    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property

    ''' <summary>
    ''' A non-empty value makes a new-record confirmation that goes to the unauthorised store also
    ''' queue ParentXML under this parent menu ID.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property

    ''' <summary>
    ''' The XML stored as the parent's unauthorised record, sent as it is.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property
#End Region

#Region "purpose: to assign the values to strings "
    ''' <summary>
    ''' Parses the request and fills the per-request fields that the save and delete paths use. DS
    ''' is replaced by a new dataset, so the caller's variable ends up pointing at the parsed
    ''' request. The collection that gets filled is the colnEntVar field.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            Dim strBr, strPrd, strAcct As String
            DS = New DataSet
            Dim dsusrdef As New DataSet
            ' The first parse fills colnEntVar and DS. The second fills dsusrdef, whose first
            ' table holds the entry variables as columns of one row, which the assignments below
            ' read by name.
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, dsusrdef, DS, StrErrMsg)
            strScrID = dsusrdef.Tables(0).Rows(0)!evScrId
            strUsrID = dsusrdef.Tables(0).Rows(0)!evUsrId
            ' evOprtnTag becomes strmode, the value FnSetToDB branches on.
            strmode = dsusrdef.Tables(0).Rows(0)!evOprtnTag
            strMnuID = dsusrdef.Tables(0).Rows(0)!evMnuId

            strLang = dsusrdef.Tables(0).Rows(0)!evUsrBrwLang   'Mandatory (To Return the Error Message to the FrontEnd in User Specific Language)
            strDtTime = dsusrdef.Tables(0).Rows(0)!evDateTime
            stropbrid = dsusrdef.Tables(0).Rows(0)!evBrId
            strTblName = DS.Tables(0).TableName
            ' Connection key of the save path: user, screen and date-time; for example U7, S1 and
            ' T give "U7S1T".
            strunqid = strUsrID & strScrID & strDtTime
            strconn = objconfig.GetCnStr()
            strBr = DS.Tables("Sam_tBrMst").Rows(0).Item("BrId")
            strPrd = DS.Tables("Sam_tProductmst").Rows(0).Item("PrdID")
            strAcct = DS.Tables("ARC_tFileDetl").Rows(0).Item("AcctID")
            strScrMVal = strBr & "|" & strPrd & "|" & strAcct


            ' strKyFlds holds the same three-part key text and becomes strdispfld, which is passed
            ' with unauthorised and draft records.
            strKyFlds = DS.Tables("Sam_tBrMst").Rows(0).Item("BrId") + "|" + DS.Tables("Sam_tProductmst").Rows(0).Item("PrdID") + "|" + DS.Tables("ARC_tFileDetl").Rows(0).Item("AcctID")
            strdispfld = strKyFlds

            ' strscreenxml is the request serialised after parsing; this is the form stored in
            ' markings, unauthorised records and drafts.
            strscreenxml = objthedll.FnDSToXML(DS)

            ' The request must carry TBLCONTROLDEF with HDU_PK_ID; GC and GF locate the draft by
            ' this value.
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

        Catch ex As Exception
            Throw
        End Try


    End Function

#End Region


    ''' <summary>
    ''' Asks the sequence generator for the next value for strpurpose on the caller's connection key
    ''' and returns the Value of its first row. When the result has no tables or no rows, no Return
    ''' runs and the function yields Nothing.
    ''' </summary>
    Public Function FuncGenDocCode(ByVal strunqid As String, ByVal strpurpose As String) As String
        Dim dsout2, dsSeq As DataSet
        Try
            dsout2 = New DataSet
            dsSeq = New DataSet
            With objSeqGen
                dsSeq = objthedll.FnXMLToDS(.GetNextValue(strunqid, strpurpose, ""))
                If dsSeq.Tables.Count > 0 AndAlso dsSeq.Tables(0).Rows.Count > 0 Then
                    Return dsSeq.Tables(0).Rows(0).Item("Value")
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Offers strCurVal to the sequence generator through SetNextValue. If the Changed column of
    ''' the first row is anything but "0", the generator's Value replaces the offered one; otherwise
    ''' strCurVal comes back as given, for example "D0005" stays "D0005". Unlike FuncGenDocCode, a
    ''' result without rows raises an exception.
    ''' </summary>
    Public Function FuncGenDocCodeChk(ByVal strunqid As String, ByVal strCurVal As String, ByVal strpurpose As String) As String
        Dim dsout2, dsSeq As DataSet
        Try
            dsout2 = New DataSet
            dsSeq = New DataSet
            With objSeqGen
                dsSeq = objthedll.FnXMLToDS(.SetNextValue(strunqid, strCurVal, strpurpose, "", ""))
                If dsSeq.Tables(0).Rows(0).Item("Changed") <> "0" Then
                    Return dsSeq.Tables(0).Rows(0).Item("Value")
                Else
                    Return strCurVal
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    'INIT
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        'Function used to initialize Screen
        Try
            Dim str(2) As String
            dsom = New DataSet
            objxmlmsg.FuncGetXMLString(XMLStr, colnEntVar, dsom, StrErrMsg, _ScrXmlSchema)
            ' A new screen starts with the user's branch as both operating branch and record
            ' branch, and with the business date in both BusnsDt and BusinessDt. No database is
            ' touched, and the answer is "-1" unless an exception is raised.
            dsom.Tables("TBLCONTROL").Rows(0)("OprBrID") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrID")
            dsom.Tables("Sam_tBrMst").Rows(0)("BrID") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrID")
            dsom.Tables("TBLCONTROL").Rows(0)("BusnsDt") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
            dsom.Tables("TBLCONTROL").Rows(0)("BusinessDt") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
            str(0) = "-1"
            str(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsom, StrErrMsg)
            Return str
        Catch ex As Exception
            Throw
        End Try
    End Function

#Region "Purpose: This function get the values from the business rule and then populate data to XML for List Item Tag"
    ''' <summary>
    ''' Returns the list-item XML for strPurpose. The value collection and the name collection are
    ''' filled in the same order, so the menu ID pairs with p_MnuID and the branch ID with p_BrID;
    ''' adding to one without the other would shift every pair.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strXml As String) As String
        Try
            Dim dsr As New DataSet
            Dim colComp As New Collection
            Dim colout As New Collection
            objxmlmsg.FuncGetXMLString(strXml, colnEntVar, dsr, StrErrMsg, _ScrXmlSchema)
            strUsrID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strMnuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            Dim strDateTime As String = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strunqid = strUsrID & strMnuID & strDateTime
            colComp.Add(objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "EVMNUID"))
            colComp.Add(objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "EVBRID"))
            colout.Add("p_MnuID")
            colout.Add("p_BrID")
            objDALBSy.FuncInitComp()
            dsr = objDALBSy.FnRtnListItem(strunqid, strPurpose, colComp, colout)
            strXml = objthedll.FnDSToXML(dsr)
            Return strXml
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "FUNCTION TO to invoke Business Rule through UIEVENT"
    ''' <summary>
    ''' Handles a control event of the LON_tInstLdgrHdr screen. CtrlID picks the work: TXTAcctID
    ''' validates the account and builds the apportionment, TTNRepayAmt rebuilds it for the entered
    ''' repayment amount, and btnHidden resets task names. Any other control queues a default task
    ''' row. The reply carries dsArcField, the same object as dsLon, so whatever the apportionment
    ''' methods change goes back to the screen.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal CtrlID As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strbrid As String
            Dim StrRet(2) As String
            Dim strValMsg As String
            Dim dsr, dschid, dsArcField, dsidh, dsODvalid, dsode As New DataSet


            ' The first parse fills colnEntVar. FnAsgnXMLToStrVar then parses again, sets TxnSrc
            ' to "M" and replaces dsArcField with the dataset it also stores in dsLon.
            objxmlmsg.FuncGetXMLString(XMLStr, colnEntVar, dsArcField, StrErrMsg, XMLSchema)
            FnAsgnXMLToStrVar(XMLStr, colnEntVar, dsArcField)
            strAcctID = dsArcField.Tables("LON_tInstLdgrHdr").Rows(0)!AcctID
            strbrid = objBnkSysGen.FnRtnEntColValue(colnEntVar, "EVBRID")

            If strmode = "N" Then
                objBnkSysGen.FnChngEntColValues(colnEntVar, "evTaskName", "TskEditKeyFlds")
            End If

            ' The connection is opened under struniqueid, which FnAsgnXMLToStrVar has just built,
            ' and closed before returning or rethrowing.
            strconn = objBConfg.GetCnStr()
            objTxn.FuncCreateConnection(struniqueid, strconn)

            ' The account event does its work only when an account has been entered. Otherwise
            ' nothing is queued and element 0 of the reply stays Nothing.
            If (CtrlID = "TXTAcctID") And (strAcctID <> "") Then

                ' The operation type decides which account-status check runs. It is compared in
                ' upper case, so "Disbursement" and "DISBURSEMENT" both select the disbursement
                ' check.
                StrRet = objDAL.FnSelOprtnType(struniqueid, stroprID)
                dschid = objTdll.FnXMLToDS(StrRet(1))
                OprtnType = dschid.Tables(0).Rows(0)("OprtnType")
                If OprtnType.ToUpper = "DISBURSEMENT" Then
                    StrRet = ObjDalBusnValdn.Fn_SAM_sValdnAcctStatus_Disb(struniqueid, dsArcField.Tables("LON_tInstLdgrHdr").Rows(0)("BrID"), dsArcField.Tables("LON_tInstLdgrHdr").Rows(0)("PrdID"), dsArcField.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID"), strMnuID, strbrid)
                Else
                    StrRet = ObjDalBusnValdn.Fn_SAM_sValdnAcctStatus(struniqueid, dsArcField.Tables("LON_tInstLdgrHdr").Rows(0)("BrID"), dsArcField.Tables("LON_tInstLdgrHdr").Rows(0)("PrdID"), dsArcField.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID"), strMnuID, strbrid)
                End If

                ' Any code other than "0" means the account passed; "0" goes to the branch that
                ' lists each error row.
                If StrRet(0) <> "0" Then
                    Dim dscustid As New DataSet
                    Dim StrRetVal(2) As String
                    Dim strCusID, strLnBrID, strprdID As String
                    strCusID = dsArcField.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID")
                    strLnBrID = dsArcField.Tables("LON_tInstLdgrHdr").Rows(0)("BrID")
                    strprdID = dsArcField.Tables("LON_tInstLdgrHdr").Rows(0)("PrdID")
                    ' Except on LS85, the customer ID is looked up. "-1" with at least one table
                    ' sets CusID from the first row, "-1" with no tables clears it, and other
                    ' codes leave it unchanged.
                    If strScrID <> "LS85" Then
                        StrRetVal = objDAL.FnGetCusID(struniqueid, strLnBrID, strprdID, strCusID)
                        If StrRetVal(0) = "-1" Then
                            dscustid = objTdll.FnXMLToDS(StrRetVal(1))
                            If dscustid.Tables.Count > 0 Then
                                dsArcField.Tables("TBLCONTROL").Rows(0).Item("CusID") = dscustid.Tables(0).Rows(0)("CusID")
                            Else
                                dsArcField.Tables("TBLCONTROL").Rows(0).Item("CusID") = ""
                            End If
                        End If
                    End If
                    ' FnFetchAppropDet answers "-1" or a message code. A code is appended as a
                    ' validation message, the account field is queued with clear flag Y and focus
                    ' on itself, and StrRet(0) becomes "0", which skips the screen-specific steps
                    ' below.
                    StrRet(0) = FnFetchAppropDet()
                    If StrRet(0) <> "-1" Then

                        FnTaskGroup(dsArcField, "TXTAcctID", , , , , "Y", "TXTAcctID")
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, StrRet(0), "VALIDATION", objTdll.FNReadResource(StrRet(0), strLang, "MSG"), "")
                        StrRet(0) = "0"
                    Else
                        FnTaskGroup(dsArcField, "TXTAcctID", , , , , , "TXTAcctID")
                    End If

                    ' The screen-specific steps run only when the apportionment succeeded.
                    If strScrID = "LS25" Or strScrID = "LS85" Then
                        If StrRet(0) <> "0" Then
                            ' For closures, the repayment amount is queued as a new task row with
                            ' row-hide flag Y. TskGrpPurp becomes "1", so a later TTNRepayAmt
                            ' event does not queue its own task row.
                            If OprtnType.ToUpper = "CLOSURE" Then
                                objBnkSysGen.FnChngEntColValues(colnEntVar, "evTaskName", "TskEditKeyFlds")
                                FnTaskGroup(dsArcField, "TTNRepayAmt", "N", "N", "N", "Y", "N", "", True)
                                dsArcField.Tables("TBLCONTROL").Rows(0)("TskGrpPurp") = "1"
                            Else
                                ' Otherwise the interest check decides. DmdFrq "N" hides the
                                ' repayment amount row in the same way, any other value sets
                                ' TskGrpPurp "0", and a "0" answer from the check changes nothing.
                                StrRet = objDAL.Fn_LON_sChkIntrst(struniqueid, dsArcField.Tables("LON_tInstLdgrHdr").Rows(0)("BrID"), dsArcField.Tables("LON_tInstLdgrHdr").Rows(0)("PrdID"), dsArcField.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID"), strBusnDt)
                                If StrRet(0) <> "0" Then
                                    dsode = objTdll.FnXMLToDS(StrRet(1))
                                    If dsode.Tables(0).Rows(0)("DmdFrq") = "N" Then
                                        objBnkSysGen.FnChngEntColValues(colnEntVar, "evTaskName", "TskEditKeyFlds")
                                        FnTaskGroup(dsArcField, "TTNRepayAmt", "N", "N", "N", "Y", "N", "", True)
                                    Else
                                        dsArcField.Tables("TBLCONTROL").Rows(0)("TskGrpPurp") = "0"
                                    End If
                                End If

                            End If
                        End If

                    ElseIf strScrID = "LS12" Then
                        If StrRet(0) <> "0" Then

                            If dsArcField.Tables.Contains("LON_tInstEnt") Then
                                ' LS12 copies ExpiryDt from Fn_LON_sSelExpDt when the request has
                                ' LON_tInstEnt and the lookup answers "-1".
                                StrRet = objDAL.Fn_LON_sSelExpDt(struniqueid, dsArcField.Tables("LON_tInstLdgrHdr").Rows(0)("BrID"), dsArcField.Tables("LON_tInstLdgrHdr").Rows(0)("PrdID"), dsArcField.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID"))
                                If StrRet(0) = "-1" Then
                                    dsidh = objTdll.FnXMLToDS(StrRet(1))
                                    dsArcField.Tables("LON_tInstEnt").Rows(0).Item("ExpiryDt") = dsidh.Tables(0).Rows(0)("ExpiryDt")
                                End If
                            End If

                        End If

                    ElseIf strScrID = "LS42" Or strScrID = "LS90" Then
                        If StrRet(0) <> "0" Then
                            ' LS42 and LS90 copy LnAmt and ExpiryDt from the interest check.
                            ' DmdFrq "N" sets IsRepayDt "N" and three task names; any other value
                            ' sets IsRepayDt "Y" and two names. StrRet(0) is then forced to "-1"
                            ' whatever the check answered.
                            StrRet = objDAL.Fn_LON_sChkIntrst(struniqueid, dsArcField.Tables("LON_tInstLdgrHdr").Rows(0)("BrID"), dsArcField.Tables("LON_tInstLdgrHdr").Rows(0)("PrdID"), dsArcField.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID"), strBusnDt)
                            If StrRet(0) <> "0" Then
                                dsode = objTdll.FnXMLToDS(StrRet(1))
                                If dsode.Tables(0).Rows(0)("DmdFrq") = "N" Then
                                    dsArcField.Tables("LON_tInstEnt").Rows(0)("LnAmt") = dsode.Tables(0).Rows(0)("LnAmt")
                                    dsArcField.Tables("LON_tInstEnt").Rows(0).Item("ExpiryDt") = dsode.Tables(0).Rows(0)("ExpiryDt")
                                    objBnkSysGen.FnChngEntColValues(colnEntVar, "evTaskName", "TskDmdStrt|TskDmdStrtMnth|TskEditKeyFlds")
                                    dsArcField.Tables("TBLCONTROL").Rows(0)("IsRepayDt") = "N"
                                Else
                                    dsArcField.Tables("LON_tInstEnt").Rows(0)("LnAmt") = dsode.Tables(0).Rows(0)("LnAmt")
                                    dsArcField.Tables("LON_tInstEnt").Rows(0).Item("ExpiryDt") = dsode.Tables(0).Rows(0)("ExpiryDt")
                                    dsArcField.Tables("TBLCONTROL").Rows(0)("IsRepayDt") = "Y"
                                    objBnkSysGen.FnChngEntColValues(colnEntVar, "evTaskName", "TskDmdStrtMnth|TskEditKeyFlds")
                                End If
                            End If
                            StrRet(0) = "-1"
                        End If
                    End If
                Else
                    ' The account check failed. Its element 1 holds one row per error with
                    ' ERRORNO, CTRL and VALUE, and each row becomes a message built from the error
                    ' number and the control's caption, followed by a space and VALUE.
                    StrRet(0) = "0"
                    If strScrID = "LS42" Or strScrID = "LS90" Then
                        objBnkSysGen.FnChngEntColValues(colnEntVar, "evTaskName", "TskDmdStrt|TskDmdStrtMnth|TskEditKeyFlds")
                    End If

                    FnTaskGroup(dsArcField, "TXTAcctID", , , , , "Y", "TXTAcctID")
                    dsODvalid = objTdll.FnXMLToDS(StrRet(1))
                    For indx As Integer = 0 To dsODvalid.Tables(0).Rows.Count - 1
                        strValMsg = objxmlmsg.FnGetMsg(dsODvalid.Tables(0).Rows(indx)("ERRORNO"), strLang, dsODvalid.Tables(0).Rows(indx)("CTRL"), StrtblNm, ScrXmlCaption)
                        strValMsg = strValMsg + " " + dsODvalid.Tables(0).Rows(indx)("VALUE")
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, dsODvalid.Tables(0).Rows(indx)("ERRORNO"), "VALIDATION", strValMsg, "")
                    Next

                End If

            ElseIf (CtrlID = "TTNRepayAmt") Then

                ' The repayment task row is queued only when TskGrpPurp is "0", the value the
                ' account event sets when it did not already queue that row.
                If dsArcField.Tables("TBLCONTROL").Rows(0)("TskGrpPurp") = "0" Then
                    FnTaskGroup(dsArcField, "TTNRepayAmt", , , , , , "TTNRepayAmt")
                End If
                ' The apportionment is rebuilt for the entered repayment amount; its answer is not
                ' checked.
                FnFetchAppropDetColl()

                If strScrID = "LS25" Then
                    FnTaskGroup(dsArcField, "TTBBusnOprtn_TXTOption", , , , , , "TTBBusnOprtn_TXTOption")
                End If
                StrRet(0) = "-1"

            ElseIf CtrlID = "btnHidden" Then


                ' On LS42 the task names follow IsRepayDt and then DmdStarted. IsRepayDt "N" gives
                ' three names; otherwise DmdStarted "Y" gives only TskEditKeyFlds, and any other
                ' value gives two.
                If strScrID = "LS42" Then
                    If dsArcField.Tables("TBLCONTROL").Rows(0)("IsRepayDt") = "N" Then
                        objBnkSysGen.FnChngEntColValues(colnEntVar, "evTaskName", "TskDmdStrt|TskDmdStrtMnth|TskEditKeyFlds")
                    Else
                        If dsArcField.Tables("LON_tInstEnt").Rows(0)("DmdStarted") = "Y" Then
                            objBnkSysGen.FnChngEntColValues(colnEntVar, "evTaskName", "TskEditKeyFlds")
                        Else
                            objBnkSysGen.FnChngEntColValues(colnEntVar, "evTaskName", "TskDmdStrtMnth|TskEditKeyFlds")
                        End If

                    End If

                End If
                FnTaskGroup(dsArcField, "TXTAcctID", , , , , , "TXTAcctID")
                StrRet(0) = "-1"

            Else
                FnTaskGroup(dsArcField, "TXTAcctID", , , , , , "TXTAcctID")
                objBnkSysGen.FnChngEntColValues(colnEntVar, "evTaskName", "TskDmdStrt|TskDmdStrtMnth|TskEditKeyFlds")
                StrRet(0) = "-1"
            End If
            ' The reply is built from dsArcField, which includes the changes made through dsLon.
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsArcField, StrErrMsg)

            ' The connection is closed here and again in the Catch block, since there is no
            ' Finally.
            objTxn.FuncCloseConnection(struniqueid)
            Return StrRet

        Catch ex As Exception
            objTxn.FuncCloseConnection(struniqueid)
            Throw
        End Try
    End Function

#End Region

#Region "purpose: to assign the values to strings "
    ''' <summary>
    ''' Parses the UI-event request, stores the dataset in dsLon, hands it back through DS, and
    ''' fills the UI-event fields. strXML is ByRef, so the caller's XML text is replaced by the
    ''' version with TxnSrc set to "M".
    ''' </summary>
    Private Function FnAsgnXMLToStrVar(ByRef strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Dim DSUsrId As DataSet
        Try
            DS = New DataSet
            DSUsrId = New DataSet

            objxmlmsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, XMLSchema)
            dsLon = DS
            ' TxnSrc is set before the dataset is serialised again, so strXML carries "M" from
            ' here on.
            DS.Tables("TBLCONTROL").Rows(0)("TxnSrc") = "M"
            strXML = objxmlmsg.FuncSetXMLString(Coln, DS, StrErrMsg)
            With objBnkSysGen
                strOprBrID = .FnRtnEntColValue(Coln, "evBrId") 'Mandatory
                strUsrID = .FnRtnEntColValue(Coln, "evUsrId") 'Mandatory
                strOperation = .FnRtnEntColValue(Coln, "evOprtnTag") 'Mandatory
                strMnuID = .FnRtnEntColValue(Coln, "evMnuId") 'Mandatory
                strScrID = .FnRtnEntColValue(Coln, "evScrId") 'Mandatory 
                strLogDt = .FnRtnEntColValue(Coln, "evLogDt")
                strCyID = .FnRtnEntColValue(Coln, "evBrCyId")
                strBusnDt = .FnRtnEntColValue(Coln, "evBusnsDt") 'Mandatory
                strLang = .FnRtnEntColValue(Coln, "evUsrBrwLang")   'Mandatory (To Return the Error Message to the FrontEnd in User Specific Language)
                strLogDate = .FnRtnEntColValue(Coln, "evDateTime") 'Mandatory
            End With


            ' BOXML of TBLCONTROL is kept in strBsnsXML; FnFetchAppropDet reads it again from
            ' dsLon.
            strBsnsXML = DS.Tables("TBLCONTROL").Rows(0)("BOXML")

            strScrKeyVal = "OprID|BrID|PrdID|AcctID|BusnDt"
            ' strScrMVal gets five parts here, in the order strScrKeyVal names them. For example
            ' OprID OP1, branch 01, product LN and account 1234 give "OP1|01|LN|1234|" followed by
            ' the business date.
            strScrMVal = DS.Tables("LON_tInstLdgrHdr").Rows(0)("OprID") + "|" + DS.Tables("LON_tInstLdgrHdr").Rows(0)("BrID") + "|" + DS.Tables("LON_tInstLdgrHdr").Rows(0)("PrdID") + "|" + DS.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID") + "|" + strBusnDt

            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            stroprID = DS.Tables("LON_tInstLdgrHdr").Rows(0)("OprID")
            ' struniqueid is menu, user and evDateTime. FnCallFrmUIEvent opens and closes objTxn's
            ' connection under it, and the apportionment calls pass it on.
            struniqueid = strMnuID & strUsrID & strLogDate
            ' InsGrpID is converted to Integer, so a non-numeric value raises an exception.
            intInsGrp = DS.Tables("LON_tInstLdgrHdr").Rows(0)("InsGrpID")
            StrtblNm = "LON_tInstLdgrHdr"
            strIDHFetch = DS.Tables("TBLCONTROL").Rows(0)("CHKForIDH")
            strAcctID = DS.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID")
            strJVNo = ""
        Catch ex As Exception

            Throw
        End Try

    End Function


    ''' <summary>
    ''' Builds the apportionment (ActualApp) for the account held in dsLon and prunes the
    ''' business-operation XML (BOXML). It returns "-1" when the screen may go on, or a message code
    ''' taken from the amount fetch. It reads and writes the class field dsLon, the screen event's
    ''' dataset that FnAsgnXMLToStrVar sets.
    ''' </summary>
    Private Function FnFetchAppropDet() As String
        Try

            Dim dsODamt, dsODamttxn As New DataSet
            Dim strPendApp, strActApp As String
            Dim dvods As DataView
            Dim StrRet1(2) As String
            Dim dsBRFILE As DataSet
            Dim dsodbsnsxml As New DataSet

            ' Both columns are read up front. PendingApp is written back unchanged on the exits
            ' that store ActualApp.
            strPendApp = dsLon.Tables("TBLCONTROL").Rows(0)("PendingApp")
            strActApp = dsLon.Tables("TBLCONTROL").Rows(0)("ActualApp")
            dsBRFILE = New DataSet
            strBsnsXML = dsLon.Tables("TBLCONTROL").Rows(0)("BOXML")

            'FOR BSNS ENTRIES
            If strBsnsXML <> "" Then
                dsBRFILE = objTdll.FnXMLToDS(strBsnsXML)
                Dim intrrow As Integer = dsBRFILE.Tables(0).Rows.Count - 1
                For indx As Integer = 0 To intrrow
                    ' The For limit is fixed at the start, so the loop stops here once removals
                    ' have shrunk the table.
                    If indx > intrrow Then Exit For
                    If (dsBRFILE.Tables(0).Rows(indx)("BrID") = dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID")) And (dsBRFILE.Tables(0).Rows(indx)("AcctID") <> dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID")) And dsBRFILE.Tables(0).Rows(indx)("Purpose") = "Auto" And indx < intrrow Then

                        If dsBRFILE.Tables(0).Rows(indx)("AcctID") <> dsBRFILE.Tables(0).Rows(indx + 1)("AcctID") Then

                            ' After a removal, the index steps back and the bound shrinks, so the
                            ' row that moved into this place is checked next.
                            dsBRFILE.Tables(0).Rows.Remove(dsBRFILE.Tables(0).Rows(indx))
                            indx = indx - 1
                            intrrow = intrrow - 1

                        End If
                    ElseIf (dsBRFILE.Tables(0).Rows(indx)("BrID") = dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID")) And (dsBRFILE.Tables(0).Rows(indx)("AcctID") <> dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID")) And dsBRFILE.Tables(0).Rows(indx)("Purpose") = "Auto" And indx = intrrow Then
                        dsBRFILE.Tables(0).Rows.Remove(dsBRFILE.Tables(0).Rows(indx))
                    End If
                Next


                ' An emptied table gives an empty BOXML rather than an empty document.
                If (dsBRFILE.Tables(0).Rows.Count = 0) Then
                    strBsnsXML = ""
                Else

                    strBsnsXML = objTdll.FnXMLInAttrFrmt(dsBRFILE)

                End If
            End If
            dsLon.Tables("TBLCONTROL").Rows(0)("BOXML") = strBsnsXML
            stroprID = dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("OprID")

            ' OprtnType and strPrdID come from the operation ID; OprtnType decides the closure
            ' handling below.
            StrRet1 = objDAL.FnSelOprtnType(struniqueid, stroprID)
            dsodbsnsxml = objTdll.FnXMLToDS(StrRet1(1))
            OprtnType = dsodbsnsxml.Tables(0).Rows(0)("OprtnType")
            strPrdID = dsodbsnsxml.Tables(0).Rows(0)("PrdID")


            'FOR APPR ENTRIES

            If strActApp <> "" Then
                dsODamttxn = objTdll.FnXMLToDS(strActApp)
                dvods = New DataView(dsODamttxn.Tables(0))
                ' The filter keeps saved rows of this account, product and branch, with each value
                ' placed between single quotes.
                dvods.Table.DefaultView.RowFilter = "AcctID='" & dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID") & "' and PrdID='" & dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID") & "' and BrID='" & dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID") & "'"

                ' Amounts are fetched and added only when the saved apportionment has no row for
                ' this account yet. Otherwise it is kept as saved, and "-1" is returned.
                If dvods.Table.DefaultView.Count = 0 Then
                    If strScrID = "LS25" Or strScrID = "LS12" Then
                        ' LS25 and LS12 pass the ledger ValueDt as the second date; other screens
                        ' pass the business date twice.
                        dsODamt = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(struniqueid, dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("PrdID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("BrID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("OprID"), strBusnDt, dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("ValueDt"), OprtnType))
                    Else
                        dsODamt = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(struniqueid, dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("PrdID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("BrID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("OprID"), strBusnDt, strBusnDt, OprtnType))
                    End If

                    If strScrID = "LS85" Then
                        ' On LS85 the charges for settlement "BCSH" are appended to dsODamt as
                        ' extra ApprRec rows before it is serialised.
                        Fn_SAM_sFrameChrgs_chl(struniqueid, dsLon, "BCSH", dsODamt)
                    End If

                    If strActApp = "" Then


                        strActApp = strActApp & objTdll.FnXMLInAttrFrmt(dsODamt)
                    Else
                        Dim strtt As String
                        ' The new rows are merged into the saved document: the fresh XML without
                        ' its opening <Apprptn> replaces the saved closing </Apprptn>, so both
                        ' sets of rows sit under one root. Example: "<Apprptn><a/></Apprptn>" and
                        ' "<Apprptn><b/></Apprptn>" give "<Apprptn><a/><b/></Apprptn>".
                        strtt = objTdll.FnXMLInAttrFrmt(dsODamt).Replace("<Apprptn>", "")
                        strActApp = strActApp.Replace("</Apprptn>", strtt)

                    End If

                    ' For closures, any XML from FnBOforXsIntRev is appended inside BOXML's
                    ' NewDataSet, HdrCnt goes down by one and GetGridRowsCnt goes up by one; for
                    ' example 3 and 5 become 2 and 6.
                    If UCase(OprtnType) = "CLOSURE" Then
                        Dim intJvHdrCnt As Integer = dsLon.Tables("TBLCONTROL").Rows(0)("HdrCnt")
                        ' strActApp is passed ByRef and may come back serialised in another form,
                        ' which is then what gets stored.
                        Dim StrJvXml As String = FnBOforXsIntRev(struniqueid, dsLon, strActApp)
                        If StrJvXml <> "" Then
                            If strBsnsXML <> "" Then
                                strBsnsXML = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(strBsnsXML, "NewDataSet")
                            End If
                            strBsnsXML = "<NewDataSet>" & strBsnsXML & THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(StrJvXml, "NewDataSet") & "</NewDataSet>"
                            dsLon.Tables("TBLCONTROL").Rows(0)("BOXML") = strBsnsXML
                            dsLon.Tables("TBLCONTROL").Rows(0)("HdrCnt") = intJvHdrCnt - 1
                            dsLon.Tables("TBLCONTROL").Rows(0)("GetGridRowsCnt") = dsLon.Tables("TBLCONTROL").Rows(0)("GetGridRowsCnt") + 1
                        End If

                    End If

                    ' PendingApp is written back unchanged; only ActualApp carries the new rows.
                    dsLon.Tables("TBLCONTROL").Rows(0)("PendingApp") = strPendApp
                    dsLon.Tables("TBLCONTROL").Rows(0)("ActualApp") = strActApp
                    Return "-1"
                Else
                    Return "-1"
                End If

            Else
                ' With no saved apportionment, the amounts are fetched with the same date choice
                ' as above and become the whole of ActualApp.
                If strScrID = "LS25" Or strScrID = "LS12" Then
                    dsODamt = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(struniqueid, dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("PrdID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("BrID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("OprID"), strBusnDt, dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("ValueDt"), OprtnType))
                Else
                    dsODamt = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(struniqueid, dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("PrdID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("BrID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("OprID"), strBusnDt, strBusnDt, OprtnType))
                End If

                ' With no tables or no rows, both columns keep their values and "-1" is returned.
                If dsODamt.Tables.Count <> 0 Then
                    If dsODamt.Tables(0).Rows.Count <> 0 Then
                        ' A result with a single column is a message. ActualApp and PendingApp are
                        ' cleared, and the first cell is returned as the code, which
                        ' FnCallFrmUIEvent appends as a validation message.
                        If dsODamt.Tables(0).Columns.Count <> 1 Then
                            If strScrID = "LS85" Then
                                Fn_SAM_sFrameChrgs_chl(struniqueid, dsLon, "BCSH", dsODamt)
                            End If
                            ' Charge rows added on LS85 are part of dsODamt, so they are
                            ' serialised here too.
                            strActApp = objTdll.FnXMLInAttrFrmt(dsODamt)

                            If UCase(OprtnType) = "CLOSURE" Then
                                Dim intJvHdrCnt As Integer = dsLon.Tables("TBLCONTROL").Rows(0)("HdrCnt")
                                Dim StrJvXml As String = FnBOforXsIntRev(struniqueid, dsLon, strActApp)
                                If StrJvXml <> "" Then
                                    If strBsnsXML <> "" Then
                                        strBsnsXML = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(strBsnsXML, "NewDataSet")
                                    End If
                                    strBsnsXML = "<NewDataSet>" & strBsnsXML & THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(StrJvXml, "NewDataSet") & "</NewDataSet>"
                                    dsLon.Tables("TBLCONTROL").Rows(0)("BOXML") = strBsnsXML
                                    dsLon.Tables("TBLCONTROL").Rows(0)("HdrCnt") = intJvHdrCnt - 1
                                    dsLon.Tables("TBLCONTROL").Rows(0)("GetGridRowsCnt") = dsLon.Tables("TBLCONTROL").Rows(0)("GetGridRowsCnt") + 1
                                End If

                            End If


                            dsLon.Tables("TBLCONTROL").Rows(0)("PendingApp") = strPendApp
                            dsLon.Tables("TBLCONTROL").Rows(0)("ActualApp") = strActApp
                            Return "-1"
                        Else
                            dsLon.Tables("TBLCONTROL").Rows(0)("PendingApp") = ""
                            dsLon.Tables("TBLCONTROL").Rows(0)("ActualApp") = ""
                            Return dsODamt.Tables(0).Rows(0)(0)

                        End If

                    Else
                        dsLon.Tables("TBLCONTROL").Rows(0)("PendingApp") = strPendApp
                        dsLon.Tables("TBLCONTROL").Rows(0)("ActualApp") = strActApp
                        Return "-1"
                    End If
                Else
                    dsLon.Tables("TBLCONTROL").Rows(0)("PendingApp") = strPendApp
                    dsLon.Tables("TBLCONTROL").Rows(0)("ActualApp") = strActApp
                    Return "-1"
                End If

            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes one control instruction into TBLOMTASK: CtlID, the ENABLE, VISIBLE, READONLY, ROWHIDE
    ''' and CLEARCTL flags, and FOCUSTOCTRL. Without IsNewDataRow the last existing row is
    ''' overwritten, so the table must already have a row; with it, a row is added at the end and
    ''' written. An omitted flag is stored as an empty string.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False) As Object
        Try
            Dim indx1 As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1

            If IsNewDataRow Then
                indx1 = indx1 + 1

                If dsTask.Tables("TBLOMTASK").Rows.Count <= indx1 Then
                    Dim drnewrow As DataRow = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(drnewrow)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(indx1)("CTLID") = CtlID
            ' Comparing a Char with Nothing compares it with the null character, so passing
            ' ChrW(0) has the same effect as omitting the flag.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(indx1)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(indx1)("ENABLE") = ""
            End If

            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(indx1)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(indx1)("VISIBLE") = ""
            End If

            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(indx1)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(indx1)("READONLY") = ""
            End If

            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(indx1)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(indx1)("ROWHIDE") = ""
            End If

            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(indx1)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(indx1)("CLEARCTL") = ""
            End If

            ' Visual Basic treats Nothing and "" as equal in this String comparison, so both an
            ' omitted focus control and an empty one store "".
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(indx1)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(indx1)("FOCUSTOCTRL") = ""
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Rebuilds ActualApp of dsLon after a repayment amount is entered. Fresh amounts for this
    ''' account come from FnGetODAmt_Colln with RepayAmt. The account's earlier rows are taken out
    ''' of the saved apportionment, their OptnAmt values are carried into the fresh rows, and
    ''' PendAmt is recomputed. Returns "-1", or the first cell when nothing was saved and the fresh
    ''' result has one column.
    ''' </summary>
    Private Function FnFetchAppropDetColl() As String
        Try

            Dim dsODamt, dsODamttxn, dsout1 As New DataSet
            Dim strPendApp, strActApp As String
            Dim dvods As DataView
            Dim i, intVal, indx As Integer
            Dim douActApp As Double
            Dim StrRet1(2) As String
            Dim dsodbsnsxml As New DataSet

            ' Both columns are read before any change. PendingApp is written back unchanged on the
            ' exits that store ActualApp.
            strPendApp = dsLon.Tables("TBLCONTROL").Rows(0)("PendingApp")
            strActApp = dsLon.Tables("TBLCONTROL").Rows(0)("ActualApp")

            stroprID = dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("OprID")

            StrRet1 = objDAL.FnSelOprtnType(struniqueid, stroprID)
            dsodbsnsxml = objTdll.FnXMLToDS(StrRet1(1))
            ' OprtnType and strPrdID are read from the operation ID before the amounts are
            ' fetched, since OprtnType is passed to the fetch.
            OprtnType = dsodbsnsxml.Tables(0).Rows(0)("OprtnType")
            strPrdID = dsodbsnsxml.Tables(0).Rows(0)("PrdID")

            ' The amounts are fetched whether or not an apportionment was saved. LS12 and LS25
            ' pass the ledger ValueDt as the second date. Other screens pass the business date
            ' twice.
            If strScrID = "LS12" Or strScrID = "LS25" Then
                dsODamt = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt_Colln(struniqueid, dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("PrdID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("BrID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("OprID"), strBusnDt, dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("ValueDt"), OprtnType, dsLon.Tables("TBLCONTROL").Rows(0)("RepayAmt")))
            Else
                dsODamt = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt_Colln(struniqueid, dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("PrdID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("BrID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("OprID"), strBusnDt, strBusnDt, OprtnType, dsLon.Tables("TBLCONTROL").Rows(0)("RepayAmt")))
            End If

            If strActApp <> "" Then
                dsODamttxn = objTdll.FnXMLToDS(strActApp)
                dvods = New DataView(dsODamttxn.Tables(0))
                dvods.Table.DefaultView.RowFilter = "AcctID='" & dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID") & "' and PrdID='" & dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID") & "' and BrID='" & dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID") & "'"

                ' This runs only when the saved apportionment already holds rows for this account.
                ' Those rows are removed so the amounts fetched above take their place instead of
                ' being added twice. dsout1 keeps the full saved XML so the removed amounts can
                ' still be carried over.
                If dvods.Table.DefaultView.Count > 0 Then
                    intVal = dsODamttxn.Tables(0).Rows.Count - 1
                    For indx = 0 To intVal
                        ' The For limit is fixed at the start, so the loop stops here once
                        ' removals have shrunk the table.
                        If indx > intVal Then Exit For
                        ' Rows of this branch, product and account are removed. After each removal
                        ' the index steps back and the bound shrinks, so the next row is not
                        ' skipped.
                        If (dsODamttxn.Tables(0).Rows(indx)("BrID") = dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID")) And (dsODamttxn.Tables(0).Rows(indx)("PrdID") = dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID")) And (dsODamttxn.Tables(0).Rows(indx)("AcctID") = dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID")) And indx < intVal Then
                            dsODamttxn.Tables(0).Rows.RemoveAt(indx)
                            indx = indx - 1
                            intVal = intVal - 1

                        ElseIf (dsODamttxn.Tables(0).Rows(indx)("BrID") = dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID")) And (dsODamttxn.Tables(0).Rows(indx)("PrdID") = dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID")) And (dsODamttxn.Tables(0).Rows(indx)("AcctID") = dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID")) And indx = intVal Then
                            ' A match in the last place is removed, and the loop ends.
                            dsODamttxn.Tables(0).Rows.RemoveAt(indx)
                            Exit For
                        End If
                    Next

                    ' The remaining rows belong to other accounts and become the new saved text.
                    ' With nothing left, the saved text is emptied, and the fresh rows alone form
                    ' ActualApp.
                    If dsODamttxn.Tables(0).Rows.Count > 0 Then
                        dsout1 = objTdll.FnXMLToDS(strActApp)
                        strActApp = objTdll.FnDSToXML(dsODamttxn)
                    Else
                        dsout1 = objTdll.FnXMLToDS(strActApp)
                        strActApp = ""
                    End If
                End If

                ' On LS85 the charge rows are appended to the fresh amounts before OptnAmt is
                ' carried over.
                If strScrID = "LS85" Then
                    Fn_SAM_sFrameChrgs_chl(struniqueid, dsLon, "BCSH", dsODamt)
                End If

                ' ApprRec rows of the fresh amounts and of the earlier apportionment (dsout1) are
                ' paired by position, not by key, so dsout1 needs a row at every index this loop
                ' reaches. When nothing was saved for this account, dsout1 has no ApprRec and
                ' nothing is carried. When a pair agrees on branch, product, account and operation
                ' type, the amount keyed earlier is carried into the new row. It is used up against
                ' the previous pending amount first and the current pending amount second.
                ' Example: OptnAmt 60, PrevPendingAmt 100 and CurrPendingAmt 80 give
                ' PrevPendingAmt 40, CurrPendingAmt 80 and PendAmt 120.
                For i = 0 To dsODamt.Tables("ApprRec").Rows.Count - 1
                    If dsout1.Tables.Contains("ApprRec") AndAlso ((dsODamt.Tables("ApprRec").Rows(i)("BrID") = dsout1.Tables("ApprRec").Rows(i)("BrID")) And (dsODamt.Tables("ApprRec").Rows(i)("PrdID") = dsout1.Tables("ApprRec").Rows(i)("PrdID")) And (dsODamt.Tables("ApprRec").Rows(i)("AcctID") = dsout1.Tables("ApprRec").Rows(i)("AcctID")) And (dsODamt.Tables("ApprRec").Rows(i)("OptnTypeID") = dsout1.Tables("ApprRec").Rows(i)("OptnTypeID"))) Then
                        ' The earlier OptnAmt, rounded to two places, replaces the fresh row's
                        ' OptnAmt and is the amount that gets used up.
                        douActApp = Math.Round(CDbl(dsout1.Tables("ApprRec").Rows(i)("OptnAmt")), 2)
                        dsODamt.Tables("ApprRec").Rows(i)("OptnAmt") = Math.Round(CDbl(dsout1.Tables("ApprRec").Rows(i)("OptnAmt")), 2)
                        ' When OptnAmt is larger than PrevPendingAmt, PrevPendingAmt becomes 0 and
                        ' the full OptnAmt is then compared with CurrPendingAmt. Example: OptnAmt
                        ' 150, PrevPendingAmt 100 and CurrPendingAmt 200 give 0, 50 and PendAmt
                        ' 50.
                        If douActApp <= Math.Round(CDbl(dsODamt.Tables("ApprRec").Rows(i)("PrevPendingAmt")), 2) Then

                            dsODamt.Tables("ApprRec").Rows(i)("PrevPendingAmt") = Math.Round(CDbl(dsODamt.Tables("ApprRec").Rows(i)("PrevPendingAmt")), 2) - douActApp
                            douActApp = 0
                        Else

                            dsODamt.Tables("ApprRec").Rows(i)("PrevPendingAmt") = 0
                        End If
                        If douActApp <= Math.Round(CDbl(dsODamt.Tables("ApprRec").Rows(i)("CurrPendingAmt")), 2) Then

                            dsODamt.Tables("ApprRec").Rows(i)("CurrPendingAmt") = Math.Round(CDbl(dsODamt.Tables("ApprRec").Rows(i)("CurrPendingAmt")), 2) - douActApp
                            douActApp = 0
                        Else

                            dsODamt.Tables("ApprRec").Rows(i)("CurrPendingAmt") = 0
                        End If

                    End If

                    ' Every row, carried or not, gets PendAmt as the sum of its two pending
                    ' amounts, each rounded to two places; for example 10.004 and 5 give 10 + 5 =
                    ' 15.
                    dsODamt.Tables("ApprRec").Rows(i)("PendAmt") = Math.Round(CDbl(dsODamt.Tables("ApprRec").Rows(i)("PrevPendingAmt")), 2) + Math.Round(CDbl(dsODamt.Tables("ApprRec").Rows(i)("CurrPendingAmt")), 2)
                Next

                ' With no rows of other accounts left, the fresh rows alone become ActualApp.
                If strActApp = "" Then
                    strActApp = strActApp & objTdll.FnXMLInAttrFrmt(dsODamt)
                    dsLon.Tables("TBLCONTROL").Rows(0)("PendingApp") = strPendApp
                    dsLon.Tables("TBLCONTROL").Rows(0)("ActualApp") = strActApp
                    Return "-1"
                Else
                    If dsODamttxn.Tables(0).Rows.Count = 0 Then
                        strActApp = objTdll.FnXMLInAttrFrmt(dsODamt)
                    Else
                        Dim strtt As String
                        strtt = objTdll.FnXMLInAttrFrmt(dsODamt).Replace("<Apprptn>", "")
                        ' The fresh rows are merged before the closing </Apprptn> of the remaining
                        ' saved rows, in the same way as in FnFetchAppropDet.
                        strActApp = strActApp.Replace("</Apprptn>", strtt)
                    End If

                    dsLon.Tables("TBLCONTROL").Rows(0)("PendingApp") = strPendApp
                    dsLon.Tables("TBLCONTROL").Rows(0)("ActualApp") = strActApp
                    Return "-1"
                End If
            Else
                dsODamttxn = objTdll.FnXMLToDS(strActApp)
                ' Nothing was saved, so the parsed apportionment has no table to view.
                If dsODamttxn.Tables.Count <> 0 Then
                    dvods = New DataView(dsODamttxn.Tables(0))
                End If
                ' When the fresh result has no tables or no rows, no branch returns, so the
                ' function yields Nothing and dsLon is left as it was.
                If dsODamt.Tables.Count <> 0 Then
                    If dsODamt.Tables(0).Rows.Count <> 0 Then
                        ' A single-column result is a message: both columns are cleared, and its
                        ' first cell is returned.
                        If dsODamt.Tables(0).Columns.Count <> 1 Then
                            If strScrID = "LS85" Then
                                Fn_SAM_sFrameChrgs_chl(struniqueid, dsLon, "BCSH", dsODamt)
                            End If
                            ' Here dsout1 is still the empty dataset, so each row only has PendAmt
                            ' recomputed from its two pending amounts.
                            For i = 0 To dsODamt.Tables("ApprRec").Rows.Count - 1
                                If dsout1.Tables.Contains("ApprRec") AndAlso ((dsODamt.Tables("ApprRec").Rows(i)("BrID") = dsout1.Tables("ApprRec").Rows(i)("BrID")) And (dsODamt.Tables("ApprRec").Rows(i)("PrdID") = dsout1.Tables("ApprRec").Rows(i)("PrdID")) And (dsODamt.Tables("ApprRec").Rows(i)("AcctID") = dsout1.Tables("ApprRec").Rows(i)("AcctID")) And (dsODamt.Tables("ApprRec").Rows(i)("OptnTypeID") = dsout1.Tables("ApprRec").Rows(i)("OptnTypeID"))) Then
                                    douActApp = Math.Round(CDbl(dsout1.Tables("ApprRec").Rows(i)("OptnAmt")), 2)
                                    dsODamt.Tables("ApprRec").Rows(i)("OptnAmt") = Math.Round(CDbl(dsout1.Tables("ApprRec").Rows(i)("OptnAmt")), 2)
                                    If douActApp <= Math.Round(CDbl(dsODamt.Tables("ApprRec").Rows(i)("PrevPendingAmt")), 2) Then

                                        dsODamt.Tables("ApprRec").Rows(i)("PrevPendingAmt") = Math.Round(CDbl(dsODamt.Tables("ApprRec").Rows(i)("PrevPendingAmt")), 2) - douActApp
                                        douActApp = 0
                                    Else

                                        dsODamt.Tables("ApprRec").Rows(i)("PrevPendingAmt") = 0
                                    End If
                                    If douActApp <= Math.Round(CDbl(dsODamt.Tables("ApprRec").Rows(i)("CurrPendingAmt")), 2) Then

                                        dsODamt.Tables("ApprRec").Rows(i)("CurrPendingAmt") = Math.Round(CDbl(dsODamt.Tables("ApprRec").Rows(i)("CurrPendingAmt")), 2) - douActApp
                                        douActApp = 0
                                    Else

                                        dsODamt.Tables("ApprRec").Rows(i)("CurrPendingAmt") = 0
                                    End If

                                End If

                                dsODamt.Tables("ApprRec").Rows(i)("PendAmt") = Math.Round(CDbl(dsODamt.Tables("ApprRec").Rows(i)("PrevPendingAmt")), 2) + Math.Round(CDbl(dsODamt.Tables("ApprRec").Rows(i)("CurrPendingAmt")), 2)
                            Next
                            strActApp = objTdll.FnXMLInAttrFrmt(dsODamt)

                            dsLon.Tables("TBLCONTROL").Rows(0)("PendingApp") = strPendApp
                            dsLon.Tables("TBLCONTROL").Rows(0)("ActualApp") = strActApp
                            Return "-1"
                        Else
                            dsLon.Tables("TBLCONTROL").Rows(0)("PendingApp") = ""
                            dsLon.Tables("TBLCONTROL").Rows(0)("ActualApp") = ""
                            Return dsODamt.Tables(0).Rows(0)(0)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Appends the account's charges for settlement StrSetlmnt to DsAppr. DsAppr is passed ByVal,
    ''' but a DataSet is a reference, so the ApprRec rows added go into the caller's dataset, which
    ''' the caller then serialises into ActualApp. ActualApp is also written after each charge, and
    ''' the caller's later write replaces that value.
    ''' </summary>
    Private Function Fn_SAM_sFrameChrgs_chl(ByVal StrUnqID As String, ByRef DsLon As DataSet, ByVal StrSetlmnt As String, ByVal DsAppr As DataSet) As String

        Dim DsChrgmst, DsChrgtrnmst As DataSet
        Dim StrChrgInitXml As String

        Dim intChrgInd As Integer

        Try
            DsChrgmst = New DataSet
            DsChrgtrnmst = New DataSet
            ' The lookup uses the menu ID, the operation ID from the last FnAsgnXMLToStrVar or
            ' apportionment call, the key values of the ledger header, and the business date.
            StrChrgInitXml = objBnkSys.Fn_SAM_sGetChrgs(StrUnqID, strMnuID, stroprID, StrSetlmnt, DsLon.Tables("LON_tInstLdgrHdr").Rows(0)("BrID"), DsLon.Tables("LON_tInstLdgrHdr").Rows(0)("PrdID"), DsLon.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID"), strBusnDt)
            ' An empty answer leaves DsChrgmst without tables, so no charge is added.
            If StrChrgInitXml <> "" Then
                DsChrgmst = objTdll.FnXMLToDS(StrChrgInitXml)

            End If
            If DsChrgmst.Tables.Count > 0 Then
                If DsChrgmst.Tables(0).Rows.Count > 0 Then
                    ' One ApprRec is appended per charge row, in the order the lookup returned
                    ' them.
                    For intChrgInd = 0 To DsChrgmst.Tables(0).Rows.Count - 1
                        DsChrgtrnmst = FnAppendAdjChrgs(StrUnqID, DsChrgmst, intChrgInd, DsLon.Tables("LON_tInstLdgrHdr").Rows(0)("PrdID"), DsAppr)
                        DsLon.Tables("TBLCONTROL").Rows(0)("ActualApp") = objTdll.FnDSToXML(DsChrgtrnmst)
                    Next intChrgInd
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Takes the apportionment XML ByRef. When it parses to a first table with rows, the text is
    ''' written back in FnDSToXML form, so the caller's text changes form. Returns the
    ''' attribute-form XML of DsTemp when that dataset has rows, and "" otherwise; callers add to
    ''' BOXML only a non-empty answer.
    ''' </summary>
    Private Function FnBOforXsIntRev(ByVal strUnqID As String, ByVal DsOM As DataSet, ByRef AppropXml As String) As String
        Try
            'Business Operations Handling For Excess Interest Reversal if Any accured After Closure Date
            Dim DsOut, DsXSIntXml, DsTemp As New DataSet
            Dim StrXSIntXml As String = ""
            DsXSIntXml = objTdll.FnXMLToDS(AppropXml)

            If DsXSIntXml.Tables.Count <> 0 Then
                If DsXSIntXml.Tables(0).Rows.Count <> 0 Then
                    AppropXml = objTdll.FnDSToXML(DsXSIntXml)
                End If
            End If
            ' excess interest reversal XML as In Attr Frmt
            If DsTemp.Tables.Count <> 0 Then
                If DsTemp.Tables(0).Rows.Count <> 0 Then
                    StrXSIntXml = objTdll.FnXMLInAttrFrmt(DsTemp)
                End If
            End If

            Return StrXSIntXml

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds charge row intChrg of DsChrg to the apportionment DsAppr as an ApprRec of the account:
    ''' the charge amount is due now and nothing of it is apportioned yet.
    ''' </summary>
    Private Function FnAppendAdjChrgs(ByVal StrUnqID As String, ByVal DsChrg As DataSet, ByVal intChrg As Integer, ByVal StrPrdID As String, ByVal DsAppr As DataSet) As DataSet
        Dim drChrg As DataRow = DsChrg.Tables(0).Rows(intChrg)
        Dim drAppr As DataRow = DsAppr.Tables("ApprRec").NewRow()
        ' Branch and account are copied from the first existing ApprRec, so DsAppr must already
        ' hold at least one such row; the product comes from the argument.
        drAppr("BrID") = DsAppr.Tables("ApprRec").Rows(0)("BrID")
        drAppr("PrdID") = StrPrdID
        drAppr("AcctID") = DsAppr.Tables("ApprRec").Rows(0)("AcctID")
        drAppr("OptnTypeID") = drChrg("OptnTypeID")
        drAppr("GLHeadName") = drChrg("GLHeadName")
        drAppr("OverDueAmt") = drChrg("ChrgAmt")
        ' Example: a ChrgAmt of 250 gives OverDueAmt 250, PrevPendingAmt 0, CurrPendingAmt 250,
        ' PendAmt 250 and OptnAmt 0.
        drAppr("PrevPendingAmt") = "0"
        drAppr("CurrPendingAmt") = drChrg("ChrgAmt")
        drAppr("PendAmt") = drChrg("ChrgAmt")
        drAppr("OptnAmt") = "0"
        DsAppr.Tables("ApprRec").Rows.Add(drAppr)
        ' The same DsAppr is returned one row longer, so the loop in Fn_SAM_sFrameChrgs_chl keeps
        ' adding to one dataset.
        Return DsAppr
    End Function

#End Region


End Class
