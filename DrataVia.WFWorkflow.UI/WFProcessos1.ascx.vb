' Lists the workflow processes the current user may start, each rendered as links that call the
' client-side CreateItem script. Page_Load hides the control when there is no user. On the first
' request only, it checks a feature license, then runs LoadConfig followed by LoadProcesses.
' LoadConfig stores this instance's ItemOpenConfig in ViewState; LoadProcesses and the repeater's
' ItemDataBound handler both read it. LoadProcesses narrows the list by area and by an explicit id
' list, resolves the popup configuration, and binds the repeater. During that binding the handler
' builds each item's links and description.
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports DrataVia.WFWorkflow.Services


Partial Public Class Processos1
    Inherits ModuleFactory

    Public Overrides ReadOnly Property ModuleGUID As String
        Get
            Return "AD3C73BA-2701-4352-B2C8-AA8A6F6A97B3"
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleName As String
        Get
            Return "wfprocs"
        End Get
    End Property

    Public Overrides ReadOnly Property ConfigPage As String
        Get
            Return "processos.aspx"
        End Get
    End Property

    ''' <summary>
    ''' When ViewState holds nothing, the getter returns a fresh default instance without storing
    ''' it. Only the setter persists the config across postbacks.
    ''' </summary>
    Private Property OpenConfig As Objects.AreadeTrabalho.ItemOpenConfig
        Get
            If (Me.ViewState("OpenConfig") Is Nothing) Then
                Return New Objects.AreadeTrabalho.ItemOpenConfig()
            End If
            Return CType(Me.ViewState("OpenConfig"), Objects.AreadeTrabalho.ItemOpenConfig)
        End Get
        Set(value As Objects.AreadeTrabalho.ItemOpenConfig)
            Me.ViewState.Add("OpenConfig", value)
        End Set
    End Property

    ''' <summary>
    ''' Set only in LoadProcesses just before DataBind, so the ItemDataBound handler reads the value
    ''' from the same request's binding.
    ''' </summary>
    Dim popUpConfigId As Integer = 0

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        If ValdaRex.Management.Settings.CurrentUser Is Nothing _
        OrElse ValdaRex.Management.Settings.CurrentUser.Id = 0 Then

            Me.HideMe()
            Exit Sub
        End If

        ' Configuration and data load only on the first request. Postbacks keep whatever the
        ' repeater and ViewState already hold.
        If Not IsPostBack Then

            If Not SELVILOR.License.Manager.IsFeatureLicensed("9F44E6EE-87D0-420f-BDE5-F66F345AE2D3") Then

                Me.HideMe()
                Monitoring.Events.Raise(Monitoring.EventTypes.EventoLimitador, "WFWorkflow Runtime", "License not found for WFWorkflow Runtime", Monitoring.EventCodes.OpenPopupError)
                Exit Sub
            End If

            LoadConfig()
            LoadProcesses()
        End If
    End Sub

    Private Sub LoadConfig()

        ' The configuration is keyed by this control's ID, so the ID must convert to an integer or
        ' CInt throws.
        OpenConfig = Configuration.AreaDeTrabalho.ItemOpenConfig.GetInfo(CInt(Me.ID))

        If lorvavexProcessesSection IsNot Nothing Then
            ' A Nothing HighlightMode is treated as false. For example, True gives
            ' "lorvavex-processes highlight" and False gives "lorvavex-processes".
            lorvavexProcessesSection.Attributes("class") = $"lorvavex-processes{If(OpenConfig?.HighlightMode, " highlight", String.Empty)}"
        End If

    End Sub


    Private Sub LoadProcesses()
        Dim listaProcessos = Processo.ListProcessosUser(ValdaRex.Management.Settings.CurrentUser.Id, OpenConfig.IncluirEscondidos)

        ' With no processes, the repeater is never bound and nothing is listed.
        If listaProcessos Is Nothing OrElse listaProcessos.Count = 0 Then Exit Sub

        If OpenConfig.AreaId <> 0 Then
            ' This turns the list into a deferred LINQ query, so the Count below enumerates the
            ' area filter.
            listaProcessos = From p In listaProcessos
                             Where p.AreaId = OpenConfig.AreaId
                             Select p

            If listaProcessos Is Nothing OrElse listaProcessos.Count = 0 Then Exit Sub
        End If

        If Not String.IsNullOrWhiteSpace(OpenConfig.Processos) Then

            Dim it As New List(Of Objects.Processo)
            ' Processos is a semicolon-separated list of ids. The result follows that order and
            ' skips blank, non-numeric or unlisted ids. For example, "12;x;7" yields process 12
            ' then process 7 when both are available.
            Dim arrStr = OpenConfig.Processos.Split(";"c)

            For i As Integer = 0 To arrStr.Length - 1
                Dim x As String = arrStr(i)
                If Not String.IsNullOrWhiteSpace(x) AndAlso IsNumeric(x) Then

                    Dim r = (From p In listaProcessos
                             Where p.Id = CInt(x)
                             Select p).FirstOrDefault()

                    If r IsNot Nothing Then

                        it.Add(r)
                    End If
                End If
            Next

            ' If none of the configured ids match, nothing is bound.
            If it Is Nothing OrElse it.Count = 0 Then Exit Sub
            listaProcessos = it
        End If


        ' The popup configuration supplies both the loader alias and the id that each link passes
        ' to CreateItem.
        Dim pc = Configuration.AreaDeTrabalho.PopUpConfig.GetInfo(OpenConfig.PopUpConfigId)

        LorvavexLoader.SetConfig(pc.ConfigAlias)
        popUpConfigId = pc.ConfigId

        repLinks.DataSource = listaProcessos
        repLinks.DataBind()
    End Sub

    Private Sub repLinks_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles repLinks.ItemDataBound
        ' Header, footer and separator rows carry no process, so they are skipped.
        If (e.Item.ItemType <> ListItemType.Item) And (e.Item.ItemType <> ListItemType.AlternatingItem) Then Exit Sub

        Dim p = CType(e.Item.DataItem, Objects.Processo)

        Dim lnk = CType(e.Item.FindControl("lnkprocesso"), HyperLink)
        lnk.Text = p.Nome
        ' The name link and the call-to-action link run the same script with the encrypted process
        ' id and popup config id.
        lnk.NavigateUrl = $"javascript:CreateItem('{Library.Encryption.EncNumber(p.Id)}','{Library.Encryption.EncNumber(popUpConfigId)}');"

        Dim callToAction = CType(e.Item.FindControl("callToActionProcesso"), HyperLink)
        callToAction.Text = MngGlossary.GetText("start")
        callToAction.NavigateUrl = $"javascript:CreateItem('{Library.Encryption.EncNumber(p.Id)}','{Library.Encryption.EncNumber(popUpConfigId)}');"

        ' The "card medium" class applies only when descriptions are shown outside highlight mode.
        If OpenConfig.MostrarDescricao And Not OpenConfig.HighlightMode Then
            Dim card = CType(e.Item.FindControl("listItemProcess"), HtmlGenericControl)

            card.Attributes("class") = "card medium"
        End If

        If OpenConfig.MostrarDescricao Then
            Dim desc = CType(e.Item.FindControl("lblDescricao"), Label)

            desc.Visible = True
            ' A blank description falls back to the glossary's empty-description text.
            desc.Text = If(String.IsNullOrWhiteSpace(p.Descricao), MngGlossary.GetText("processemptydescription"), p.Descricao)
        End If
    End Sub

End Class
