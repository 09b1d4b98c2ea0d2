''' <summary>
''' Object that exports a dynamic content to a static page
''' </summary>
''' <remarks></remarks>
Public Class ExportPage
  ''' <summary>
  ''' Static subroutine that cretae the new page
  ''' </summary>
  ''' <param name="PageInfo"></param>
  ''' <remarks></remarks>
  Public Shared Sub Export(PageInfo As ValueObjects.PortalPage)
    Try

      ' Header and footer pages are never written out as static files.
      If (Management.PortalPage.IsHeaderFooter(PageInfo)) Then
        Return
      End If

      Dim TemplateFile As String = System.Web.HttpContext.Current.Server.MapPath(Management.PortalPage.GetPageTemplateFile(PageInfo))
      Dim Mensaje As String = Nothing
      Dim Template As String = Library.Files.ReadFile(TemplateFile, Mensaje, Nothing)
      ' Each "<WFC:Repository ... />" tag is replaced by its repository's content, and the search
      ' restarts on the updated template. The loop ends when no tag text remains, that is, when
      ' GetEnclosedContent returns "".
      Dim Current As String = Library.Text.GetEnclosedContent(Template, "<WFC:Repository", "/>", 0, False)
      Dim Name As String
      Dim NewName As String
      While Current <> ""
        ' The id is the lower-cased text between "id=" and the next space, so quotes stay in it. `
        ' id="main" runat=...` gives `"main"`, which LoadRepositoryContent turns into "DZmain".
        Name = Library.Text.GetEnclosedContent(Current.ToLower, "id=", Space(1), 0, False)
        NewName = LoadRepositoryContent(PageInfo.Id, Name)
        ' String.Replace swaps every identical copy of the tag at once.
        Template = Template.Replace("<WFC:Repository" & Current & "/>", NewName)
        Current = Library.Text.GetEnclosedContent(Template, "<WFC:Repository", "/>", 0, False)
      End While

      ' The page id is padded to three digits, so page 7 is written as PAGE007.aspx under
      ' Paths.Pages. Any existing file is deleted and the template is then written as UTF-8.
      Dim NewFile As String = System.Web.HttpContext.Current.Server.MapPath(Management.Settings.AppSettings.Paths.Pages & "PAGE" & PageInfo.Id.ToString("000") & ".aspx")
      Mensaje = Nothing
      Library.Files.DeleteFile(NewFile, Mensaje)
      Library.Files.WriteFile(NewFile, Template, Nothing, System.Text.Encoding.UTF8)

    Catch ex As Exception
      ' Any failure is only logged as an Information event and is not rethrown to the caller.
      Monitoring.Events.Raise(Monitoring.EventTypes.Information, "Page Export", ex.ToString, Monitoring.EventCodes.ValdaRex, ex)
    End Try
  End Sub
  Private Shared Function LoadRepositoryContent(PageId As Integer, RepName As String) As String
    Dim Result As String = ""
    ' Published items are listed for the page under the zone key "DZ" plus the repository name
    ' with double quotes removed.
    Dim List As List(Of ValueObjects.PublishedContent) = Management.Content.Published.List(PageId, False, "DZ" & RepName.Replace(Chr(34), ""))
    Dim ImplementedContent As ValueObjects.ExportedContent
    Dim CurrentContent As String
    Dim idx As Short
    For idx = 0 To List.Count - 1
      CurrentContent = List(idx).Content
      ' An item with no dates, no readers and no ContentIndex is emitted as raw content; any other
      ' item is wrapped in a loader control.
      If (List(idx).StartDate.HasValue() Or List(idx).EndDate.HasValue Or List(idx).Readers <> "" Or List(idx).ContentIndex <> Nothing) Then
        ImplementedContent = New ValueObjects.ExportedContent
        ImplementedContent.EndDate = List(idx).EndDate
        ImplementedContent.StartDate = List(idx).StartDate
        If (List(idx).Readers <> "") Then
          ' When Readers is set, both readers and content are decrypted before being packed into
          ' the ExportedContent.
          ImplementedContent.Readers = Library.Encryption.Decrypt(List(idx).Readers)
          ImplementedContent.Content = Library.Encryption.Decrypt(List(idx).Content)
        Else
          ImplementedContent.Readers = ""
          ImplementedContent.Content = List(idx).Content
        End If
        ImplementedContent.ContentIndex = List(idx).ContentIndex

        ' The Configuration attribute carries the ExportedContent serialized in binary form by
        ' ConvertObjectToString. The control id is "CONTENT_" plus the ContentId.
        CurrentContent = "<WFC:ExportedLoader id=""CONTENT_" & List(idx).ContentId & """ runat=""server"" Configuration=""" & Library.Objects.ConvertObjectToString(ImplementedContent, System.Configuration.SettingsSerializeAs.Binary) & """/>"
      End If
      ' Items are concatenated in list order with no separator.
      Result &= CurrentContent
    Next

    Return Result
  End Function
End Class
