' Handles the server side of one account-detail screen. Each public method receives the screen as
' an XML message and unpacks it with clsXMLMessage into the DataSet ds and the session collection
' ColnEntVar. It then acts on the evOprtnTag mode and packs ds, or a fetched DataSet, back into
' XML. Database work runs inside a ReadCommitted transaction that objtxn holds under struniqueid,
' a key built from menu, user and login time. The transaction is committed when the deciding
' result code is "-1" and rolled back otherwise, and the connection is closed in Finally. Saves
' that need approval are kept as pending screen XML in TTUnAuthorized until an A or R call.
' Results return as a string array: element 0 holds the code and element 1 the reply XML.
Imports TTDataAccess.FRW
Imports TTDataAccess.FRW.TTDataAccess
Imports TTDataAccess.FRW.TTDataAccess.DAComCon
Imports THEMEPROCBSFRW.FRW
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.CBS_Config
Imports THEMEPROCBSFRW.FRW.TTUnAuthorized
Imports THEMEPROCBSFRW.FRW.TTDraft


Imports DAL_OTSDetail
Imports BL_OTSDetail

Imports THEMEPROCBS.THEMEPROCBSGEN
Imports THEMEPROCBS.DAL_THEMEPROCBS
Imports System.Data.SqlClient
Imports THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage
Imports THEMEPROCBS.BL_ARC.bll_Arc


''' <summary>
''' Every public method overwrites the shared fields (ds, ColnEntVar, Mode, struniqueid and the
''' rest) from its own request. An instance therefore holds only the latest request's state, and two
''' calls running at once on one instance would share these fields.
''' </summary>
Public Class OM_OTSDetail

#Region "Variable Defination"

    ''' <summary>
    ''' Schema text passed to FuncGetXMLString on every unpack and copied onto objBL and objdal
    ''' before their calls. It is set only through the ScrXmlSchema property, so it must be set
    ''' before any public method runs.
    ''' </summary>
    Private _ScrXmlSchema As String
    ''' <summary>
    ''' Caption text copied onto objBL and read by FnReadCaption to build the V002 message parameter
    ''' in header mode.
    ''' </summary>
    Private _ScrXmlCaption As String

    Private objTHEMEPROCBSGEN As New clsTHEMEPROCBSGEN

    ''Error Handling
    Private strerrmsg As String
    Private strScreen As String
    Private LoginTime As String
    Private strCrtdBy As String
    ''' <summary>
    ''' Key under which objtxn keeps the connection and transaction. It concatenates menu, user and
    ''' login time with no separator, e.g. "MNU1" &amp; "USR9" &amp; "1030" gives "MNU1USR91030".
    ''' Every commit, rollback and close for a request passes this same value.
    ''' </summary>
    Private struniqueid As String

    ''global variable
    Private strCrtdDt As String
    Private Mode As String
    Private strlang As String
    Private strPKID As String
    ''' <summary>
    ''' Record key for the unauthorised and draft stores: branch, product and account joined by "|",
    ''' e.g. "001", "P1" and "42" give "001|P1|42".
    ''' </summary>
    Private strScrMnVal As String
    ''Transaction
    Private strconn As String
    Private tranmode1 As Boolean
    Private tranmode2 As Boolean
    ''' <summary>
    ''' Declared with upper bound 2, so it has three slots; index 0 holds a result code and index 1
    ''' the message or reply XML.
    ''' </summary>
    Private StrLclRet(2) As String
    Private strapprove As String
    Private strMsgID As String
    Private strScrChangXML As String
    Private StrRet(2) As String

    Private StrLRet(2) As String
    Private strscreenxml As String
    Private strPrdID As String
    Private strAcctID As String
    Private strtxnflag As String


    Private StrMsgParam As String

    Private objXMLMsg As New clsXMLMessage
    Private ObjTHEMEPROCBS As New DAL_THEMEPROCBS.clsTHEMEPROCBS
    Private objTDll As New StrManip
    Private objtxn As New DAComCon
    Private objBbkConfig As New CBS_Config

    Private strerrmsg1 As String
    Private strTblName As String
    Private strScrID As String
    Private strUsrID As String
    Private strMnuID As String
    ''' <summary>
    ''' Set to "Y" once FnDeleteFrmDB has begun its transaction; that method's Catch rolls back only
    ''' when the flag is "Y".
    ''' </summary>
    Private strTxnFlg As String = "N"
    Dim objuna As New TTUnAuthorized
    Private objBL As New BL_OTSDetail
    Private objdal As New DAL_OTSDetail
    Private objdraft As New DAL_Draft

    ''' <summary>
    ''' Session values keyed by names such as evBrId, evUsrId and evOprtnTag. FuncGetXMLString fills
    ''' them, and FuncSetXMLString writes them back into each reply it builds.
    ''' </summary>
    Private ColnEntVar() As Collection
    ''' <summary>
    ''' Screen DataSet of the current request. Most public methods refill it from the incoming XML
    ''' before reading tables such as OTS_tAcctDetl, TBLCONTROL and TBLCONTROLDEF.
    ''' </summary>
    Private ds As DataSet
    Private dsby As New DataSet
    Private dss1 As New DataSet
    Private dss As New DataSet
    Private dsnew As New DataSet
    Private dssupd As New DataSet
    Private ds1 As New DataSet

#End Region

#Region "Page Initialize"
    ''' <summary>
    ''' Prepares the first screen. It unpacks the request, copies the session branch into both the
    ''' account row and the control row, and copies the business date into the control row. It
    ''' returns "-1" with the rebuilt XML. OTS_tAcctDetl and TBLCONTROL must each already have a row
    ''' 0, or the assignments throw.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, ByVal blnAllowOverride As Boolean) As String()

        ' A local DataSet is used here, so page initialisation leaves the shared ds field
        ' untouched.
        Dim ds As DataSet
        Dim BrID As String
        Dim StrRtn(2) As String
        Try
            ds = New DataSet
            ds.DataSetName = "DETAIL"


            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            BrID = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evBrId")

            ' The same session branch is written to two places: the account row's BrID and the
            ' control row's OprBrID, which later methods copy into their replies.
            ds.Tables("OTS_tAcctDetl").Rows(0)("BrID") = BrID


            ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = BrID


            Dim strBussDate As String
            strBussDate = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ds.Tables("TBLCONTROL").Rows(0)("BusinessDt") = strBussDate

            ' evTASKNAME is changed before FuncSetXMLString so the new value is part of the
            ' returned XML; many replies below follow the same order.
            Call objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")

            StrRtn(0) = "-1"
            ' "-1" is the success code used throughout this class.
            StrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
            Return StrRtn

        Catch
            Throw
        End Try
    End Function

