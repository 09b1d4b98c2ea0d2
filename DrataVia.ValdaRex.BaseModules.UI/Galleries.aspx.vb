' Administers the galleries of the portal area chosen in portalpicker, shown in a Telerik grid
' with add, edit, delete, refresh and export links. InicializaScripts registers client functions
' that keep the clicked row's encrypted id in MySelectedItem, open GalleryEdit.aspx in a rad
' window, and signal the server by writing into PostBackHidden and posting back. Page_Load reads
' that hidden value: a value starting with "DEL" leads to DeleteItem, and any other non-blank
' value rebinds the grid. The encrypted area id is kept in AreaId, which the search click and
' LoadComplete fill and which the client edit functions append to the dialog URL.
Imports DrataVia.ValdaRex.BaseModules.ValueObjects
Imports DrataVia.ValdaRex.BaseModules

Partial Public Class Galleries
    Inherits System.Web.UI.Page

#Region " Cargar la pagina"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The access check runs on every request, before any postback value is acted on.
        DrataVia.ValdaRex.PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/Modules/Gallery/Galleries.aspx")

        If Not IsPostBack Then

            ' Texts and scripts are set only on the first request; the search click registers the
            ' scripts again on its own postback.
            TrataRegionalization()

            InicializaScripts()

        End If

        ' postBackDelete writes "DELETE" followed by the encrypted id, so removing "DELETE" leaves
        ' only the value that DecNumber reads back as an integer.
        If PostBackHidden.Value.StartsWith("DEL") Then
            DeleteItem(DrataVia.Library.Encryption.DecNumber(PostBackHidden.Value.Replace("DELETE", "")))

        ElseIf PostBackHidden.Value.Trim <> "" Then
            ' Any other non-blank value, such as the millisecond timestamp written by
            ' postBackHiddenField, rebinds the list for the current area.
            grdGalleries.DataSource = Management.Gallery.List(portalpicker.CurrentArea, Nothing, Nothing, True)
            grdGalleries.DataBind()
        End If

        Me.Page.Title = Management.MngGlossary.GetText("galleries")

        ' Pressing Enter in the form triggers the search button.
        Me.Form.DefaultButton = btnbuscar.UniqueID

    End Sub

    Private Sub TrataRegionalization()
        ' Formatting with an empty argument fills the glossary text's placeholder with nothing,
        ' and Trim drops the leftover space.
        lnkadd.Text = String.Format(DrataVia.Globalization.Glossary.GetText("add"), "").Trim
        lnkedit.Text = String.Format(DrataVia.Globalization.Glossary.GetText("edit"), "").Trim
        lnkdelete.Text = String.Format(DrataVia.Globalization.Glossary.GetText("delete"), "").Trim
        lnkrefresh.Text = DrataVia.Globalization.Glossary.GetText("refresh").ToLower
        lnkExport.Text = DrataVia.Globalization.Glossary.GetText("export").ToLower
        btnbuscar.Text = String.Format(DrataVia.Globalization.Glossary.GetText("search"), "").Trim
        grdGalleries.Columns(0).HeaderText = DrataVia.ValdaRex.BaseModules.Management.MngGlossary.GetText("gallery")
        grdGalleries.PagerStyle.PagerTextFormat = DrataVia.ValdaRex.Management.MngGlossary.GetText("pagertext")
        grdGalleries.SortingSettings.SortToolTip = DrataVia.ValdaRex.Management.MngGlossary.GetText("clicksort")
        ' The empty-grid text is the "errnotfoundf" pattern filled with the lower-cased gallery
        ' label.
        grdGalleries.MasterTableView.NoMasterRecordsText = String.Format(DrataVia.Globalization.Glossary.GetText("errnotfoundf"), Management.MngGlossary.GetText("gallery").ToLower)
    End Sub

#End Region

