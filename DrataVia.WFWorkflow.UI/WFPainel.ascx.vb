' Serves as a configurable workflow control panel module that shows either a tiles view or a
' charts view. MetadataCollection declares the settings an administrator can edit, and the Friend
' properties read those settings back through GetMetaValue. Page_Load checks the license, the
' request action and the current user before calling PageLoad. On the first request, PageLoad
' configures LorvavexLoader from the chosen popup configuration, starts the refresh timer and
' prepares the advanced panel. On every request that gets that far, it shows tiles or charts.
' lnkAdvanced swaps the panel for ItemControl, and PreRender adds the row-selection script on each
' render.
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Text
Imports DrataVia.ValdaRex.ValueObjects.Modules

Partial Public Class WFPainel
    Inherits ModuleFactory

#Region " Module Instance Properties "

    ''' <summary>
    ''' Returns a constant, so every instance of the control reports the same identifier.
    ''' </summary>
    Public Overrides ReadOnly Property ModuleGUID() As String
        Get
            Return "CE408435-14CB-4aa3-A3C0-BF3C7803D3FD"
        End Get
    End Property
    Public Overrides ReadOnly Property ModuleName() As String
        Get
            Return "ctrlpanel"
        End Get
    End Property

#End Region

#Region " Module Levels Instances Properties "

    ''' <summary>
    ''' Builds a new list on each read. For each AddMetaData call, the arguments are: input type,
    ''' displayed title, setting key read later by GetMetaValue, and default value.
    ''' </summary>
    Public Overrides ReadOnly Property MetadataCollection() As List(Of DrataVia.ValdaRex.ValueObjects.Modules.Metadata)
        Get

            Dim listToReturn As New List(Of DrataVia.ValdaRex.ValueObjects.Modules.Metadata)
            ' Each title fills the localized "wfshow" template, with the glossary text for the
            ' feature inserted as its placeholder.
            AddMetaData(listToReturn, Metadata.InputTypes.Check, String.Format(WFWorkflow.Services.MngGlossary.GetText("wfshow"), WFWorkflow.Services.MngGlossary.GetText("procs").ToLower), "showprocesses", True)
            AddMetaData(listToReturn, Metadata.InputTypes.Check, String.Format(WFWorkflow.Services.MngGlossary.GetText("wfshow"), WFWorkflow.Services.MngGlossary.GetText("productivity")), "showproductivity", True)
            AddMetaData(listToReturn, Metadata.InputTypes.Check, String.Format(WFWorkflow.Services.MngGlossary.GetText("wfshow"), WFWorkflow.Services.MngGlossary.GetText("processsla")), "showprocesssla", True)
            AddMetaData(listToReturn, Metadata.InputTypes.Check, String.Format(WFWorkflow.Services.MngGlossary.GetText("wfshow"), WFWorkflow.Services.MngGlossary.GetText("stepssla")), "showstepssla", True)
            ' The inserted phrase here is a literal rather than a glossary lookup, so only the
            ' surrounding template text comes from MngGlossary.
            AddMetaData(listToReturn, Metadata.InputTypes.Check, String.Format(WFWorkflow.Services.MngGlossary.GetText("wfshow"), "mudar prioridade na listagem"), "showpriority", True)

            ' From here on, the displayed title is just the setting key itself.
            AddMetaData(listToReturn, Metadata.InputTypes.Check, "allowadvanced", "allowadvanced", True)
            AddMetaData(listToReturn, Metadata.InputTypes.Check, "showtiles", "showtiles", True)
            AddMetaData(listToReturn, Metadata.InputTypes.Check, "enablesearch", "enablesearch", False)
            AddMetaData(listToReturn, Metadata.InputTypes.Check, "enablelistreassign", "enablelistreassign", False)
            AddMetaData(listToReturn, Metadata.InputTypes.Check, "enabledelete", "enabledelete", True)
            AddMetaData(listToReturn, Metadata.InputTypes.Check, "enablemngmt", "enablemngmt", True)
            ' These are free-text settings with a default of "0". For updateinterval, PageLoad
            ' treats zero or a negative value as "timer off".
            AddMetaData(listToReturn, Metadata.InputTypes.Text, "listcount", "listcount", "0")
            AddMetaData(listToReturn, Metadata.InputTypes.Text, "listheight", "listheight", "0")
            AddMetaData(listToReturn, Metadata.InputTypes.Text, "updateinterval", "updateinterval", "0")


            ' Builds a drop-down with one entry per PopUpConfig entry, using ConfigAlias as the
            ' text and ConfigId as the value. PopUpConfigId reads the chosen value back, and
            ' PageLoad passes it to GetInfo.
            Dim objMD As Metadata
            objMD = New Metadata
            With objMD
                .DefaultValue = "3"
                .InputType = Metadata.InputTypes.DropDownList
                .PropertyName = "popupalias"
                .PropertyTitle = "popupalias"
                .Validation = ""

                .ListItems = New List(Of ListItem)

                For Each objFilter As WFWorkflow.Objects.AreadeTrabalho.ItemPageConfig In WFWorkflow.Services.Configuration.AreaDeTrabalho.PopUpConfig.List
                    .ListItems.Add(New ListItem(objFilter.ConfigAlias, objFilter.ConfigId.ToString))
                Next
            End With
            listToReturn.Add(objMD)


            ' A multi-select of column codes, saved as a semicolon-separated string. The default
            ' picks 9 of the 14 fixed codes, leaving out STATUS, SUBPROCESSNAME, DEADLINEPROCESSO,
            ' DEADLINEETAPA and MACROETAPA.
            objMD = New Metadata
            With objMD
                .DefaultValue = "ITEMID;NOMEITEM;ETAPA;INICIO;GERADOR;INICIOETAPA;USUARIOVINCULADO;SLAPROCESSO;SLAETAPA"
                .InputType = Metadata.InputTypes.Lista
                .PropertyName = "listfields"
                .PropertyTitle = "listfields"
                .Validation = ""

                .ListItems = New List(Of ListItem) From {
                    New ListItem(WFWorkflow.Services.MngGlossary.GetText("itemid"), "ITEMID"),
                    New ListItem(WFWorkflow.Services.MngGlossary.GetText("itemname"), "NOMEITEM"),
                    New ListItem(WFWorkflow.Services.MngGlossary.GetText("wfstep"), "ETAPA"),
                    New ListItem(WFWorkflow.Services.MngGlossary.GetText("status"), "STATUS"),
                    New ListItem(WFWorkflow.Services.MngGlossary.GetText("startdate"), "INICIO"),
                    New ListItem(WFWorkflow.Services.MngGlossary.GetText("itemcreator"), "GERADOR"),
                    New ListItem(WFWorkflow.Services.MngGlossary.GetText("stepstart"), "INICIOETAPA"),
                    New ListItem(WFWorkflow.Services.MngGlossary.GetText("attacheduser"), "USUARIOVINCULADO"),
                    New ListItem(WFWorkflow.Services.MngGlossary.GetText("subprocess"), "SUBPROCESSNAME"),
                    New ListItem(WFWorkflow.Services.MngGlossary.GetText("processddline"), "DEADLINEPROCESSO"),
                    New ListItem(WFWorkflow.Services.MngGlossary.GetText("stepddline"), "DEADLINEETAPA"),
                    New ListItem(WFWorkflow.Services.MngGlossary.GetText("processsla"), "SLAPROCESSO"),
                    New ListItem(WFWorkflow.Services.MngGlossary.GetText("stepssla"), "SLAETAPA"),
                    New ListItem(WFWorkflow.Services.MngGlossary.GetText("macrostep"), "MACROETAPA")
                    }
                ' Adds ten parameter columns. For i = 3, the glossary receives "03" while the
                ' value is "ITEMPARAM3", because only the displayed text is zero-padded.
                For i = 1 To 10
                    .ListItems.Add(New ListItem(WFWorkflow.Services.MngGlossary.GetText("itemparam", i.ToString("00")), String.Format("ITEMPARAM{0}", i)))
                Next
            End With
            listToReturn.Add(objMD)
            Return listToReturn

        End Get
    End Property

    ''' <summary>
    ''' Each Friend property returns the stored setting converted to its declared type by Visual
    ''' Basic. If the stored text cannot convert, reading the property throws.
    ''' </summary>
    Friend ReadOnly Property PopUpConfigId() As Integer
        Get
            Return GetMetaValue("popupalias")
        End Get
    End Property
    Friend ReadOnly Property ShowProductivity() As Boolean
        Get
            Return GetMetaValue("showproductivity")
        End Get
    End Property
    Friend ReadOnly Property ShowProcessSLAs() As Boolean
        Get
            Return GetMetaValue("showprocesssla")
        End Get
    End Property
    Friend ReadOnly Property ShowStepsSLAs() As Boolean
        Get
            Return GetMetaValue("showstepssla")
        End Get
    End Property
    Friend ReadOnly Property ShowPriority() As Boolean
        Get
            Return GetMetaValue("showpriority")
        End Get
    End Property
    Friend ReadOnly Property ShowProcesses() As Boolean
        Get
            Return GetMetaValue("showprocesses")
        End Get
    End Property
    ''' <summary>
    ''' Reads the "listcount" key, even though the property has a different name.
    ''' </summary>
    Friend ReadOnly Property ListPageSize() As Integer
        Get
            Return GetMetaValue("listcount")
        End Get
    End Property
    Friend ReadOnly Property ListFields() As String
        Get
            Return GetMetaValue("listfields")
        End Get
    End Property
    Friend ReadOnly Property ListHeight() As Integer
        Get
            Return GetMetaValue("listheight")
        End Get
    End Property
    Friend ReadOnly Property EnableSearch() As Boolean
        Get
            Return GetMetaValue("enablesearch")
        End Get
    End Property
    Friend ReadOnly Property ShowTiles() As Boolean
        Get
            Return GetMetaValue("showtiles")
        End Get
    End Property
    Friend ReadOnly Property EnableListReassign() As Boolean
        Get
            Return GetMetaValue("enablelistreassign")
        End Get
    End Property
    Friend ReadOnly Property EnableDelete() As Boolean
        Get
            Return GetMetaValue("enabledelete")
        End Get
    End Property
    Friend ReadOnly Property EnableManagement() As Boolean
        Get
            Return GetMetaValue("enablemngmt")
        End Get
    End Property

