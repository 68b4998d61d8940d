' Stand-in for the framework's configuration (THEMEPROCBSFRW.FRW.CBS_Config): the connection string
' comes from the environment variable THEMEPROCBS_CNSTR, else from the settings file
' THEMEPROCBS.settings beside the assembly (first line that is not a comment).
Imports System.IO

Namespace THEMEPROCBSFRW.FRW.CBS_Config

    Public Class CBS_Config

        Public Function GetCnStr() As String
            Dim strCnStr As String = Environment.GetEnvironmentVariable("THEMEPROCBS_CNSTR")
            If Not String.IsNullOrEmpty(strCnStr) Then Return strCnStr
            Dim strFile As String = Path.Combine(AppContext.BaseDirectory, "THEMEPROCBS.settings")
            If Not File.Exists(strFile) Then Return ""
            Return File.ReadAllLines(strFile).Select(Function(l) l.Trim()).FirstOrDefault(Function(l) l <> "" AndAlso Not l.StartsWith("#"))
        End Function

    End Class

End Namespace
