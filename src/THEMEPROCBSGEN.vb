Namespace THEMEPROCBSGEN

    ''' <summary>
    ''' Reads and changes the ev values that FuncGetXMLString hands over: element 0 of the array
    ''' holds the values keyed by ev name (keys are case-insensitive), element 1 the names in order.
    ''' </summary>
    Public Class clsTHEMEPROCBSGEN

        Public Function FnRtnEntColValue(ByVal ColnEntVar() As Collection, ByVal strName As String) As String
            If ColnEntVar Is Nothing OrElse Not ColnEntVar(0).Contains(strName) Then Return ""
            Return ColnEntVar(0)(strName)
        End Function

        ' Sets the value, adding a name not yet there.
        Public Function FnChngEntColValues(ByVal ColnEntVar() As Collection, ByVal strName As String, ByVal objValue As Object)
            Dim strValue As String = If(objValue Is Nothing OrElse IsDBNull(objValue), "", CStr(objValue))
            If ColnEntVar(0).Contains(strName) Then
                ColnEntVar(0).Remove(strName)
            Else
                ColnEntVar(1).Add(strName)
            End If
            ColnEntVar(0).Add(strValue, strName)
        End Function

    End Class

End Namespace
