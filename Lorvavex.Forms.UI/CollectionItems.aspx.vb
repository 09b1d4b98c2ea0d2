' Backs a modal page that edits the item list of one form control, held in the current config of
' the EditorModal master page. On the first request it localizes labels, fills the dependency
' drop-downs and lists the items sorted by Order. The item panel opens from New or Edit. Its OK
' button builds a CollectionItem, validates it and swaps the config's Collection for a new list.
' Deletes and reorders in the list box change the same Collection. Nothing is persisted until the
' page's OK button calls SaveCurrentConfig. PreRender sets what is visible, based on whether the
' item panel is open.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Web
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json

Imports Telerik.Web.UI
Imports Lorvavex.Forms.Localization
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Structs
Imports DrataVia.WFObjects
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class CollectionItems
    Inherits Page

#Region "Control Form"

    ''' <summary>
    ''' Propriedade de acesso ao Form de edição que carregou a janela da Propriedade de Itens
    ''' </summary>
    Public ReadOnly Property FormControl As EditorModal
        Get
            ' Returns the page's master as an EditorModal through an implicit conversion, so the
            ' page needs a master of that type; any other master fails with a cast error at
            ' runtime.
            Return Master
        End Get
    End Property

#End Region

#Region "Control Itens"

    ''' <summary>
    ''' Lista das caixas de marcação do Form atual, usadas como dependências dos itens.
    ''' É armazenada no controle de estados da página.
    ''' </summary>
    Public ReadOnly Property FormDivs As IList(Of ControlConfig)
        Get
            ' The filter runs once and its result is kept in ViewState, so later postbacks reuse
            ' the stored list instead of querying the master again; ControlConfig must therefore
            ' be serializable.
            If ViewState("FormDivs") Is Nothing Then
                ' Keeps only the controls whose ModuleIdentifier matches the fixed identifier,
                ' ignoring case; the If fallback stores an empty list when the chain yields
                ' Nothing.
                ViewState.Add("FormDivs", If(FormControl.FormControlsConfig.Where(Function(c) c.ModuleIdentifier.Equals("7EF7C972-91A5-49AB-82A0-B7AFD7AED5B1", StringComparison.InvariantCultureIgnoreCase)).Select(Function(c) c)?.ToList(), New List(Of ControlConfig)()))
            End If

            Return ViewState("FormDivs")
        End Get

    End Property

#End Region

#Region "Load Outbounds"

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

        ' Labels, drop-down options and list contents are built only on the first request;
        ' postbacks rely on control state to keep them.
        If Not IsPostBack Then
            'Carrega as regionalizações da página
            TrataRegionalization()

            'Carrega os itens configurados
            LoadConfiguration()
        End If

        ' Hidden on every request, and the click handlers run after Load, so an error message
        ' shows only on the postback that set it.
        lblError.Visible = False

        ' An expiry in the past plus no-store keeps the browser from showing a cached copy of the
        ' editor when it is opened again.
        Response.Cache.SetExpires(DateTime.Now.AddMinutes(-1))
        Response.Cache.SetCacheability(HttpCacheability.Private)

        Response.Cache.SetValidUntilExpires(False)
        Response.Cache.SetNoStore()

    End Sub

    Private Sub TrataRegionalization()
        Page.Title = MngGlossary.GetText("T25")

        lblItens.Text = MngGlossary.GetText("T13")
        btnNewItem.Text = MngGlossary.GetText("addnewitem")

        btnCancela.Text = MngGlossary.GetText("B2")
        btnOK.Text = MngGlossary.GetText("B1")
        btnOKItem.Text = MngGlossary.GetText("saveitem")
        btnCancelItem.Text = MngGlossary.GetText("canceledit")
        lblTituloItem.Text = MngGlossary.GetText("T54")
        lblValorItem.Text = MngGlossary.GetText("T52")

        lblDependencies.Text = MngGlossary.GetText("T147")
        ddlDependency.Items.Clear()
        ' Option values are the DepType integers as strings; btnOKItem converts SelectedValue back
        ' with CType, and lnkEditItem looks options up by the same string.
        ddlDependency.Items.Add(New ListItem(MngGlossary.GetText("nodeps"), CInt(ControlConfig.DepType.NoDeps).ToString()))
        ddlDependency.Items.Add(New ListItem(MngGlossary.GetText("T153"), CInt(ControlConfig.DepType.ShowWhenDepSel).ToString()))
        ddlDependency.Items.Add(New ListItem(MngGlossary.GetText("T154"), CInt(ControlConfig.DepType.HideWhenDepSel).ToString()))

        ' The dependency section is shown only when the form has at least one matching control;
        ' otherwise ddlDepFields holds only the placeholder.
        phdependencies.Visible = FormDivs.Any()

        ddlDepFields.Items.Clear()
        ' The placeholder's value is empty, so an item saved with it selected gets an empty
        ' DependentItem, which LoadConfiguration treats as having no dependency.
        ddlDepFields.Items.Add(New ListItem(MngGlossary.GetText("errselcontrol"), String.Empty))
        If FormDivs.Any() Then

            For Each div In FormDivs
                ddlDepFields.Items.Add(New ListItem(div.Apelido, div.Identifier))
            Next

        End If
    End Sub

#End Region

#Region "Load Dados"

    Private Sub LoadConfiguration()
        lstItems.Items.Clear()

        If (FormControl.CurrentConfig?.Collection IsNot Nothing AndAlso FormControl.CurrentConfig.Collection.Any()) Then
            ' Items are listed by ascending Order, and each list box value carries the item's
            ' Identifier, which the other handlers use to find the item again.
            For Each Item As ControlConfig.CollectionItem In FormControl.CurrentConfig.Collection.Select(Function(i) i).OrderBy(Function(i) i.Order)
                ' For example, title "Yes" with value "1" is shown as "Yes [1]".
                Dim ItemText = String.Format("{0} [{1}]", Item.ItemText, Item.ItemValue)

                If (Not String.IsNullOrWhiteSpace(Item.DependentItem)) Then
                    Dim AssosFormControl As ControlConfig = FormDivs.FirstOrDefault(Function(x) x.Identifier = Item.DependentItem)

                    ' Markers around the dependent control's Apelido encode the dependency type:
                    ' <name> for show, >name< for hide and *name* otherwise, e.g. "Yes [1]
                    ' <Extras>".
                    If Item.DependencyType = ControlConfig.DepType.ShowWhenDepSel Then
                        ItemText = String.Format("{0} <{1}>", ItemText, AssosFormControl.Apelido)
                    ElseIf Item.DependencyType = ControlConfig.DepType.HideWhenDepSel Then
                        ItemText = String.Format("{0} >{1}<", ItemText, AssosFormControl.Apelido)
                    Else
                        ItemText = String.Format("{0} *{1}*", ItemText, AssosFormControl.Apelido)
                    End If
                End If

                lstItems.Items.Add(New RadListBoxItem With {
                    .Text = ItemText,
                    .Value = Item.Identifier
                })
            Next


        End If

    End Sub

#End Region

#Region "Alteração de Item da Caixa de Seleção"

    ''' <summary>
    ''' Returns the panel to a blank state: empty text boxes and the first option of each drop-down,
    ''' which is NoDeps and the placeholder.
    ''' </summary>
    Private Sub ResetValues()
        phItemEdit.Visible = True
        txtTituloItem.Text = String.Empty
        txtValorItem.Text = String.Empty
        ddlDependency.SelectedIndex = 0
        ddlDepFields.SelectedIndex = 0
    End Sub


    Private Sub btnNewItem_Click(sender As Object, e As EventArgs) Handles btnNewItem.Click
        phItemEdit.Visible = True
        ' With no selection, btnOKItem treats the save as an addition, because it chooses between
        ' adding and replacing by lstItems.SelectedValue.
        lstItems.ClearSelection()
        ResetValues()
    End Sub

    Private Sub lnkEditItem_Click(sender As Object, e As EventArgs) Handles lnkEditItem.Click
        If (Not String.IsNullOrWhiteSpace(lstItems.SelectedValue)) Then

            phItemEdit.Visible = True
            ResetValues()

            ' The item is matched by Identifier, ignoring case; if none is found, the panel stays
            ' open with the reset values.
            Dim item As ControlConfig.CollectionItem = FormControl.CurrentConfig.Collection.Where(Function(c) c.Identifier.Equals(lstItems.SelectedValue, StringComparison.InvariantCultureIgnoreCase)).Select(Function(c) c).FirstOrDefault()

            If (item IsNot Nothing) Then
                txtTituloItem.Text = item.ItemText
                txtValorItem.Text = item.ItemValue

                ' An option is selected only when a match exists; otherwise the defaults from
                ' ResetValues remain.
                If (ddlDependency.Items.FindByValue(CInt(item.DependencyType).ToString()) IsNot Nothing) Then
                    ddlDependency.ClearSelection()
                    ddlDependency.Items.FindByValue(CInt(item.DependencyType).ToString()).Selected = True
                End If

                If (ddlDepFields.Items.FindByValue(item.DependentItem) IsNot Nothing) Then
                    ddlDepFields.ClearSelection()
                    ddlDepFields.Items.FindByValue(item.DependentItem).Selected = True
                End If
            End If

        End If
    End Sub

#End Region

#Region "Seleção de Itens"

    Private Sub CollectionItems_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        ' The list section is shown only when the current config has at least one item.
        phCollection.Visible = If(FormControl.CurrentConfig?.Collection IsNot Nothing, FormControl.CurrentConfig.Collection.Any(), False)

        ' While the item panel is open, the list is disabled and the New button and page actions
        ' are hidden, so the selection that marks the edited item cannot change mid-edit.
        lstItems.Enabled = Not phItemEdit.Visible
        btnNewItem.Visible = Not phItemEdit.Visible
        phActions.Visible = Not phItemEdit.Visible
    End Sub

#End Region

#Region "Ações com Item da Caixa de Seleção"

    Private Sub btnCancelItem_Click(sender As Object, e As EventArgs) Handles btnCancelItem.Click
        phItemEdit.Visible = False
    End Sub

    Private Sub btnOKItem_Click(sender As Object, e As EventArgs) Handles btnOKItem.Click
        Dim newItem As New ControlConfig.CollectionItem With {
            .ItemText = txtTituloItem.Text,
            .ItemValue = txtValorItem.Text,
            .DependencyType = CType(ddlDependency.SelectedValue, ControlConfig.DepType),
            .DependentItem = ddlDepFields.SelectedValue
        }

        ' Rejects the item only when both fields are empty; if just one is empty, the other is
        ' copied into it, so a blank title with value "A" becomes "A [A]".
        If (String.IsNullOrWhiteSpace(newItem.ItemText) AndAlso String.IsNullOrWhiteSpace(newItem.ItemValue)) Then
            lblError.Visible = True
            lblError.Text = MngGlossary.GetText("errnoparams")
            Return
        End If

        If (String.IsNullOrWhiteSpace(newItem.ItemText)) Then
            newItem.ItemText = newItem.ItemValue
        End If

        If (String.IsNullOrWhiteSpace(newItem.ItemValue)) Then
            newItem.ItemValue = newItem.ItemText
        End If

        ' Trimming comes after the copy, so a copied field is trimmed as well.
        newItem.ItemText = newItem.ItemText.Trim()
        newItem.ItemValue = newItem.ItemValue.Trim()

        ' Uniqueness is checked only when a collection already exists.
        If (FormControl.CurrentConfig.Collection IsNot Nothing) AndAlso
           (Not IsUnique(newItem)) Then
            lblError.Visible = True
            lblError.Text = MngGlossary.GetText("errnotunique")
            Return
        End If

        Dim listItems As List(Of ControlConfig.CollectionItem)

        If FormControl.CurrentConfig.Collection IsNot Nothing Then
            listItems = FormControl.CurrentConfig.Collection.ToList()
            ' New items go at the end. With highest Order 3 the new one gets Order 4.
            newItem.Order = If(listItems.Any(), listItems.Max(Function(i) i.Order), 0) + 1
        Else
            listItems = New List(Of ControlConfig.CollectionItem)()
            newItem.Order = 1
        End If

        'Faz alteração
        If (Not String.IsNullOrWhiteSpace(lstItems.SelectedValue)) Then
            ' When editing, the new item takes the old item's Order and the old item is removed,
            ' so the replacement keeps its place in the sorted list.
            Dim part = FormControl.CurrentConfig.Collection.Where(Function(c) c.Identifier.Equals(lstItems.SelectedValue, StringComparison.InvariantCultureIgnoreCase)).Select(Function(c) c).FirstOrDefault()

            newItem.Order = part.Order
            listItems.Remove(part)
        End If

        listItems.Add(newItem)

        ' The whole Collection is replaced with the new list; it reaches storage only when btnOK
        ' calls SaveCurrentConfig.
        FormControl.CurrentConfig.Collection = listItems

        ' Reloads the list box so it shows the new text and markers.
        LoadConfiguration()

        phItemEdit.Visible = False
    End Sub

    ''' <summary>
    ''' Returns True when no item shares the identifier, ignoring case; during an edit, a match
    ''' counts as unique only if it is the item being edited.
    ''' </summary>
    Private Function IsUnique(newItem As ControlConfig.CollectionItem) As Boolean
        Dim item As ControlConfig.CollectionItem = FormControl.CurrentConfig.Collection.Where(Function(c) c.Identifier.Equals(newItem.Identifier, StringComparison.InvariantCultureIgnoreCase)).Select(Function(c) c).FirstOrDefault()

        'Se não tem nada com o mesmo nome, o nome é unico
        If (item Is Nothing) Then
            Return True
        End If

        'Se está fazendo alteração
        If (Not String.IsNullOrWhiteSpace(lstItems.SelectedValue)) Then
            Return (item.Identifier.Equals(lstItems.SelectedValue, StringComparison.InvariantCultureIgnoreCase))
        End If

        Return False
    End Function

    Private Sub lstItems_Deleted(sender As Object, e As RadListBoxEventArgs) Handles lstItems.Deleted
        ' Works on a copy, removes each deleted entry found by identifier and assigns the copy
        ' back; values that are not found are ignored.
        Dim listitens As List(Of ControlConfig.CollectionItem) = FormControl.CurrentConfig.Collection.ToList()

        For Each itemRemovido In e.Items
            Dim AtualItem As ControlConfig.CollectionItem = FormControl.CurrentConfig.Collection.Where(Function(i) i.Identifier.Equals(itemRemovido.Value, StringComparison.InvariantCultureIgnoreCase)).Select(Function(i) i).FirstOrDefault()

            If (AtualItem IsNot Nothing) Then
                listitens.Remove(AtualItem)
            End If
        Next

        FormControl.CurrentConfig.Collection = listitens
    End Sub

    Private Sub lstItems_Reordered(sender As Object, e As RadListBoxEventArgs) Handles lstItems.Reordered
        ' Walks the list box in its new display order and sets Order 1, 2, 3 and so on on the
        ' matching items; the counter advances even for unmatched rows, so the third row gets 3
        ' even if the second had no match.
        Dim Ordem As Integer = 1

        Dim listitens As List(Of ControlConfig.CollectionItem) = FormControl.CurrentConfig.Collection.ToList()

        For Each elemento As RadListBoxItem In lstItems.Items
            Dim AtualItem As ControlConfig.CollectionItem = FormControl.CurrentConfig.Collection.Where(Function(i) i.Identifier.Equals(elemento.Value, StringComparison.InvariantCultureIgnoreCase)).Select(Function(i) i).FirstOrDefault()

            If (AtualItem IsNot Nothing) Then
                AtualItem.Order = Ordem
            End If

            Ordem = Ordem + 1
        Next


    End Sub

#End Region

#Region "Ações"

    ''' <summary>
    ''' Saves the edited config through the master, then registers a startup script that calls the
    ''' client-side CancelEdit to close the window.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        FormControl.SaveCurrentConfig()

        Page.ClientScript.RegisterStartupScript(Page.GetType(), "ClosePage", "CancelEdit();", True)
    End Sub

    Private Sub btnCancela_Click(sender As Object, e As EventArgs) Handles btnCancela.Click
        ' Closes the window through the same script key without calling SaveCurrentConfig.
        Page.ClientScript.RegisterStartupScript(Page.GetType(), "ClosePage", "CancelEdit();", True)
    End Sub

#End Region

End Class
