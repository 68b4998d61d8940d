' Stand-in for the framework's developer helpers (THEMEPROCBSFRW.FRW.TTDeveloper.StrManip): a small
' working replacement. Message texts come from the plain resource files Resources/MSG.<lang>.txt
' (lines "CODE=text") beside the assembly; a language without a file or a code falls back to en-US.
Imports System.IO

Namespace THEMEPROCBSFRW.FRW.TTDeveloper

    Public Class StrManip

        Public Function FnXMLToDS(ByVal strXml As String, Optional ByVal strSchema As String = "") As DataSet
            Dim ds As New DataSet
            If Not String.IsNullOrEmpty(strSchema) Then ds.ReadXmlSchema(New StringReader(strSchema))
            If Not String.IsNullOrEmpty(strXml) Then ds.ReadXml(New StringReader(strXml))
            Return ds
        End Function

        Public Function FnDSToXML(ByVal ds As DataSet) As String
            Return ds.GetXml()
        End Function

        Public Function FNReadResource(ByVal strCode As String, ByVal strLang As String, Optional ByVal strKind As String = "MSG") As String
            Dim strText As String = FnReadFile(strKind, strLang, strCode)
            If strText Is Nothing AndAlso strLang <> "en-US" Then strText = FnReadFile(strKind, "en-US", strCode)
            Return If(strText, "")
        End Function

        ' Root named by DataSetName, one element a row, columns as attributes.
        Public Function FnXMLInAttrFrmt(ByVal ds As DataSet) As String
            Dim objDoc As New XmlDocument
            Dim objRoot As XmlElement = objDoc.AppendChild(objDoc.CreateElement(ds.DataSetName))
            For Each dt As DataTable In ds.Tables
                For Each dr As DataRow In dt.Rows
                    Dim objRow As XmlElement = objRoot.AppendChild(objDoc.CreateElement(dt.TableName))
                    For Each dc As DataColumn In dt.Columns
                        If dc.ColumnMapping <> MappingType.Hidden Then objRow.SetAttribute(dc.ColumnName, Convert.ToString(dr(dc), Globalization.CultureInfo.InvariantCulture))
                    Next
                Next
            Next
            Return objDoc.OuterXml
        End Function

        Private Shared Function FnReadFile(ByVal strKind As String, ByVal strLang As String, ByVal strCode As String) As String
            Dim strFile As String = Path.Combine(AppContext.BaseDirectory, "Resources", strKind & "." & strLang & ".txt")
            If Not File.Exists(strFile) Then Return Nothing
            For Each strLine As String In File.ReadLines(strFile)
                Dim intEq As Integer = strLine.IndexOf("="c)
                If intEq > 0 AndAlso strLine.Substring(0, intEq).Trim() = strCode Then Return strLine.Substring(intEq + 1).Trim()
            Next
            Return Nothing
        End Function

    End Class

End Namespace
