' Lists the data sources of the form being edited by the ancestor AlvitixMobileEdit and lets the
' user edit or remove them. The repeater is bound on the first request and again whenever a
' postback carries the "UpdateDataPanel" argument. The edit link calls the header script LoadEdit,
' which opens the configuration dialog in the parent window. The remove command deletes the source
' and rebinds the list.
Imports SELVILOR.Alvitix.Objects
Imports DrataVia.Globalization.Glossary
Imports DrataVia.Library.Encryption
Imports DrataVia.ServerControls
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class AlvitixData
    Inherits System.Web.UI.UserControl
    ''' <summary>
    ''' This is read through EditorForm on every access, so it depends on the four-parent cast.
    ''' </summary>
    Private ReadOnly Property FormId() As Integer
        Get
            Return EditorForm.FormId
        End Get
    End Property

    Public ReadOnly Property EditorForm() As AlvitixMobileEdit
        Get
            ' Assumes this control sits exactly four parents below a AlvitixMobileEdit; moving it in
            ' the markup makes this cast throw.
            Return CType(Parent.Parent.Parent.Parent, AlvitixMobileEdit)
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' On a first request with FormId 0 the handler exits early, so neither the script nor the
        ' cache headers are added.
        If Not Page.IsPostBack Then
            If FormId = 0 Then Exit Sub
            LoadDataSources()

        End If
        ' A client postback whose event argument is "UpdateDataPanel" rebinds the list even though
        ' this is a postback.
        Dim target As String = Request("__EVENTARGUMENT")
        If Not String.IsNullOrWhiteSpace(target) AndAlso target.Equals("UpdateDataPanel") Then
            LoadDataSources()
        End If
        ' Controls added to the header at runtime are not kept between requests, so the script is
        ' added again on every request.
        AddScripts()
        'avoid cache
        Response.Cache.SetExpires(DateTime.Now.AddMinutes(-1))
        Response.Cache.SetCacheability(HttpCacheability.Private)
        Response.Cache.SetValidUntilExpires(False)
        Response.Cache.SetNoStore()
    End Sub

    Private Sub rptSources_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rptSources.ItemDataBound
        ' Header, footer and separator items carry no DataItem, so only data rows are filled in.
        If e.Item.ItemType = ListItemType.AlternatingItem OrElse e.Item.ItemType = ListItemType.Item Then
            Dim ds As DataSource = DirectCast(e.Item.DataItem, DataSource)
            Dim chk As CheckBox = TryCast(e.Item.FindControl("chkname"), CheckBox)
            If chk IsNot Nothing Then
                chk.Text = ds.Title
            End If
            Dim link As HyperLink = TryCast(e.Item.FindControl("lnkedit"), HyperLink)
            If link IsNot Nothing Then
                If Not ds.IsEditable Then
                    link.Visible = False
                Else
                    link.Visible = True
                    link.NavigateUrl = String.Format("javascript:LoadEdit('{0}');", EncNumber(ds.Id))
                    ' Any placeholder in the glossary text is filled with an empty string, and the
                    ' spacing left behind is trimmed.
                    link.Text = String.Format(GetText("edit", Nothing), String.Empty).Trim
                    link.ToolTip = link.Text
                End If
            End If
            Dim lnk As IButtonControl = TryCast(e.Item.FindControl("lnkremove"), IButtonControl)
            If lnk IsNot Nothing Then
                lnk.CommandName = "remove"
                lnk.CommandArgument = ds.Id.ToString()
                lnk.Text = String.Format(GetText("delete", Nothing), String.Empty).Trim()

                Dim webCtrl As WebControl = TryCast(lnk, WebControl)
                If webCtrl IsNot Nothing Then
                    webCtrl.ToolTip = "Excluir fonte de dados"
                    ' If the user cancels the confirm dialog, it returns false and the postback
                    ' never happens.
                    webCtrl.Attributes.Add("onclick", String.Format("return confirm('{0}');", String.Format(GetText("msgsurem", Nothing), GetText("record", Nothing))))


                End If
            End If
        End If
    End Sub

    Private Sub rptSources_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rptSources.ItemCommand
        Dim cmdName = e.CommandName
        Select Case cmdName
            Case "remove"
                ' A source that is not found, or that has Id 0, is skipped. Otherwise the object's
                ' own Delete runs before Management deletes it by id.
                Dim ds As DataSource = Management.DataSource.GetInfo(CInt(e.CommandArgument), False)
                If ds IsNot Nothing AndAlso ds.Id <> 0 Then
                    ds.Delete()
                    Management.DataSource.Delete(CInt(e.CommandArgument))
                    LoadDataSources()
                End If

        End Select

    End Sub


    Private Sub AddScripts()
        Dim SB As New StringBuilder
        SB.AppendLine("<script language=""javascript"">")
        SB.AppendLine("   function LoadEdit(dataSourceId){")
        ' The form id is passed through EncNumber on the server, and the data source id is
        ' appended in the browser.
        SB.AppendFormat("       parent.radopen('DataSourceConfig.aspx?FORMID={0}&DSID=' + dataSourceId, ""EditDialog"");", EncNumber(FormId))
        SB.AppendLine()
        SB.AppendLine("   }")
        SB.AppendLine("</script>")
        Page.Header.Controls.Add(New LiteralControl(SB.ToString))
    End Sub

    Private Overloads Sub LoadDataSources()
        ' Every bind also calls ResetContextItems on the editor form.
        If FormId >= 1 Then
            rptSources.DataSource = Management.DataSource.List(FormId, True, Nothing, True)
            rptSources.DataBind()
            EditorForm.ResetContextItems()

        End If

    End Sub
End Class
