' Lists the polls of the area chosen in portalpicker in a Telerik grid, with client-side add,
' edit, delete, refresh and Excel export. Page_Load checks admin access, then reads PostBackHidden
' to tell a delete request ("DELETE" plus an encrypted id) from a plain refresh. LoadComplete
' stores the encrypted area in AreaId and binds the grid on the first request. InicializaScripts
' emits the JavaScript that the links and grid rows call: clicking a row stores its encrypted id
' in MySelectedItem, and the edit dialogs read the area from AreaId.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports Telerik.Web.UI.GridExcelBuilder
Imports System.Drawing

Imports WFObjects = DrataVia.Objects
Imports Gv = DrataVia.Library.Values

Imports DrataVia.ValdaRex.ValueObjects
Imports ValdaRexModuleVOs = DrataVia.ValdaRex.BaseModules.ValueObjects
Imports ValdaRexModuleManagement = DrataVia.ValdaRex.BaseModules.Management
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Library
Imports DrataVia.Globalization
Imports ImgButton = DrataVia.ValdaRex.Controls.WFImageButton
Imports DrataVia.ValdaRex.PortalCore.Security

Partial Class Poll
    Inherits System.Web.UI.Page

#Region "Form Declarations"


#End Region

#Region "Page Events"

    ''' <summary>
    ''' The access check runs on every request, before any data is read or bound.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'Determinar si el Usuario tiene acceso a esta pagina del Portal
        Global.DrataVia.ValdaRex.PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/Modules/Poll/Poll.aspx")
        ' Link texts, grid captions and link URLs are set only on the first request.
        If Not IsPostBack Then
            TrataRegionalization()
            InicializaScripts()
        End If
        ' postBackDelete sets the field to "DELETE" followed by the encrypted id, so removing
        ' "DELETE" leaves only the id to decrypt. postBackHiddenField sets a timestamp instead,
        ' which falls through to the rebind branch.
        If PostBackHidden.Value.StartsWith("DEL") Then
            DeleteItem(Encryption.DecNumber(PostBackHidden.Value.Replace("DELETE", "")))
        ElseIf PostBackHidden.Value.Trim <> "" Then    ' Es postback por el Hidden usado para forzar post desde js
            'Si se uso el buscador, no tocar la información actual por el momento
            grdPoll.DataSource = ValdaRexModuleManagement.Poll.List(portalpicker.CurrentArea)
            grdPoll.DataBind()
        End If
        Me.Page.Title = ValdaRexModuleManagement.MngGlossary.GetText("polls")
        ' Pressing Enter anywhere in the form submits through the search button.
        Me.Form.DefaultButton = btnbuscar.UniqueID
    End Sub

#End Region

    Private Sub TrataRegionalization()
        ' Formatting with "" empties the text's {0} placeholder, and Trim drops the spaces left
        ' around it.
        lnkadd.Text = String.Format(Glossary.GetText("add"), "").Trim
        lnkedit.Text = String.Format(Glossary.GetText("edit"), "").Trim
        lnkdelete.Text = String.Format(Glossary.GetText("delete"), "").Trim
        lnkrefresh.Text = Glossary.GetText("refresh").ToLower
        lnkExport.Text = Glossary.GetText("export").ToLower
        btnbuscar.Text = String.Format(Glossary.GetText("search"), "").Trim

        grdPoll.Columns(0).HeaderText = ValdaRexModuleManagement.MngGlossary.GetText("question")

        grdPoll.PagerStyle.PagerTextFormat = MngGlossary.GetText("pagertext")
        grdPoll.SortingSettings.SortToolTip = MngGlossary.GetText("clicksort")
        ' The "not found" text gets the lower-cased glossary word for a poll in its placeholder.
        grdPoll.MasterTableView.NoMasterRecordsText = String.Format(Glossary.GetText("errnotfoundf"), ValdaRexModuleManagement.MngGlossary.GetText("poll").ToLower)
    End Sub
#Region "Component Events"
    Protected Sub btnbuscar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnbuscar.Click
        ' When no area is chosen, nothing is bound and AreaId keeps its previous value.
        If portalpicker.CurrentArea > 0 Then

            ' The encrypted area is what ShowNewForm and ShowEditForm pass to PollEdit.aspx as
            ' AREAID.
            AreaId.Value = Encryption.EncNumber(portalpicker.CurrentArea)   'Guarda el area que se está editando
            grdPoll.DataSource = ValdaRexModuleManagement.Poll.List(portalpicker.CurrentArea)
            grdPoll.DataBind()

            ' The client functions are registered again on this search postback.
            InicializaScripts()
        End If
    End Sub

#End Region

