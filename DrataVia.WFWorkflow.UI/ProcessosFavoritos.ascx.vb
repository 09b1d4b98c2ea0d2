' Renders the current user's favourite processes as links and offers a pop-up window in which the
' favourites are edited. On first load it checks the user, a feature licence and that the profile
' defines the WFWFavoritos property. It then binds the repeater to those processes listed for the
' user whose ids are stored in that property, caching the result per user id under a "WFFAV_" key.
' Script registered on every load opens the editing page and, when that window closes, posts back
' through the refresh link, which drops the cache entry and rebinds. Each item calls CreateItem
' with the encrypted process id and pop-up config id.
Imports System.Web.UI.WebControls
Imports DrataVia.ValdaRex.ValueObjects.Modules
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.ValdaRex.Management
Imports DrataVia.WFWorkflow.Objects.AreadeTrabalho
Imports DrataVia.Globalization

Public Class ProcessosFavoritos
    Inherits ModuleFactory

#Region "Properties"

    Public Overrides ReadOnly Property ModuleGUID() As String
        Get
            Return "028667e9-abfa-40b9-a6c0-60b7afa26aec"
        End Get
    End Property
    Public Overrides ReadOnly Property ModuleName As String
        Get
            Return "wfprfav"
        End Get
    End Property
    Public Overrides ReadOnly Property Interactive As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Reads the "popupalias" metadata value as an integer. The options offered for it in
    ''' MetadataCollection store config ids as their values, so this id both loads the pop-up config
    ''' and goes into every item link.
    ''' </summary>
    Private ReadOnly Property PopUpConfigId As Integer
        Get
            Return CInt(GetMetaValue("popupalias"))
        End Get
    End Property
    ''' <summary>
    ''' Declares two settings: an options list of pop-up configs (alias shown, id stored, default
    ''' "1"), and a free-text message for users without favourites, whose default is the glossary
    ''' text "favselmsg".
    ''' </summary>
    Public Overrides ReadOnly Property MetadataCollection() As List(Of Metadata)
        Get
            Dim retVal As New List(Of Metadata)
            Dim mTemp As Metadata
            mTemp = New Metadata
            mTemp = New Metadata
            mTemp.DefaultValue = "1"
            mTemp.InputType = Metadata.InputTypes.Options
            mTemp.PropertyName = "popupalias"
            mTemp.PropertyTitle = "popupalias"
            mTemp.Validation = ""
            mTemp.ListItems = New List(Of Web.UI.WebControls.ListItem)
            For Each config In WFWorkflow.Services.Configuration.AreaDeTrabalho.PopUpConfig.List
                mTemp.ListItems.Add(New ListItem(config.ConfigAlias, config.ConfigId.ToString))
            Next
            retVal.Add(mTemp)
            AddMetaData(retVal, Metadata.InputTypes.InputText, "favseltext", "favseltext", WFWorkflow.Services.MngGlossary.GetText("favselmsg"))
            Return retVal
        End Get
    End Property
    ''' <summary>
    ''' Kept in ViewState so that postbacks from the refresh link know whether the profile property
    ''' was found on first load. An unset value reads as False, and the getter stores that default.
    ''' </summary>
    Private Property ProfilePropertyOK As Boolean
        Get
            If ViewState("ProfilePropertyOK") Is Nothing Then ViewState.Add("ProfilePropertyOK", False)
            Return CBool(ViewState("ProfilePropertyOK"))
        End Get
        Set(value As Boolean)
            ViewState.Add("ProfilePropertyOK", value)
        End Set
    End Property
#End Region

