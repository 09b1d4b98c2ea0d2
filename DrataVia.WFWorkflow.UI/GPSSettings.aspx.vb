' Lets a user manage the GPS views of one process, whose id comes from the request: list them, add
' one from a provider, edit its name, access list and provider settings, preview, save, remove, or
' make it the default. The selected view lives in view state through GPSSettingsState, while the
' provider's configurator control is rebuilt on every postback in LoadViewState from that view. On
' each postback, OnPreLoad copies the configurator's current configuration back into the view, so
' the preview and save handlers see the edits. OnPreRender runs after the click handlers and sets
' panel, tab and button visibility from the final state of the request.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.Library.Encryption
Imports System.Xml.Linq
Imports System.IO

Partial Public Class GPSSettings
    Inherits Page

#Region "State"

    ''' <summary>
    ''' View configuration state
    ''' </summary>
    <Serializable>
    Private Class GPSSettingsState

        Public Property BaseState As Object

        Public Property SelectedView As Objects.ProcessGPSView

    End Class

    ''' <summary>
    ''' Restore control state
    ''' </summary>
    ''' <param name="savedState"></param>
    Protected Overrides Sub LoadViewState(savedState As Object)

        ' A state saved without the wrapper is passed to the base class as it is, and SelectedView
        ' keeps its current value.
        Dim wfState As GPSSettingsState = TryCast(savedState, GPSSettingsState)

        Dim BaseState = savedState

        If wfState IsNot Nothing Then
            BaseState = wfState.BaseState
            SelectedView = wfState.SelectedView
        End If

        MyBase.LoadViewState(BaseState)

        ' The configurator is a dynamic control, so it is added back here, before PreLoad, for
        ' OnPreLoad to read from.
        Try
            'Carregar configurador
            LoadViewConfigurator(SelectedView)
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Save control state
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function SaveViewState() As Object

        Return New GPSSettingsState With {
            .BaseState = MyBase.SaveViewState(),
            .SelectedView = SelectedView
        }

    End Function

#End Region

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

        ' On postbacks the texts and the repeaters keep their values from view state.
        If Not Page.IsPostBack Then
            Regionalize()
            LoadViews()
        End If

    End Sub

#Region "Regionalization"

    Private Sub Regionalize()

        lblGpsViews.Text = MngGlossary.GetText("gpsViews")
        lblGpsChooseType.Text = MngGlossary.GetText("gpsChooseType")
        btAdd.ToolTip = MngGlossary.GetText("add")
        btAdd.Text = MngGlossary.GetText("add")
        tabDef.Text = MngGlossary.GetText("definitions")
        tabSet.Text = MngGlossary.GetText("settings")
        tabPre.Text = MngGlossary.GetText("preview")

        lbName.Text = Globalization.Glossary.GetText("name")
        lbType.Text = MngGlossary.GetText("wftype")
        lbAccess.Text = Globalization.Glossary.GetText("accesslist")

        ' The glossary texts for save and delete are format strings, so the placeholder is filled
        ' with nothing and the spare spaces are trimmed.
        btSave.Text = String.Format(Globalization.Glossary.GetText("save"), String.Empty).Trim()
        btRemove.Text = String.Format(Globalization.Glossary.GetText("delete"), String.Empty).Trim()

    End Sub

#End Region

    Protected Overrides Sub OnPreLoad(e As EventArgs)
        MyBase.OnPreLoad(e)

        'Guardar configuração
        If configurator IsNot Nothing AndAlso SelectedView IsNot Nothing Then
            SelectedView.Configuration = configurator.ReadConfig()
        End If

    End Sub

#Region "Properties"

    ''' <summary>
    ''' A value of 0 means not read yet, so if the request yields 0 it is read again on each access.
    ''' </summary>
    Private _pid As Integer = 0 'ObjectId from Request
    Private ReadOnly Property ProcessId As Integer
        Get

            If _pid = 0 Then
                Dim _id = Request("PROCID")
                If Not String.IsNullOrWhiteSpace(_id) Then
                    ' Request() looks in the query string, form, cookies and server variables.
                    _pid = DecNumber(_id)
                End If
            End If

            Return _pid

        End Get
    End Property

    Private Property SelectedView As Objects.ProcessGPSView