#Region "Rendering"

    Private Sub InicializaScripts()
        Dim JScript As String

        JScript = "var MySelectedItem = '';"
        JScript &= vbCrLf & "    function ShowNewForm() {"
        JScript &= vbCrLf & "        var areaField = $get('" & AreaId.ClientID & "');"
        ' An empty field means no area has been stored yet, so the new-poll dialog is not opened.
        JScript &= vbCrLf & "        if (areaField.value!=''){"
        JScript &= vbCrLf & "         window.radopen(""PollEdit.aspx?AREAID="" + areaField.value, ""EditDialog"");"
        JScript &= vbCrLf & "        }"
        JScript &= vbCrLf & "    }"
        JScript &= vbCrLf & "    function ShowEditForm(){"
        JScript &= vbCrLf & "        var areaField = $get('" & AreaId.ClientID & "');"
        ' If no row has been clicked, MySelectedItem is empty and the dialog opens with an empty
        ' Id.
        JScript &= vbCrLf & "        window.radopen(""PollEdit.aspx?AREAID="" + areaField.value + ""&Id="" + MySelectedItem, ""EditDialog"");"
        JScript &= vbCrLf & "    }"
        JScript &= vbCrLf & "    function postBackDelete(hiddenFieldID) {"
        JScript &= vbCrLf & "        var hiddenField = $get(hiddenFieldID);"
        JScript &= vbCrLf & "        if (hiddenField) {"
        JScript &= vbCrLf & "            hiddenField.value = 'DELETE' + MySelectedItem ;"
        JScript &= vbCrLf & "            __doPostBack(hiddenFieldID,'');"
        JScript &= vbCrLf & "        }"
        JScript &= vbCrLf & "    }"
        JScript &= vbCrLf & "    function postBackHiddenField(hiddenFieldID) {"
        JScript &= vbCrLf & "        var hiddenField = $get(hiddenFieldID);"
        JScript &= vbCrLf & "        if (hiddenField) {"
        ' A timestamp makes the value non-empty and different on each call, so the server takes
        ' the refresh branch.
        JScript &= vbCrLf & "            hiddenField.value = (new Date()).getTime();"
        JScript &= vbCrLf & "            __doPostBack(hiddenFieldID,'');"
        JScript &= vbCrLf & "        }"
        JScript &= vbCrLf & "    }"
        JScript &= vbCrLf & "    function refreshGrid(){"
        JScript &= vbCrLf & "        postBackHiddenField('" & PostBackHidden.ClientID & "');}"

        ' The delete posts back only when the user confirms the glossary message.
        lnkdelete.NavigateUrl = "javascript:if (confirm('" & String.Format(Glossary.GetText("msgsuref"), ValdaRexModuleManagement.MngGlossary.GetText("poll").ToLower) & "')){postBackDelete('" & PostBackHidden.ClientID & "')};"
        lnkadd.NavigateUrl = "javascript:ShowNewForm();"
        lnkedit.NavigateUrl = "javascript:ShowEditForm();"
        lnkrefresh.NavigateUrl = "javascript:postBackHiddenField('" & PostBackHidden.ClientID & "');"

        Page.ClientScript.RegisterClientScriptBlock(Page.GetType, "PollScripts", JScript, True)
    End Sub

#End Region

    Private Sub DeleteItem(ItemId As Integer)
        If ItemId <> 0 Then
            ' Clearing the field first means later postbacks do not repeat the delete.
            PostBackHidden.Value = ""   'eliminar action para que no inicie un ciclo de eliminar lo que no existe
            If ValdaRexModuleManagement.Poll.Delete(ItemId) Then
                'Si la pagina actual solo tiene un renglon y no es la primera pagina corregir el numero de pagina
                If grdPoll.Items.Count = 1 And grdPoll.CurrentPageIndex > 0 Then
                    grdPoll.CurrentPageIndex -= 1   'regresar una pagina
                End If
                'Al eliminar el objeto volver a cargar los datos
                Dim DS = ValdaRexModuleManagement.Poll.List(portalpicker.CurrentArea)
                grdPoll.DataSource = DS
                grdPoll.DataBind()
                ' Resetting the client selection stops a second delete from reusing the removed
                ' id.
                ScriptManager.RegisterStartupScript(updateform, updateform.GetType, "ResetSelection", "MySelectedItem = 0;", True)
            Else    'el registro no se elimino
                ' The glossary error text is shown as a browser alert.
                ScriptManager.RegisterStartupScript(updateform, updateform.GetType, "ErrorMsg", "alert('" & Glossary.GetText("errdelete") & "')", True)
            End If

        End If
    End Sub

    Private Sub grdLocation_ItemCreated(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridItemEventArgs) Handles grdPoll.ItemCreated
        ' DataItem is set only while the grid is binding data, so rows rebuilt without binding get
        ' no handlers.
        If TypeOf e.Item Is GridDataItem And e.Item.DataItem IsNot Nothing Then
            ' Id is read late-bound from the row's data object and encrypted before it reaches the
            ' client.
            e.Item.Attributes.Add("onclick", "javascript:MySelectedItem = '" & Encryption.EncNumber(e.Item.DataItem.Id) & "';")
            e.Item.Attributes.Add("onDblClick", "return ShowEditForm();")
        End If
    End Sub


    Private Sub Poll_LoadComplete(sender As Object, e As EventArgs) Handles MyBase.LoadComplete
        'Recuperar area cuando ocurre un postback
        If portalpicker.CurrentArea > 0 Then
            ' Running after the control events keeps AreaId in step with the picker on every
            ' request.
            AreaId.Value = Encryption.EncNumber(portalpicker.CurrentArea)   'Guarda el area que se está editando
            If Not IsPostBack Then  'Si es postback, esto ya hizo la carga de datos automaticamente
                grdPoll.DataSource = ValdaRexModuleManagement.Poll.List(portalpicker.CurrentArea)   'Asignar explícitamente el Data Source por atencion de OnDemand
                grdPoll.DataBind()
            End If
        End If
    End Sub

    Protected Sub imgExport_Click(sender As Object, e As EventArgs) Handles lnkExport.Click
        ' The export runs only when the grid's current page shows at least one row.
        If grdPoll.Items.Count > 0 Then
            grdPoll.MasterTableView.ExportToExcel()
        End If
    End Sub
End Class
