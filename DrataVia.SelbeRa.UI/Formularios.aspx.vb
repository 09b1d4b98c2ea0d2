' An admin page that lists the forms of the portal area chosen in a picker, in a Telerik grid,
' with name search, Excel export and delete. Page_Load checks licensing and admin access, sets
' localized texts on the first request, runs any pending delete sent through a hidden field, then
' binds. LoadComplete then reconciles the picker's area with the last bound area and binds again
' when they differ. BindList is the one place that fills the grid: it reads forms by area and
' name, drops those with an Editor value, and converts each to ListObject.
Imports WFManagement = DrataVia.SelbeRa.Management
Imports Telerik.Web.UI
Imports DrataVia.Globalization
Imports System.Web.UI
Imports DrataVia.Library
Imports System.Web.UI.WebControls
Imports Newtonsoft.Json

Namespace DrataVia.SelbeRa.UI
Partial Class Formularios
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Unlicensed requests are redirected before the access check or any binding;
        ' Response.Redirect ends the response by default, so the rest of the load does not run.
        If Not SELVILOR.License.Manager.IsFeatureLicensed("ED8E462C-FACD-47b0-A6E6-6B082281F43C") Then
            Response.Redirect(ValdaRex.Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm")
        End If

        ValdaRex.PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/SelbeRa/Formularios.aspx")
        ' Labels and grid headers are set only on the first request and are not reapplied on
        ' postbacks.
        If Not IsPostBack Then
            TrataRegionalization()
        End If
        ' The prefix is removed and the rest is decrypted to an integer id, so a value of "DELETE"
        ' followed by a token yields that token's number. Clearing the field afterwards stops the
        ' same delete from running again on the next postback.
        If PostBackHidden.Value.StartsWith("DEL") Then
            DeleteItem(Encryption.DecNumber(PostBackHidden.Value.Replace("DELETE", "")))
            PostBackHidden.Value = ""
        End If
        ' Runs on every request, postbacks included, so the grid follows the current search text
        ' and area.
        BindList()
        Page.Title = WFManagement.MngGlossary.GetText("webforms")

        ' Pressing Enter in the form triggers the search button.
        Me.Form.DefaultButton = btnbuscar.UniqueID
    End Sub

    Protected ReadOnly Property ConfirmDeleteMessage() As String
        Get
            ' The lowercased form term is inserted into the msgsuref template.
            Return String.Format(Glossary.GetText("msgsuref"), WFManagement.MngGlossary.GetText("T92").ToLower)
        End Get
    End Property

    Protected ReadOnly Property SelectAFormMessage() As String
        Get
            Return WFManagement.MngGlossary.GetText("E36")
        End Get
    End Property


    Private Sub TrataRegionalization()
        ' Passing an empty string fills the template's placeholder, and Trim removes the space
        ' left behind.
        lnkadd.Text = String.Format(Glossary.GetText("add"), "").Trim
        lnkconfig.Text = String.Format(Glossary.GetText("configure"), "").Trim
        lnkdelete.Text = String.Format(Glossary.GetText("delete"), "").Trim
        lnkrefresh.Text = Glossary.GetText("refresh").ToLower
        lnkexport.Text = Glossary.GetText("export").ToLower
        lnkdownload.Text = WFManagement.MngGlossary.GetText("B16")
        lnkupload.Text = WFManagement.MngGlossary.GetText("B17")
        lnktest.Text = WFManagement.MngGlossary.GetText("T65")


        btnbuscar.Text = String.Format(Glossary.GetText("search"), "").Trim

        grdFormulario.PagerStyle.PagerTextFormat = WFManagement.MngGlossary.GetText("pagertext")
        grdFormulario.SortingSettings.SortToolTip = WFManagement.MngGlossary.GetText("clicksort")
        grdFormulario.MasterTableView.NoMasterRecordsText = String.Format(Glossary.GetText("errnotfoundm"), WFManagement.MngGlossary.GetText("T92").ToLower)
        ' Column indexes are positional, so reordering the grid's columns in markup changes which
        ' header gets which text.
        grdFormulario.Columns(1).HeaderText = Glossary.GetText("id")
        grdFormulario.Columns(2).HeaderText = WFManagement.MngGlossary.GetText("T54")
        grdFormulario.Columns(3).HeaderText = WFManagement.MngGlossary.GetText("T18")
        grdFormulario.Columns(4).HeaderText = WFManagement.MngGlossary.GetText("LastPublishDate")
        grdFormulario.Columns(5).HeaderText = WFManagement.MngGlossary.GetText("LastPublisher")

        lblName.Text = WFManagement.MngGlossary.GetText("T54")
    End Sub

    Protected Sub lnkexport_Click(sender As Object, e As System.EventArgs) Handles lnkexport.Click
        ' Export runs only when the grid has rows; an empty grid exports nothing.
        If grdFormulario.Items.Count > 0 Then
            grdFormulario.MasterTableView.ExportToExcel()
        End If

    End Sub


    Private Sub DeleteItem(ByVal ItemId As Integer)
        ' An id of 0 is ignored. A form flagged SystemForm gets a client alert and never reaches
        ' Delete; an id with no record still goes to Delete.
        If ItemId <> 0 Then
            Dim item As Structs.ValueObjects.Formulario = WFManagement.ORMForm.GetInfo(ItemId)
            If item IsNot Nothing Then
                If item.SystemForm Then
                    ScriptManager.RegisterStartupScript(updateform, updateform.GetType, "ErrorMsg", "alert('" & Glossary.GetText("E5") & "')", True)
                    Exit Sub
                End If
            End If

            If WFManagement.ORMForm.Delete(ItemId) Then
                ' If the deleted row was the only one on a page after the first, the grid steps
                ' back one page so the rebind does not land on an empty page, e.g. index 3 becomes
                ' 2.
                If grdFormulario.Items.Count = 1 And grdFormulario.CurrentPageIndex > 0 Then
                    grdFormulario.CurrentPageIndex -= 1
                End If
                BindList()
            Else
                ScriptManager.RegisterStartupScript(updateform, updateform.GetType, "ErrorMsg", "alert('" & Glossary.GetText("E5") & "')", True)
            End If
        End If
    End Sub

    Private Sub grdFormulario_ItemCreated(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridItemEventArgs) Handles grdFormulario.ItemCreated
        ' The DataItem check limits this to rows created while binding, when the form's Id is
        ' available.
        If TypeOf e.Item Is GridDataItem And e.Item.DataItem IsNot Nothing Then
            ' A single click stores the encrypted id in the client variable MySelectedItem; a
            ' double click passes the same token to openEditor.
            e.Item.Attributes.Add("onclick", "javascript:MySelectedItem = '" & Encryption.EncNumber(e.Item.DataItem.Id) & "';")
            e.Item.Attributes.Add("onDblClick", "return openEditor('" & Encryption.EncNumber(e.Item.DataItem.Id) & "');")
        End If
    End Sub


    Private Sub Pages_LoadComplete(sender As Object, e As EventArgs) Handles Me.LoadComplete
        ' With no area chosen but a portal set, the first area by name whose Readers match the
        ' user's roles is selected, recorded and bound; if none matches, nothing is bound.
        ' Otherwise the grid is rebound only when the picker's area differs from the one last
        ' recorded.
        If portalpicker.CurrentArea = 0 Then
            If portalpicker.CurrentPortal <> 0 Then
                Dim AreaList As ArrayList = ValdaRex.Management.Area.List(DataMapper.Sort.CreateSortList("Name", True), , portalpicker.CurrentPortal)
                For X As Int16 = 0 To AreaList.Count - 1
                    If ValdaRex.PortalCore.Security.User.IsInRoles(CType(AreaList(X), ValdaRex.ValueObjects.Area).Readers) Then
                        SelectedAreaId.Value = Encryption.EncNumber(CType(AreaList(X), ValdaRex.ValueObjects.Area).Id)
                        portalpicker.InitializeValues(portalpicker.CurrentPortal, CType(AreaList(X), ValdaRex.ValueObjects.Area).Id)
                        BindList()
                        Exit For
                    End If
                Next
            End If
        ElseIf Encryption.DecNumber(SelectedAreaId.Value) <> portalpicker.CurrentArea Then
            SelectedAreaId.Value = Encryption.EncNumber(portalpicker.CurrentArea)
            BindList()
        End If
    End Sub


    Private Sub btnbuscar_Click(sender As Object, e As EventArgs) Handles btnbuscar.Click
        BindList()
    End Sub

    Private Sub BindList()

        ' With no area chosen, the grid is not bound at all.
        If portalpicker.CurrentArea <> 0 Then
            Dim fList = WFManagement.ORMForm.List(portalpicker.CurrentArea, txtName.Text)
            Dim list As ListObject() = Nothing

            If fList?.Any Then
                ' If the list is Nothing or empty, the grid is bound to Nothing and shows no rows.
                list = (From f In fList Where Not f.Editor.HasValue Select ToListObject(f)).ToArray
            End If

            grdFormulario.DataSource = list
            grdFormulario.DataBind()
        End If
    End Sub

    Private Function ToListObject(basevalue As Structs.ValueObjects.Formulario) As ListObject
        ' A JSON round trip copies the base object's serialized public properties into the derived
        ' type.
        Dim result As ListObject = JsonConvert.DeserializeObject(Of ListObject)(JsonConvert.SerializeObject(basevalue))

        Return result
    End Function

    Private Sub grdFormulario_ItemDataBound(sender As Object, e As GridItemEventArgs) Handles grdFormulario.ItemDataBound
        If TypeOf e.Item Is GridDataItem And e.Item.DataItem IsNot Nothing Then
            Dim myitem As ListObject = e.Item.DataItem
            Dim imgPublished As Image = e.Item.FindControl("imgPublished")

            If imgPublished IsNot Nothing Then
                ' A publish date selects the published icon; no date selects the unpublished one.
                If myitem.DataPublicacao.HasValue Then
                    imgPublished.ImageUrl = String.Format("{0}WFResources/process/images/published.png", ValdaRex.Management.Settings.AppSettings.Paths.Root)
                    imgPublished.ToolTip = WFManagement.MngGlossary.GetText("published")
                Else
                    imgPublished.ImageUrl = String.Format("{0}WFResources/process/images/npublished.png", ValdaRex.Management.Settings.AppSettings.Paths.Root)
                    imgPublished.ToolTip = WFManagement.MngGlossary.GetText("npublished")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds PublisherName, found by looking up the user whose Id equals Publicador; each read
    ''' performs a lookup, and an unknown user gives the FullName of an empty User.
    ''' </summary>
    Public Class ListObject : Inherits SelbeRa.Structs.ValueObjects.Formulario
        Public ReadOnly Property PublisherName As String
            Get
                Dim result As Objects.User = AccessManagement.UserManager.FindUser("Id", Publicador)
                If result Is Nothing Then result = New Objects.User

                Return CStr(result.FullName)
            End Get
        End Property
    End Class
End Class
End Namespace