#End Region

#Region "Views"

    Private Sub LoadViews()

        Dim vl = ProcessGPSView.List(ProcessId)
        rptViews.DataSource = Nothing

        If vl IsNot Nothing AndAlso vl.Any() Then
            ' Default views have a negative Priority, so they sort first. For example, Id 5 with
            ' provider osm and Priority -1 gives the class "view view-5 view-osm  view-default".
            ' An unknown provider shows as "--".
            rptViews.DataSource = (From v In vl
                                   Order By v.Priority, v.Name
                                   Select v.Id, v.Name, Css = String.Format("view view-{0} view-{1} {2}", v.Id, v.ProviderIdentifier, If(v.Priority < 0, " view-default", String.Empty)), Provider = If(GPSViewProvider.GetProvider(v.ProviderIdentifier)?.Name, "--")).ToArray()
        End If

        rptViews.DataBind()

        LoadProviders()

    End Sub

    Private Sub LoadProviders()

        Dim vl = GPSViewProvider.List(ProcessId)
        If vl IsNot Nothing AndAlso vl.Any() Then
            Dim pl = (From p In vl
                      Select New With {.Id = p.Identifier, .Name = p.Name}).ToArray()

            ' With several providers, the list is bound and the Add button gets no argument, so
            ' Add_Click shows the type picker. With exactly one provider, its id goes on the
            ' button and Add creates that kind of view straight away.
            If pl IsNot Nothing AndAlso pl.Length > 1 Then
                rptProviders.DataSource = pl
                rptProviders.DataBind()
                btAdd.CommandArgument = String.Empty
            Else
                btAdd.CommandArgument = pl?.FirstOrDefault()?.Id
            End If

            ddAdd.Visible = True
        Else
            ddAdd.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Adds v=&lt;last write ticks&gt; to the query so that browsers fetch the file again after it
    ''' changes. A blank url, or one whose file does not exist, is returned unresolved.
    ''' </summary>
    Public Function VersionResource(url As String) As String

        Dim versioned_url As String = url

        If Not String.IsNullOrWhiteSpace(versioned_url) Then
            Dim mp = Server.MapPath(url)
            If File.Exists(mp) Then
                Dim fi = New FileInfo(mp)
                Dim p = System.Web.HttpUtility.ParseQueryString(String.Empty)
                p.Add("v", fi.LastWriteTimeUtc.Ticks.ToString())
                versioned_url = Me.ResolveClientUrl(url) & "?" & p.ToString()
            End If
        End If

        Return versioned_url

    End Function

#End Region

#Region "Tabs"

    Protected Sub tab_Click(sender As Object, e As EventArgs)

        Dim btn = TryCast(sender, IButtonControl)

        If mvPages IsNot Nothing Then
            'Obter id pretendido
            If Not String.IsNullOrWhiteSpace(btn?.CommandArgument) Then
                Dim i = 0
                ' The argument is a zero-based index into mvPages, and anything out of range is
                ' ignored.
                If Int32.TryParse(btn.CommandArgument, i) AndAlso i >= 0 AndAlso i < mvPages.Views.Count Then
                    'Pretendido select view correspondente
                    ShowTab(i)
                End If
            End If
        End If

    End Sub

    Protected Sub Add_Click(sender As Object, e As EventArgs)

        lbMessage.Text = String.Empty

        ' The old configurator is dropped so that OnPreRender and btSave_Click do not use the
        ' previous view's settings.
        SelectedView = Nothing
        configurator = Nothing

        Dim btn = TryCast(sender, IButtonControl)

        If Not String.IsNullOrWhiteSpace(btn?.CommandArgument) Then
            LoadGPSView(New Objects.ProcessGPSView With {.Identifier = Guid.NewGuid().ToString(), .ProcessId = ProcessId, .ProviderIdentifier = btn.CommandArgument})
        Else
            phGpsTypes.Visible = True
        End If

    End Sub

    Protected Sub DisplayView_Click(sender As Object, e As EventArgs)

        lbMessage.Text = String.Empty

        Dim btn = TryCast(sender, IButtonControl)

        If Not String.IsNullOrWhiteSpace(btn?.CommandArgument) Then
            Dim id As Int32
            ' A non-numeric argument is ignored.
            If Int32.TryParse(btn.CommandArgument, id) Then
                LoadGPSView(id)
            End If
        End If

    End Sub

    Private Sub ShowTab(index As Integer)

        mvPages.ActiveViewIndex = index

        ' Index 2 is the preview page, which is only rendered when it is shown.
        If index = 2 Then
            ShowPreview()
        End If

    End Sub

