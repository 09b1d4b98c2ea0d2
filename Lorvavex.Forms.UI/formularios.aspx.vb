' Lists the web forms of the area chosen in a portal picker in a paged, sortable grid, and lets an
' administrator delete or export a form through hidden-field postbacks. Each request first checks
' a feature license and the user's admin access. The first request then localizes labels and grid
' headers. CheckPostbackActions runs any command held in PostBackHidden before BindList refills
' the grid from FormManagement.List for the current area. After load, Pages_LoadComplete picks a
' readable area when none is chosen, or rebinds when the picker's area differs from the one kept
' in SelectedAreaId.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports DrataVia.AccessManagement
Imports DrataVia.DataMapper
Imports DrataVia.ValdaRex
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Globalization
Imports DrataVia.Monitoring
Imports DrataVia.Library

Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Engine
Imports Lorvavex.Forms.Objects
Imports MngGlossary = Lorvavex.Forms.Management.MngGlossary

Partial Public Class Formularios
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' ************************************************************************************
        ' * Check product license
        ' ************************************************************************************
        If Not SELVILOR.License.Manager.IsFeatureLicensed("ED8E462C-FACD-47b0-A6E6-6B082281F43C") Then
            ' Response.Redirect with one argument ends the response, so nothing below runs when
            ' the feature is not licensed.
            Response.Redirect(DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm")
        End If

        ' ************************************************************************************
        ' * Check user access
        ' ************************************************************************************
        ' Admin access is checked on every request, postbacks (the delete and export below)
        ' included.
        PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/LorvavexForms/Formularios.aspx")
        ' Texts are set only on the first request; postbacks rely on the controls keeping them in
        ' view state.
        If Not IsPostBack Then
            TrataRegionalization()
        End If

        ' Commands run before the bind below, so a deleted form is already gone when the list is
        ' rebuilt.
        CheckPostbackActions()

        ' The grid is rebound on every request, postbacks included, so it always shows current
        ' data.
        BindList()

        Page.Title = MngGlossary.GetText("webforms")

        ' Pressing Enter in the form submits through the search button.
        Form.DefaultButton = Me.btnbuscar.UniqueID

    End Sub

    Protected ReadOnly Property ConfirmDeleteMessage() As String
        Get
            ' The glossary text gets the lowercased form noun in its placeholder; the markup reads
            ' this for the delete confirmation.
            Return String.Format(Glossary.GetText("msgsuref", Nothing), MngGlossary.GetText("T92").ToLower)
        End Get
    End Property

    Protected ReadOnly Property SelectAFormMessage() As String
        Get
            Return MngGlossary.GetText("E36")
        End Get
    End Property

    Private Sub TrataRegionalization()
        ' Formatting with an empty argument and trimming drops the placeholder, so a text such as
        ' "Add {0}" becomes "Add".
        Me.lnkadd.Text = String.Format(Glossary.GetText("add", Nothing), "").Trim
        Me.lnkconfig.Text = String.Format(Glossary.GetText("configure", Nothing), "").Trim
        Me.lnkdelete.Text = String.Format(Glossary.GetText("delete", Nothing), "").Trim
        Me.lnkrefresh.Text = Glossary.GetText("refresh", Nothing).ToLower
        Me.lnkexport.Text = Glossary.GetText("export", Nothing).ToLower
        Me.lnkdownload.Text = MngGlossary.GetText("B16")
        Me.lnkupload.Text = MngGlossary.GetText("B17")
        Me.lnktest.Text = MngGlossary.GetText("T65")

        Me.btnbuscar.Text = String.Format(Glossary.GetText("search", Nothing), "").Trim

        Me.grdFormulario.PagerStyle.PagerTextFormat = MngGlossary.GetText("pagertext")
        Me.grdFormulario.SortingSettings.SortToolTip = MngGlossary.GetText("clicksort")
        Me.grdFormulario.MasterTableView.NoMasterRecordsText = String.Format(Glossary.GetText("errnotfoundm", Nothing), MngGlossary.GetText("T92").ToLower)

        ' Columns are found by the unique names declared in the markup, so renaming a column there
        ' means changing it here too.
        Me.grdFormulario.Columns.FindByUniqueName("Id").HeaderText = Glossary.GetText("id", Nothing)
        Me.grdFormulario.Columns.FindByUniqueName("Titulo").HeaderText = MngGlossary.GetText("T54")
        Me.grdFormulario.Columns.FindByUniqueName("Apelido").HeaderText = MngGlossary.GetText("T18")
        Me.grdFormulario.Columns.FindByUniqueName("Editor").HeaderText = MngGlossary.GetText("lasteditor")
        Me.grdFormulario.Columns.FindByUniqueName("DataPublicacao").HeaderText = MngGlossary.GetText("LastPublishDate")
        Me.grdFormulario.Columns.FindByUniqueName("Publisher").HeaderText = MngGlossary.GetText("lastpublisher")
        Me.grdFormulario.Columns.FindByUniqueName("Version").HeaderText = MngGlossary.GetText("version")

        Me.lblName.Text = MngGlossary.GetText("T54")
    End Sub

    Protected Sub lnkexport_Click(sender As Object, e As EventArgs) Handles lnkexport.Click
        ' Items holds only the rows of the current page; nothing is exported when that page is
        ' empty.
        If Me.grdFormulario.Items.Count > 0 Then
            Me.grdFormulario.MasterTableView.ExportToExcel()
        End If
    End Sub

    Private Sub DeleteItem(ItemId As Integer)
        ' An id of 0 is ignored without any message.
        If Not ItemId = 0 Then
            Dim f As Objects.Formulario
            f = FormManagement.GetInfo(ItemId)
            If f IsNot Nothing Then
                ' System forms cannot be deleted: an alert is registered against the update panel
                ' and the method returns. When GetInfo finds nothing, the delete is still
                ' attempted.
                If f.SystemForm Then
                    ScriptManager.RegisterStartupScript(Me.updateform, Me.updateform.GetType(), "ErrorMsg", "alert('" & MngGlossary.GetText("errdeldenied") & "')", True)
                    Exit Sub
                End If
            End If

            Try
                FormManagement.Del(ItemId)

                ' If the deleted row was the only one on a later page, the grid steps back one
                ' page, for example from index 2 to 1, so it does not land on an empty page.
                If Me.grdFormulario.Items.Count = 1 And Me.grdFormulario.CurrentPageIndex > 0 Then
                    Me.grdFormulario.CurrentPageIndex -= 1
                End If

                BindList()
            Catch ex As Exception
                ' On failure the full exception text is logged and an alert is shown; the grid is
                ' not rebound in that case.
                DrataVia.Monitoring.Events.Raise(EventTypes.Error, "Formularios.DeleteItem", ex.ToString, EventCodes.Error, Nothing)
                ScriptManager.RegisterStartupScript(Me.updateform, Me.updateform.GetType(), "ErrorMsg", "alert('" & MngGlossary.GetText("errdel") & "')", True)
            End Try
        End If
    End Sub

    Private Sub grdFormulario_ItemCreated(sender As Object, e As GridItemEventArgs) Handles grdFormulario.ItemCreated
        ' DataItem is set only while the grid is data-bound, so the client handlers are attached
        ' only on those passes.
        If TypeOf (e.Item) Is GridDataItem And e.Item.DataItem IsNot Nothing Then
            Dim f As Objects.Formulario = DirectCast(e.Item.DataItem, Objects.Formulario)

            Dim str As String
            ' A single click stores the encoded id in the page's MySelectedItem script variable.
            str = String.Format("javascript:MySelectedItem = '{0}';", Encryption.EncNumber(f.Id))
            CType(e.Item, GridDataItem).Attributes.Add("onclick", str)

            ' The setting, false when absent, becomes the second argument of openEditor on
            ' double-click.
            If DrataVia.Library.Settings.GetSetting(Of Boolean)("Lorvavex.Designers.UseTabs", False) Then
                str = String.Format("return openEditor('{0}', true);", Encryption.EncNumber(f.Id))
            Else
                str = String.Format("return openEditor('{0}', false);", Encryption.EncNumber(f.Id))
            End If

            CType(e.Item, GridDataItem).Attributes.Add("onDblClick", str)
        End If
    End Sub

    Private Sub Pages_LoadComplete(sender As Object, e As System.EventArgs) Handles Me.LoadComplete
        ' With no area chosen but a portal set, the first area whose readers include the user is
        ' stored encoded, pushed back into the picker and bound. If no area is readable, the grid
        ' stays unbound.
        If Me.portalpicker.CurrentArea = 0 Then
            If Not Me.portalpicker.CurrentPortal = 0 Then
                Dim areas As ArrayList = DrataVia.ValdaRex.Management.Area.List(Nothing, Nothing, Me.portalpicker.CurrentPortal)
                For Each a As DrataVia.ValdaRex.ValueObjects.Area In areas
                    If PortalCore.Security.User.IsInRoles(a.Readers, True) Then
                        Me.SelectedAreaId.Value = Encryption.EncNumber(a.Id)
                        Me.portalpicker.InitializeValues(portalpicker.CurrentPortal, a.Id, 0)
                        Me.BindList()
                        Exit For
                    End If
                Next
            End If
        Else
            ' The hidden field holds the area last bound; the grid rebinds only when the picker
            ' has moved, for example from area 5 to area 7.
            If Not Encryption.DecNumber(Me.SelectedAreaId.Value) = Me.portalpicker.CurrentArea Then
                Me.SelectedAreaId.Value = Encryption.EncNumber(Me.portalpicker.CurrentArea)
                Me.BindList()
            End If
        End If
    End Sub

    Private Sub btnbuscar_Click(sender As Object, e As System.EventArgs) Handles btnbuscar.Click
        BindList()
    End Sub

    Private Sub BindList()
        ' Nothing is bound while no area is chosen, so the grid keeps its previous content.
        If Not Me.portalpicker.CurrentArea = 0 Then
            Dim list As IEnumerable(Of Objects.Formulario) = FormManagement.List(Me.portalpicker.CurrentArea, 0, Me.txtName.Text, False, 0, 0, Nothing, True)

            ' Unless automatic migration is switched on, forms with no editor are left out of the
            ' list.
            If Not DrataVia.Library.Settings.GetSetting(Of Boolean)("Lorvavex.Forms.AutomaticMigration", False) Then
                list = (From f In list Where f.Editor IsNot Nothing Select f)
            End If

            Me.grdFormulario.DataSource = list
            Me.grdFormulario.DataBind()
        End If
    End Sub

    Private Sub grdFormulario_ItemDataBound(sender As Object, e As GridItemEventArgs) Handles grdFormulario.ItemDataBound
        If TypeOf (e.Item) Is GridDataItem And e.Item.DataItem IsNot Nothing Then
            Dim f As Objects.Formulario = DirectCast(e.Item.DataItem, Objects.Formulario)

            'DataPublicacao
            Dim img As Image = DirectCast(e.Item.FindControl("imgPublished"), Image)
            ' A non-null DataPublicacao marks the form as published and picks the published icon
            ' and tooltip.
            If f.DataPublicacao IsNot Nothing Then
                img.ImageUrl = String.Format("{0}WFResources/process/images/published.png", DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.Root)
                img.ToolTip = MngGlossary.GetText("published")
            Else
                img.ImageUrl = String.Format("{0}WFResources/process/images/npublished.png", DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.Root)
                img.ToolTip = MngGlossary.GetText("npublished")
            End If

            'Editor
            Dim lblEditor As Label = DirectCast(e.Item.FindControl("lblEditor"), Label)
            Dim u As DrataVia.Objects.User
            lblEditor.Text = "-"
            ' Editor and publisher show "-" unless the id is positive and a user is found; each
            ' row performs its own user lookups.
            If Not f.Editor Is Nothing Then
                If f.Editor.Value > 0 Then
                    u = UserManager.GetUser(f.Editor.ToString, False)
                    If u IsNot Nothing Then
                        lblEditor.Text = u.FullName
                    End If
                End If
            End If

            'Publisher
            Dim lblPublisher As Label = DirectCast(e.Item.FindControl("lblPublisher"), Label)
            lblPublisher.Text = "-"
            If Not f.Publicador Is Nothing Then
                If f.Publicador.Value > 0 Then
                    u = UserManager.GetUser(f.Publicador.ToString, False)
                    If u IsNot Nothing Then
                        lblPublisher.Text = u.FullName
                    End If
                End If
            End If

            'Version
            Dim lblVersion As Label = DirectCast(e.Item.FindControl("lblVersion"), Label)
            lblVersion.Text = "-"
            ' The version is looked up by Apelido for published forms only and stays "-" when no
            ' published record is found.
            If f.DataPublicacao IsNot Nothing Then
                Dim pf As Objects.PublishedForm = Management.PublishedForm.GetLastPublished(f.Apelido)
                If pf IsNot Nothing Then
                    lblVersion.Text = pf.Version.ToString
                End If
            End If
        End If
    End Sub

    Private Sub CheckPostbackActions()
        ' The field holds a prefix plus an encoded id; the prefix is removed with Replace and the
        ' rest is decoded. For example, "DELETE-x" leaves "x" to decode.
        If Me.PostBackHidden.Value.StartsWith("DELETE-") Then
            Me.DeleteItem(Encryption.DecNumber(Me.PostBackHidden.Value.Replace("DELETE-", "")))
        ElseIf Me.PostBackHidden.Value.StartsWith("EXPORT-") Then
            Try
                ' The export returns a file path; a link to it from DownloadHandler is passed to
                ' the client function downloadForm, which is registered to run after the partial
                ' postback.
                Dim filepath As String = Lorvavex.Forms.Engine.DEVOPS.Export.ExportConfiguration(Encryption.DecNumber(Me.PostBackHidden.Value.Replace("EXPORT-", "")), 0)
                ScriptManager.RegisterStartupScript(Me.updateform, Me.updateform.GetType(), "Download", String.Format("downloadForm('{0}');", DrataVia.ValdaRex.PortalCore.Handlers.DownloadHandler.GetLink(filepath, System.DateTime.MinValue, "")), True)
            Catch ex As Exception
                ' Export failures are logged and reported with an alert; no download script is
                ' registered.
                DrataVia.Monitoring.Events.Raise(EventTypes.Error, "Forms.Export", ex.ToString, EventCodes.Error, Nothing)
                ScriptManager.RegisterStartupScript(Me.updateform, Me.updateform.GetType(), "ErrorMsg", String.Format("alert('{0}')", MngGlossary.GetText("errexport")), True)
            End Try
        End If
    End Sub

End Class
