' Reads an embedded manifest resource of the executing assembly as text. Names starting with the
' fixed prefix are used as full resource names, while others are matched by suffix.
Imports System.IO
Imports System.Reflection

Namespace FormsCompiler
Public Module ResourceReader
    Public Function ReadResourceContent(name As String) As String
        Dim r As String
        Dim objAssembly As Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim resName As String = name
        If Not name.StartsWith("DrataVia.SelbeRa.Engine") Then
            ' Single throws unless exactly one resource name ends with a dot plus the given name.
            resName = (From str In objAssembly.GetManifestResourceNames Where str.EndsWith(String.Format(".{0}", name))).Single()
        End If
        Using s As Stream = objAssembly.GetManifestResourceStream(resName)
            Using sr As StreamReader = New StreamReader(s)
                r = sr.ReadToEnd
            End Using
        End Using
        Return r
    End Function
End Module

End Namespace
