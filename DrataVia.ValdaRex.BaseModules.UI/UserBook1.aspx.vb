' Shows a user list with an optional search box, both driven by settings stored for this control's
' ID. On load, LoadContent reads those settings, sets what is visible and may run a first search.
' The search button calls Search, which passes the settings and the typed text to usersList. The
' settings travel across postbacks in the view state wrapper, so Search still works on postbacks
' where LoadContent is skipped.
Imports DrataVia.ValdaRex.BaseModules.Management
Imports DrataVia.ValdaRex.BaseModules
Imports DrataVia.ValdaRex.Management.Settings
Imports DrataVia.ValdaRex.Management

Partial Public Class UserBook1
    Inherits DrataVia.ValdaRex.BaseModules.UI.BaseModulesFactory

    'As different modules in the same page can have the same state, we save the module state here (use a child class to save all the data)
    <Serializable> _
    Private Class UserBookModuleState
        ''' <summary>
        ''' Holds what the base control saved, so LoadViewState can hand it back unchanged.
        ''' </summary>
        Public Property BaseState As Object                                         'base state
        Public Property Settings As BaseModules.Management.UserBook.UserBookSettings   'module state
    End Class

    ''' <summary>
    ''' Saves the base view state and the current settings as one object, so both come back together
    ''' on the next postback.
    ''' </summary>
    Protected Overrides Function SaveViewState() As Object
        Dim MySavedState As New UserBookModuleState
        MySavedState.BaseState = MyBase.SaveViewState()
        MySavedState.Settings = BookSettings
        Return MySavedState
    End Function

    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        If Not savedState Is Nothing Then
            Dim MySavedState As UserBookModuleState = TryCast(savedState, UserBookModuleState)
            If Not MySavedState Is Nothing Then
                MyBase.LoadViewState(MySavedState.BaseState)
                BookSettings = MySavedState.Settings
            Else
                ' A saved state without the wrapper goes to the base as is, and BookSettings is
                ' left untouched.
                MyBase.LoadViewState(savedState)
            End If
        Else
            MyBase.LoadViewState(savedState)
        End If
    End Sub

    Private _BookSettings As DrataVia.ValdaRex.BaseModules.Management.UserBook.UserBookSettings
    Private Property BookSettings() As BaseModules.Management.UserBook.UserBookSettings
        Get
            Return _BookSettings
        End Get
        Set(ByVal value As BaseModules.Management.UserBook.UserBookSettings)
            _BookSettings = value
        End Set
    End Property

#Region "Configuration"

    Public Overrides ReadOnly Property ModuleGUID() As String
        Get
            Return "7C44DDE3-8893-436f-BBBF-1F88307174CD"
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleName() As String
        Get
            Return "phonebook"
        End Get
    End Property

    Public Overrides ReadOnly Property ConfigPage() As String
        Get
            Return "UserBookConfig.aspx"
        End Get
    End Property

    Public Overrides ReadOnly Property Interactive() As Boolean
        Get
            Return True
        End Get
    End Property
#End Region


    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Content reloads on every request except postbacks in visualization mode, where
        ' BookSettings comes from view state instead.
        If Not DrataVia.ValdaRex.Management.Settings.Request.IsVisualizationMode OrElse Not Page.IsPostBack Then
            LoadContent()
        End If
    End Sub

    Private Sub btSearch_Click(sender As Object, e As EventArgs) Handles btSearch.Click
        ' In edit mode the button does nothing.
        If Not DrataVia.ValdaRex.Management.Settings.Request.IsEditMode Then Search()
    End Sub

#Region " auxiliary methods "

    Private Sub LoadContent()
        'read  module settings
        BookSettings = BaseModules.Management.ModuleSettingsBase(Of BaseModules.Management.UserBook.UserBookSettings).GetSettings(ID)
        phSearch.Visible = Not BookSettings.HideSearch
        usersList.Visible = Not BookSettings.OpenListInPopup
        ' When the list opens in a popup, it stays hidden here and no search runs, even with
        ' ListOnLoad set.
        If Not BookSettings.OpenListInPopup Then
            If BookSettings.ListOnLoad Then
                Search()
            End If
        End If
    End Sub

    Private Sub Search()
        If Not BookSettings.OpenListInPopup Then
            ' BookSettings must already be set by LoadContent or LoadViewState; txtSearch?.Text
            ' gives Nothing when the textbox is absent.
            usersList.List(BookSettings, txtSearch?.Text)
        End If
    End Sub
#End Region

End Class