#End Region

#Region "Properties"
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property

    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property
#End Region

#Region "SetTask"
    ''' <summary>
    ''' Writes one row of TBLOMTASK, which carries, for a control id, its enable, visible,
    ''' read-only, row-hide and clear flags and a control to focus. Without IsNewDataRow it
    ''' overwrites the last row. With IsNewDataRow it writes just past the last row, adding a row
    ''' when needed.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, _
                                Optional ByVal yRnEnable As Char = Nothing, _
                                Optional ByVal yRnVisible As Char = Nothing, _
                                Optional ByVal yRnReadOnly As Char = Nothing, _
                                Optional ByVal yRnRowHide As Char = Nothing, _
                                Optional ByVal yRnClearCtl As Char = Nothing, _
                                Optional ByVal FocusToCtlID As String = Nothing, _
                                Optional ByVal IsNewDataRow As Boolean = False)

        Try
            ' Example: a table with 2 rows gives i = 1. With IsNewDataRow the next step makes i =
            ' 2; Rows.Count 2 <= 2, so a row is added and row 2 is written. An empty table with
            ' IsNewDataRow False gives i = -1, and the first row access throws.
            Dim i As Int32 = dsTask.Tables("TBLOMTASK").Rows.Count - 1

            If IsNewDataRow Then
                i = i + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= i Then
                    Dim drnew As DataRow = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(drnew)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(i)("CTLID") = CtlID
            ' Comparing a Char with Nothing compares it against Chr(0). An omitted flag, or one
            ' passed as Chr(0), is therefore stored as an empty string rather than left as DBNull.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("ENABLE") = ""
            End If
            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("VISIBLE") = ""
            End If
            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("READONLY") = ""
            End If
            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("ROWHIDE") = ""
            End If
            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("CLEARCTL") = ""
            End If
            ' VB treats Nothing and "" as equal in a string comparison, so an empty FocusToCtlID
            ' is also written as "".
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("FOCUSTOCTRL") = ""
            End If
        Catch
            Throw
        End Try
    End Function
#End Region

#Region "Set to DB"
    ''' <summary>
    ''' Saves the screen according to evOprtnTag: NC and GC insert, MC modifies, A approves and R
    ''' rejects a pending change, NF and GF save drafts, and E only commits. All writes share one
    ''' ReadCommitted transaction keyed by struniqueid. Each branch commits when its deciding code
    ''' is "-1" and rolls back otherwise, and Finally closes the connection.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()

        Try

            ' Fills the shared ds field from the request; every branch below reads or serialises
            ' that field.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            Dim branchid As String = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScreen = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            Mode = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strlang = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            ' HDU_PK_ID is the draft key: GF updates, and GC deletes, the draft stored under this
            ' value.
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            LoginTime = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")

            Dim strAcctIDType As String
            strAcctIDType = ""

            ' Same menu, user, time order as FnFetchFrmDB and FnRtnListItem.
            struniqueid = strScreen & strCrtdBy & LoginTime

            strScrMnVal = ds.Tables("OTS_tAcctDetl").Rows(0)("BrID") + "|" + ds.Tables("OTS_tAcctDetl").Rows(0)("PrdID") + "|" + ds.Tables("OTS_tAcctDetl").Rows(0)("AcctID")


            ' The connection and transaction are opened before any branch. Every mode, including
            ' validation failures that return early, therefore passes through the close in
            ' Finally.
            strconn = objBbkConfig.GetCnStr
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            tranmode2 = objtxn.FuncBeginTransaction(struniqueid, IsolationLevel.ReadCommitted)

            ' GC takes the same insert path as NC and additionally removes the draft the screen
            ' was loaded from.
            If Mode = "NC" Or Mode = "GC" Then

                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption

                ' The existence check runs on a freshly serialised copy of the current screen. "0"
                ' returns its message to the screen without any write; "-1" lets the insert go
                ' ahead.
                StrLclRet = objBL.FnChkAcctIDExists(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)

                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    Call objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                ElseIf StrLclRet(0) = "-1" Then

                    ' FnChkApprv chooses between a direct save and a pending one. On "0" the
                    ' record is inserted with status Y and stamped as approved by AUTO on the log
                    ' date. On any other code it is inserted with status N and the screen XML is
                    ' queued in the unauthorised store for later approval.
                    StrLclRet = objuna.FnChkApprv(struniqueid, strScreen)
                    If StrLclRet(0) = "0" Then
                        strapprove = "0"
                        ' The audit columns go onto a copy, so ds stays as sent and the reply
                        ' built from ds at the end carries no added columns. FnAssignToDS throws
                        ' when a column name already exists, so each save works on a fresh copy.
                        dsby = ds.Copy()
                        FnAssignToDS(dsby, "LstApprvdDt", strCrtdDt)
                        FnAssignToDS(dsby, "LstApprvdBy", "AUTO")
                        Dim strRecStatus As String = "Y"
                        ' The insert receives the serialised copy with audit columns, the record
                        ' status, the transaction key and the override flag as passed in.
                        StrLclRet = objdal.FuncOTS_DetailInsert(objXMLMsg.FuncSetXMLString(ColnEntVar, dsby, strerrmsg), strRecStatus, struniqueid, allowoverride)
                        strMsgID = ""
                    Else
                        Dim strRecStatus As String = "N"
                        StrLclRet = objdal.FuncOTS_DetailInsert(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), strRecStatus, struniqueid, allowoverride)
                        ' Serialised from ds before any audit column exists; approval later
                        ' unpacks exactly this XML.
                        strScrChangXML = objTDll.FnDSToXML(ds)

                        StrRet = objuna.FnInsertUnAuth(struniqueid, strScreen, strScrMnVal, branchid, strAcctIDType, strCrtdBy, strCrtdDt, strScrChangXML)
                        strMsgID = ""
                    End If

                    ' The draft delete uses the same struniqueid key as the insert above.
                    If Mode = "GC" Then
                        StrRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                    End If

                    ' Commit or rollback here depends only on the insert's code in StrLclRet.
                    If StrLclRet(0) = "-1" Then
                        objtxn.FuncCommitTransaction(struniqueid)
                        objtxn.FuncCloseConnection(struniqueid)
                    Else
                        objtxn.FuncRollbackTransaction(struniqueid)
                        objtxn.FuncCloseConnection(struniqueid)
                    End If
                    strerrmsg = StrLclRet(1)
                    Call objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet

                End If

            ElseIf Mode = "MC" Then '''Modify 

                ' Modify always writes modified status Y and send flag N, whichever path is taken
                ' below.
                Dim strRecModStatus As String = "Y"
                Dim strRecSend As String = "N"
                strtxnflag = "Y"

                ' When FnChkApprv returns "0", the update is applied directly. Otherwise the
                ' update is written and the new screen is recorded as a pending change. The change
                ' is inserted when FnFetchFrmUnAuth returns "0" and written over the existing
                ' entry otherwise.
                StrLclRet = objuna.FnChkApprv(struniqueid, strScreen)
                If StrLclRet(0) = "0" Then
                    dsby = ds.Copy()
                    FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                    FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                    StrLclRet = objdal.FuncOTS_SDetailUpdate(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, dsby, strerrmsg), allowoverride, strRecModStatus, strRecSend)
                Else
                    ' Captured from ds before the audit columns are added to the copy, so the
                    ' pending entry holds the screen exactly as the user sent it.
                    strscreenxml = objTDll.FnDSToXML(ds)

                    StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strScreen, strScrMnVal, branchid)
                    If StrRet(0) = "0" Then
                        dsby = ds.Copy()
                        FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                        StrLclRet = objdal.FuncOTS_SDetailUpdate(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, dsby, strerrmsg), allowoverride, strRecModStatus, strRecSend)
                        ' This call's result replaces the update's, so the commit below follows
                        ' the unauthorised-store write.
                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strScreen, strScrMnVal, branchid, strAcctIDType, strCrtdBy, strCrtdDt, strscreenxml)

                    Else
                        dsby = ds.Copy()
                        FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                        StrLclRet = objdal.FuncOTS_SDetailUpdate(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, dsby, strerrmsg), allowoverride, strRecModStatus, strRecSend)
                        ' Likewise, the code from updating the existing pending entry is the one
                        ' the commit below tests.
                        StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strScreen, strScrMnVal, branchid, strAcctIDType, strscreenxml, strCrtdBy, strCrtdDt)

                    End If
                End If

                ' P001 is appended on success and E001 otherwise. In the failure branch
                ' StrLclRet(0) keeps the failing code, so the next block rolls back.
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    Call objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    Call objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If

                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                Return StrLclRet

            ElseIf Mode = "A" Then

                strtxnflag = "Y"
                ' FnApprove returns one of several codes. "1" carries the pending record to apply,
                ' and "2" is treated as success with nothing to apply. "3", "4" and "5" each map
                ' to their own message and end in a rollback.
                StrLclRet = objuna.FnApprove(struniqueid, strScreen, strScrMnVal, branchid, strCrtdBy, strCrtdDt)
                If StrLclRet(0) = "1" Then

                    ' The reply's first table holds the stored screen XML in row 0, column 0, and
                    ' the rest of that row holds extra values. The nested XML is unpacked to
                    ' rebuild the screen DataSet.
                    dssupd = objTDll.FnXMLToDS(StrLclRet(1), "")
                    ds1 = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0)(0), "")

                    ' ds is replaced by a copy of the pending screen, so the approved values, not
                    ' the request's, are written and returned.
                    ds = ds1.Copy()


                    ' The loop starts at 1 to skip the nested XML column. For example, columns
                    ' XmlStr, A and B add A and B, with row 0's values, to the first table of ds.
                    For i As Integer = 1 To dssupd.Tables(0).Columns.Count - 1
                        FnAssignToDS(ds, dssupd.Tables(0).Columns(i).ToString(), dssupd.Tables(0).Rows(0)(i))
                    Next

                    objdal.ScrXmlSchema = _ScrXmlSchema


                    Dim strReceStatus As String = "N"
                    Dim strRecModifiedStatus As String = "Y"


                    ' Passes strReceStatus N and strRecModifiedStatus Y with the rebuilt screen;
                    ' this update's code alone selects P003 or E001.
                    StrLclRet = objdal.FuncOTS_SDetailUpdate1(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride, strReceStatus, strRecModifiedStatus)

                    objuna.FnDeleteUnAuth(struniqueid, strScreen, strScrMnVal, branchid)

                    If StrLclRet(0) = "-1" Then
                        strMsgID = "P003"
                    Else
                        strMsgID = "E001"
                    End If


                ElseIf StrLclRet(0) = "2" Then
                    strMsgID = "P003"
                    ' Code "2" is rewritten to "-1" so the commit below runs and the screen shows
                    ' P003.
                    StrLclRet(0) = "-1"

                ElseIf StrLclRet(0) = "3" Then
                    strMsgID = "P007"

                ElseIf StrLclRet(0) = "4" Then
                    strMsgID = "V040"

                ElseIf StrLclRet(0) = "5" Then
                    strMsgID = "P008"
                End If
                ' One message is appended for each approve outcome, using the id chosen above.
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objTDll.FNReadResource(strMsgID, strlang, "MSG"), "")
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If

                ' Whatever the outcome, the reply is built from ds, which holds the pending screen
                ' when code "1" was returned.
                Call objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Return StrLclRet

            ElseIf Mode = "R" Then

                strtxnflag = "Y"
                StrLclRet = objuna.FnReject(struniqueid, strScreen, strScrMnVal, branchid)

                Dim strRecModStatusR As String
                Dim strRecStatusR As String
                ' Reject writes modified status R and record status N through
                ' FuncOTS_SDetailUpdate2; the message and the commit follow this update's code.
                strRecModStatusR = "R"
                strRecStatusR = "N"

                StrLclRet = objdal.FuncOTS_SDetailUpdate2(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride, strRecModStatusR, strRecStatusR)

                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If

                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                    StrLclRet(0) = "0"
                    If Mode = "R" Then
                        StrLclRet(0) = "-1"
                    End If
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                Return StrLclRet

            ElseIf Mode = "NF" Then

                ' A new draft stores the whole serialised screen under the record key and branch,
                ' with P005 on success and E001 otherwise.
                strscreenxml = objTDll.FnDSToXML(ds)
                StrLclRet = objdraft.FnInsertDraft(struniqueid, strScreen, strScrMnVal, branchid, "", strscreenxml, strCrtdBy, strCrtdDt)

                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If

                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                Return StrLclRet

            ElseIf Mode = "GF" Then

                strscreenxml = objTDll.FnDSToXML(ds)

                ' GF rewrites the draft stored under HDU_PK_ID with the current screen XML.
                StrLclRet = objdraft.FnUpdateDraft(struniqueid, strPKID, strAcctIDType, strscreenxml, strCrtdBy, strCrtdDt)

                If StrLclRet(0) = "-1" Then

                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If

                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                End If
                Return StrLclRet

            ElseIf Mode = "E" Then
                ' E commits the open transaction and returns Nothing; Finally still closes the
                ' connection.
                objtxn.FuncCommitTransaction(struniqueid)
                Exit Function
            ElseIf Mode = "NF" Then
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(0) = "0"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    objtxn.FuncCloseConnection(struniqueid)
                    Return StrLclRet
                End If
            End If

        Catch
            ' Any exception rolls back and is rethrown after Finally closes the connection.
            objtxn.FuncRollbackTransaction(struniqueid)
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function

#End Region

#Region "Fetch"
    ''' <summary>
    ''' Loads data for the screen according to evOprtnTag. N fetches a live account after four
    ''' checks, and U and G return a pending change or a draft. H prepares header entry, V views a
    ''' record and M opens one for editing. A transaction is opened, rolled back on exception and
    ''' closed in Finally; no branch commits.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, ByVal blnAllowOverride As Boolean) As String()

        Try
            Dim ds1 As New DataSet

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)

            Dim strBrID As String = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            Mode = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strScreen = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strlang = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            LoginTime = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            struniqueid = strScreen & strCrtdBy & LoginTime

            Dim strAcctBrID As String = ds.Tables("OTS_tAcctDetl").Rows(0)("BrID")
            strPrdID = ds.Tables("OTS_tAcctDetl").Rows(0)("PrdID")
            strAcctID = ds.Tables("OTS_tAcctDetl").Rows(0)("AcctID")
            ' DateCutoff from the request's control row is passed to FuncFetchOTSDetail along with
            ' the account key parts.
            Dim strDateCutoff As String = ds.Tables("TBLCONTROL").Rows(0)("DateCutoff")

            strScrMnVal = ds.Tables("OTS_tAcctDetl").Rows(0)("BrID") + "|" + ds.Tables("OTS_tAcctDetl").Rows(0)("PrdID") + "|" + ds.Tables("OTS_tAcctDetl").Rows(0)("AcctID")
            strconn = objBbkConfig.GetCnStr
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            tranmode2 = objtxn.FuncBeginTransaction(struniqueid, IsolationLevel.ReadCommitted)
            objuna.FuncInitComp()

            If Mode = "N" Then

                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption


                ' Checks run in the order branch, product, account, account existence. Each
                ' returns "0" with its message to stop, and "-1" moves on to the next.
                StrLclRet = objBL.FnChkBranch(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    Call objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                ElseIf StrLclRet(0) = "-1" Then

                    StrLclRet = objBL.FnChkPrdID(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)
                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        Call objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "-1" Then

                        StrLclRet = objBL.FnChkAcctID(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)
                        If StrLclRet(0) = "0" Then
                            strerrmsg = StrLclRet(1)
                            Call objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                            Return StrLclRet
                        ElseIf StrLclRet(0) = "-1" Then

                            StrLclRet = objBL.FnChkAcctIDExists(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)
                            If StrLclRet(0) = "0" Then
                                strerrmsg = StrLclRet(1)
                                Call objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                                Return StrLclRet
                            ElseIf StrLclRet(0) = "-1" Then

                                StrLclRet = objdal.FuncFetchOTSDetail(struniqueid, strAcctBrID, strPrdID, strAcctID, strDateCutoff)

                                If StrLclRet(0) = "-1" Then
                                    Dim newdss As New DataSet
                                    newdss = objTDll.FnXMLToDS(StrLclRet(1), "")
                                    ' Columns.Add throws on a duplicate name, so the fetched
                                    ' control table must not already have these four columns.
                                    newdss.Tables("TBLCONTROL").Columns.Add("OprBrID")
                                    newdss.Tables("TBLCONTROL").Columns.Add("NPADt")
                                    newdss.Tables("TBLCONTROL").Columns.Add("NPAC")
                                    newdss.Tables("TBLCONTROL").Columns.Add("coll")
                                    ' OprBrID comes from the request. NPADt, NPAC and coll are
                                    ' copies of NPADate, NPAClass and collection from the fetched
                                    ' row.
                                    newdss.Tables("TBLCONTROL").Rows(0)("OprBrID") = ds.Tables("TBLCONTROL").Rows(0)("OprBrID")
                                    newdss.Tables("TBLCONTROL").Rows(0)("DateCutoff") = newdss.Tables("TBLCONTROL").Rows(0)("DateCutoff")
                                    newdss.Tables("TBLCONTROL").Rows(0)("NPADt") = newdss.Tables("TBLCONTROL").Rows(0)("NPADate")
                                    newdss.Tables("TBLCONTROL").Rows(0)("NPAC") = newdss.Tables("TBLCONTROL").Rows(0)("NPAClass")
                                    newdss.Tables("TBLCONTROL").Rows(0)("coll") = newdss.Tables("TBLCONTROL").Rows(0)("collection")

                                    Call objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, newdss, strerrmsg)
                                    Return StrLclRet
                                Else
                                    strerrmsg = StrLclRet(1)
                                    ' Any fetch failure is reported as "0", with the returned text
                                    ' as the message.
                                    StrLclRet(0) = "0"
                                    Call objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                                    Return StrLclRet
                                End If

                            End If
                        End If
                    End If
                End If

            ElseIf Mode = "U" Then  ''' Unauthorised Records

                ' The pending entry's first cell holds the saved screen XML, which is unpacked and
                ' sent back as the screen.
                StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                dss = objTDll.FnXMLToDS(StrLclRet(1), "")
                dsnew = objTDll.FnXMLToDS(dss.Tables(0).Rows(0)(0), "")
                ' Puts record-status values into ColnEntVar before serialisation, with flags
                ' "N","N"; the M path passes "Y","N" for a live record.
                ObjTHEMEPROCBS.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, Mode, strAcctBrID, "N", "N")
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, strerrmsg)
                Return StrLclRet


            ElseIf Mode = "G" Then    ''' Draft Records

                ' A draft row holds the saved screen in its XmlStr column, so the outer XML is
                ' unpacked first and then the nested one.
                StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                If StrLclRet(0) = "-1" Then
                    ds = objTDll.FnXMLToDS(StrLclRet(1), "")
                    ds = objTDll.FnXMLToDS(ds.Tables(0).Rows(0)("XmlStr"), "")
                    ' HDU_PK_ID is restored to the requested key. A later FnSetToDB in GF or GC
                    ' mode reads it back to update or delete this same draft.
                    ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                End If
                Return StrLclRet

            ElseIf Mode = "H" Then     ''' Add Header Details
                Dim newds As New DataSet
                Dim sessiontbl As New DataTable

                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' FnKeyFiledValdtion has three outcomes. "0" returns its error. "-1" stops with
                ' V002 and code "1". Any other code proceeds to build the header screen from its
                ' XML.
                StrLclRet = objdal.FnKeyFiledValdtion(struniqueid, strAcctBrID, strPrdID, strAcctID)
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "0"
                    Return StrLclRet
                ElseIf StrLclRet(0) = "-1" Then


                    StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "DocCode")
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    Dim strerrmsgParam As String
                    strerrmsgParam = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strerrmsgParam, "")
                    ' Code "1" marks a validation stop, distinct from "0" for errors and "-1" for
                    ' success.
                    StrLclRet(0) = "1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                Else
                    strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    Dim strHist() As String
                    ' A "1" in the first slot of FnGetHist blocks the header and returns code "1"
                    ' with a message. Anything else builds the screen.
                    strHist = objdal.FnGetHist(struniqueid, strPKID, strAcctBrID, strPrdID, strAcctID)
                    If strHist(0) <> "1" Then

                        Dim dsxml As New DataSet
                        Dim dsxmlnew As New DataSet

                        dsxml = objTDll.FnXMLToDS(StrLclRet(1), "")
                        dsxmlnew = dsxml.Copy()

                        ' Tables are copied because a DataTable that already belongs to one
                        ' DataSet cannot be added to another. The copies carry the request's
                        ' control definition and task list into the reply, and the task row added
                        ' next shows BTNIRAnalysis disabled, with focus on TXTBrID.
                        sessiontbl = ds.Tables("TBLCONTROLDEF").Copy()

                        dsxmlnew.Tables.Add(sessiontbl)
                        sessiontbl = ds.Tables("TBLOMTASK").Copy()
                        dsxmlnew.Tables.Add(sessiontbl)

                        dsxml.Tables.Remove("OTS_tAcctDetl")
                        dsxml.DataSetName = "NewDataSet"

                        'call task
                        Call FnTaskGroup(dsxmlnew, "BTNIRAnalysis", "n", "y", "n", "n", "n", "TXTBrID", True)

                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsxmlnew, strerrmsg)
                        StrRet(0) = "-1"
                        Return StrRet

                    Else

                        StrRet(0) = "1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrRet
                    End If

                End If

            ElseIf Mode = "V" Then   ''' View Records

                Dim dsxml As New DataSet

                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption

                ' Unlike most calls here, "0" is the data path for this view query. The fetched
                ' values are copied field by field onto the request's DataSet, which is then
                ' returned.
                StrLclRet = objdal.FuncSel_sOTSDetail1(struniqueid, strAcctBrID, strPrdID, strAcctID)

                If StrLclRet(0) = "0" Then
                    Dim newdsxml As New DataSet
                    Dim sessiontbl As New DataTable

                    dsxml = objTDll.FnXMLToDS(StrLclRet(1), "")
                    newdsxml = dsxml.Copy()
                    newdsxml.Tables("TBLCONTROL").Columns.Add("OprBrID")

                    ''Code To Replace Field Level Vlaue
                    ds.Tables("OTS_tAcctDetl").Rows(0)("BrID") = newdsxml.Tables("OTS_tAcctDetl").Rows(0)("BrID")
                    ds.Tables("OTS_tAcctDetl").Rows(0)("PrdID") = newdsxml.Tables("OTS_tAcctDetl").Rows(0)("PrdID")
                    ds.Tables("OTS_tAcctDetl").Rows(0)("AcctID") = newdsxml.Tables("OTS_tAcctDetl").Rows(0)("AcctID")
                    ' Some control-row values come from the fetched OTS_tAcctDetl, PrincipalDue,
                    ' InterestDue and OtherDues from its TBLCONTROL, and ROI and TotOS from their
                    ' own tables. The tables in ds must already have these columns and a row 0.
                    ds.Tables("TBLCONTROL").Rows(0)("DateCutoff") = newdsxml.Tables("OTS_tAcctDetl").Rows(0)("DateCutoff")
                    ds.Tables("TBLCONTROL").Rows(0)("NPADt") = newdsxml.Tables("OTS_tAcctDetl").Rows(0)("NPADt")


                    ds.Tables("LON_tAcctIRDetl").Rows(0)("ROI") = newdsxml.Tables("LON_tAcctIRDetl").Rows(0)("ROI")
                    ds.Tables("TBLCONTROL").Rows(0)("ROII") = newdsxml.Tables("OTS_tAcctDetl").Rows(0)("ROII")
                    ds.Tables("LON_tAcctBaln").Rows(0)("TotOS") = newdsxml.Tables("LON_tAcctBaln").Rows(0)("TotOS")
                    ds.Tables("TBLCONTROL").Rows(0)("PrincipalDue") = newdsxml.Tables("TBLCONTROL").Rows(0)("PrincipalDue")
                    ds.Tables("TBLCONTROL").Rows(0)("InterestDue") = newdsxml.Tables("TBLCONTROL").Rows(0)("InterestDue")
                    ds.Tables("TBLCONTROL").Rows(0)("OtherDues") = newdsxml.Tables("TBLCONTROL").Rows(0)("OtherDues")
                    ds.Tables("TBLCONTROL").Rows(0)("NPAC") = newdsxml.Tables("OTS_tAcctDetl").Rows(0)("NPAC")
                    ds.Tables("TBLCONTROL").Rows(0)("OTint") = newdsxml.Tables("OTS_tAcctDetl").Rows(0)("OTint")
                    ds.Tables("TBLCONTROL").Rows(0)("OTAmRec") = newdsxml.Tables("OTS_tAcctDetl").Rows(0)("OTAmRec")
                    ds.Tables("TBLCONTROL").Rows(0)("coll") = newdsxml.Tables("OTS_tAcctDetl").Rows(0)("coll")

                    ' Two new task rows make TTNOTint and TTNNOTAmRec visible and read-only while
                    ' disabled.
                    Call FnTaskGroup(ds, "TTNOTint", "n", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TTNNOTAmRec", "n", "y", "y", "n", "n", Nothing, True)
                    StrRet(0) = "-1"
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrRet
                End If

            ElseIf Mode = "M" Then      ''' Modify

                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption

                '''Unauth Process
                StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, strScreen, strScrMnVal, strAcctBrID)
                ' "0" from FnFetchFrmUnAuth leads to the live-record edit path, and "6" returns
                ' P010. Any other code means a pending change exists, and that change is shown
                ' instead.
                If StrLclRet(0) = "0" Then
                    StrLclRet = objBL.FnChkAcctIDExists(strXml, struniqueid)
                    If StrLclRet(0) = "0" Then


                        ' The live record is read before the second pending check; its XML in
                        ' StrLclRet(1) is used only once that check passes.
                        StrLclRet = objdal.FuncSel_sOTSDetail(struniqueid, strAcctBrID, strPrdID, strAcctID)

                        Dim dsxml As New DataSet
                        Dim newdsxml As New DataSet
                        Dim sessiontbl As New DataTable


                        'Code to check whether a Edit Saved record is in a record-mod-status in Unauthorize. There by else record can be modified
                        StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strScreen, strScrMnVal, strAcctBrID)
                        ' A change pending in the unauthorised store stops the edit with V038.
                        If StrRet(0) <> "0" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V038", "VALIDATION", objTDll.FNReadResource("V038", strlang, "MSG"), "")
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            Return StrRet
                        End If

                        dsxml = objTDll.FnXMLToDS(StrLclRet(1), "")
                        newdsxml = dsxml.Copy()
                        ''code to add new columns
                        newdsxml.Tables("TBLCONTROL").Columns.Add("OprBrID")
                        newdsxml.Tables("TBLCONTROL").Columns.Add("BusinessDt")

                        ''Code To Copy Field Level Value
                        newdsxml.Tables("TBLCONTROL").Rows(0)("BusinessDt") = ds.Tables("TBLCONTROL").Rows(0)("BusinessDt")
                        newdsxml.Tables("TBLCONTROL").Rows(0)("OprBrID") = ds.Tables("TBLCONTROL").Rows(0)("OprBrID")

                        sessiontbl = ds.Tables("TBLCONTROLDEF").Copy()

                        newdsxml.Tables.Add(sessiontbl)
                        sessiontbl = ds.Tables("TBLOMTASK").Copy()
                        newdsxml.Tables.Add(sessiontbl)

                        dsxml.Tables.Remove("OTS_tAcctDetl")
                        dsxml.DataSetName = "NewDataSet"

                        ' Record-status values for editing a live record are placed in ColnEntVar
                        ' before the reply is serialised.
                        Call ObjTHEMEPROCBS.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, Mode, strAcctBrID, "Y", "N")
                        Dim dsRtnVal As New DataSet
                        ' When FnFetchRecStat returns "1", its SendToEdit value becomes
                        ' evRecModifiedStatus in the reply.
                        StrLclRet = objdal.FnFetchRecStat(struniqueid, strAcctBrID, strPrdID, strAcctID)

                        If StrLclRet(0) = "1" Then
                            dsRtnVal = objTDll.FnXMLToDS(StrLclRet(1), "")
                            Call objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRtnVal.Tables(0).Rows(0)("SendToEdit"))
                        End If

                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, newdsxml, strerrmsg)
                        StrRet(0) = "-1"
                        Return StrRet
                    Else
                        strerrmsg = StrLclRet(1)
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrRet(0) = "0"
                        Return StrRet
                    End If
                ElseIf StrLclRet(0) = "6" Then
                    ' Code 6 returns the screen with the P010 message.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", objTDll.FNReadResource("P010", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    Call objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                ElseIf StrLclRet(0) <> "0" Then

                    ' The pending entry's first cell holds the pending screen XML. It is unpacked
                    ' into dss1 and returned, so the user edits the pending version.
                    ds1 = objTDll.FnXMLToDS(StrLclRet(1), "")
                    dss1 = objTDll.FnXMLToDS(ds1.Tables(0).Rows(0)(0), "")
                    If ds.Tables(0).Rows.Count > 0 Then
                        ObjTHEMEPROCBS.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, Mode, strBrID, "N", "N")
                        Dim dsRtnVal As New DataSet

                        ' Here "-1", not "1", marks a status row whose SendToEdit is copied into
                        ' evRecModifiedStatus.
                        StrRet = objdal.FnFetchUnRecStat(struniqueid, strAcctBrID, strPrdID, strAcctID)
                        If StrRet(0) = "-1" Then
                            dsRtnVal = objTDll.FnXMLToDS(StrRet(1), "")
                            Call objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRtnVal.Tables(0).Rows(0)("SendToEdit"))
                        End If

                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss1, strerrmsg)
                        Return StrLclRet
                    End If

                End If
            End If

        Catch
            objtxn.FuncRollbackTransaction(struniqueid)
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function

