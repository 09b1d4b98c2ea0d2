' Edits the analytics view settings of one content item. On the first request, the encrypted ID
' query value is decrypted into ContentId, and its setter fills the localized labels and loads the
' stored configuration into the form controls. The ID and the loaded configuration object are kept
' in view state across postbacks. The OK handler copies the control values back into that same
' object, requires at least one shown panel, moves the initial list to a shown panel if needed,
' saves it and closes the editor.
Imports DrataVia.ValdaRex.Controls.Content
Imports DrataVia.WFWorkflow.Domain
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.PortalCore
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports DrataVia.Library

Partial Public Class WFAnalytics1
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' An absent view state entry makes the getter return 0, since Nothing converts to the Integer
    ''' default.
    ''' </summary>
    Private Property ContentId() As Integer
        Get
            If Me.ViewState("ContentId") Is Nothing Then
                Return Nothing
            Else
                Return CInt(Me.ViewState("ContentId"))
            End If
        End Get
        Set(ByVal Value As Integer)
            Me.ViewState.Add("ContentId", Value)
            ' Setting the ID reloads the whole form, so the value must be stored first:
            ' RestoreValues reads it back through the getter to fetch the configuration.
            Me.RestoreValues()
        End Set

    End Property

    ''' <summary>
    ''' Kept in view state, so the object must be serializable; SaveValues edits this copy in place
    ''' instead of fetching it again.
    ''' </summary>
    Private Property ItemConfig() As Objects.Analytics.Configuracao
        Get
            Return CType(Me.ViewState("ItemConfig"), Objects.Analytics.Configuracao)
        End Get
        Set(ByVal Value As Objects.Analytics.Configuracao)
            Me.ViewState.Add("ItemConfig", Value)
        End Set
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Data is loaded only on the first request; on postbacks the controls keep their posted
        ' values and the list items are not added again.
        If Not IsPostBack AndAlso Not String.IsNullOrEmpty(Request("ID")) Then
            ContentId = Encryption.DecNumber(Request("ID"))
        End If
        Page.Title = GetText("workspaceconfig")
    End Sub

    Private Function GetText(ByVal itemKey As String) As String
        Return Services.MngGlossary.GetText(itemKey)
    End Function

    Private Sub LoadLabels()
        lblSearchType.Text = GetText("searchtype")
        lbltitle.Text = GetText("analytics")
        lblpaineis.Text = GetText("showpannels")
        lblCarregamento.Text = GetText("onload")
        ' The item values 0 to 3 are the numbers that RestoreValues and SaveValues convert to and
        ' from the initial action; items are appended, so each call adds another set.
        lstCarregamento.Items.Add(New ListItem(GetText("nolist"), 0.ToString))
        lstCarregamento.Items.Add(New ListItem(GetText("processes"), 1.ToString))
        lstCarregamento.Items.Add(New ListItem(GetText("groups"), 2.ToString))
        lstCarregamento.Items.Add(New ListItem(GetText("users"), 3.ToString))
        btnok.Text = GetText("msgok")
        btncancel.Value = GetText("cancel")
        chkShowProcess.Text = GetText("processes")
        chkShowGroups.Text = GetText("groups")
        chkShowUsers.Text = GetText("users")
        ' Clicking the first two tabs posts back, while the third switches on the client only.
        tbConfig.Tabs(0).Text = GetText("list")
        tbConfig.Tabs(0).PostBack = True
        tbConfig.Tabs(0).Selected = True
        tbConfig.Tabs(1).Text = GetText("grouping")
        tbConfig.Tabs(1).PostBack = True
        tbConfig.Tabs(2).Text = GetText("filters")
        tbConfig.Tabs(2).PostBack = False
        chkBasicSearch.Text = GetText("simplesearch")
        chkAdvancedSearch.Text = GetText("advsearch")
        lbldelitems.Text = GetText("enabledelete")
        lblmanagement.Text = GetText("enablemngmt")
        lbladvanced.Text = GetText("allowadvanced")
        lblpagesize.Text = GetText("pagesize")
    End Sub

    Private Sub RestoreValues()
        LoadLabels()
        Me.ItemConfig = Services.Configuration.Analytics.GetInfo(ContentId)
        With Me.ItemConfig
            chkShowProcess.Checked = .MostraProcessos
            chkShowGroups.Checked = .MostraGrupos
            chkShowUsers.Checked = .MostraUsuarios
            lstCarregamento.ClearSelection()
            ' The stored action is turned into its number text to pick the matching item;
            ' FindByValue returns Nothing when no item has that value, so the action must be one
            ' of 0 to 3.
            lstCarregamento.Items.FindByValue(CStr(CInt(.AcaoInicial))).Selected = True
            chkBasicSearch.Checked = .PermitirBuscaSimples
            chkAdvancedSearch.Checked = .PermitirBuscaAvancada
            chkdelitems.Checked = .PermitirExclusao
            chkmanagement.Checked = .PermitirGestao
            chkadvanced.Checked = .PermitirGestaoAvancada
            txtpagesize.Text = .TamanhodaPagina.ToString
        End With
    End Sub

    Private Sub btnok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnok.Click
        Try
            SaveValues()
            ' A configuration with all three panels hidden is refused with an alert and is not
            ' saved; passing this check ensures that each fallback below lands on a shown panel.
            If (Not Me.ItemConfig.MostraProcessos AndAlso Not Me.ItemConfig.MostraGrupos AndAlso Not Me.ItemConfig.MostraUsuarios) Then
                Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", String.Format("alert('{0}');", GetText("selpanel")), True)
                Exit Sub
            End If
            ' A chosen initial list whose panel is hidden moves to another shown panel. Example:
            ' processes chosen, processes and groups hidden, users shown gives users. Any other
            ' action value is kept.
            Select Case Me.ItemConfig.AcaoInicial
                Case Objects.Analytics.TipoAcaoInicial.ExibirProcessos
                    If Not Me.ItemConfig.MostraProcessos Then
                        If Me.ItemConfig.MostraGrupos Then
                            Me.ItemConfig.AcaoInicial = Objects.Analytics.TipoAcaoInicial.ExibirGrupos
                        Else
                            Me.ItemConfig.AcaoInicial = Objects.Analytics.TipoAcaoInicial.ExibirUsuarios
                        End If
                    End If
                Case Objects.Analytics.TipoAcaoInicial.ExibirGrupos
                    If Not Me.ItemConfig.MostraGrupos Then
                        If Me.ItemConfig.MostraProcessos Then
                            Me.ItemConfig.AcaoInicial = Objects.Analytics.TipoAcaoInicial.ExibirProcessos
                        Else
                            Me.ItemConfig.AcaoInicial = Objects.Analytics.TipoAcaoInicial.ExibirUsuarios
                        End If
                    End If
                Case Objects.Analytics.TipoAcaoInicial.ExibirUsuarios
                    If Not Me.ItemConfig.MostraUsuarios Then
                        If Me.ItemConfig.MostraProcessos Then
                            Me.ItemConfig.AcaoInicial = Objects.Analytics.TipoAcaoInicial.ExibirProcessos
                        Else
                            Me.ItemConfig.AcaoInicial = Objects.Analytics.TipoAcaoInicial.ExibirGrupos
                        End If
                    End If
            End Select
            Services.Configuration.Analytics.SaveInfo(Me.ItemConfig)
            ' The editor is closed and refreshed only after the save call returns without an
            ' exception.
            EditorManager1.CloseRefresh()
        Catch ex As Exception
            ' Any failure, such as a non-numeric page size in SaveValues or an error from
            ' SaveInfo, ends here with one generic alert, and the editor stays open.
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", String.Format("alert('{0}');", GetText("errsave")), True)
        End Try
    End Sub

    Private Sub SaveValues()
        With Me.ItemConfig
            .ContentId = Me.ContentId
            .MostraProcessos = chkShowProcess.Checked
            .MostraGrupos = chkShowGroups.Checked
            .MostraUsuarios = chkShowUsers.Checked
            ' The selected item value, 0 to 3, is converted through Short to the action enum.
            .AcaoInicial = CType(CShort(lstCarregamento.SelectedValue), Objects.Analytics.TipoAcaoInicial)
            .PermitirBuscaSimples = chkBasicSearch.Checked
            .PermitirBuscaAvancada = chkAdvancedSearch.Checked
            .PermitirExclusao = chkdelitems.Checked
            .PermitirGestao = chkmanagement.Checked
            .PermitirGestaoAvancada = chkadvanced.Checked
            ' CInt throws on text that is not a number; btnok_Click catches it and shows the save
            ' error.
            .TamanhodaPagina = CInt(txtpagesize.Text)
        End With
    End Sub

End Class