#Region "Page Events"

    ''' <summary>
    ''' Anonymous users and id 0 get the control hidden on every request. The licence, setup and
    ''' profile checks run only on first load. The scripts are registered on each request, because
    ''' client script blocks must be registered again on every postback.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Settings.CurrentUser Is Nothing OrElse Settings.CurrentUser.Id = 0 Then
            HideMe()
            Exit Sub
        End If

        If Not IsPostBack Then
            If Not SELVILOR.License.Manager.IsFeatureLicensed("9F44E6EE-87D0-420f-BDE5-F66F345AE2D3") Then
                HideMe()
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "WFWorkflow Runtime", "License not found for WFWorkflow Runtime", CType(107000, Monitoring.EventCodes), Nothing)
                Exit Sub
            End If
            PageSetup()
            CheckProfileProperty()
            ' Without the profile property there is nothing to read, so nothing is bound.
            If ProfilePropertyOK Then BindList()
        End If
        InicializaScripts()
    End Sub
    ''' <summary>
    ''' In edit mode the window manager is hidden and the edit link is disabled. The link's URL
    ''' calls the FavoritosConfig function suffixed with this control's ID, which InicializaScripts
    ''' defines.
    ''' </summary>
    Private Sub PageSetup()
        FavWindowManager.Visible = Not Settings.Request.IsEditMode
        FavWindowManager.Behaviors = Telerik.Web.UI.WindowBehaviors.Move + Telerik.Web.UI.WindowBehaviors.Close + Telerik.Web.UI.WindowBehaviors.Resize
        lnkEditar.Enabled = Not Settings.Request.IsEditMode
        lnkEditar.ToolTip = WFWorkflow.Services.MngGlossary.GetText("mngfav")
        lnkEditar.Text = String.Format("{0} <i data-feather='edit'></i>", WFWorkflow.Services.MngGlossary.GetText("mngfav"))
        lnkEditar.NavigateUrl = String.Format("javascript:FavoritosConfig{0}();", ID)
        ' Loads the pop-up config chosen in metadata and passes its alias to the loader.
        Dim config As ItemPageConfig = WFWorkflow.Services.Configuration.AreaDeTrabalho.PopUpConfig.GetInfo(PopUpConfigId)
        LorvavexLoader.SetConfig(config.ConfigAlias)
    End Sub
    ''' <summary>
    ''' Scans the application's declared profile properties for WFWFavoritos. If it is absent, a
    ''' warning event is raised; outside edit mode the control is then hidden, while in edit mode an
    ''' error text is shown instead.
    ''' </summary>
    Private Sub CheckProfileProperty()
        lblTitle.Visible = False
        For Each propriedade As System.Configuration.SettingsProperty In System.Web.Profile.ProfileBase.Properties
            If propriedade.Name = "WFWFavoritos" Then
                ProfilePropertyOK = True
                Exit For
            End If
        Next
        If Not ProfilePropertyOK Then
            Monitoring.Events.Raise(Monitoring.EventTypes.Warning, "WF-Favorite", "The profile property WFWFavoritos must be added to configuration. Add the tag &ltadd name=""WFWFavoritos"" defaultValue="""" type=""System.Collections.ArrayList"" /&gt to web.config!", CType(111000, Monitoring.EventCodes), Nothing)
            If Not Settings.Request.IsEditMode Then
                HideMe()
                Exit Sub
            End If
            lblTitle.Text = WFWorkflow.Services.MngGlossary.GetText("errfavconfig")
            lblTitle.Visible = True
        End If
    End Sub
    ''' <summary>
    ''' Suffixing function names and the script key with the control ID lets several instances share
    ''' one page. FavoritosConfig opens ProcessosFavoritos.aspx under the modules path in the window
    ''' manager. RefreshFavorites, wired as OnClientClose, posts back through lnkRefresh so the list
    ''' reloads after editing.
    ''' </summary>
    Private Sub InicializaScripts()
        If lnkEditar.Visible Then
            Dim scripts As New System.Text.StringBuilder
            scripts.AppendLine()
            scripts.AppendFormat("function FavoritosConfig{0}()", ID)
            scripts.AppendLine("{")
            scripts.AppendFormat("    var customWM = $find('{0}');", FavWindowManager.ClientID)
            scripts.AppendLine()
            scripts.AppendFormat("    var customWnd = customWM.open(""{0}WFWorkflow/ProcessosFavoritos.aspx", Settings.AppSettings.Paths.Modules)
            scripts.AppendLine(""", ""WFListFav"");")
            scripts.AppendLine("}")
            scripts.AppendFormat("function RefreshFavorites{0}(){{", ID)
            scripts.AppendLine()
            scripts.AppendFormat("    __doPostBack('{0}','');", lnkRefresh.UniqueID)
            scripts.AppendLine()
            scripts.AppendLine("}")
            Page.ClientScript.RegisterClientScriptBlock(Page.GetType(), String.Format("FAVORITOS{0}", ID), scripts.ToString(), True)
            FavWindowManager.OnClientClose = String.Format("RefreshFavorites{0}", ID)
        End If
    End Sub
    ''' <summary>
    ''' The editing page may have changed the stored favourites, so the cached list is dropped
    ''' first, which forces CarregaFavoritos to read the profile again.
    ''' </summary>
    Private Sub lnkRefresh_Click(sender As Object, e As EventArgs) Handles lnkRefresh.Click
        Library.CacheManagement.RemoveFromCache(String.Concat("WFFAV_", Settings.CurrentUser.Id))
        BindList()
    End Sub
    ''' <summary>
    ''' In edit mode only a fixed title is shown and nothing is bound.
    ''' </summary>
    Private Sub BindList()
        If Settings.Request.IsEditMode Then
            lblTitle.Text = "Processos Favoritos"
            Exit Sub
        End If
        BindRepeater()
    End Sub
    ''' <summary>
    ''' With no stored favourites, the configured "favseltext" message is shown. The repeater is
    ''' still bound, and in that case CarregaFavoritos returns Nothing.
    ''' </summary>
    Private Sub BindRepeater()
        Dim Favoritos As ArrayList = PegaFavoritos()
        If Favoritos Is Nothing OrElse Favoritos.Count = 0 Then
            lblTitle.Text = GetMetaValue("favseltext")
            lblTitle.Visible = True
        End If
        repLinks.DataSource = CarregaFavoritos()
        repLinks.DataBind()
    End Sub
    ''' <summary>
    ''' Returns the user's cached list when present. Otherwise it keeps the user's processes whose
    ''' Id, as a string, appears in the profile list, in process-list order. For example, favourites
    ''' {"3","7"} against processes 3, 5 and 7 give 3 and 7. If either source is empty, Nothing is
    ''' returned and nothing is cached.
    ''' </summary>
    Private Function CarregaFavoritos() As IEnumerable(Of WFWorkflow.Objects.Processo)
        Dim result As IEnumerable(Of Processo)
        Dim cacheItem As String = String.Concat("WFFAV_", Settings.CurrentUser.Id)
        result = CType(Library.CacheManagement.GetFromCache(cacheItem), IEnumerable(Of Processo))
        If result IsNot Nothing Then
            Return result
        End If
        Dim Processos = WFWorkflow.Services.Processo.ListProcessosUser(Settings.CurrentUser.Id)
        Dim Favoritos As ArrayList = PegaFavoritos()
        If Processos Is Nothing OrElse Processos.Count = 0 OrElse Favoritos Is Nothing OrElse Favoritos.Count = 0 Then
            Return Nothing
        End If
        result = From p In Processos Where Favoritos.Contains(p.Id.ToString) Select p
        Library.CacheManagement.SaveToCache(cacheItem, result)
        Return result
    End Function
    ''' <summary>
    ''' Opens the profile under the Windows logon when Windows authentication is on, and under the
    ''' login name otherwise. The ArrayList holds process ids as the strings the editing page saves.
    ''' </summary>
    Public Function PegaFavoritos() As ArrayList
        Dim MyProfile As System.Web.Profile.ProfileBase
        If Library.Settings.IsWindowsAuthentication Then
            MyProfile = System.Web.Profile.ProfileBase.Create(Settings.CurrentUser.WinLogon, True)
        Else
            MyProfile = System.Web.Profile.ProfileBase.Create(Settings.CurrentUser.Login, True)
        End If
        Return CType(MyProfile.GetPropertyValue("WFWFavoritos"), ArrayList)
    End Function
    Private Sub repLinks_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles repLinks.ItemDataBound
        ' Headers, footers and separators carry no process, so only item rows are filled.
        If e.Item.ItemType <> ListItemType.Item And e.Item.ItemType <> ListItemType.AlternatingItem Then Exit Sub
        Dim Processo As Processo = DirectCast(e.Item.DataItem, Processo)
        Dim lnkProcess As HyperLink = CType(e.Item.FindControl("lnkprocesso"), HyperLink)
        Dim lnkStart As HyperLink = CType(e.Item.FindControl("callToActionProcesso"), HyperLink)
        lnkProcess.Text = Processo.Nome
        ' The name link and the start link both run the same CreateItem call, with the encrypted
        ' process id and pop-up config id.
        lnkProcess.NavigateUrl = String.Format("javascript:CreateItem('{0}','{1}');", Library.Encryption.EncNumber(Processo.Id), Library.Encryption.EncNumber(PopUpConfigId))
        lnkStart.Text = WFWorkflow.Services.MngGlossary.GetText("start")
        lnkStart.NavigateUrl = String.Format("javascript:CreateItem('{0}','{1}');", Library.Encryption.EncNumber(Processo.Id), Library.Encryption.EncNumber(PopUpConfigId))
    End Sub

#End Region

End Class