#End Region

#Region "Delete from DB"
    ''' <summary>
    ''' Deletes the record named by branch, product and account through FnsDelOTSDetail in its own
    ''' transaction. On "-1" it commits and appends P002. Otherwise it rolls back, appends Err003
    ''' and returns the data layer's code. Either way element 1 becomes the screen rebuilt from ds
    ''' with the collected messages.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As String = "false") As String()
        Try

            Dim strRecModStatus As String
            Dim strRecSend As String
            ' VB names are case-insensitive, so these locals shadow the fields StrLclRet and
            ' StrRet for the whole method.
            Dim StrLclRet(2) As String
            Dim strRet(2) As String

            strRecModStatus = "Y"
            strRecSend = "N"

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)

            ' evScrId is read here and passed to the delete, while the record key still uses the
            ' other fields read below.
            strScrID = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strlang = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            LoginTime = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            Mode = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

            strScrMnVal = ds.Tables("OTS_tAcctDetl").Rows(0)("BrID") + "|" + ds.Tables("OTS_tAcctDetl").Rows(0)("PrdID") + "|" + ds.Tables("OTS_tAcctDetl").Rows(0)("AcctID")

            Dim BrnchID As String = ds.Tables("OTS_tAcctDetl").Rows(0)("BrID")
            strPrdID = ds.Tables("OTS_tAcctDetl").Rows(0)("PrdID")
            strAcctID = ds.Tables("OTS_tAcctDetl").Rows(0)("AcctID")


            strconn = objBbkConfig.GetCnStr
            ' Built user first, then menu and time, e.g. "USR9" & "MNU1" & "1030" gives
            ' "USR9MNU11030". The order differs from the other methods, and this value keys every
            ' transaction call in this method.
            struniqueid = strUsrID & strMnuID & LoginTime

            objtxn.FuncCreateConnection(struniqueid, strconn)
            objtxn.FuncBeginTransaction(struniqueid, IsolationLevel.ReadCommitted)
            strTxnFlg = "Y"

            objBL.ScrXmlSchema = _ScrXmlSchema
            objBL.ScrXmlCaption = _ScrXmlCaption

            StrLclRet(0) = "-1"
            If StrLclRet(0) = "-1" Then
                objdal.ScrXmlSchema = _ScrXmlSchema
                ' Passes Mode, language, the record key parts and statuses Y and N; the returned
                ' code decides the commit.
                StrLclRet = objdal.FnsDelOTSDetail(struniqueid, strScrID, strScrMnVal, BrnchID, strPrdID, strAcctID, "", strRecModStatus, strRecSend, Mode, strlang)
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                    strRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                    strRet(1) = strerrmsg
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                    strRet(0) = StrLclRet(0)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "Err003", "Error", objTDll.FNReadResource("Err003", strlang, "MSG"), "")
                    strRet(1) = strerrmsg
                End If
            Else
                objtxn.FuncRollbackTransaction(struniqueid)
                strRet(0) = "0"
            End If
            ' Element 1 is overwritten with the full reply XML, so the appended message reaches
            ' the caller only inside that XML.
            strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
            Return strRet


        Catch
            If strTxnFlg = "Y" Then
                objtxn.FuncRollbackTransaction(struniqueid)
                objtxn.FuncCloseConnection(struniqueid)
            End If
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function

#End Region

#Region "Call from UI Event"
    ''' <summary>
    ''' Handles server events from the screen. Only a ServerClick on BTNIRAnalysis is answered: a
    ''' script that opens a page in a modal dialog is placed in evOMSplValue, and "-1" is returned
    ''' with the screen. Other events reach the end of the function and return Nothing.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal strCtrl As String, ByVal strEventName As String, ByVal blnAllowOverride As Boolean)
        Try

            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            Dim strmode As String = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

            If strCtrl = "BTNIRAnalysis" And strEventName = "ServerClick" Then

                ' The markup is held with &lt; and &gt; entities rather than raw angle brackets,
                ' and reaches the page through evOMSplValue.
                Dim scriptstring As String = "&lt;script language='javascript'&gt;window.showModalDialog('/Includes/UL_IRTool_Add.aspx','', 'dialogHeight: 500px; dialogWidth: 765px;edge: Sunken;directories=no;center: Yes;help: no;scrollbars=no; resizable: No; status: no;toolbar=no;menubar=no;location=no; modal=yes;titlebar=no;');&lt;/script&gt;"
                Call objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evOMSplValue", scriptstring)
                StrRet(0) = "-1"
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Return StrRet


            End If

        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Assign To DataSet"
    ''' <summary>
    ''' Adds a String column named ItmName to the first table and sets it in row 0. A name that
    ''' already exists makes Columns.Add throw, as does an empty first table for Rows(0). Callers in
    ''' FnSetToDB therefore work on a fresh copy or a freshly unpacked DataSet.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            ' ToString on a Nothing string throws a NullReferenceException.
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "List Item"
    ''' <summary>
    ''' Returns list items for a purpose as XML. The request is unpacked only to build struniqueid
    ''' from menu, user and login time. ds is then replaced by the list DataSet, so the shared field
    ''' holds list data afterwards.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strScreen = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            LoginTime = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            struniqueid = strScreen & strCrtdBy & LoginTime
            ds = New DataSet

            ' The component is initialised before the list query, which receives the key and
            ' purpose with its other two arguments left as Nothing.
            ObjTHEMEPROCBS.FuncInitComp()
            ds = ObjTHEMEPROCBS.FnRtnListItem(struniqueid, strPurpose, Nothing, Nothing)
            ' The list DataSet is serialised directly, without ColnEntVar, so the reply carries no
            ' session values.
            Return objTDll.FnDSToXML(ds)
        Catch
            Throw
        End Try
    End Function
#End Region

End Class
