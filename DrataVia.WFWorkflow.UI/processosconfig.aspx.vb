' Edits the saved open-configuration of one workspace content item: its portal and area, the
' selected processes, three display flags and a popup template. On the first request the page
' translates its labels, fills the lists, decodes the encrypted content id from the query string
' and restores the stored settings. Changing the portal rebuilds the area and process lists, and
' changing the area rebuilds the process list. On OK the stored record is reloaded, overwritten
' from the controls and saved. Saved process ids that still exist but are not in the current
' area's list are kept in ViewState and written back ahead of the visible selection.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.AreadeTrabalho
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.Management
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.Configuration.AreaDeTrabalho
Imports DrataVia.Library
Imports DrataVia.Globalization
Imports DrataVia.Monitoring
Public Class processosconfig
    Inherits Page
    ''' <summary>
    ''' Kept in ViewState so it survives postbacks. When it was never set, the getter's Nothing
    ''' becomes 0 for an Integer, so 0 means there is no content to edit.
    ''' </summary>
    Public Property ContentId() As Integer
        Get
            If Me.ViewState.Item("ContentId") Is Nothing Then
                Return Nothing
            Else
                Return CInt(Me.ViewState.Item("ContentId"))
            End If
        End Get
        Set(ByVal value As Integer)
            Me.ViewState.Add("ContentId", value)
        End Set
    End Property
    ''' <summary>
    ''' Holds process ids that are saved but not shown, each followed by a semicolon, for example
    ''' "12;15;".
    ''' </summary>
    Private Property HiddenValues() As String
        Get
            Return CStr(Me.ViewState.Item("HiddenValues"))
        End Get
        Set(ByVal value As String)
            Me.ViewState.Add("HiddenValues", value)
        End Set
    End Property
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Header.Title = Services.MngGlossary.GetText("procs")
        ' Runs only on the first request; after that the controls keep their own state through
        ' ViewState.
        If Not IsPostBack Then
            TrataRegionalization()
            LoadLists()
            If Not String.IsNullOrEmpty(Request("ID")) Then
                ContentId = Encryption.DecNumber(Request("ID"))
            End If
            ' Must run after LoadLists and after ContentId is set, because restoring selects items
            ' by value in those lists.
            RestoreValues()
        End If
    End Sub

    Private Sub TrataRegionalization()
        lbltitle.Text = String.Format(Glossary.GetText("msgconfig", Nothing), Services.MngGlossary.GetText("procs").ToLower)
        lblAreaOnly.Text = Services.MngGlossary.GetText("areaonly")
        chkdetails.Text = Services.MngGlossary.GetText("showdetails")
        chkHighlightMode.Text = Services.MngGlossary.GetText("highlightMode")
        lblTemplates.Text = Services.MngGlossary.GetText("popupcfg")
        btnok.Text = Glossary.GetText("ok", Nothing)
        btncancel.Value = Glossary.GetText("cancel", Nothing)
        chkHidden.Text = Services.MngGlossary.GetText("showhidden")
        lblSelProcessos.Text = Services.MngGlossary.GetText("procsel")
    End Sub

    Private Sub LoadLists()
        Dim portals As IEnumerable(Of DrataVia.ValdaRex.ValueObjects.Portal)
        ' The templates list is used as the marker that every list was already filled, so a
        ' repeated call adds no duplicates.
        If ddlTemplates.Items.Count <= 0 Then
            portals = From p As DrataVia.ValdaRex.ValueObjects.Portal In DrataVia.ValdaRex.Management.Portal.List(Nothing, Nothing)
            ddlPortal.DataSource = From p As DrataVia.ValdaRex.ValueObjects.Portal In portals
                                   Order By p.Name
            ddlPortal.DataTextField = "Name"
            ddlPortal.DataValueField = "Id"
            ddlPortal.DataBind()
            ' The placeholder value "0" means no portal is chosen; SelectArea tests for this value
            ' before it loads any areas.
            ddlPortal.Items.Insert(0, New ListItem(Services.MngGlossary.GetText("selportal"), "0"))
            ddlArea.Items.Clear()
            ddlArea.Items.Insert(0, New ListItem(Services.MngGlossary.GetText("selarea"), "0"))

            ddlTemplates.Items.Clear()
            ddlTemplates.Items.Add(New ListItem(Services.MngGlossary.GetText("usedefault"), "0"))
            For Each itempopupcfg As ItemPageConfig In PopUpConfig.List
                ddlTemplates.Items.Add(New ListItem(itempopupcfg.ConfigAlias, itempopupcfg.ConfigId.ToString))
            Next

        End If
    End Sub
    Private Sub RestoreValues()
        If ContentId <> 0 Then
            ' Settings are restored only when a stored record exists for this content id.
            Dim item As Objects.AreadeTrabalho.ItemOpenConfig = Services.Configuration.AreaDeTrabalho.ItemOpenConfig.GetInfo(ContentId)
            If item IsNot Nothing Then
                With item
                    ' SelectArea has to come first, because UpdateProcesses reads the selected
                    ' area and LoadProcesses matches ids against the process list it builds.
                    SelectArea(.AreaId)
                    chkdetails.Checked = .MostrarDescricao
                    chkHighlightMode.Checked = .HighlightMode
                    chkHidden.Checked = .IncluirEscondidos
                    UpdateProcesses()
                    LoadProcesses(.Processos)

                    ' A stored template id that is no longer in the list is ignored, so the
                    ' default "0" entry stays selected.
                    If ddlTemplates.Items.FindByValue(.PopUpConfigId.ToString) IsNot Nothing Then
                        ddlTemplates.ClearSelection()
                        ddlTemplates.Items.FindByValue(.PopUpConfigId.ToString).Selected = True
                    End If
                End With
            End If
        End If
    End Sub

    Protected Sub btnok_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnok.Click
        ' Without a content id nothing is saved and only an error alert is shown.
        If ContentId = 0 Then
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & String.Format(Glossary.GetText("errupdatem", Nothing), Services.MngGlossary.GetText("procs").ToLower) & "');", True)
            Return
        End If

        ' The stored record is reloaded and then overwritten, so any fields not set below keep
        ' their saved values.
        Dim oConfig As Objects.AreadeTrabalho.ItemOpenConfig = Services.Configuration.AreaDeTrabalho.ItemOpenConfig.GetInfo(ContentId)

        With oConfig
            .ContentId = ContentId
            .AreaId = CType(CType(ddlArea.SelectedValue, Integer), Integer)
            .MostrarDescricao = chkdetails.Checked
            .HighlightMode = chkHighlightMode.Checked
            .IncluirEscondidos = chkHidden.Checked
            .PopUpConfigId = CType(ddlTemplates.SelectedValue, Integer)
            ' Selected ids are joined with ";", for example {"3","7"} becomes "3;7".
            If selProcessos.SelectedValues IsNot Nothing AndAlso selProcessos.SelectedValues.Count > 0 Then
                .Processos = String.Join(";", selProcessos.SelectedValues)
            Else
                .Processos = String.Empty
            End If

            ' Hidden ids already end in ";", so "12;" plus "3;7" gives "12;3;7" with no separator
            ' lost.
            If Not String.IsNullOrEmpty(HiddenValues) Then
                .Processos = HiddenValues & .Processos
            End If

        End With

        Try
            Services.Configuration.AreaDeTrabalho.ItemOpenConfig.SaveInfo(oConfig)
            EditorManager1.CloseRefresh()
        Catch ex As Exception
            Monitoring.Events.Raise(EventTypes.Error, "Processes Config", ex.ToString, EventCodes.ErrViewStateSaveFail, Nothing)
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", String.Format("alert('{0}');", String.Format(Glossary.GetText("errupdatem", Nothing), Services.MngGlossary.GetText("procs").ToLower)), True)
        End Try
    End Sub

    ''' <summary>
    ''' An areaId of 0 leaves the current portal selection alone; the portal change handler relies
    ''' on this.
    ''' </summary>
    Private Sub SelectArea(ByVal areaId As Integer)
        If areaId > 0 Then
            Dim item As DrataVia.ValdaRex.ValueObjects.Area = DrataVia.ValdaRex.Management.Area.GetInfo(areaId)
            If item IsNot Nothing Then
                If ddlPortal.Items.FindByValue(item.Portal.Id) IsNot Nothing Then
                    ddlPortal.ClearSelection()
                    ddlPortal.Items.FindByValue(item.Portal.Id).Selected = True
                End If
            End If
        End If
        ' The area list is always rebuilt from the selected portal, and the "0" placeholder is put
        ' back at the top.
        ddlArea.Items.Clear()
        If CType(ddlPortal.SelectedValue, Integer) <> 0 Then
            Dim areas As IEnumerable(Of DrataVia.ValdaRex.ValueObjects.Area) = From a As DrataVia.ValdaRex.ValueObjects.Area In DrataVia.ValdaRex.Management.Area.List(Nothing, Nothing, CType(ddlPortal.SelectedValue, Integer))
            ddlArea.DataSource = From a As DrataVia.ValdaRex.ValueObjects.Area In areas
                                 Order By a.Name
            ddlArea.DataTextField = "Name"
            ddlArea.DataValueField = "Id"
            ddlArea.DataBind()
        End If
        ddlArea.Items.Insert(0, New ListItem(Services.MngGlossary.GetText("selarea"), "0"))
        ' With areaId 0 this selects the placeholder, so after a portal change no area is chosen.
        If ddlArea.Items.FindByValue(areaId) IsNot Nothing Then
            ddlArea.ClearSelection()
            ddlArea.Items.FindByValue(areaId).Selected = True
        End If
    End Sub
    Private Sub ddlPortal_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ddlPortal.SelectedIndexChanged
        ' The area list is reset first so that UpdateProcesses reads the placeholder area and not
        ' one from the old portal.
        SelectArea(0)
        UpdateProcesses()
    End Sub

    Private Sub ddlArea_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ddlArea.SelectedIndexChanged
        UpdateProcesses()
    End Sub
    ''' <summary>
    ''' Replaces the whole set of available processes with those that Services.Processo.List returns
    ''' for the selected area.
    ''' </summary>
    Private Sub UpdateProcesses()
        Dim availProcess As New List(Of ListItem)

        For Each procesoInfo As Objects.Processo In Services.Processo.List(ddlArea.SelectedValue, True)
            availProcess.Add(New ListItem(procesoInfo.Nome, procesoInfo.Id))
        Next
        selProcessos.ListItems = availProcess
    End Sub

    ''' <summary>
    ''' Sorts the stored ids into three groups. Ids found in the current list become visible
    ''' selections. Other numeric ids that Services.Processo.GetInfo still resolves go into
    ''' HiddenValues. Everything else is dropped. For "3;12;x" where 3 is listed and 12 exists
    ''' elsewhere, the result is selection [3], hidden "12;", and "x" is discarded.
    ''' </summary>
    Private Sub LoadProcesses(ByVal processList As String)
        ' An empty or blank list leaves both HiddenValues and the current selection unchanged.
        If Not String.IsNullOrWhiteSpace(processList) Then
            Dim processes() As String = processList.Split(";")
            Dim sb As New System.Text.StringBuilder
            Dim selectedProc As New List(Of String)
            For i As Integer = 0 To processes.Count - 1
                Dim strDone As String = processes(i)
                If Not String.IsNullOrWhiteSpace(strDone) Then
                    If selProcessos.ListItems.Where(Function(s) s.Value = strDone).Select(Function(s) s).Any Then
                        selectedProc.Add(strDone)
                    ElseIf IsNumeric(strDone) Then
                        Dim proc As Objects.Processo = Services.Processo.GetInfo(strDone)
                        If proc IsNot Nothing Then
                            sb.AppendFormat("{0};", strDone)
                        End If
                    End If
                End If
            Next
            ' Overwrites any earlier hidden ids, so only the ids from this load are carried into
            ' the next save.
            HiddenValues = sb.ToString()
            selProcessos.SelectedValues = selectedProc
        End If
    End Sub

End Class
