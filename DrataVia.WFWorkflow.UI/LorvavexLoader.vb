' Renders the client-side JavaScript a page uses to open workflow items, either by navigating to
' the item page or in a separate window. Its popup configuration, refresh commands and redirect
' page are kept across postbacks by wrapping the base view state. Refresh commands are merged
' through HttpContext.Items, so when several loaders render in one request, each later loader
' carries the union and hides the one before it. Scripts are built in PreRender, after view state
' is restored, and are skipped on async postbacks and in edit mode.
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.WFWorkflow.Services
Imports System.Linq
Imports DrataVia.WFWorkflow.Objects.AreadeTrabalho
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Exceptions
Imports DrataVia.WFWorkflow.Objects.EtapaItemUsuario
Imports DrataVia.Objects.BaseClasses
Imports DrataVia.WFWorkflow.Services.ItemProcesso
Imports Telerik.Web.UI
Imports DrataVia.WFWorkflow.Objects.DynamicFields
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.ServerControls
Imports DrataVia.Monitoring
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class LorvavexLoader
    Inherits System.Web.UI.UserControl
#Region "ControlState"
    ''' <summary>
    ''' Wrapper stored as the control's view state, so the base state and this control's settings
    ''' travel together across postbacks.
    ''' </summary>
    <Serializable()>
    Private Class LorvavexPopUpState
        Public Property BaseState As Object
        Public Property PopUpConfig As ItemPageConfig
        Public Property RefreshList As List(Of String)
        Public Property RedirectPageId As Integer
        Public Sub New()

        End Sub
    End Class

#End Region

    Protected WithEvents LorvavexWindowManager As WindowManager
    Protected WithEvents LorvavexWindow As RadWindow
    Protected WithEvents phScripts As PlaceHolder
    Private _PopUpConfig As ItemPageConfig = Nothing
    ''' <summary>
    ''' Lazily falls back to the default item page configuration, so reading it never yields Nothing
    ''' unless the default lookup does.
    ''' </summary>
    Friend Property PopUpConfig As ItemPageConfig
        Get
            If _PopUpConfig Is Nothing Then
                _PopUpConfig = Configuration.AreaDeTrabalho.PopUpConfig.GetDefaultItem
            End If
            Return _PopUpConfig
        End Get
        Set(value As ItemPageConfig)
            _PopUpConfig = value
        End Set
    End Property
    Private Property RefreshList As List(Of String)
    Private Property RedirectPageId As Integer

#Region "ViewState"
    ''' <summary>
    ''' Reads through the PopUpConfig getter, so the default configuration is materialised and
    ''' persisted even if none was set.
    ''' </summary>
    Protected Overrides Function SaveViewState() As Object
        Dim popUpState As New LorvavexPopUpState()
        popUpState.BaseState = MyBase.SaveViewState()
        popUpState.PopUpConfig = Me.PopUpConfig
        popUpState.RefreshList = Me.RefreshList
        popUpState.RedirectPageId = Me.RedirectPageId
        Return popUpState
    End Function
    ''' <summary>
    ''' Accepts both the wrapper and plain base state; anything that is not a LorvavexPopUpState is
    ''' passed to the base unchanged.
    ''' </summary>
    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        Dim bState As Object = savedState
        Dim popUpState As LorvavexPopUpState = TryCast(savedState, LorvavexPopUpState)
        If popUpState IsNot Nothing Then
            bState = popUpState.BaseState
            Me.PopUpConfig = popUpState.PopUpConfig
            Me.RefreshList = popUpState.RefreshList
            Me.RedirectPageId = popUpState.RedirectPageId
        End If

        MyBase.LoadViewState(bState)
    End Sub
#End Region

#Region "Management"
    ''' <summary>
    ''' A blank alias leaves the current or default configuration in place.
    ''' </summary>
    Public Sub SetConfig(popUpAlias As String)
        If Not String.IsNullOrWhiteSpace(popUpAlias) Then
            Me.PopUpConfig = Configuration.AreaDeTrabalho.PopUpConfig.GetInfobyAlias(popUpAlias)
        End If

    End Sub
    ''' <summary>
    ''' Each command is later emitted as name plus "();", so it must be a JavaScript function
    ''' callable without arguments; duplicates are ignored.
    ''' </summary>
    Public Sub AddDependentRefresh(refreshCommand As String)
        If RefreshList Is Nothing Then RefreshList = New List(Of String)
        If Not RefreshList.Contains(refreshCommand) Then RefreshList.Add(refreshCommand)
    End Sub

    ''' <summary>
    ''' Goes through the PopUpConfig getter, so it returns the default configuration's id when no
    ''' alias was set.
    ''' </summary>
    Public Function GetConfigId() As Integer
        Return PopUpConfig.ConfigId
    End Function
    ''' <summary>
    ''' Zero means "use the current page" when LoadItemPage builds the redirect parameter.
    ''' </summary>
    Public Sub SetRedirectPageId(pageId As Integer)
        RedirectPageId = pageId
    End Sub

#End Region