#Region "Buscar y mostrar la lista"

    Protected Sub btnbuscar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnbuscar.Click
        ' Nothing happens when no area is picked (CurrentArea 0 or less), so AreaId keeps its
        ' earlier value.
        If portalpicker.CurrentArea > 0 Then
            AreaId.Value = DrataVia.Library.Encryption.EncNumber(portalpicker.CurrentArea)

            grdGalleries.DataSource = Management.Gallery.List(portalpicker.CurrentArea, Nothing, Nothing, True)
            grdGalleries.DataBind()

            InicializaScripts()
        End If
    End Sub

    Private Sub InicializaScripts()

        Dim ScriptBlock As String

        ' MySelectedItem stays empty until a row's onclick sets it to that row's encrypted id.
        ScriptBlock = "var MySelectedItem = '';"

        ScriptBlock &= vbNewLine & "    function ShowNewForm() {"
        ScriptBlock &= vbNewLine & "        var areaField = $get('" & AreaId.ClientID & "');"
        ' Adding is blocked until an area has been stored; editing below does not check this.
        ScriptBlock &= vbNewLine & "        if (areaField.value!=''){"
        ScriptBlock &= vbNewLine & "         window.radopen(""GalleryEdit.aspx?AREAID="" + areaField.value, ""EditDialog"");"
        ScriptBlock &= vbNewLine & "        }"
        ScriptBlock &= vbNewLine & "    }"

        ScriptBlock &= vbNewLine & "    function ShowEditForm(){"
        ScriptBlock &= vbNewLine & "        var areaField = $get('" & AreaId.ClientID & "');"
        ScriptBlock &= vbNewLine & "        window.radopen(""GalleryEdit.aspx?AREAID="" + areaField.value + ""&Id="" + MySelectedItem, ""EditDialog"");"
        ScriptBlock &= vbNewLine & "    }"

        ScriptBlock &= vbNewLine & "    function postBackDelete(hiddenFieldID) {"
        ScriptBlock &= vbNewLine & "        var hiddenField = $get(hiddenFieldID);"
        ScriptBlock &= vbNewLine & "        if (hiddenField) {"
        ScriptBlock &= vbNewLine & "            hiddenField.value = 'DELETE' + MySelectedItem ;"
        ScriptBlock &= vbNewLine & "            __doPostBack(hiddenFieldID,'');"
        ScriptBlock &= vbNewLine & "        }"
        ScriptBlock &= vbNewLine & "    }"

        ScriptBlock &= vbNewLine & "    function postBackHiddenField(hiddenFieldID) {"
        ScriptBlock &= vbNewLine & "        var hiddenField = $get(hiddenFieldID);"
        ScriptBlock &= vbNewLine & "        if (hiddenField) {"
        ' A timestamp is always non-blank and all digits, so Page_Load takes the rebind branch,
        ' never the delete one.
        ScriptBlock &= vbNewLine & "            hiddenField.value = (new Date()).getTime();"
        ScriptBlock &= vbNewLine & "            __doPostBack(hiddenFieldID,'');"
        ScriptBlock &= vbNewLine & "        }"
        ScriptBlock &= vbNewLine & "    }"

        ScriptBlock &= vbNewLine & "    function refreshGrid(){"
        ScriptBlock &= vbNewLine & "        postBackHiddenField('" & PostBackHidden.ClientID & "');}"

        ' The delete postback is sent only after the user confirms the localized question.
        lnkdelete.NavigateUrl = "javascript:if (confirm('" & String.Format(DrataVia.Globalization.Glossary.GetText("msgsuref"), Management.MngGlossary.GetText("gallery").ToLower) & "')){postBackDelete('" & PostBackHidden.ClientID & "')};"

        lnkadd.NavigateUrl = "javascript:ShowNewForm();"
        lnkedit.NavigateUrl = "javascript:ShowEditForm();"

        lnkrefresh.NavigateUrl = "javascript:postBackHiddenField('" & PostBackHidden.ClientID & "');"

        Page.ClientScript.RegisterClientScriptBlock(Page.GetType(), "GalleryScripts", ScriptBlock, True)

    End Sub

    ''' <summary>
    ''' An id of 0 is ignored and leaves PostBackHidden unchanged.
    ''' </summary>
    Private Sub DeleteItem(ByVal ItemId As Integer)
        If ItemId <> 0 Then
            ' Clearing the hidden value first keeps later postbacks from repeating the delete.
            PostBackHidden.Value = ""
            Try
                Management.Gallery.Delete(ItemId)
                ' Items.Count still reflects the grid before rebinding; if its only row was
                ' deleted on page 3 (index 2), the grid moves back to index 1.
                If grdGalleries.Items.Count = 1 And grdGalleries.CurrentPageIndex > 0 Then
                    grdGalleries.CurrentPageIndex -= 1
                End If
                grdGalleries.DataSource = Management.Gallery.List(portalpicker.CurrentArea, Nothing, Nothing, True)
                grdGalleries.DataBind()

                ' Resetting the selection keeps edit and delete from targeting the removed id.
                ScriptManager.RegisterStartupScript(updateform, updateform.GetType, "ResetSelection", "MySelectedItem = 0;", True)


            Catch ex As Exception
                ' Any failure in the delete or the rebind shows a localized alert, and the grid is
                ' left as it was.
                ScriptManager.RegisterStartupScript(updateform, updateform.GetType, "ErrorMsg", "alert('" & DrataVia.Globalization.Glossary.GetText("errdelete") & "')", True)
            End Try

        End If
    End Sub

    ''' <summary>
    ''' LoadComplete runs after Page_Load and the control events, so AreaId is refreshed on every
    ''' request that has an area, and the first bind happens here.
    ''' </summary>
    Private Sub Gallery_LoadComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LoadComplete
        If portalpicker.CurrentArea > 0 Then
            AreaId.Value = DrataVia.Library.Encryption.EncNumber(portalpicker.CurrentArea)
            If Not IsPostBack Then
                grdGalleries.DataSource = Management.Gallery.List(portalpicker.CurrentArea, Nothing, Nothing, True)
                grdGalleries.DataBind()
            End If
        End If
    End Sub

    Protected Sub imgExport_Click(sender As Object, e As EventArgs) Handles lnkExport.Click
        ' Export runs only when the grid currently holds rows.
        If grdGalleries.Items.Count > 0 Then
            grdGalleries.MasterTableView.ExportToExcel()
        End If
    End Sub


    Private Sub grdGalleries_ItemCreated(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridItemEventArgs) Handles grdGalleries.ItemCreated
        ' DataItem is set only for rows created while data is being bound, so only those rows
        ' receive the click handlers.
        If TypeOf e.Item Is Telerik.Web.UI.GridDataItem And e.Item.DataItem IsNot Nothing Then
            ' Id is read late-bound from the data item and encrypted, matching what DeleteItem
            ' later decrypts.
            e.Item.Attributes.Add("onclick", String.Format("javascript:MySelectedItem = '{0}';", DrataVia.Library.Encryption.EncNumber(e.Item.DataItem.Id)))
            e.Item.Attributes.Add("onDblClick", "return ShowEditForm();")


        End If
    End Sub

#End Region

End Class
