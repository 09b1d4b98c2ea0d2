' Hosts the setup screen for a form data source or formula, run in two stages. If no provider is
' known, it lists the providers as buttons, filtered to formula or non-formula ones. Each button
' reloads the page with PROVIDER added to the query string. Once a provider is known, from that
' parameter or from the master page's current data source, Init loads that provider's
' configuration control. OK asks the control to save, then calls client script to refresh or
' close.
Imports System.Web
Imports System.Web.HttpContext
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports System.Text

Public Class DSConfiguration : Inherits System.Web.UI.Page

    Private _CurrentProvider As Providers.DataSourceProvider
    ''' <summary>
    ''' Resolved once per request and cached in the field. A PROVIDER request value takes priority
    ''' over the provider of the master's current data source. The property returns Nothing when
    ''' neither is available, and callers use that to choose between list mode and configuration
    ''' mode.
    ''' </summary>
    Private ReadOnly Property CurrentProvider() As Providers.DataSourceProvider
        Get
            If _CurrentProvider Is Nothing Then
                If Not String.IsNullOrWhiteSpace(Request("PROVIDER")) Then
                    _CurrentProvider = Management.FormsDataSources.GetProvider(Request("PROVIDER"))
                ElseIf FormControl.CurrentDataSource IsNot Nothing Then
                    _CurrentProvider = Management.FormsDataSources.GetProvider(FormControl.CurrentDataSource.Provider)
                End If
            End If
            Return _CurrentProvider
        End Get
    End Property


    Private ReadOnly Property IsFormulaDS() As Boolean
        Get
            ' Worked out once and then kept in ViewState, so postbacks keep the same mode without
            ' re-reading the request. A ConfigFormulas value of "True" gives True, while an
            ' unparseable value such as "yes" gives False. Without that parameter, the provider's
            ' own flag decides.
            If ViewState("IsFormulaDS") Is Nothing Then
                Dim _isFormula As Boolean = False
                If HttpContext.Current.Request("ConfigFormulas") IsNot Nothing Then
                    If Not Boolean.TryParse(HttpContext.Current.Request("ConfigFormulas"), _isFormula) Then
                        _isFormula = False
                    End If
                ElseIf CurrentProvider IsNot Nothing Then
                    _isFormula = CurrentProvider.IsFormsFormulaProvider
                End If
                ViewState.Add("IsFormulaDS", _isFormula)

            End If
            Return ViewState("IsFormulaDS")
        End Get
    End Property


    ''' <summary>
    ''' The config control is added in Init with a fixed ID, so it is rebuilt on every request
    ''' before view state and posted values are restored. btnOK_Click finds it by that ID. OK is
    ''' disabled when no control can be loaded.
    ''' </summary>
    Private Sub DSConfiguration_Init(sender As Object, e As EventArgs) Handles Me.Init
        If CurrentProvider IsNot Nothing Then
            Dim _config As DataSourceControl = Page.LoadControl(String.Format("/WFAdmin/LorvavexForms/Editor/DSControls/{0}", CurrentProvider.ConfigControlName))
            _config.ID = "ConfigControl"
            phconfig.Controls.Add(_config)
            btnOK.Enabled = True
        Else
            btnOK.Enabled = False
        End If
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Captions and the provider list are set only on the first load. On postbacks, control
        ' state keeps them.
        If Not Page.IsPostBack Then
            TrataRegionalization()
            CheckNewItem()
        End If
        ' Runs on every request, because the literal added to phCSS is created in code and is not
        ' restored from view state.
        LoadStyles()
        ' The expiry is set in the past and storing is turned off, so each visit fetches the page
        ' again instead of showing a cached copy.
        Response.Cache.SetExpires(DateTime.Now.AddMinutes(-1))

        Response.Cache.SetCacheability(HttpCacheability.Private)
        Response.Cache.SetValidUntilExpires(False)
        Response.Cache.SetNoStore()
    End Sub

    Private Sub TrataRegionalization()
        btnCancel.Text = Management.MngGlossary.GetText("B2")
        btnOK.Text = Management.MngGlossary.GetText("B1")
        If IsFormulaDS Then
            Page.Title = Management.MngGlossary.GetText("frmgridFormula")
        Else
            Page.Title = Management.MngGlossary.GetText("dsconfigs")
        End If
        lnkView.Text = Management.MngGlossary.GetText("viewresult")
        grdReturnValue.Columns.FindByUniqueName("ParamName").HeaderText = Management.MngGlossary.GetText("name")
        grdReturnValue.Columns.FindByUniqueName("ValueType").HeaderText = Management.MngGlossary.GetText("resulttype")
        ' The results link area is shown only when the current data source has at least one return
        ' value.
        phResults.Visible = (Not FormControl.CurrentDataSource Is Nothing AndAlso Not FormControl.CurrentDataSource.ReturnValues Is Nothing AndAlso FormControl.CurrentDataSource.ReturnValues.Count > 0)
    End Sub

    Private Sub LoadStyles()
        Dim sb As New System.Text.StringBuilder("<style>")

        Dim _filteredProvider As IEnumerable(Of Providers.DataSourceProvider)
        If IsFormulaDS Then
            _filteredProvider = Management.FormsDataSources.ListProviders().Where(Function(p) p.IsFormsFormulaProvider).Select(Function(p) p)
        Else
            _filteredProvider = Management.FormsDataSources.ListProviders().Where(Function(p) Not p.IsFormsFormulaProvider).Select(Function(p) p)
        End If
        For Each pv As Providers.DataSourceProvider In _filteredProvider
            ' Each provider gets a CSS class made from its Identifier, with its icon as the
            ' background. An Identifier of "Sql" gives ".dsiconSql". The repeater buttons use the
            ' same class names.
            sb.AppendLine(String.Format(".dsicon{0} {{", pv.Identifier))
            sb.AppendLine(String.Format("    background:url('{0}') left center no-repeat;", pv.Icon))
            sb.AppendLine("}")
        Next
        sb.AppendLine("</style>")

        phCSS.Controls.Add(New LiteralControl(sb.ToString))
    End Sub

    Private Sub CheckNewItem()
        If CurrentProvider Is Nothing Then
            rptDSTypes.Visible = True
            If IsFormulaDS Then
                rptDSTypes.DataSource = Management.FormsDataSources.ListProviders().Where(Function(p) p.IsFormsFormulaProvider).Select(Function(p) p)
            Else
                rptDSTypes.DataSource = Management.FormsDataSources.ListProviders().Where(Function(p) Not p.IsFormsFormulaProvider).Select(Function(p) p)
            End If
            rptDSTypes.DataBind()
        Else
            rptDSTypes.Visible = False
        End If
    End Sub

    Private Sub rptDSTypes_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptDSTypes.ItemDataBound
        If e.Item.ItemType = ListItemType.Header Then
            CType(e.Item.FindControl("lblDSType"), Label).Text = If(IsFormulaDS, Management.MngGlossary.GetText("selformulatype"), Management.MngGlossary.GetText("seldstype"))
        ElseIf e.Item.ItemType = ListItemType.Item OrElse e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim _provider As Providers.DataSourceProvider = e.Item.DataItem
            Dim btnSelect As Button = e.Item.FindControl("btnSelect")
            btnSelect.Text = _provider.Title
            btnSelect.Attributes.Add("class", String.Format("selButton dsicon{0}", _provider.Identifier))
            ' Rebuilds the current URL without rwndrnd or PROVIDER, so PROVIDER appears exactly
            ' once afterwards. For example, the query a=1&rwndrnd=5&PROVIDER=X becomes "path?a=1",
            ' and the button then goes to "path?a=1&PROVIDER=Id".
            Dim _landurl As String = String.Format("{0}?", Request.Path)
            For Each Key As String In Request.QueryString.AllKeys
                If Not Key.Equals("rwndrnd", StringComparison.InvariantCultureIgnoreCase) AndAlso Not Key.Equals("PROVIDER", StringComparison.InvariantCultureIgnoreCase) Then
                    ' A separator is added only before the second and later pairs.
                    If Not _landurl.EndsWith("?") Then _landurl = String.Format("{0}&", _landurl)
                    _landurl = String.Format("{0}{1}={2}", _landurl, HttpUtility.UrlEncode(Key), HttpUtility.UrlEncode(Request.QueryString(Key)))
                End If
            Next
            ' Returning false stops the button's postback. The provider is chosen by navigating to
            ' the new URL instead.
            btnSelect.Attributes.Add("onclick", String.Format("location.href='{0}&PROVIDER={1}';return false;", _landurl, _provider.Identifier))
        End If
    End Sub


    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' The client script is registered only when the config control reports a successful save.
        ' The Boolean is lowercased so the script receives true or false.
        If CType(phconfig.FindControl("ConfigControl"), DataSourceControl).SaveConfiguration() Then
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "ClosePage", String.Format("RefreshDataSources({0});", IsFormulaDS.ToString.ToLower), True)
        End If
    End Sub

    Private Sub btnCancela_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' Uses the same "ClosePage" key as OK.
        Page.ClientScript.RegisterStartupScript(Page.GetType(), "ClosePage", "CancelEdit();", True)
    End Sub


    Private Sub lnkView_Click(sender As Object, e As EventArgs) Handles lnkView.Click
        lnkView.Visible = False
        grdReturnValue.Visible = True
        ' Return values are listed sorted by Name.
        grdReturnValue.DataSource = From r In FormControl.CurrentDataSource.ReturnValues Order By r.Name
        grdReturnValue.DataBind()
    End Sub

    Public Sub ClearResults()
        grdReturnValue.Visible = False
    End Sub


    ''' <summary>
    ''' The master page, cast to EditorModal, supplies the current data source that this page reads.
    ''' </summary>
    Public ReadOnly Property FormControl() As EditorModal
        Get
            Return Master
        End Get
    End Property
End Class
