' Script-callable service for tag suggestions: it returns at most count names from
' Management.Tags.ListbyTag for prefixText and caches the list per prefix.
Imports System.Web.Services
Imports System.Web.Services.Protocols

<System.Web.Services.WebService(Namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<System.Web.Script.Services.ScriptService()> _
Public Class WFTags1
    Inherits System.Web.Services.WebService

    <WebMethod()> Public Function GetTags(ByVal prefixText As String, ByVal count As Integer) As String()

        Dim tags As List(Of String)

        ' Prefixes shorter than three characters get an empty array, with no lookup and no cache
        ' access.
        If prefixText.Length >= 3 Then
            tags = DirectCast(Library.CacheManagement.GetFromCache("WFTAGS_" & prefixText), List(Of String))

            If tags Is Nothing Then
                tags = New List(Of String)

                Dim tagList As New ArrayList
                tagList = Management.Tags.ListbyTag(prefixText)

                If count > tagList.Count Then
                    count = tagList.Count
                End If

                For i As Integer = 0 To count - 1
                    tags.Add(CStr(tagList(i)))
                Next

                ' The cache key holds only the prefix. A later call with a larger count therefore
                ' gets the list already trimmed to the first call's count.
                Library.CacheManagement.SaveToCache("WFTAGS_" & prefixText, tags)
            End If
        Else
            tags = New List(Of String)
        End If

        Return tags.ToArray()

    End Function

End Class
