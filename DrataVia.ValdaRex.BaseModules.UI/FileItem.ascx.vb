' Renders one file as a download link. Labels inside the link show the title and, depending on the
' files settings, the description, category, creator and creation date.
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.BaseModules.Management.Files
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI

Partial Public Class FileItem
    Inherits Global.System.Web.UI.UserControl

    Friend Sub LoadItem(settings As FilesSettings, file As Management.Files.FileItem)
        lnkFile.NavigateUrl = file.Url
        lnkFile.Attributes.Add("data-type", file.FileType)
        ' Trim removes the trailing space when FileType is empty, so the class is just "file".
        lnkFile.CssClass = String.Format("file {0}", file.FileType).Trim
        lnkFile.Attributes.Add("download", file.FileName)
        lnkFile.ToolTip = String.Format("Download '{0}'", file.FileName)
        ' The title is always shown, and its value is HTML-encoded before it goes into the label.
        lnkFile.Controls.Add(New Label() With {.CssClass = "title", .Text = HttpUtility.HtmlEncode(file.Name)})
        ' The description appears whenever ShowDescription is on. A blank description is replaced
        ' by the glossary's empty-description text.
        AddField(lnkFile, "description", settings.ShowDescription, If(String.IsNullOrWhiteSpace(file.Description), MngGlossary.GetText("emptyfiledescription"), HttpUtility.HtmlEncode(file.Description)))
        AddField(lnkFile, "category", (settings.ShowCategory AndAlso Not String.IsNullOrWhiteSpace(file.Category)), HttpUtility.HtmlEncode(file.Category))
        AddField(lnkFile, "creator", (settings.ShowCreator AndAlso Not String.IsNullOrWhiteSpace(file.Creator)), HttpUtility.HtmlEncode(file.Creator))
        AddField(lnkFile, "creation", (settings.ShowDate AndAlso Not String.IsNullOrWhiteSpace(CStr(file.Creation.Value))), HttpUtility.HtmlEncode(CStr(file.Creation.Value)))
    End Sub

    ''' <summary>
    ''' The key doubles as the label's CSS class, and nothing is added when show is False.
    ''' </summary>
    Private Sub AddField(p As Control, key As String, show As Boolean, value As String)
        If show Then
            p.Controls.Add(New Label() With {.CssClass = key, .Text = value})
        End If
    End Sub

End Class