#End Region

#Region "GPS View"

    Private Sub LoadGPSView(id As Int32)
        ' Read may return Nothing, and the overload below then leaves the page unchanged.
        LoadGPSView(ProcessGPSView.Read(id))
    End Sub

    Private Sub LoadGPSView(v As Objects.ProcessGPSView)

        If v IsNot Nothing Then

            SelectedView = v

            'Default: Sem definições
            If SelectedView.Id < 0 Then
                tabDef.Visible = False
                mvPages.ActiveViewIndex = 2
                ShowPreview()
            Else
                tabDef.Visible = True
                mvPages.ActiveViewIndex = 0
            End If

            viewType.Text = If(GPSViewProvider.GetProvider(v.ProviderIdentifier)?.Name, "--")

            'Carregar configurador
            Dim vc = LoadViewConfigurator(v)
            If vc IsNot Nothing Then
                'Carregar configuração
                vc.LoadConfig(v.Id, v.ProcessId, v.Configuration, v.ProviderIdentifier)
            End If

            ' The settings tab appears only when the provider supplies a configurator.
            tabSet.Visible = (vc IsNot Nothing)

            ' A negative Priority marks the default view, so the link only shows that status and
            ' cannot be clicked.
            If v.Priority < 0 Then
                lnkSetDefault.CssClass = "Default"
                lnkSetDefault.Enabled = False
                lnkSetDefault.Text = MngGlossary.GetText("defaultgps")
            Else
                lnkSetDefault.CssClass = "Set-Default"
                lnkSetDefault.Enabled = True
                lnkSetDefault.Text = MngGlossary.GetText("setdefaultgps")
            End If

            txtName.Text = If(v.Name, String.Empty)
            listaacesso.SelectedValues = If(v.AccessList, String.Empty)

        End If

    End Sub

#End Region

#Region "GPS Configurator"

    'Controlo de configuração do GPS
    Private configurator As GPSConfigurator

    Private Function LoadViewConfigurator(view As Objects.ProcessGPSView) As GPSConfigurator

        If view IsNot Nothing Then
            Dim p = GPSViewProvider.GetProvider(view.ProviderIdentifier)
            configurator = p?.CreateConfigurator()
            If configurator IsNot Nothing AndAlso phSettings IsNot Nothing Then
                ' The placeholder is cleared first so that it holds only one configurator.
                phSettings.Controls.Clear()
                phSettings.Controls.Add(configurator)
            End If
            Return configurator
        Else
            Return Nothing
        End If

    End Function

    'Preview
    Private Sub ShowPreview()

        gpsPreview.Text = String.Empty

        Dim vm = Services.GPS.ViewRenderMode.Async
        ' Internet Explorer gets synchronous rendering, and every other browser gets async
        ' rendering.
        If Request.Browser.Browser.Equals("internetexplorer", StringComparison.InvariantCultureIgnoreCase) OrElse
            Request.Browser.Browser.Equals("ie", StringComparison.InvariantCultureIgnoreCase) Then
            vm = Services.GPS.ViewRenderMode.Sync
        End If

        Dim pr = Services.GPS.PreviewGPS(ProcessId, SelectedView.ProviderIdentifier, SelectedView.Configuration, vm)

        Dim gpsImg = pr.Base64GPS

        If Not String.IsNullOrWhiteSpace(gpsImg) Then
            ' XElement escapes the attribute value while it builds the img markup.
            gpsPreview.Text = New XElement("img", New XAttribute("src", gpsImg)).ToString()
        End If

    End Sub