#End Region

#Region " Page Events "

    ''' <summary>
    ''' Any exception below is logged and swallowed, so the control can render half-prepared without
    ''' the error reaching the page.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        Try
            ' The license is checked only on the first request. Postbacks skip this check and go
            ' straight to the checks below.
            If Not Page.IsPostBack AndAlso Not SELVILOR.License.Manager.IsFeatureLicensed("9F44E6EE-87D0-420f-BDE5-F66F345AE2D3") Then
                HideMe()
                Monitoring.Events.Raise(Monitoring.EventTypes.ExclamationError, "WFWorkflow Runtime", "License not found for WFWorkflow Runtime", Monitoring.EventCodes.WFWorkflow_ModuleWF, Nothing)
                Return
            End If
            ' When the request carries an action, the method returns without hiding the control
            ' and without loading its contents.
            If DrataVia.ValdaRex.Management.Settings.Request.Action <> DrataVia.ValdaRex.ValueObjects.RequestSettings.RequestAction.None Then
                Return
            End If
            ' A missing user or a user Id of 0 hides the control.
            If DrataVia.ValdaRex.Management.Settings.CurrentUser Is Nothing OrElse DrataVia.ValdaRex.Management.Settings.CurrentUser.Id = 0 Then
                HideMe()
                Return
            End If

            PageLoad()

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Exception, "WFPainel.ascx.Page_Load()", ex.ToString(), Monitoring.EventCodes.WFWorkflow_ModuleWF, Nothing)
        End Try

    End Sub


    Private Sub PageLoad()

        If Not IsPostBack Then

            ' The alias of the selected popup configuration is passed to LorvavexLoader. The
            ' dependent refresh name includes this control's ID, so two panels on one page
            ' register different names, for example "RefreshGridWFPainel1".
            Dim ItemPageConfig = WFWorkflow.Services.Configuration.AreaDeTrabalho.PopUpConfig.GetInfo(PopUpConfigId)
            LorvavexLoader.SetConfig(ItemPageConfig.ConfigAlias)
            LorvavexLoader.AddDependentRefresh("RefreshGrid" & Me.ID)

            ' The setting is in seconds and the timer uses milliseconds, so a value of 30 gives
            ' 30000. A non-numeric value throws here, and Page_Load catches it.
            If CInt(GetMetaValue("updateinterval")) > 0 Then
                UpdateInterval.Interval = 1000 * CInt(GetMetaValue("updateinterval"))
                UpdateInterval.Enabled = True
            Else
                UpdateInterval.Enabled = False
            End If

            ' Runs only on the first request, so the advanced panel's setup is done once and not
            ' on each postback.
            PrepareAdvanced()
        End If
        With Me
            ' If the control carries a "notshowcontrolpanel" attribute, in any letter case and
            ' with any value, the method returns before either view is made visible.
            If Not Me Is Nothing AndAlso .Attributes.Count > 0 Then
                For Each keyName In .Attributes.Keys
                    If keyName.ToString().ToLower().Equals("notshowcontrolpanel") Then Return
                Next
            End If
        End With


        ' This runs on every request that reaches it, postbacks included, so the chosen child view
        ' repeats its own PageLoad each time.
        If ShowTiles Then
            WFPainelTiles.Visible = True
            WFPainelTiles.PageLoad()
        Else
            WFPainelCharts.Visible = True
            WFPainelCharts.PageLoad()
        End If

    End Sub


#End Region

#Region " Methods "

    ''' <summary>
    ''' Does nothing unless "allowadvanced" is set. PrepareControls must run before IsActive is
    ''' read, because the panel's visibility follows the state that call leaves.
    ''' </summary>
    Private Sub PrepareAdvanced()
        If GetMetaValue("allowadvanced") Then
            ItemControl.PrepareControls(True, True, True)
            pnlAdvanced.Visible = ItemControl.IsActive
            lnkAdvanced.Text = WFWorkflow.Services.MngGlossary.GetText("advmgmnt")
        End If
    End Sub

    ''' <summary>
    ''' Uses the same ShowTiles test as PageLoad, so it refreshes whichever view is being shown.
    ''' </summary>
    Public Sub RefreshLists()
        If ShowTiles Then
            WFPainelTiles.Refresh()
        Else
            WFPainelCharts.Refresh()
        End If
    End Sub
    ''' <summary>
    ''' JavaScriptStringEncode escapes quotes and line breaks, so the message stays inside the
    ''' single-quoted alert literal. The fixed key "Error" means ScriptManager keeps only the first
    ''' alert registered in a response.
    ''' </summary>
    Public Sub DisplayMessage(ByVal alertMessage As String)
        ScriptManager.RegisterStartupScript(updControlPanel, updControlPanel.GetType, "Error", String.Format("alert('{0}');", System.Web.HttpUtility.JavaScriptStringEncode(alertMessage)), True)
    End Sub

    ''' <summary>
    ''' ItemControl's visibility is always set to the opposite of updControlPanel's, so exactly one
    ''' of them shows after each click. The link text switches between "go back" and "advanced
    ''' management" to match.
    ''' </summary>
    Private Sub lnkAdvanced_Click(sender As Object, e As System.EventArgs) Handles lnkAdvanced.Click
        updControlPanel.Visible = Not updControlPanel.Visible
        ItemControl.Visible = Not updControlPanel.Visible
        If ItemControl.Visible Then
            lnkAdvanced.Text = WFWorkflow.Services.MngGlossary.GetText("backview")
        Else
            lnkAdvanced.Text = WFWorkflow.Services.MngGlossary.GetText("advmgmnt")
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Registering with updControlPanel re-binds the handlers after each partial update that
    ''' re-renders the rows. A click sets the page-level includeSelection flag, and a double-click
    ''' returns false to cancel its default action. Because the key is fixed, the script is added
    ''' once per response.
    ''' </summary>
    Private Sub WFPainel_PreRender(sender As Object, e As System.EventArgs) Handles Me.PreRender
        Dim sbJavaScript As New StringBuilder

        sbJavaScript = New StringBuilder
        sbJavaScript.AppendLine()
        sbJavaScript.AppendLine("var tds = $("".rowselector"");")
        sbJavaScript.AppendLine("tds.click(function () {includeSelection = 1; });")
        sbJavaScript.AppendLine("tds.dblclick(function () {return false;});")
        sbJavaScript.AppendLine()
        ScriptManager.RegisterStartupScript(updControlPanel, updControlPanel.GetType(), "ControlPanelRowSelecting", sbJavaScript.ToString(), True)
    End Sub


End Class
