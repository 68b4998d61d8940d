' Stand-in for the framework's screen XML message (THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage): a
' small working replacement. The message it reads and writes:
'   <SCRMSG>
'     <EV><evMnuId>OM01</evMnuId><evOprtnTag>N</evOprtnTag>...</EV>   ev values, one element each
'     <DETAIL>...</DETAIL>      the screen DataSet as DataSet XML (any root name: the DataSetName)
'     <ERRMSG><MSG><CODE/><TYPE/><TEXT/><PARAM/></MSG>...</ERRMSG>   messages
'   </SCRMSG>
' The ev values are handed over as two Collections: element 0 holds the values keyed by ev name,
' element 1 the names in order.
Imports System.IO
Imports System.Security
Imports System.Text.RegularExpressions

Namespace THEMEPROCBSFRW.FRW.TTXMLMessage

    Public Class clsXMLMessage

        Public Const EMPTYERRMSG As String = "<ERRMSG></ERRMSG>"

        ' Fills the ev values and the screen DataSet (typed by strSchema first when one is given).
        Public Function FuncGetXMLString(ByVal strXml As String, ByRef ColnEntVar() As Collection, ByRef ds As DataSet, ByRef strErrMsg As String, Optional ByVal strSchema As String = "") As Boolean
            Dim objDoc As XmlDocument = FnLoad(strXml)
            ColnEntVar = New Collection() {New Collection, New Collection}
            For Each objEv As XmlElement In FnEvElements(objDoc)
                ColnEntVar(0).Add(objEv.InnerText, objEv.Name)
                ColnEntVar(1).Add(objEv.Name)
            Next
            ds = FnReadData(objDoc, strSchema)
            If String.IsNullOrEmpty(strErrMsg) Then strErrMsg = EMPTYERRMSG
            Return True
        End Function

        ' The same, with the ev values as the one row of dsEv.Tables(0).
        Public Function FuncGetXMLString(ByVal strXml As String, ByRef dsEv As DataSet, ByRef ds As DataSet, ByRef strErrMsg As String) As Boolean
            Dim objDoc As XmlDocument = FnLoad(strXml)
            dsEv = New DataSet
            Dim dtEv As DataTable = dsEv.Tables.Add("EV")
            Dim drEv As DataRow = dtEv.NewRow()
            For Each objEv As XmlElement In FnEvElements(objDoc)
                If Not dtEv.Columns.Contains(objEv.Name) Then dtEv.Columns.Add(objEv.Name, GetType(String))
                drEv(objEv.Name) = objEv.InnerText
            Next
            dtEv.Rows.Add(drEv)
            ds = FnReadData(objDoc, "")
            If String.IsNullOrEmpty(strErrMsg) Then strErrMsg = EMPTYERRMSG
            Return True
        End Function

        ' The message back: the current ev values, the DataSet and the messages.
        Public Function FuncSetXMLString(ByVal ColnEntVar() As Collection, ByVal ds As DataSet, ByVal strErrMsg As String) As String
            Dim sbXml As New System.Text.StringBuilder("<SCRMSG><EV>")
            If ColnEntVar IsNot Nothing Then
                For Each strName As String In ColnEntVar(1)
                    sbXml.Append("<" & strName & ">" & SecurityElement.Escape(CStr(ColnEntVar(0)(strName))) & "</" & strName & ">")
                Next
            End If
            sbXml.Append("</EV>")
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then sbXml.Append(ds.GetXml())
            sbXml.Append(If(String.IsNullOrEmpty(strErrMsg), EMPTYERRMSG, strErrMsg))
            Return sbXml.Append("</SCRMSG>").ToString()
        End Function

        ' strErrMsg with one more message.
        Public Function FuncAppendMessage(ByVal strErrMsg As String, ByVal strCode As String, ByVal strType As String, ByVal strText As String, Optional ByVal strParam As String = "") As String
            If String.IsNullOrEmpty(strErrMsg) Then strErrMsg = EMPTYERRMSG
            Dim strMsg As String = "<MSG><CODE>" & SecurityElement.Escape(strCode) & "</CODE><TYPE>" & SecurityElement.Escape(strType) & "</TYPE><TEXT>" & SecurityElement.Escape(strText) & "</TEXT><PARAM>" & SecurityElement.Escape(strParam) & "</PARAM></MSG>"
            Dim intEnd As Integer = strErrMsg.LastIndexOf("</ERRMSG>")
            If intEnd < 0 Then Return strErrMsg & strMsg & "</ERRMSG>"
            Return strErrMsg.Insert(intEnd, strMsg)
        End Function

        ' The text of strErrNo in strLang, naming the control's caption.
        Public Function FnGetMsg(ByVal strErrNo As String, ByVal strLang As String, ByVal strCtrl As String, ByVal strTable As String, ByVal strCaptionXml As String) As String
            Return FnAssgnMsgParam(FnReadCaption(strCaptionXml, strTable, strCtrl), New TTDeveloper.StrManip().FNReadResource(strErrNo, strLang))
        End Function

        ' The caption of strField from the caption XML (<CAPTION><table><field>text</field>...);
        ' the field name itself where there is none.
        Public Shared Function FnReadCaption(ByVal strCaptionXml As String, ByVal strTable As String, ByVal strField As String) As String
            If String.IsNullOrEmpty(strCaptionXml) OrElse String.IsNullOrEmpty(strField) Then Return strField
            Dim objDoc As New XmlDocument
            objDoc.LoadXml(strCaptionXml)
            Dim objNode As XmlNode = Nothing
            If Not String.IsNullOrEmpty(strTable) Then objNode = objDoc.SelectSingleNode("//" & strTable & "/" & strField)
            If objNode Is Nothing Then objNode = objDoc.SelectSingleNode("//" & strField)
            Return If(objNode Is Nothing, strField, objNode.InnerText)
        End Function

        ' Puts the "|"-separated parameters into the placeholders {0}, {1}... of strText.
        Public Shared Function FnAssgnMsgParam(ByVal strParams As String, ByVal strText As String) As String
            Dim arrParams() As String = If(strParams, "").Split("|"c)
            Return Regex.Replace(If(strText, ""), "\{(\d+)\}", Function(m) If(CInt(m.Groups(1).Value) < arrParams.Length, arrParams(CInt(m.Groups(1).Value)), ""))
        End Function

        ' The inner XML of the first element named strTag.
        Public Shared Function GetTagValue(ByVal strXml As String, ByVal strTag As String) As String
            If String.IsNullOrEmpty(strXml) Then Return ""
            Dim objDoc As New XmlDocument
            objDoc.LoadXml(strXml)
            Dim objNode As XmlNode = If(objDoc.DocumentElement.Name = strTag, objDoc.DocumentElement, objDoc.SelectSingleNode("//" & strTag))
            Return If(objNode Is Nothing, "", objNode.InnerXml)
        End Function

        Private Shared Function FnLoad(ByVal strXml As String) As XmlDocument
            Dim objDoc As New XmlDocument
            objDoc.LoadXml(strXml)
            Return objDoc
        End Function

        Private Shared Function FnEvElements(ByVal objDoc As XmlDocument) As IEnumerable(Of XmlElement)
            Dim objEv As XmlNode = objDoc.DocumentElement.SelectSingleNode("EV")
            If objEv Is Nothing Then Return New XmlElement() {}
            Return objEv.ChildNodes.OfType(Of XmlElement)()
        End Function

        Private Shared Function FnReadData(ByVal objDoc As XmlDocument, ByVal strSchema As String) As DataSet
            Dim ds As New DataSet("DETAIL")
            If Not String.IsNullOrEmpty(strSchema) Then ds.ReadXmlSchema(New StringReader(strSchema))
            Dim objData As XmlElement = objDoc.DocumentElement.ChildNodes.OfType(Of XmlElement)().FirstOrDefault(Function(e) e.Name <> "EV" AndAlso e.Name <> "ERRMSG")
            If objData IsNot Nothing Then ds.ReadXml(New StringReader(objData.OuterXml))
            Return ds
        End Function

    End Class

End Namespace
