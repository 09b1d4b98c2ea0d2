' Backs an admin modal that edits the settings of one control or one data source inside a stored
' form configuration. The form id, control identifier and data source identifier arrive encrypted
' in the query string. They are decrypted once and kept in ViewState, while the form record is
' loaded lazily on each request. The Save methods re-read the stored list, swap in the edited
' entry, serialize it back onto the form record and save that record. LoadControlConfigs indexes
' the page's controls, hides containers, hands them to the module's provider and then blanks the
' inputs.
Imports System.Web.UI.WebControls

Public Class EditorModal
    Inherits DrataVia.ValdaRex.UI.ModalAdminPage

#Disable Warning IDE0044 ' Modificador somente leitura pode ser adicionado
    ''' <summary>
    ''' Holds the form record for the current request only; it is not kept in ViewState, so every
    ''' postback reloads it through FormConfigManager.GetInfo.
    ''' </summary>
    Private _FormInfo As Objects.FormularioConfig = Nothing
#Enable Warning IDE0044 ' Modificador somente leitura pode ser adicionado

    Public ReadOnly Property FormId As Integer
        Get
            ' The decrypted id is cached in ViewState, so a different FormId on a later postback
            ' is ignored; a missing value returns 0 uncached and is checked again on every call.
            If ViewState("FormId") Is Nothing Then
                If Not String.IsNullOrWhiteSpace(Request("FormId")) Then
                    ViewState.Add("FormId", DrataVia.Library.Encryption.DecNumber(Request("FormId")))
                Else
                    Return 0
                End If
            End If
            Return ViewState("FormId")
        End Get
    End Property

    Friend ReadOnly Property FormConfigInfo As Objects.FormularioConfig
        Get
            If _FormInfo Is Nothing Then _FormInfo = Management.FormConfigManager.GetInfo(FormId)
            Return _FormInfo
        End Get
    End Property

    Public ReadOnly Property ControlIdentifier As String
        Get
            If ViewState("ControlIdentifier") Is Nothing Then
                If Not String.IsNullOrWhiteSpace(Request("Controle")) Then
                    ViewState.Add("ControlIdentifier", DrataVia.Library.Encryption.DecQueryStr(Request("Controle")))
                Else
                    Return String.Empty
                End If
            End If
            Return ViewState("ControlIdentifier")
        End Get
    End Property

    Friend ReadOnly Property FormControlsConfig As IEnumerable(Of Structs.ControlConfig)
        Get
            If FormConfigInfo Is Nothing OrElse String.IsNullOrWhiteSpace(FormConfigInfo.Configuration) Then Return Nothing
            Return Engine.Configuration.ConfigurationManager.GetFieldsConfiguration(FormConfigInfo, False)
        End Get
    End Property

    Public ReadOnly Property CurrentConfig As Structs.ControlConfig
        Get
            If ViewState("CurrentConfig") Is Nothing Then
                If FormId = 0 _
            OrElse String.IsNullOrWhiteSpace(ControlIdentifier) _
            OrElse FormControlsConfig Is Nothing _
            Then Return Nothing

                ' Identifiers match ignoring case, so a query value of "email" finds an entry
                ' stored as "Email"; on no match nothing is cached and the lookup repeats on the
                ' next read.
                Dim controlInfo = (From f In FormControlsConfig Where f.Identifier.Equals(ControlIdentifier, StringComparison.InvariantCultureIgnoreCase) Select f).FirstOrDefault
                If controlInfo IsNot Nothing Then ViewState.Add("CurrentConfig", controlInfo)
            End If
            Return ViewState("CurrentConfig")
        End Get
    End Property

    Friend Sub SaveCurrentConfig()
        If CurrentConfig Is Nothing Then Return

        ' GetFieldsConfiguration is called directly, without FormControlsConfig's blank-text
        ' check, and a Nothing result falls back to an empty list so the first saved control still
        ' produces a configuration.
        Dim currentConfigs = Engine.Configuration.ConfigurationManager.GetFieldsConfiguration(FormConfigInfo, False)
        Dim controlsConfig = currentConfigs?.ToList
        If controlsConfig Is Nothing Then controlsConfig = New List(Of Structs.ControlConfig)

        ' Remove then Add puts the edited entry at the end; matching uses ControlConfig's equality
        ' against the cached CurrentConfig.
        If controlsConfig.Contains(CurrentConfig) Then controlsConfig.Remove(CurrentConfig)
        controlsConfig.Add(CurrentConfig)

        FormConfigInfo.Configuration = Lorvavex.Forms.Engine.Configuration.ConfigurationManager.SerializeControlsConfig(controlsConfig)

        Management.FormConfigManager.Save(FormConfigInfo)
    End Sub

    Friend Sub LoadControlConfigs(baseControl As System.Web.UI.Control)
        ' CurrentConfig must resolve before this is called, since its ModuleIdentifier is read
        ' without a null check.
        Dim currentModule = Management.FormModule.GetModule(CurrentConfig.ModuleIdentifier)
        Dim controlsCollection = New Generic.Dictionary(Of String, System.Web.UI.Control)
        ' Passing False descends into every ph or pnl container, visible or not, so hidden
        ' settings fields are indexed too.
        AddControls(baseControl, controlsCollection, False)

        SetupConfig(currentModule, controlsCollection)
        ' Clearing runs after provider setup, so every txt and ddl field ends this step empty.
        ClearFieldValues(controlsCollection)
    End Sub

    Private Sub AddControls(baseControl As System.Web.UI.Control, ByRef controlsList As Generic.Dictionary(Of String, System.Web.UI.Control), checkVisible As Boolean)
        For Each childControl As System.Web.UI.Control In baseControl.Controls
            If String.IsNullOrWhiteSpace(childControl.ID) _
        OrElse childControl.ID.ToLower.StartsWith("lbl") _
        OrElse childControl.ID.ToLower.StartsWith("lnk") _
        Then Continue For

            ' Keys are lowercased, so txtName is stored as "txtname" and two IDs differing only in
            ' case make Dictionary.Add throw.
            controlsList.Add(childControl.ID.ToLower, childControl)

            ' This prefix test is case-sensitive, unlike the skip test above; children of a
            ' container such as pnlLimits join the same flat dictionary.
            If childControl.ID.StartsWith("ph") OrElse childControl.ID.StartsWith("pnl") Then
                If childControl.Visible OrElse Not checkVisible Then
                    AddControls(childControl, controlsList, checkVisible)
                End If
            End If
        Next
    End Sub

    Private Sub SetupConfig(currentControl As Providers.ControlProviderBase, controlsCollection As Generic.Dictionary(Of String, System.Web.UI.Control))
        ' Every indexed container is hidden first, so any that SetupConfiguration leaves untouched
        ' stays hidden.
        For Each key In (From k In controlsCollection.Keys Where k.StartsWith("ph") OrElse k.StartsWith("pnl") Select k)
            controlsCollection(key).Visible = False
        Next

        currentControl.SetupConfiguration(controlsCollection)
    End Sub

    Private Sub ClearFieldValues(controlsCollection As Generic.Dictionary(Of String, System.Web.UI.Control))
        ' Keys are already lowercased, so the prefix match ignores case; a txt control that is not
        ' a TextBox, or a ddl one that is not a DropDownList, makes CType throw.
        For Each key In (From k In controlsCollection.Keys Where k.StartsWith("txt") OrElse k.StartsWith("ddl") Select k)
            If key.StartsWith("txt") Then
                CType(controlsCollection(key), TextBox).Text = String.Empty
            ElseIf key.StartsWith("ddl") Then
                CType(controlsCollection(key), DropDownList).ClearSelection()
            End If
        Next
    End Sub

    Public ReadOnly Property DataSourceIdentifier As String
        Get
            If ViewState("DataSourceIdentifier") Is Nothing Then
                If Not String.IsNullOrWhiteSpace(Request("DataSource")) Then
                    ViewState.Add("DataSourceIdentifier", DrataVia.Library.Encryption.DecQueryStr(Request("DataSource")))
                Else
                    Return String.Empty
                End If
            End If
            Return ViewState("DataSourceIdentifier")
        End Get
    End Property

    Friend ReadOnly Property FormDataSources As IEnumerable(Of Structs.DataSourceConfig)
        Get
            If FormConfigInfo Is Nothing OrElse String.IsNullOrWhiteSpace(FormConfigInfo.DataSources) Then Return Nothing
            Return Lorvavex.Forms.Engine.Configuration.ConfigurationManager.GetDataSourcesConfig(FormConfigInfo)
        End Get
    End Property

    Public ReadOnly Property CurrentDataSource As Structs.DataSourceConfig
        Get
            If ViewState("CurrentDataSource") Is Nothing Then
                If FormId = 0 _
                OrElse String.IsNullOrWhiteSpace(DataSourceIdentifier) _
                OrElse FormDataSources Is Nothing _
                Then Return Nothing

                Dim dsInfo = (From d In FormDataSources Where d.Identifier.Equals(DataSourceIdentifier, StringComparison.InvariantCultureIgnoreCase) Select d).FirstOrDefault
                If dsInfo IsNot Nothing Then ViewState.Add("CurrentDataSource", dsInfo)
            End If
            Return ViewState("CurrentDataSource")
        End Get
    End Property

    Friend Sub SaveDataSource(dsInfo As Structs.DataSourceConfig)
        Dim currentDSs = Engine.Configuration.ConfigurationManager.GetDataSourcesConfig(FormConfigInfo)
        Dim configList = currentDSs?.ToList
        If configList Is Nothing Then configList = New List(Of Structs.DataSourceConfig)

        ' CurrentDataSource is the entry opened for editing, so removing it first lets dsInfo
        ' replace that entry even when the two do not compare equal.
        If CurrentDataSource IsNot Nothing Then
            If configList.Contains(CurrentDataSource) Then configList.Remove(CurrentDataSource)
        End If

        If configList.Contains(dsInfo) Then configList.Remove(dsInfo)
        configList.Add(dsInfo)

        FormConfigInfo.DataSources = Engine.Configuration.ConfigurationManager.SerializeDataSourcesConfig(configList)

        Management.FormConfigManager.Save(FormConfigInfo)
    End Sub

End Class
