' Lets a user list, add, edit and delete name/value markers attached to one process node. On the
' first request the page loads the node into view state, sets localized captions, fills the name
' combo with marker names from the whole process and shows either the repeater list or, when the
' node has no markers, the edit panel directly. Repeater row commands either load a marker for
' editing or delete it, and the save button creates or updates one based on the hidden markerId,
' where 0 means new. Both combos can also fill on demand: names by typed text, and values by the
' name sent in the request context. NodeInfo must be loaded before NodeType is first read, because
' the node type is derived from the node's module GUID.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports DrataVia.WFWorkflow.Objects
Public Class ConfigMarker
    Inherits ComponentEditorFactory

    Protected WithEvents lblTitulo As Label
    Protected WithEvents pnlList As Panel
    Protected WithEvents ltHead As Literal
    Protected WithEvents rptMarkers As Repeater
    Protected WithEvents pnlItem As Panel

    Protected WithEvents markerId As HiddenField
    Protected WithEvents lblName As Label
    Protected WithEvents ddlName As RadComboBox
    Protected WithEvents lblValue As Label
    Protected WithEvents ddlValue As RadComboBox
    Protected WithEvents btnNew As Button
    Protected WithEvents btnAdd As Button
    Protected WithEvents btnCancel As Button
    Protected WithEvents btnClose As System.Web.UI.HtmlControls.HtmlInputButton


    ''' <summary>
    ''' Kept in view state so postbacks such as btnAdd_Click can still reach the node, although it
    ''' is only assigned on the first request.
    ''' </summary>
    Private Property NodeInfo As Node
        Get
            Return ViewState("NodeInfo")
        End Get
        Set(ByVal Value As Node)
            ViewState.Add("NodeInfo", Value)
        End Set
    End Property

    ''' <summary>
    ''' Computed lazily once and cached in view state; the first read calls GetNodeType, which needs
    ''' NodeInfo already set.
    ''' </summary>
    Private ReadOnly Property NodeType As Constantes.ComponenteProcesso
        Get
            If ViewState("NodeType") Is Nothing Then ViewState.Add("NodeType", GetNodeType)
            Return ViewState("NodeType")
        End Get
    End Property


    ''' <summary>
    ''' Maps the node's module GUID to a component type; any unlisted GUID falls through to elArea,
    ''' two different GUIDs both give elBlocoProcesso, and two give elOLAP.
    ''' </summary>
    Private Function GetNodeType() As Constantes.ComponenteProcesso
        ' Upper-casing lets lower-case GUIDs match the upper-case literals; a null NodeInfo or
        ' ModuleGuid throws here.
        Select Case NodeInfo.ModuleGuid.ToUpper
            Case "CA4F303D-F89E-4B92-9D4B-D8071358C57F" 'Decisão
                Return Constantes.ComponenteProcesso.elBlocoProcesso
            Case "BBBC9B8A-85BE-4046-AF9B-E5FEAE6912C3" 'Entrada
                Return Constantes.ComponenteProcesso.elCaixaSaida
            Case "47795C45-C5ED-4085-84F7-C455B8E3939D" 'Formulário
                Return Constantes.ComponenteProcesso.elAtividadeProcesso
            Case "9F766967-CA15-42D6-8A42-6BE0C89B301F"
                Return Constantes.ComponenteProcesso.elConector
            Case "1FB51CBA-5CEF-4264-85B8-8E34107C3D79"
                Return Constantes.ComponenteProcesso.elEtapaProcesso
            Case "3CBDA469-9A77-4C8E-AB36-C594AC38CD07"
                Return Constantes.ComponenteProcesso.elNota
            Case "36D24F1D-15DE-47F8-9300-F85057D28737"
                Return Constantes.ComponenteProcesso.elBlocoProcesso
            Case "EA6FDB27-E80F-47B0-BE22-C9D8036D8764"
                Return Constantes.ComponenteProcesso.elNotificacao
            Case "770201C8-9E53-43DC-815D-FD1488B80075",
                 "37B6BBD5-491B-4BC1-9A8B-E8769A62BFDA"
                Return Constantes.ComponenteProcesso.elOLAP
            Case "EC6B2D08-54BC-40D2-B0F8-97151EF8B3CE"
                Return Constantes.ComponenteProcesso.elRegraNegocio
            Case "F8D5E138-6D74-4E51-968C-E5C596EB3690"
                Return Constantes.ComponenteProcesso.elTarefa
            Case "44BE0CE3-FBB1-4744-8AD4-279B0A0A68B2"
                Return Constantes.ComponenteProcesso.elWebService
            Case "6EF3ECBC-8CE5-4674-8F56-8B18EED7E8F1"
                Return Constantes.ComponenteProcesso.elWorkflow
            Case Else
                Return Constantes.ComponenteProcesso.elArea
        End Select
    End Function
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Data is loaded only on the first request; later postbacks rely on the controls' view
        ' state and the cached NodeInfo.
        If Not Page.IsPostBack Then
            NodeInfo = Services.Processo.Configuration.Node.GetInfo(PartId)
            TrataRegionalization()

            LoadCombos()

            MontaListagem()
        End If
        Page.Title = Services.MngGlossary.GetText("markercfg")
    End Sub

    Private Sub TrataRegionalization()
        lblTitulo.Text = Services.MngGlossary.GetText("marker")
        ltHead.Text = Services.MngGlossary.GetText("marker")
        lblName.Text = String.Format("{0}:", Globalization.Glossary.GetText("name", Nothing))
        lblValue.Text = String.Format("{0}:", Globalization.Glossary.GetText("value", Nothing))
        ddlName.EmptyMessage = Services.MngGlossary.GetText("markername")
        ' Caps typed input at 100 characters for names and 500 for values.
        ddlName.MaxLength = 100
        ddlValue.EmptyMessage = Services.MngGlossary.GetText("markervalue")
        ddlValue.MaxLength = 500

        btnClose.Value = "Fechar"
        ' The close button only runs the client-side CancelEdit script and raises no server event.
        btnClose.Attributes.Add("onclick", "CancelEdit();")

        btnAdd.Text = "Gravar"
        btnCancel.Text = Globalization.Glossary.GetText("cancel", Nothing)

        btnNew.Text = "Adicionar"
    End Sub

    Private Sub LoadCombos()
        Dim lista As IEnumerable(Of Marker) = Services.Configuration.Marker.List(ProcessId)

        ' Distinct names from the whole process, so names already used on other nodes are offered
        ' here.
        ddlName.DataSource = lista.Select(Function(m) m.Nome).Distinct
        ddlName.DataBind()
    End Sub

    Private Sub MontaListagem()
        Dim lista As IEnumerable(Of Marker) = Services.Configuration.Marker.ListbyNode(PartId)
        ' With no markers the edit panel opens as a new entry, and Cancel stays hidden because
        ' there is no list to return to.
        If lista Is Nothing OrElse lista.Count = 0 Then
            markerId.Value = "0"
            ShowItemEdit(False)
        Else
            rptMarkers.DataSource = lista
            rptMarkers.DataBind()
            ShowList()
        End If
    End Sub

    Private Sub rptMarkers_ItemDataBound(ByVal sender As Object, ByVal e As RepeaterItemEventArgs) Handles rptMarkers.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem OrElse e.Item.ItemType = ListItemType.Item Then
            Dim markerInfo As Marker = e.Item.DataItem

            Dim lblName As Label = e.Item.FindControl("lblName")
            ' Encoded because a Label writes its text as raw HTML; a marker named "Prioridade"
            ' with value "Alta" shows as "Prioridade >> Alta".
            lblName.Text = String.Format("{0} >> {1}", System.Web.HttpUtility.HtmlEncode(markerInfo.Nome), System.Web.HttpUtility.HtmlEncode(markerInfo.Valor))

            Dim btn As LinkButton = e.Item.FindControl("btnEdit")
            btn.CommandArgument = markerInfo.Id
            btn.CommandName = "EDIT"

            Dim btnDel As LinkButton = e.Item.FindControl("btnDel")
            btnDel.CommandArgument = markerInfo.Id
            btnDel.CommandName = "DELITEM"
            ' Returning false from confirm stops the postback, so a delete needs the user's
            ' consent.
            btnDel.Attributes.Add("onclick", String.Format("return confirm('{0}');", Services.MngGlossary.GetText("markerconfirm")))
        End If
    End Sub

    Private Sub rptMarkers_ItemCommand(ByVal source As Object, ByVal e As RepeaterCommandEventArgs) Handles rptMarkers.ItemCommand
        If e.CommandName = "EDIT" Then
            ' CommandArgument holds the marker Id set in ItemDataBound and is converted to Integer
            ' on the call.
            RecuperaConfig(e.CommandArgument)
        ElseIf e.CommandName = "DELITEM" Then
            ExcluiMarcador(e.CommandArgument)
        End If
    End Sub

    Private Sub ExcluiMarcador(markerId As Integer)
        Services.Configuration.Marker.Delete(markerId)
        ' Rebuilding after deleting the last marker switches the page to the empty edit panel.
        MontaListagem()
    End Sub

    Private Sub btnNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNew.Click
        markerId.Value = "0"
        ShowItemEdit(True)
    End Sub

    Private Sub ShowList()
        pnlList.Visible = True
        pnlItem.Visible = False

        btnNew.Visible = True
        btnAdd.Visible = False
        btnCancel.Visible = False
    End Sub

    ''' <summary>
    ''' enableCancel is False only when the node has no markers to fall back to.
    ''' </summary>
    Private Sub ShowItemEdit(ByVal enableCancel As Boolean)
        pnlList.Visible = False
        pnlItem.Visible = True

        btnNew.Visible = False
        btnAdd.Visible = True
        btnCancel.Visible = enableCancel
    End Sub


    Private Sub RecuperaConfig(Id As Integer)
        Dim markerInfo As Marker = Services.Configuration.Marker.GetInfo(Id)
        If markerInfo IsNot Nothing Then
            ' Remembered so btnAdd_Click updates this marker instead of creating a new one.
            markerId.Value = Id
            ddlName.Text = markerInfo.Nome
            ' The value list is bound for this name before its text is set, so the combo offers
            ' that name's values.
            BindValues()
            ddlValue.Text = markerInfo.Valor
        Else
            ' A marker that no longer exists is edited as a new one.
            markerId.Value = "0"
        End If

        ShowItemEdit(True)
    End Sub

    ''' <summary>
    ''' Filters process marker names by case-insensitive substring; the typed text itself goes first
    ''' unless it already exists, so a new name can be chosen, e.g. typing "cli" with "Cliente"
    ''' stored gives ["cli", "Cliente"].
    ''' </summary>
    Protected Sub CarregaMarcadores(ByVal sender As Object, ByVal e As RadComboBoxItemsRequestedEventArgs)

        Dim result As List(Of String) = Services.Configuration.Marker.List(ProcessId).
                                                                Where(Function(m) m.Nome.ToLower.Contains(e.Text.ToLower)).
                                                                Select(Function(m) m.Nome).
                                                                    Distinct.ToList

        If Not result.Contains(e.Text, StringComparer.CurrentCultureIgnoreCase) Then
            result.Insert(0, e.Text)
        End If


        ddlName.DataSource = result
        ddlName.DataBind()
    End Sub

    Protected Sub CarregaValores(ByVal sender As Object, ByVal e As RadComboBoxItemsRequestedEventArgs)
        ' namesText is supplied in the client request context; without a name no value items are
        ' returned.
        If Not String.IsNullOrWhiteSpace(e.Context.Item("namesText")) Then
            ddlValue.DataSource = Services.Configuration.Marker.ListValues(e.Context.Item("namesText")).
                                                                Where(Function(m) m.ToLower.Contains(e.Text.ToLower)).
                                                                Select(Function(m) m).ToArray()
            ddlValue.DataBind()
        End If
    End Sub

    Private Sub BindValues()
        ddlValue.DataSource = Services.Configuration.Marker.ListValues(ddlName.Text)
        ddlValue.DataBind()
    End Sub

    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click

        ' Both name and value are required; otherwise a client alert is shown and nothing is
        ' saved.
        If String.IsNullOrWhiteSpace(ddlName.Text) OrElse String.IsNullOrWhiteSpace(ddlValue.Text) Then
            Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('O nome e o valor do marcador devem ser informados!');", True)
            Exit Sub
        End If

        Dim markerInfo As Marker
        ' An empty or zero id creates a marker; otherwise the stored one is reloaded, falling back
        ' to a new one if it is gone.
        If String.IsNullOrWhiteSpace(markerId.Value) OrElse CInt(markerId.Value) = 0 Then
            'nova configuração
            markerInfo = New Marker
        Else
            markerInfo = Services.Configuration.Marker.GetInfo(markerId.Value)
            If markerInfo Is Nothing Then markerInfo = New Marker
        End If

        With markerInfo
            ' Node, component type, item and process are reassigned on every save, for new and
            ' existing markers alike.
            .NodeId = NodeInfo.Id
            .Nome = ddlName.Text.Trim
            .Valor = ddlValue.Text.Trim

            .Componente = NodeType
            .IdComponente = ItemId
            .ProcessId = ProcessId
        End With

        Try

            ' Create versus update is decided by the object's Id, so a fallback new Marker goes
            ' through Create.
            If markerInfo.Id = 0 Then
                Services.Configuration.Marker.Create(markerInfo)
                ddlName.SelectedIndex = 0
            Else
                Services.Configuration.Marker.Update(markerInfo)
            End If

            ' The list is rebuilt before the combos are cleared, so the page returns to the list
            ' view.
            MontaListagem()

            ddlName.Text = ""
            ddlValue.Text = ""
        Catch ex As Exception
            ' Any failure shows a localized alert and leaves the panels as they were.
            Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" & String.Format(Globalization.Glossary.GetText("errupdatem", Nothing), Services.MngGlossary.GetText("marker")) & "');", True)
        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Cancel discards the edit by rebuilding the list; with no markers the edit panel is shown
        ' again.
        MontaListagem()
    End Sub

End Class
