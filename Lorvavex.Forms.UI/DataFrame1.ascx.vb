' A user control that lists a form's data sources in a repeater, keeping only those whose provider
' is a formula provider when IsFormulaContent is set, or only the non-formula ones otherwise,
' sorted by title. Each row gets its provider as a CSS class, a checkbox titled with the source,
' an edit link that calls a client script with the encrypted form id and source identifier, and a
' confirmable remove button. Remove clicks come back through ItemCommand, which deletes the
' configuration and rebinds. RefreshContent lets the owning editor rebind after outside changes.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.Library
Imports Lorvavex.Forms
Imports Lorvavex.Forms.Providers
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Structs
Imports DrataVia.Globalization
Partial Public Class DataFrame1
    Inherits EditorChildControl

    ''' <summary>
    ''' Read on every bind, so it must be set before Load or RefreshContent to list the intended
    ''' provider family.
    ''' </summary>
    Public Property IsFormulaContent As Boolean

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            ' Without a form id, the first request leaves the repeater unbound.
            If FormId = 0 Then Exit Sub

            LoadDataSources()
        End If

        ' Runs on postbacks too: an already expired, private, no-store response stops the browser
        ' from redisplaying a list from before a removal.
        Response.Cache.SetExpires(System.DateTime.Now.AddMinutes(-1))
        Response.Cache.SetCacheability(HttpCacheability.Private)
        Response.Cache.SetValidUntilExpires(False)
        Response.Cache.SetNoStore()
    End Sub
    Friend Sub RefreshContent()

        LoadDataSources()
    End Sub

    Private Sub LoadDataSources()

        Dim allowedProviders As List(Of String)
        If IsFormulaContent Then
            allowedProviders = FormsDataSources.ListProviders.Where(Function(p) p.IsFormsFormulaProvider).Select(Function(p) p.Identifier).ToList()
        Else
            allowedProviders = FormsDataSources.ListProviders.Where(Function(p) Not p.IsFormsFormulaProvider).Select(Function(p) p.Identifier).ToList()
        End If

        If FormDataSources IsNot Nothing Then
            ' A source whose Provider is not among the selected identifiers is dropped; with
            ' formula provider A and plain provider B, non-formula mode shows only B sources.
            rptSources.DataSource = FormDataSources.Where(Function(d) allowedProviders.Contains(d.Provider)).Select(Function(d) d).OrderBy(Function(d) d.Title)
            rptSources.DataBind()
        Else
            ' Binding an empty list clears rows left from an earlier bind.
            rptSources.DataSource = New List(Of DataSourceConfig)
            rptSources.DataBind()
        End If
    End Sub

    Private Sub rptSources_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rptSources.ItemDataBound

        If e.Item.ItemType = ListItemType.Item OrElse e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim dsCfg As DataSourceConfig = CType(e.Item.DataItem, DataSourceConfig)
            Dim dsStart As HtmlControls.HtmlGenericControl = CType(e.Item.FindControl("dsStart"), HtmlControls.HtmlGenericControl)

            ' A class of "row" with provider "sql" becomes "row sql"; an existing provider name is
            ' not added twice.
            If dsStart.Attributes("class") Is Nothing Then
                dsStart.Attributes.Add("class", dsCfg.Provider)
            ElseIf Not dsStart.Attributes("class").Contains(dsCfg.Provider) Then
                dsStart.Attributes("class") = String.Format("{0} {1}", dsStart.Attributes("class"), dsCfg.Provider)
            End If

            Dim chkName As CheckBox = TryCast(e.Item.FindControl("chkname"), CheckBox)
            If chkName IsNot Nothing Then chkName.Text = dsCfg.Title

            Dim hlFullEditor As HyperLink = TryCast(e.Item.FindControl("lnkedit"), HyperLink)
            If hlFullEditor IsNot Nothing Then
                ' First throws when no registered provider has this identifier.
                Dim DSPTitle As String = FormsDataSources.ListProviders.Where(Function(p) p.Identifier = dsCfg.Provider).Select(Function(p) p.Title).First
                DSPTitle = String.Format(MngGlossary.GetText("configtitle"), DSPTitle)
                ' The form id and source identifier are encrypted before being placed in the
                ' client-side call.
                hlFullEditor.NavigateUrl = String.Format("javascript:OpenEditDataSource('{0}','{1}','{2}');", Encryption.EncNumber(FormId), Encryption.EncQueryStr(dsCfg.Identifier), DSPTitle)
                hlFullEditor.Text = String.Format(Glossary.GetText("edit"), String.Empty).Trim
                hlFullEditor.ToolTip = hlFullEditor.Text
            End If


            Dim lnkRemove = TryCast(e.Item.FindControl("lnkremove"), IButtonControl)
            If lnkRemove IsNot Nothing Then
                lnkRemove.CommandName = "remove"
                ' The source identifier travels back to ItemCommand as the argument of the remove
                ' command.
                lnkRemove.CommandArgument = dsCfg.Identifier
                lnkRemove.Text = String.Format(Glossary.GetText("delete"), String.Empty).Trim
                Dim wcRemove As WebControl = TryCast(lnkRemove, WebControl)
                If wcRemove IsNot Nothing Then
                    wcRemove.ToolTip = MngGlossary.GetText("B9")
                    ' Cancelling the confirm returns false, which stops the postback.
                    wcRemove.Attributes.Add("onclick", String.Format("return confirm('{0}');", String.Format(Glossary.GetText("msgsurem"), Glossary.GetText("record"))))
                End If

            End If
        End If
    End Sub
    Private Sub rptSources_ItemCommand(source As Object, e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rptSources.ItemCommand
        If e.CommandName = "remove" Then

            RemoveDataSourcesConfig(CStr(e.CommandArgument))
            ' Rebinding makes the removed row disappear in the same response.
            LoadDataSources()

        End If
    End Sub

End Class