#Region "Load"

    ''' <summary>
    ''' Needs a ScriptManager on the page, since GetCurrent returns Nothing without one and
    ''' IsInAsyncPostBack is then read from Nothing.
    ''' </summary>
    Private Sub LorvavexLoader_PreRender(sender As Object, e As System.EventArgs) Handles Me.PreRender
        If ValdaRex.Management.Settings.Request.IsEditMode Then
            Me.Visible = False
            Exit Sub
        End If
        If Not Me.IsPostBack Then
            ' Window behaviours are set only on the first request; on postbacks the manager keeps
            ' its own state.
            LorvavexWindowManager.Behaviors = WindowBehaviors.Maximize Or WindowBehaviors.Move Or WindowBehaviors.Resize Or WindowBehaviors.Close

        End If
        Dim scriptmgr As ScriptManager = ScriptManager.GetCurrent(Me.Page)
        If Not scriptmgr.IsInAsyncPostBack Then
            LoadScripts()
        End If

    End Sub

    ''' <summary>
    ''' Builds one script block containing the navigation helpers and, when refresh commands exist,
    ''' a RefreshLists function wired to window close.
    ''' </summary>
    Private Sub LoadScripts()
        Try

            Dim sb As New System.Text.StringBuilder
            sb.AppendLine("<SCRIPT>")
            sb.AppendLine()

            sb.AppendLine(String.Format("var lorvavexItemURL = '{0}WFWorkflow/ItemProcesso/LorvavexItem.aspx';", ValdaRex.Management.Settings.AppSettings.Paths.Modules))
            sb.AppendLine("var oWnd = null;")
            sb.AppendLine("var windowAllowClose = false;")
            sb.AppendLine()
            ' Runs a synchronous jQuery GET against /api/decnumber/ and returns 0 when the request
            ' fails, because result starts at 0 and errors are only logged.
            sb.AppendLine("function DecryptNumber(encNumber) {")
            sb.AppendLine("var result = 0;")
            sb.AppendLine("try {")
            sb.AppendLine("    $.ajax({")
            sb.AppendLine("        url: ""/api/decnumber/"" + encNumber,")
            sb.AppendLine("        contentType: ""text/xml; charset=utf-8"",")
            sb.AppendLine("        type: ""GET"",")
            sb.AppendLine("        async: false,")
            sb.AppendLine("        success: function (data, status, xr) {")
            sb.AppendLine("            result = data;")
            sb.AppendLine("        },")
            sb.AppendLine("        error: function (xr, status, ex) {")
            sb.AppendLine("            console.log(xr, status, ex);")
            sb.AppendLine("        }")
            sb.AppendLine("    });")
            sb.AppendLine("} catch (error) { console.log(error); }")
            sb.AppendLine("return result;}")

            sb.AppendLine("function OpenItemWindow(lorvavexURL, ConfigId) {")
            ' The config id is appended with "&", so lorvavexURL must already carry a query
            ' string.
            sb.AppendLine("    if(ConfigId){lorvavexURL=lorvavexURL+'&CFGID=' + ConfigId}")
            sb.AppendLine("        window.open(lorvavexURL,'ItemWindow','toolbar=0,location=0,status=0,menubar=0,screenX=10,screenY=10,left=10,top=10,width='+(screen.availWidth-30)+',height='+(screen.availHeight-100));")
            sb.AppendLine("}")

            sb.AppendLine("function LoadItemPage(lorvavexURL, ConfigId) {")
            sb.AppendLine("    if(ConfigId){lorvavexURL=lorvavexURL+'&CFGID=' + ConfigId}")
            ' The redirect target is encrypted with EncNumber; for example, RedirectPageId 0 makes
            ' the item page return to the current page's id.
            If RedirectPageId = 0 Then
                sb.AppendLine(String.Format("lorvavexURL=lorvavexURL+'&REDIRECTPAGEID={0}';", Library.Encryption.EncNumber(ValdaRex.Management.Settings.Request.CurrentPage.Id)))
            Else
                sb.AppendLine(String.Format("lorvavexURL=lorvavexURL+'&REDIRECTPAGEID={0}';", Library.Encryption.EncNumber(RedirectPageId)))
            End If
            sb.AppendLine("        window.location.href=lorvavexURL;")
            sb.AppendLine("}")

            sb.AppendFormat("function CreateItem(ProcessId,ConfigId)", ID)
            sb.AppendLine("{")
            ' The area id comes from the current page and is encrypted, while ProcessId is
            ' inserted as the caller passes it.
            sb.AppendFormat("    var url = lorvavexItemURL + '?PROCESSOID=' + ProcessId + '&AREAID={0}' ;", Library.Encryption.EncNumber(ValdaRex.Management.Settings.Request.CurrentPage.Area.Id))
            sb.AppendLine()
            sb.AppendLine("    LoadItemPage(url, ConfigId);")
            sb.AppendLine("}")
            sb.AppendLine("function ProcessBatch(QueryString, ConfigId) {")
            sb.AppendLine("    var url = lorvavexItemURL + QueryString ;")
            sb.AppendLine("    LoadItemPage(url, ConfigId);")
            sb.AppendLine("}")

            ' ProcessItem and LoadItem both navigate in the same window through LoadItemPage,
            ' adding LOAD only when ToLoad is truthy.
            sb.AppendLine("function ProcessItem(EtapaItemId, ConfigId, ToLoad) {")

            sb.AppendLine("    var url = lorvavexItemURL + '?ETAPAITEMID=' + EtapaItemId;")
            sb.AppendLine("    if (ToLoad){url=url + '&LOAD=' + ToLoad;}")
            sb.AppendLine("    LoadItemPage(url, ConfigId);")
            sb.AppendLine("}")
            sb.AppendLine("function LoadItem(ItemId, ProcessoId, SelectedListType, ConfigId, ToLoad) {")
            sb.AppendLine("    var url = lorvavexItemURL + '?ACTION=' + SelectedListType + '&ITEMID=' + ItemId;")
            sb.AppendLine("    if (ProcessoId){url=url + '&PROCESSOID=' + ProcessoId;}")
            sb.AppendLine("    if (ToLoad){url=url + '&LOAD=' + ToLoad;}")
            sb.AppendLine("    LoadItemPage(url, ConfigId);")
            sb.AppendLine("}")

            sb.AppendLine("function LoadItemPopUp(ItemId, ProcessoId, ManagementString, ConfigId) {")
            ' ManagementString is appended raw, so it must begin with "&"; this is the only helper
            ' that opens a separate window.
            sb.AppendFormat("    var url = lorvavexItemURL + '?ACTION={0}&ITEMID=' + ItemId + '&PROCESSOID=' + ProcessoId + ManagementString;", Library.Encryption.EncQueryStr("PANEL"))
            sb.AppendLine()
            sb.AppendLine("    OpenItemWindow(url, ConfigId);")
            sb.AppendLine("}")

            sb.AppendLine("function AllowClose() {")
            sb.AppendLine("    windowAllowClose = true;")
            sb.AppendLine("}")

            ' While oWnd is set and AllowClose has not run, closing is cancelled and the framed
            ' page's CancelWindow is asked to handle it instead.
            sb.AppendLine("function CloseItemWorkflow(sender, args) {")
            sb.AppendLine("    if (oWnd){")
            sb.AppendLine("        if (!windowAllowClose){")
            sb.AppendLine("            args.set_cancel(true);")
            sb.AppendLine("            oWnd.get_contentFrame().contentWindow.CancelWindow();}")
            sb.AppendLine("    }")
            sb.AppendLine("}")
            'adicionando comando de refresh de lista
            If System.Web.HttpContext.Current.Items("LorvavexRefreshList") IsNot Nothing Then
                Dim dependentList As List(Of String) = DirectCast(System.Web.HttpContext.Current.Items("LorvavexRefreshList"), List(Of String))

                If RefreshList Is Nothing Then RefreshList = New List(Of String)
                ' Merges commands left by a loader earlier in this request, so the last loader
                ' rendered emits every refresh command.
                For Each refreshCommand In dependentList
                    If Not RefreshList.Contains(refreshCommand) Then
                        RefreshList.Add(refreshCommand)
                    End If
                Next
            End If
            ' RefreshLists exists only when at least one command is known; the OnClientClose
            ' hookup below depends on the same check.
            If RefreshList IsNot Nothing AndAlso RefreshList.Count > 0 Then
                sb.AppendLine("function RefreshLists() {")
                For Each refreshCommand In RefreshList
                    sb.Append("    ")
                    sb.Append(refreshCommand & "();")
                    sb.AppendLine()
                Next
                sb.AppendLine("}")
                'guardando config de refresh de lista para as atividades abertas via portal ou tabview
                If System.Web.HttpContext.Current.Items("LorvavexRefreshList") IsNot Nothing Then
                    System.Web.HttpContext.Current.Items("LorvavexRefreshList") = RefreshList
                Else
                    System.Web.HttpContext.Current.Items.Add("LorvavexRefreshList", RefreshList)
                End If
            End If
            sb.AppendLine("</SCRIPT>")
            ' The script is added as a literal on every non-async render, so it is rebuilt from
            ' the current RefreshList each time.
            phScripts.Controls.Add(New LiteralControl(sb.ToString))
            If RefreshList IsNot Nothing AndAlso RefreshList.Count > 0 Then
                LorvavexWindowManager.OnClientClose = "RefreshLists"
            End If
            ' Keeps only the newest loader visible per request, so the shared JavaScript names are
            ' rendered once.
            If System.Web.HttpContext.Current.Items("PreviousControlLoaded") IsNot Nothing Then
                Dim oldLoader As LorvavexLoader = DirectCast(System.Web.HttpContext.Current.Items("PreviousControlLoaded"), LorvavexLoader)
                oldLoader.Visible = False
                System.Web.HttpContext.Current.Items("PreviousControlLoaded") = Me
            Else
                System.Web.HttpContext.Current.Items.Add("PreviousControlLoaded", Me)
            End If


        Catch ex As Exception

            ' Only the message is logged; when this runs, the script block may not have been
            ' added, so the client helpers can be missing from the page.
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "WFAreaTrabalho.LoadScripts", ex.Message.ToString, Monitoring.EventCodes.General, Nothing)

        End Try
    End Sub


#End Region

End Class
