' Builds the work area's grouping tiles (processes, process SLA, step SLA, field and marker) and
' its process dropdown. Every repeater's ItemDataBound handler routes through BindTiles, which
' writes each tile's count, name, colour and selected state. The selected state comes from
' ListFilters, the filter dictionary shared by all members here. Tile and list-type clicks arrive
' at listType_Click, which either switches the list type and clears every filter or toggles one
' filter key, and then rebinds through BindList(False). SetCurrentProcessId and MontaProcesso read
' the PROCESS filter to decide whether the dropdown shows one fixed process or a list chosen by
' the current list type.
#Region " Imports "

Imports System
Imports System.Activities
Imports System.Activities.Debugger
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Web.HttpContext
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.ClientScriptManager
Imports System.Linq.Dynamic.Core
Imports DrataVia.Globalization
Imports DrataVia.Objects
Imports DrataVia.Providers
Imports DrataVia.BaseProviders
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.ServerControls
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.BaseModules.UI
Imports DrataVia.ValdaRex.UI
Imports DrataVia.WFWorkflow.Domain
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.UI
Imports CallContext = DrataVia.Library.CallContext
Imports Settings = DrataVia.Library.Settings
Imports StringFormat = DrataVia.Library.StringFormat
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.WFWorkflow.Objects.Listagem
Imports WFMessagePriority = DrataVia.WFWorkflow.Objects.Enumeradores.WFMessagePriority
Imports System.Web
Imports DrataVia.WFWorkflow.Objects.AreadeTrabalho

#End Region

Partial Class WFAreaTrabalho
    Inherits ModuleFactory

#Region " Controles WEB "


#End Region

#Region " Declarações "

    ''' <summary>
    ''' Cache behind TituloCampo; Nothing means the title has not been looked up yet for this page
    ''' instance.
    ''' </summary>
    Private _TituloCampo As String

