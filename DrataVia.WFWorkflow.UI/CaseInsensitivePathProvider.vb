Imports System.IO
Imports System.Web.Hosting

''' <summary>
''' Finds the site's pages, controls and files in whatever case their virtual path is asked for, as the host the
''' program was written for does: the code asks e.g. for "/wfcontent/modules/wfworkflow/itemprocesso/criacao.ascx"
''' (ItemProcesso/Criacao.ascx), while Mono finds a file only in the case it stands in. A path that stands as asked
''' is left to the provider before this one. Registered at the application's start.
''' </summary>
Public Class CaseInsensitivePathProvider
    Inherits VirtualPathProvider

    ''' <summary>The path of the file or folder that stands under the asked path in another case, or Nothing.</summary>
    Private Function Found(virtualPath As String) As String
        Dim physical As String = HostingEnvironment.ApplicationPhysicalPath
        Dim result As String = "~"
        For Each part In VirtualPathUtility.ToAppRelative(virtualPath).TrimStart("~"c).Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
            If Not Directory.Exists(physical) Then Return Nothing
            Dim entry As String = Directory.GetFileSystemEntries(physical).FirstOrDefault(Function(e) String.Equals(Path.GetFileName(e), part, StringComparison.OrdinalIgnoreCase))
            If entry Is Nothing Then Return Nothing
            physical = entry
            result &= "/" & Path.GetFileName(entry)
        Next
        Return VirtualPathUtility.ToAbsolute(result)
    End Function

    Public Overrides Function FileExists(virtualPath As String) As Boolean
        If Previous.FileExists(virtualPath) Then Return True
        Dim other As String = Found(virtualPath)
        Return other IsNot Nothing AndAlso Previous.FileExists(other)
    End Function

    Public Overrides Function DirectoryExists(virtualDir As String) As Boolean
        If Previous.DirectoryExists(virtualDir) Then Return True
        Dim other As String = Found(virtualDir)
        Return other IsNot Nothing AndAlso Previous.DirectoryExists(other)
    End Function

    Public Overrides Function GetFile(virtualPath As String) As VirtualFile
        If Previous.FileExists(virtualPath) Then Return Previous.GetFile(virtualPath)
        Return Previous.GetFile(If(Found(virtualPath), virtualPath))
    End Function

End Class
