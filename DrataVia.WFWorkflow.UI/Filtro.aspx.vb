' Edits one filter record, identified by ItemId: it shows and saves the filter's name and manages
' its items, each pairing a portal, or a portal and area, with an access restriction. On the first
' request Page_Load sets the captions, fills the name and binds the item list, and later postbacks
' go to the button and list handlers. Each handler reloads the filter through Filtro.GetInfo and
' calls CancelWindow when nothing usable comes back. Adding or deleting an item rebinds the list
' through MontaLista, while saving the name ends with CloseAndRefresh.
Imports DrataVia.Globalization
Imports DrataVia.WebControls
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.UI
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.Processo.Configuration

Partial Public Class Filtro
    Inherits ComponentEditorFactory

#Region "Declarations"

    Public Overrides ReadOnly Property ModuloGuid As String
        Get
            Return "9F766967-CA15-42D6-8A42-6BE0C89B301F"
        End Get
    End Property

#End Region

#Region "Event Handlers"

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        ' Loading only on the first request keeps a name the user has just typed from being
        ' replaced by the stored one before btnok_Click reads it.
        If Not IsPostBack Then
            TrataRegionalization()
            RecuperaItem()
            MontaLista()
        End If
        Page.Title = String.Format(Glossary.GetText("edition", Nothing), Services.MngGlossary.GetText("filter").ToLower())
    End Sub

#End Region

