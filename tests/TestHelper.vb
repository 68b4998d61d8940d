Imports System.Threading
Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTXMLMessage

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Builds screen requests the way the front end sends them, reads the answers, and puts test
''' data into the database (made fresh by scripts/startdb.sh before the run).
''' </summary>
Friend Module TestHelper

    Private intCall As Integer

    ''' <summary>
    ''' A request: the usual ev values with those of strEv ("name=value;...") over them, and one
    ''' table a spec "Table:Col=value;Col=value" (a later value of a column takes its place).
    ''' </summary>
    Friend Function FnReq(ByVal strEv As String, ByVal ParamArray arrTables() As String) As String
        Dim dicEv As New Dictionary(Of String, String) From {
            {"evMnuId", "ARC01"}, {"evScrId", "ARC01"}, {"evUsrId", "MAKER"}, {"evLogDt", "2026-12-16"},
            {"evBrId", "001"}, {"evBrCyId", "INR"}, {"evDateTime", "T" & Interlocked.Increment(intCall)},
            {"evUsrBrwLang", "en-US"}, {"evBusnsDt", "2026-12-16"}, {"evOprtnTag", "N"}}
        For Each kv In FnPairs(strEv)
            dicEv(kv.Key) = kv.Value
        Next
        Dim sbXml As New Text.StringBuilder("<SCRMSG><EV>")
        For Each kv In dicEv
            sbXml.Append("<" & kv.Key & ">" & Security.SecurityElement.Escape(kv.Value) & "</" & kv.Key & ">")
        Next
        sbXml.Append("</EV><DETAIL>")
        For Each strTable As String In arrTables
            Dim strName As String = strTable.Split(":"c)(0)
            sbXml.Append("<" & strName & ">")
            Dim dicCols As New Specialized.OrderedDictionary
            For Each kv In FnPairs(strTable.Substring(strName.Length + 1))
                dicCols(kv.Key) = kv.Value
            Next
            For Each strCol As String In dicCols.Keys
                sbXml.Append("<" & strCol & ">" & Security.SecurityElement.Escape(dicCols(strCol)) & "</" & strCol & ">")
            Next
            sbXml.Append("</" & strName & ">")
        Next
        Return sbXml.Append("</DETAIL><ERRMSG></ERRMSG></SCRMSG>").ToString()
    End Function

    Private Function FnPairs(ByVal strSpec As String) As IEnumerable(Of KeyValuePair(Of String, String))
        Return strSpec.Split(";"c).Where(Function(p) p.Contains("=")).Select(Function(p) New KeyValuePair(Of String, String)(p.Substring(0, p.IndexOf("="c)), p.Substring(p.IndexOf("="c) + 1)))
    End Function

    ''' <summary>The task table every screen request carries.</summary>
    Friend Const TASK As String = "TBLOMTASK:CTLID=;ENABLE=;VISIBLE=;READONLY=;ROWHIDE=;CLEARCTL=;FOCUSTOCTRL="

    ''' <summary>The screen DataSet of an answer.</summary>
    Friend Function FnDS(ByVal strXml As String) As DataSet
        Dim ColnEntVar() As Collection = Nothing
        Dim ds As DataSet = Nothing
        Call New clsXMLMessage().FuncGetXMLString(strXml, ColnEntVar, ds, "")
        Return ds
    End Function

    ''' <summary>An ev value of an answer ("" when absent).</summary>
    Friend Function FnEv(ByVal strXml As String, ByVal strName As String) As String
        Dim ColnEntVar() As Collection = Nothing
        Call New clsXMLMessage().FuncGetXMLString(strXml, ColnEntVar, Nothing, "")
        Return New THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN().FnRtnEntColValue(ColnEntVar, strName)
    End Function

    ''' <summary>The message codes of an answer, in order.</summary>
    Friend Function FnCodes(ByVal strXml As String) As String()
        Dim objDoc As New Xml.XmlDocument
        objDoc.LoadXml(strXml)
        Return objDoc.SelectNodes("//ERRMSG/MSG/CODE").Cast(Of Xml.XmlNode)().Select(Function(n) n.InnerText).ToArray()
    End Function

    ''' <summary>Runs SQL on a connection of its own; @p1, @p2... take arrValues.</summary>
    Friend Function FnSql(ByVal strSql As String, ByVal ParamArray arrValues() As Object) As DataTable
        Dim objDB As New DAComCon
        objDB.FuncOpenIfNone("TESTSQL")
        Try
            Return objDB.FuncGetDataSet("TESTSQL", strSql, DAComCon.FnColln(arrValues)).Tables(0)
        Finally
            objDB.FuncCloseConnection("TESTSQL")
        End Try
    End Function

    ''' <summary>A loan account of branch 001, product HL (both made when missing).</summary>
    Friend Sub FnSeedAcct(ByVal strAcctID As String, Optional ByVal strAssetClass As String = "N", Optional ByVal decTotOS As Decimal = 50000D)
        FnSql("INSERT INTO ""SAM_tBrMst"" VALUES ('001', 'Main branch') ON CONFLICT DO NOTHING")
        FnSql("INSERT INTO ""SAM_tProductMst"" VALUES ('001', 'HL', 'Housing loan') ON CONFLICT DO NOTHING")
        FnSql("INSERT INTO ""LON_tAcctMst"" (""BrID"", ""PrdID"", ""AcctID"", ""CusID"", ""AssetClass"") VALUES ('001', 'HL', @p1::varchar, 'C' || @p1::varchar, @p2)", strAcctID, strAssetClass)
        FnSql("INSERT INTO ""LON_tAcctBaln"" (""BrID"", ""PrdID"", ""AcctID"", ""TotOS"") VALUES ('001', 'HL', @p1, @p2)", strAcctID, decTotOS)
    End Sub

    ''' <summary>Makes strMnuID send its changes for approval.</summary>
    Friend Sub FnNeedApproval(ByVal strMnuID As String)
        FnSql("INSERT INTO ""TT_tMnuApprv"" VALUES (@p1, 'Y') ON CONFLICT DO NOTHING", strMnuID)
    End Sub

    ''' <summary>The HDU_PK_ID of the newest draft of a menu and key.</summary>
    Friend Function FnDraftID(ByVal strMnuID As String, ByVal strKey As String) As String
        Return FnSql("SELECT max(""HDU_PK_ID"") FROM ""TT_tDraft"" WHERE ""MnuID"" = @p1 AND ""KeyVal"" = @p2", strMnuID, strKey).Rows(0)(0)
    End Function

    ''' <summary>The pending entry of a menu for an account of branch 001, product HL; Nothing when none.</summary>
    Friend Function FnPending(ByVal strMnuID As String, ByVal strAcctID As String) As DataRow
        Return FnSql("SELECT * FROM ""TT_tUnAuth"" WHERE ""MnuID"" = @p1 AND ""KeyVal"" = @p2", strMnuID, "001|HL|" & strAcctID).Rows.Cast(Of DataRow)().FirstOrDefault()
    End Function

End Module
