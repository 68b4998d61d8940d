''' <summary>
''' Does the front end's part: creates the screen class named on the command line, sets its schema
''' and caption XML from files when given, calls the named method with the request XML file (and
''' the method's other arguments from the command line) and prints each returned string.
''' Usage: Example SCREEN METHOD REQUEST.xml [ARG...] [--schema FILE] [--caption FILE]
''' </summary>
Module Program

    Function Main(ByVal args() As String) As Integer
        Dim lstArgs As List(Of String) = args.ToList()
        Dim strSchema As String = FnTakeOption(lstArgs, "--schema")
        Dim strCaption As String = FnTakeOption(lstArgs, "--caption")
        If lstArgs.Count < 3 Then
            Console.Error.WriteLine("usage: Example SCREEN METHOD REQUEST.xml [ARG...] [--schema FILE] [--caption FILE]")
            Return 2
        End If
        Dim objScreen As Object = Activator.CreateInstance(GetType(THEMEPROCBS.OM_ARCFiling).Assembly.GetType("THEMEPROCBS." & lstArgs(0), True))
        If strSchema IsNot Nothing Then objScreen.ScrXmlSchema = File.ReadAllText(strSchema)
        If strCaption IsNot Nothing Then objScreen.ScrXmlCaption = File.ReadAllText(strCaption)
        Dim objMethod As Reflection.MethodInfo = objScreen.GetType().GetMethod(lstArgs(1))
        Dim strXml As String = File.ReadAllText(lstArgs(2))
        Dim objExtra As IEnumerator(Of String) = lstArgs.Skip(3).GetEnumerator()
        Dim arrCall As New List(Of Object)
        For Each objPar As Reflection.ParameterInfo In objMethod.GetParameters()
            If objPar.ParameterType Is GetType(String) AndAlso objPar.Name.ToLower().Contains("xml") AndAlso Not arrCall.Contains(strXml) Then
                arrCall.Add(strXml)
            ElseIf objExtra.MoveNext() Then
                arrCall.Add(Convert.ChangeType(objExtra.Current, objPar.ParameterType))
            ElseIf objPar.HasDefaultValue Then
                arrCall.Add(objPar.DefaultValue)
            Else
                arrCall.Add(If(objPar.ParameterType.IsValueType, Activator.CreateInstance(objPar.ParameterType), ""))
            End If
        Next
        Dim objResult As Object = objMethod.Invoke(objScreen, arrCall.ToArray())
        If objResult Is Nothing Then Console.WriteLine("(Nothing)")
        For Each strOut As String In If(TypeOf objResult Is String(), CType(objResult, String()), New String() {CStr(objResult)})
            If strOut IsNot Nothing Then Console.WriteLine(strOut)
        Next
        Return 0
    End Function

    Private Function FnTakeOption(ByVal lstArgs As List(Of String), ByVal strName As String) As String
        Dim intAt As Integer = lstArgs.IndexOf(strName)
        If intAt < 0 OrElse intAt + 1 >= lstArgs.Count Then Return Nothing
        Dim strValue As String = lstArgs(intAt + 1)
        lstArgs.RemoveRange(intAt, 2)
        Return strValue
    End Function

End Module