#End Region

    ''' <summary>
    ''' slaProcesso picks the process-level or step-level SLA fields, and isBaseSLA picks the base
    ''' or current value. For example, slaProcesso True, isBaseSLA False and slaId 2 counts the
    ''' items whose SLAProcess equals 2.
    ''' </summary>
    Private Function CountSLA(dataItems As IEnumerable(Of Item), slaId As Integer, slaProcesso As Boolean, isBaseSLA As Boolean) As Integer

        If slaProcesso Then
            If isBaseSLA Then
                Return dataItems.Where(Function(i) i.BaseSLAProcess = slaId).Select(Function(i) i).Count()
            Else
                Return dataItems.Where(Function(i) i.SLAProcess = slaId).Select(Function(i) i).Count()
            End If

        Else
            If isBaseSLA Then
                Return dataItems.Where(Function(i) i.BaseSLAStep = slaId).Select(Function(i) i).Count()
            Else
                Return dataItems.Where(Function(i) i.SLAStep = slaId).Select(Function(i) i).Count()
            End If
        End If

    End Function

    ''' <summary>
    ''' The "N/A" token matches items whose marker is null, empty or whitespace, which mirrors the
    ''' "N/A" label BindTiles shows for blank names; any other value is matched by equality.
    ''' </summary>
    Private Function CountMarkers(dataItems As IEnumerable(Of Item), markerValue As String) As Integer

        If markerValue = "N/A" Then
            Return dataItems.Where(Function(i) String.IsNullOrWhiteSpace(i.MarkerValue)).Select(Function(i) i).Count()
        End If

        Return dataItems.Where(Function(i) i.MarkerValue = markerValue).Select(Function(i) i).Count()
    End Function


    ''' <summary>
    ''' Builds System.Linq.Dynamic.Core expressions with propertyName placed into the expression
    ''' text, so it must be a real property of Item.
    ''' </summary>
    Private Function CountbyProperty(dataItems As IEnumerable(Of Item), propertyName As String, propertyValue As String) As Integer

        If String.IsNullOrWhiteSpace(propertyValue) Then
            ' A blank value counts the items where the named property is null, empty or
            ' whitespace.
            Return dataItems.AsQueryable().Where($"String.IsNullOrWhiteSpace({propertyName})").Count()
        End If

        Select Case propertyName
            Case "StartDate", "StepStart", "Decisoes", "DeadlineProcesso", "DeadlineEtapa", "ItemId", "ItemOrigem", "ItemProcessoId", "ItemWorkflowId"
                ' For these names a fixed 1 is returned without examining the items.
                Return 1
            Case "EtapaId", "IdProcesso", "PrioridadeInt", "UserPriority", "OwnerId", "SLAProcesso",
                 "SLAEtapa", "ReadOnly", "Finalizado"
                ' The value is spliced in as a literal, so it must parse as that property's type;
                ' "EtapaId" with "5" becomes "EtapaId=5".
                Return dataItems.AsQueryable().Where($"{propertyName}={propertyValue}").Count()
            Case Else
                ' The remaining properties are compared against the value passed as parameter @0,
                ' so it is not parsed as expression text.
                Return dataItems.AsQueryable().Where($"{propertyName}=@0", propertyValue).Count()
        End Select

    End Function

#Region " Agrupamento "

    Private Sub rptProcessos_ItemDataBound(ByVal sender As Object, ByVal e As RepeaterItemEventArgs) Handles rptProcessos.ItemDataBound
        BindTiles(sender, e, "lnkProcesso", "PROCESS", Services.MngGlossary.GetText("processes"))

        ' The header literal is reached through the repeater's first child control and rewritten
        ' on every bound row, so the header template must contain rptprocessosfathername.
        Dim lbl = TryCast(rptProcessos.Controls(0).Controls(0).FindControl("rptprocessosfathername"), Literal)
        lbl.Text = Services.MngGlossary.GetText("processes")

    End Sub

    Private Sub rptSLAProc_ItemDataBound(ByVal sender As Object, ByVal e As RepeaterItemEventArgs) Handles rptSLAProc.ItemDataBound
        BindTiles(sender, e, "lnkSLAProcesso", "SLAPROCESS", Services.MngGlossary.GetText("processsla"))
    End Sub

    Private Sub rptSLAStep_ItemDataBound(ByVal sender As Object, ByVal e As RepeaterItemEventArgs) Handles rptSLAStep.ItemDataBound
        BindTiles(sender, e, "lnkSLAEtapa", "SLASTEP", Services.MngGlossary.GetText("stepssla"))
    End Sub


    ''' <summary>
    ''' Resolves the title of the field named by ItemConfig.AgruparCampo once and caches it; a
    ''' matching entry must exist in ItemConfig.Campos.
    ''' </summary>
    Private ReadOnly Property TituloCampo As String
        Get
            If _TituloCampo Is Nothing Then

                Dim campo = ItemConfig.Campos.Where(Function(c) c.FieldName = ItemConfig.AgruparCampo).FirstOrDefault()

                _TituloCampo = campo.TituloCampo
            End If

            Return _TituloCampo
        End Get

    End Property

    Private Sub rptFields_ItemDataBound(ByVal sender As Object, ByVal e As RepeaterItemEventArgs) Handles rptFields.ItemDataBound
        BindTiles(sender, e, "lnkField", "FIELD", TituloCampo)

        Dim lbl = TryCast(rptFields.Controls(0).Controls(0).FindControl("rptfieldsfathername"), Literal)
        lbl.Text = Services.MngGlossary.GetText("fields")
    End Sub

    Private Sub rptMarker_ItemDataBound(ByVal sender As Object, ByVal e As RepeaterItemEventArgs) Handles rptMarker.ItemDataBound
        BindTiles(sender, e, "lnkMarker", "MARKER", ItemConfig.AgruparMarcador)

        Dim lbl = TryCast(rptMarker.Controls(0).Controls(0).FindControl("rptmarkerfathername"), Literal)
        lbl.Text = Services.MngGlossary.GetText("markers")
    End Sub

    ''' <summary>
    ''' Header, footer and separator rows are skipped. Each data row is an ItemAgrupador, and
    ''' filterName is the ListFilters key compared with the row's Id to mark the tile as selected.
    ''' </summary>
    Private Sub BindTiles(sender As Object, e As RepeaterItemEventArgs, linkFieldName As String, filterName As String, filtertitle As String)

        If e.Item.ItemType = ListItemType.Item OrElse e.Item.ItemType = ListItemType.AlternatingItem Then

            Dim item As ItemAgrupador = CType(e.Item.DataItem, ItemAgrupador)

            Dim linkfield = CType(e.Item.FindControl(linkFieldName), LinkButton)
            ' listType_Click reads this argument back to toggle the filter for this tile.
            linkfield.CommandArgument = item.Id

            Dim lblItemCount As ITextControl = CType(e.Item.FindControl("lblItemCount"), ITextControl)
            ' The total is shown in brackets, so a Total of 12 displays as "[12]".
            lblItemCount.Text = String.Format("[{0}]", item.Total)

            Dim lblWatermark As ITextControl = TryCast(e.Item.FindControl("lblWatermark"), ITextControl)
            If lblWatermark IsNot Nothing Then
                lblWatermark.Text = filtertitle
            End If

            Dim lblitemname As ITextControl = TryCast(e.Item.FindControl("lblitemname"), ITextControl)

            If lblitemname IsNot Nothing Then
                If String.IsNullOrWhiteSpace(item.Nome) Then
                    lblitemname.Text = "N/A"
                Else
                    lblitemname.Text = item.Nome
                End If
            End If

            Dim itemUL As HtmlGenericControl = TryCast(e.Item.FindControl("itemTile"), HtmlGenericControl)

            If itemUL IsNot Nothing Then
                If Not String.IsNullOrWhiteSpace(item.Color) Then
                    ' The colour is written both as the background and as CSS custom properties,
                    ' and the text colour is taken from GetContrastColor so the label stays
                    ' readable on that background.
                    itemUL.Attributes.Add("style", $"background-color:{item.Color};--background-tile-color:{item.Color};--tile-color:{item.Color};color:{GetContrastColor(item.Color)};")
                End If
                ' With no active filter for this group every tile is reset; otherwise only the
                ' tile whose Id equals the stored value gets "selected". For example, SLASTEP "3"
                ' selects only the tile with Id 3.
                If GetFilter(filterName) Is Nothing Then
                    ResetTile(itemUL)
                ElseIf item.Id = GetFilter(filterName) Then
                    SelectTile(itemUL)
                Else
                    ResetTile(itemUL)
                End If
            End If

        End If

    End Sub


    ''' <summary>
    ''' Dispatches on the lower-cased ID of the clicked link. The three list-type links clear all
    ''' filters and rebuild the process dropdown only while it is visible. Tile links toggle:
    ''' clicking the active value removes its filter, and clicking another value replaces it.
    ''' </summary>
    Sub listType_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try

            Select Case CType(sender, LinkButton).ID.ToLower()
                Case "lnkinbox"
                    CurrentItemType = "INBOX"
                    ResetFilters()

                    If lstprocesso.Visible Then
                        MontaProcesso()
                    End If

                Case "lnkmyitems"
                    CurrentItemType = "MYITEMS"
                    ResetFilters()
                    If lstprocesso.Visible Then
                        MontaProcesso()
                    End If

                Case "lnkoutlook"
                    CurrentItemType = "OBSERVERS"
                    ResetFilters()
                    If lstprocesso.Visible Then
                        MontaProcesso()
                    End If

                Case "lnkprocesso"
                    Dim processId = CType(sender, LinkButton).CommandArgument
                    Dim currentInstance = GetFilter("PROCESS")
                    If currentInstance IsNot Nothing AndAlso currentInstance = processId Then
                        SetFilter("PROCESS", Nothing)
                    Else
                        SetFilter("PROCESS", processId)
                    End If

                    ' A process change also clears the FIELD and MARKER listings.
                    ResetDependentFilters()

                Case "lnkslaprocesso"
                    Dim slaId = CType(sender, LinkButton).CommandArgument
                    Dim currentSLAproc = GetFilter("SLAPROCESS")

                    If currentSLAproc IsNot Nothing AndAlso currentSLAproc = slaId Then
                        SetFilter("SLAPROCESS", Nothing)
                    Else
                        SetFilter("SLAPROCESS", slaId)
                    End If

                Case "lnkslaetapa"
                    Dim slaId = CType(sender, LinkButton).CommandArgument
                    Dim currentSlaStep = GetFilter("SLASTEP")

                    If currentSlaStep IsNot Nothing AndAlso currentSlaStep = slaId Then
                        SetFilter("SLASTEP", Nothing)
                    Else
                        SetFilter("SLASTEP", slaId)
                    End If

                Case "lnkfield"
                    Dim fieldValue = CType(sender, LinkButton).CommandArgument
                    Dim currentField = GetFilter("FIELD")

                    If currentField IsNot Nothing AndAlso currentField = fieldValue Then
                        SetFilter("FIELD", Nothing)
                    Else
                        SetFilter("FIELD", fieldValue)
                    End If

                Case "lnkmarker"
                    Dim markerValue = CType(sender, LinkButton).CommandArgument

                    Dim currMarker = GetFilter("MARKER")

                    If currMarker IsNot Nothing AndAlso currMarker = markerValue Then
                        SetFilter("MARKER", Nothing)
                    Else
                        SetFilter("MARKER", markerValue)
                    End If

            End Select

        Finally
            ' Runs whether or not the branch throws, so the list is rebound even when an exception
            ' propagates.
            BindList(False)
        End Try

    End Sub

    Private Sub ResetDependentFilters()
        LimpaListagem("FIELD")
        LimpaListagem("MARKER")
    End Sub

    ''' <summary>
    ''' Both are set to Nothing; SetFilter recreates the dictionary when it is next needed.
    ''' </summary>
    Private Sub ResetFilters()
        ListFilters = Nothing
        TilesNames = Nothing
    End Sub

    ''' <summary>
    ''' A Nothing value removes an existing key. For an absent key, Nothing is stored as an entry,
    ''' and GetFilter then returns Nothing exactly as if the key were absent.
    ''' </summary>
    Private Sub SetFilter(ByVal name As String, ByVal value As String)
        If ListFilters Is Nothing Then
            ListFilters = New Dictionary(Of String, String)
        End If

        If ListFilters.ContainsKey(name) AndAlso value Is Nothing Then
            ListFilters.Remove(name)
        ElseIf ListFilters.ContainsKey(name) Then
            ListFilters(name) = value
        Else
            ListFilters.Add(name, value)
        End If

    End Sub

    ''' <summary>
    ''' Returns Nothing when the dictionary has not been created or the key is missing.
    ''' </summary>
    Private Function GetFilter(ByVal name As String) As String
        Return If(ListFilters IsNot Nothing AndAlso ListFilters.ContainsKey(name), ListFilters(name), Nothing)
    End Function

    ''' <summary>
    ''' Removes the text "selected" from the class attribute and trims; an empty or missing class is
    ''' left untouched.
    ''' </summary>
    Private Sub ResetTile(itemUL As HtmlGenericControl)
        Dim currstyle = itemUL.Attributes("class")

        If Not String.IsNullOrWhiteSpace(currstyle) Then
            currstyle = currstyle.Replace("selected", String.Empty).Trim()
            itemUL.Attributes("class") = currstyle
        End If

    End Sub

    ''' <summary>
    ''' Appends " selected" and trims, so an empty class becomes just "selected".
    ''' </summary>
    Private Sub SelectTile(itemUL As HtmlGenericControl)
        Dim currstyle = If(itemUL.Attributes("class"), String.Empty)
        currstyle = $"{currstyle} selected".Trim()
        itemUL.Attributes("class") = currstyle
    End Sub


#End Region


    ''' <summary>
    ''' Picking a process rebuilds the step dropdown for that process.
    ''' </summary>
    Private Sub lstprocesso_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lstprocesso.SelectedIndexChanged
        MontaEtapa()
    End Sub

    ''' <summary>
    ''' A non-zero configured ItemConfig.FiltrarProcesso wins over the PROCESS tile filter, and 0
    ''' means no process. For example, FiltrarProcesso 0 with filter "7" gives 7; the filter value
    ''' must be numeric for CInt.
    ''' </summary>
    Private Sub SetCurrentProcessId()
        If ItemConfig.FiltrarProcesso <> 0 Then
            CurrentProcessId = ItemConfig.FiltrarProcesso
        ElseIf GetFilter("PROCESS") IsNot Nothing Then
            CurrentProcessId = CInt(GetFilter("PROCESS"))
        Else
            CurrentProcessId = 0
        End If
    End Sub


#Region " Montagem de lista "

    ''' <summary>
    ''' With a fixed process, the dropdown holds only that process, pre-selected, and the steps are
    ''' built at once. Otherwise the processes are listed for the current list type, and the step
    ''' dropdown stays disabled until a selection fires lstprocesso_SelectedIndexChanged.
    ''' </summary>
    Private Sub MontaProcesso()

        Try

            lstprocesso.Items.Clear()
            SetCurrentProcessId()

            If CurrentProcessId <> 0 Then


                Dim processInfo As Objects.Processo = Services.Processo.GetInfo(CurrentProcessId)
                lstprocesso.Items.Add(New ListItem(processInfo.Nome, CStr(processInfo.Id)))
                lstprocesso.SelectedIndex = 0

                MontaEtapa()

            Else

                lstprocesso.DataTextField = "Nome"
                lstprocesso.DataValueField = "Id"

                Select Case CurrentItemType
                    Case "INBOX"
                        lstprocesso.DataSource = Listagens.CaixadeEntrada.ListProcessos(ValdaRex.Management.Settings.CurrentUser.Id, 0)

                    Case "MYITEMS"
                        ' The ShowAllProcesses setting, which defaults to False, lists every
                        ' process for MYITEMS and OBSERVERS; INBOX always uses the user's inbox
                        ' list.
                        If Settings.GetSetting(Of Boolean)("WF.Lorvavex.AreaTrabalho.ShowAllProcesses", False) Then
                            lstprocesso.DataSource = Services.Processo.List(0, False)
                        Else
                            lstprocesso.DataSource = Listagens.MeusProcessos.ListProcessos(ValdaRex.Management.Settings.CurrentUser.Id, 0)
                        End If

                    Case "OBSERVERS"
                        If Settings.GetSetting(Of Boolean)("WF.Lorvavex.AreaTrabalho.ShowAllProcesses", False) Then
                            lstprocesso.DataSource = Services.Processo.List(0, False)
                        Else
                            lstprocesso.DataSource = Listagens.Observadores.ListProcessos(ValdaRex.Management.Settings.CurrentUser.Id, 0)
                        End If

                End Select

                lstprocesso.DataBind()
                ' The placeholder is inserted after DataBind because binding replaces the item
                ' list; its value "0" matches the meaning of "no process".
                lstprocesso.Items.Insert(0, New ListItem(Globalization.Glossary.GetText("msgselect", Nothing), "0"))
                lstetapa.Items.Clear()
                lstetapa.Items.Insert(0, New ListItem(Globalization.Glossary.GetText("msgselect", Nothing), "0"))
                lstetapa.Enabled = False

            End If

        Catch ex As Exception
            ' Errors are logged and swallowed, so the dropdowns may be left as cleared at the
            ' start of this method.
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "WFAreaTrabalho.MontaProcesso", ex.Message.ToString, Monitoring.EventCodes.ServerError, Nothing)
        End Try

    End Sub

#End Region


End Class
