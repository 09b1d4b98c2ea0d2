Imports System.IO

Namespace Global.DrataVia.SelbeRa.Toolbox

    ''' <summary>
    ''' Reads and writes the form files (layout, configuration, generated controls) as UTF-8 text.
    ''' UserId names who asks (-1 for the generator itself) in the trace.
    ''' </summary>
    Public NotInheritable Class File

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The file's text; an empty string when the file does not exist.
        ''' </summary>
        Public Shared Function Read(ByVal Path As String, Optional ByVal UserId As Integer = -1) As String
            DrataVia.Library.Trace.Write("SelbeRa.Toolbox.File.Read", String.Format("{0} [{1}]", Path, UserId))
            If Not IO.File.Exists(Path) Then Return String.Empty
            Return IO.File.ReadAllText(Path, System.Text.Encoding.UTF8)
        End Function

        ''' <summary>
        ''' Writes the text over the file, creating its folder when missing.
        ''' </summary>
        Public Shared Sub Write(ByVal Path As String, ByVal Content As String, Optional ByVal UserId As Integer = -1)
            DrataVia.Library.Trace.Write("SelbeRa.Toolbox.File.Write", String.Format("{0} [{1}]", Path, UserId))
            Dim folder As String = IO.Path.GetDirectoryName(Path)
            If Not String.IsNullOrEmpty(folder) AndAlso Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)
            IO.File.WriteAllText(Path, If(Content, String.Empty), System.Text.Encoding.UTF8)
        End Sub

    End Class

End Namespace