#Region "Methods"

    Private Sub TrataRegionalization()
        lblnome.Text = Services.MngGlossary.GetText("name")
        lblarea.Text = Glossary.GetText("portal", Nothing) & "<br />" & Glossary.GetText("area", Nothing)
        lblrole.Text = Glossary.GetText("accesslist", Nothing)
        btnadd.Text = String.Format(Glossary.GetText("add", Nothing), Services.MngGlossary.GetText("filter").ToLower()).Trim()
        btnok.Text = Glossary.GetText("ok", Nothing)
        btncancel.Value = Glossary.GetText("cancel", Nothing)
        btncancel.Attributes.Add("onclick", "CancelEdit();")
        obrnome.ErrorMessage = Glossary.GetText("required", Nothing)
    End Sub

    Private Sub RecuperaItem()
        Dim o As Objects.Filtro = Services.Processo.Configuration.Filtro.GetInfo(ItemId, Nothing)

        ' A missing filter or a negative Id counts as unusable, while an Id of zero passes; every
        ' handler that loads the filter repeats this guard.
        If Not (o IsNot Nothing AndAlso o.Id >= 0) Then
            CancelWindow()
            Exit Sub
        End If

        txtnome.Text = o.Nome

    End Sub

    Private Sub MontaLista()
        Dim p As New List(Of String)
        ' Unlike RecuperaItem, this load passes a property path list naming Itens(0).PortalId, and
        ' the returned items become the list's data source.
        p.Add("Itens(0).PortalId")

        Dim o As Objects.Filtro = Services.Processo.Configuration.Filtro.GetInfo(ItemId, p)

        If Not (o IsNot Nothing AndAlso o.Id >= 0) Then
            CancelWindow()
            Exit Sub
        End If

        lstfiltros.DataSource = o.Itens
        lstfiltros.DataBind()

    End Sub

    Protected Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click

        Dim o As Objects.Filtro = Services.Processo.Configuration.Filtro.GetInfo(ItemId, Nothing)

        If Not (o IsNot Nothing AndAlso o.Id >= 0) Then
            CancelWindow()
            Exit Sub
        End If

        ' Only the name is updated here; items are created and deleted separately through
        ' Filtro.Item.
        o.Nome = txtnome.Text

        Try
            Services.Processo.Configuration.Filtro.Update(o)
        Catch ex As Exception

            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", _
                 "alert('" & String.Format(Glossary.GetText("errupdatem", Nothing), _
                                   Services.MngGlossary.GetText("filter")) & "');", True)
        End Try

        CloseAndRefresh()

    End Sub

    Private Sub lstfiltros_ItemDataBound(sender As Object, e As DataListItemEventArgs) Handles lstfiltros.ItemDataBound


        ' Only data rows get a delete button and label, since header, footer and separator rows
        ' carry no DataItem.
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then

            Dim o As WFWorkflow.Objects.FiltroItem = CType(e.Item.DataItem, WFWorkflow.Objects.FiltroItem)

            Dim btndelete As ImageButton = CType(e.Item.FindControl("btndelete"), ImageButton)
            btndelete.CommandName = "DELETE"
            ' The item Id travels as the command argument and is read back with CInt in
            ' lstfiltros_ItemCommand.
            btndelete.CommandArgument = CStr(o.Id)

            Dim l As System.Web.UI.WebControls.Label = CType(e.Item.FindControl("lblitem"), System.Web.UI.WebControls.Label)

            ' A nonzero AreaId shows as "Portal / Area" and AreaId 0 shows the portal name alone;
            ' either way the access names follow after " - ".
            If o.AreaId <> 0 Then
                Dim a As ValdaRex.ValueObjects.Area = ValdaRex.Management.Area.GetInfo(o.AreaId)

                l.Text = a.Portal.Name & " / " & a.Name
            Else
                Dim p As ValdaRex.ValueObjects.Portal = ValdaRex.Management.Portal.GetInfo(o.PortalId)
                l.Text = p.Name
            End If

            l.Text &= " - " & PublicMethods.GetAccessNames(o.Restricao)

        End If

    End Sub

    Private Sub btnadd_Click(sender As Object, e As EventArgs) Handles btnadd.Click

        Dim p As New List(Of String)
        p.Add("Itens(0).PortalId")
        Dim o As Objects.Filtro = Services.Processo.Configuration.Filtro.GetInfo(ItemId, p)

        If Not (o IsNot Nothing AndAlso o.Id >= 0) Then
            CancelWindow()
            Exit Sub
        End If

        ' Checks run in order: a portal must be chosen, at least one access value must be
        ' selected, and no conflicting item may exist. The first failure shows an alert and
        ' returns without creating anything.
        If portalpicker.CurrentPortal = 0 Then

            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error",
                                                     "alert('" & String.Format(Glossary.GetText("errselectm", Nothing), Glossary.GetText("portal", Nothing)) & "');", True)

            Exit Sub
        End If

        If listaacesso.SelectedValues = "" Then

            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error",
                                                    "alert('" & Services.MngGlossary.GetText("errrestrict") & "');", True)

            Exit Sub
        End If

        Dim _item As FiltroItem

        ' With no area chosen, the new item conflicts with any existing item of the same portal,
        ' whatever its area.
        If portalpicker.CurrentArea = 0 Then

            For _index = 0 To o.Itens.Count - 1

                If o.Itens.ElementAtOrDefault(_index).PortalId = portalpicker.CurrentPortal Then

                    Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error",
                                                               "alert('" & Services.MngGlossary.GetText("errconflict") & "');", True)

                    Exit Sub

                End If

            Next

        Else

            ' With an area chosen, only an exact portal and area match conflicts. For example, if
            ' portal 5 already has an area-0 item, adding portal 5 with area 3 compares 3 with 0
            ' and is allowed.
            For _index = 0 To o.Itens.Count - 1

                If o.Itens.ElementAtOrDefault(_index).PortalId = portalpicker.CurrentPortal And _
                             o.Itens.ElementAtOrDefault(_index).AreaId = portalpicker.CurrentArea Then

                    Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error",
                                                               "alert('" & Services.MngGlossary.GetText("errconflict") & "');", True)

                    Exit Sub

                End If

            Next

        End If

        _item = New FiltroItem

        _item.AreaId = portalpicker.CurrentArea
        _item.Filtro = o
        _item.PortalId = portalpicker.CurrentPortal
        _item.Restricao = listaacesso.SelectedValues


        ' Create reports failure with a negative return; in that case the alert is shown and the
        ' list is left as it was.
        If Services.Processo.Configuration.Filtro.Item.Create(_item) < 0 Then

            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error",
                                                  "alert('" & String.Format(Glossary.GetText("errupdatem", Nothing), Services.MngGlossary.GetText("filter")) & "');", True)

            Exit Sub

        End If


        ' On success the filter is reloaded so the new item appears in the rebound list.
        MontaLista()

    End Sub

    ''' <summary>
    ''' Deletes the item whose Id the row's button carries, then rebinds. If the conversion or
    ''' Delete throws, an alert is shown and the list keeps its previous binding.
    ''' </summary>
    Private Sub lstfiltros_ItemCommand(source As Object, e As DataListCommandEventArgs) Handles lstfiltros.ItemCommand

        Try

            Services.Processo.Configuration.Filtro.Item.Delete(CInt(e.CommandArgument))
            MontaLista()

        Catch ex As Exception
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", _
                                            "alert('" & Glossary.GetText("errdelete", Nothing) & "');", True)
        End Try

    End Sub

#End Region

End Class