#End Region

    Protected Overrides Sub OnPreRender(e As EventArgs)
        MyBase.OnPreRender(e)

        If rootbody IsNot Nothing AndAlso phConfigGps IsNot Nothing Then
            phConfigGps.Visible = (SelectedView IsNot Nothing)

            If phConfigGps.Visible Then
                phGpsTypes.Visible = False
            End If

            Dim bodyClass = String.Empty
            ' For example, view Id 7 gives the class "view-selected view-7".
            If SelectedView IsNot Nothing AndAlso phConfigGps.Visible Then bodyClass = String.Format("view-selected view-{0}", SelectedView.Id)

            rootbody.Attributes("class") = bodyClass
        End If

        '/Tabs visibility
        Dim tabs = New LinkButton() {tabDef, tabSet, tabPre}
        If mvPages IsNot Nothing Then
            Dim asid = mvPages.ActiveViewIndex.ToString()

            'Update CSS	
            For Each t In tabs
                If t IsNot Nothing Then
                    ' A tab is marked active when its CommandArgument matches the active view
                    ' index as text.
                    t.CssClass = If(t.CommandArgument = asid, "active", String.Empty)
                End If
            Next
        End If

        If lnkSetDefault IsNot Nothing Then
            ' A missing view counts as Id 0, so without a saved view (Id > 0) the link is
            ' hidden.
            lnkSetDefault.Visible = (If(SelectedView?.Id, 0) > 0)
        End If

        If btSave IsNot Nothing Then
            ' These are the same conditions that btSave_Click checks, so the button only appears
            ' when a save would go through.
            btSave.Visible = (SelectedView IsNot Nothing AndAlso (configurator Is Nothing OrElse (configurator.IsValid AndAlso Not String.IsNullOrWhiteSpace(txtName.Text))))
        End If

        If btRemove IsNot Nothing Then
            btRemove.Visible = (If(SelectedView?.Id, 0) > 0)
        End If

    End Sub

#Region "Actions"

    Protected Sub btSave_Click(sender As Object, e As EventArgs)

        If SelectedView IsNot Nothing Then

            If configurator Is Nothing OrElse configurator.IsValid Then

                If Not String.IsNullOrWhiteSpace(txtName.Text) Then

                    SelectedView.Name = txtName.Text
                    SelectedView.AccessList = listaacesso.SelectedValues

                    ' The configuration is read fresh from the control, and it is stored as empty
                    ' when the provider has no configurator.
                    SelectedView.Configuration = If(configurator?.ReadConfig(), String.Empty)

                    'Salvar
                    ProcessGPSView.Save(SelectedView)

                    ' Clearing the selection hides the edit panel in OnPreRender. The message
                    ' still uses txtName, which keeps the posted name.
                    SelectedView = Nothing
                    configurator = Nothing

                    lbMessage.Text = String.Format(MngGlossary.GetText("gpsupdated"), HttpUtility.HtmlEncode(txtName.Text))

                    'Atualizar vistas
                    LoadViews()
                End If
            End If

        End If

    End Sub

    Protected Sub btRemove_Click(sender As Object, e As EventArgs)

        ' With no view selected, the nullable comparison gives Nothing, which If treats as False.
        If SelectedView?.Id > 0 Then

            ProcessGPSView.Remove(SelectedView.Id)

            SelectedView = Nothing
            configurator = Nothing
            lbMessage.Text = String.Format(MngGlossary.GetText("gpsremoved"), HttpUtility.HtmlEncode(txtName.Text))
            LoadViews()

        End If

    End Sub

    Protected Sub SetDefault_Click(sender As Object, e As EventArgs)

        If SelectedView?.Id > 0 Then

            ProcessGPSView.SetDefault(SelectedView.Id)

            ' Priority is set locally so that LoadGPSView shows the view as the default without
            ' reading it again, while LoadViews re-sorts the list with this view first.
            SelectedView.Priority = -1

            LoadViews()
            LoadGPSView(SelectedView)

        End If

    End Sub

#End Region

End Class
