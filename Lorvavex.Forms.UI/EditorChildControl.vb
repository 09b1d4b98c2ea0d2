' Base user control for editor child controls, which finds the enclosing MainEditor and reads and
' writes the current form's configuration record through it. The parent chain leads to MainEditor,
' which supplies FormConfigInfo, and that record in turn feeds the parsed control and data source
' lists. Each Save or Remove method loads the current list, replaces or drops one entry,
' serializes the whole list back onto the record and saves it through FormConfigManager. AreaId
' and PortalId keep their values in ViewState, so later reads and postbacks skip the lookup.
Imports Lorvavex.Forms.Management
Imports DrataVia.Library
Imports System.Linq.Dynamic.Core
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Structs
Imports Lorvavex.Forms.Engine.Configuration

Public MustInherit Class EditorChildControl
  Inherits System.Web.UI.UserControl

  Friend ReadOnly Property MainEditor() As MainEditor
    Get
      Dim CurrentParent As Web.UI.Control = Parent

      If CurrentParent Is Nothing Then
        Return Nothing
      Else
        ' The direct parent and up to ten more ancestors are tested, so a MainEditor nested deeper
        ' than that is not found and Nothing is returned.
        Dim iTries As Integer = 1
        Do Until TypeOf CurrentParent Is MainEditor
          CurrentParent = CurrentParent.Parent
          If CurrentParent Is Nothing OrElse iTries > 10 Then
            Return Nothing
          Else
            iTries += 1
          End If
        Loop
        Return CType(CurrentParent, MainEditor)
      End If
    End Get
  End Property

  Public ReadOnly Property FormId As Integer
    Get
      ' Without an enclosing MainEditor the form id is reported as 0, not as an error.
      If Me.MainEditor Is Nothing Then Return 0
      Return Me.MainEditor.FormId
    End Get
  End Property

  Public ReadOnly Property AreaId As Integer
    Get
      ' The value comes from the form record first, then from the decrypted "areaid" request
      ' value. A 0 result is not stored, so later reads try the lookup again.
      If ViewState("AreaId") Is Nothing Then
        If Me.FormConfigInfo IsNot Nothing Then
          ViewState.Add("AreaId", Me.FormConfigInfo.AreaId)
        ElseIf Not String.IsNullOrWhiteSpace(Request("areaid")) Then
          ViewState.Add("AreaId", Encryption.DecNumber(Request("areaid")))
        Else
          Return 0
        End If
      End If
      Return ViewState("AreaId")
    End Get
  End Property

  Public ReadOnly Property PortalId As Integer
    Get
      If ViewState("PortalId") Is Nothing Then
        If Me.FormConfigInfo IsNot Nothing Then
          ViewState.Add("PortalId", Me.FormConfigInfo.PortalId)
        Else
          ' Without a form record the portal is found through the area from AreaId. A missing
          ' area, or an area whose Id is 0, yields 0 without caching.
          Dim AreaInfo = DrataVia.ValdaRex.Management.Area.GetInfo(Me.AreaId)
          If AreaInfo Is Nothing OrElse AreaInfo.Id = 0 Then
            Return 0
          Else
            ViewState.Add("PortalId", AreaInfo.Portal.Id)
          End If
        End If
      End If
      Return ViewState("PortalId")
    End Get
  End Property

  ''' <summary>
  ''' Provides access to the FormConfig record of the current form
  ''' </summary>
  ''' <returns>Configuration record of current form</returns>
  Friend ReadOnly Property FormConfigInfo As Objects.FormularioConfig
    Get
      If Me.MainEditor Is Nothing Then Return Nothing
      Return Me.MainEditor.FormConfigInfo
    End Get
  End Property

  Friend ReadOnly Property FormControlsConfig As IEnumerable(Of ControlConfig)
    Get
      ' Returns Nothing, not an empty list, when there is no record or its Configuration text is
      ' blank, so callers must check for Nothing.
      If Me.FormConfigInfo Is Nothing OrElse String.IsNullOrWhiteSpace(Me.FormConfigInfo.Configuration) Then Return Nothing
      Return ConfigurationManager.GetFieldsConfiguration(Me.FormConfigInfo, False)
    End Get
  End Property

  Friend Sub SaveControlConfig(config As ControlConfig)
    Dim currentConfig = ConfigurationManager.GetFieldsConfiguration(Me.FormConfigInfo, False)
    Dim ctrlConfigList As List(Of ControlConfig) = If(currentConfig Is Nothing, Nothing, currentConfig.ToList)
    If ctrlConfigList Is Nothing Then ctrlConfigList = New List(Of ControlConfig)

    ' An entry equal to config under ControlConfig's equality is removed first, so the new config
    ' replaces it and ends up last in the list.
    If ctrlConfigList.Contains(config) Then
      ctrlConfigList.Remove(config)
    End If
    ctrlConfigList.Add(config)

    ' The whole list is written back and the record is saved on every call, even when only one
    ' entry changed.
    Me.FormConfigInfo.Configuration = ConfigurationManager.SerializeControlsConfig(ctrlConfigList)
    FormConfigManager.Save(Me.FormConfigInfo)
  End Sub

  ''' <summary>
  '''   Updates the Configuration of the Form to remove any configuration not required
  '''   by the selected provider
  ''' </summary>
  ''' <param name="controlId">The Identifier value for the Control to be removed from the configuration</param>
  Friend Sub RemoveControlConfig(controlId As String)
    Dim currentConfig = ConfigurationManager.GetFieldsConfiguration(Me.FormConfigInfo, False)
    Dim ctrlConfigList As List(Of ControlConfig) = If(currentConfig Is Nothing, Nothing, currentConfig.ToList)
    ' When no configuration can be read, nothing is saved. When no entry matches, the unchanged
    ' list is still serialized and saved.
    If ctrlConfigList IsNot Nothing Then
      ' Identifiers are matched ignoring case, and only the first match is removed, so a duplicate
      ' id would stay.
      Dim oldCtrlConfig = (From c In ctrlConfigList Where c.Identifier.Equals(controlId, StringComparison.InvariantCultureIgnoreCase)).Select(Function(c) c).FirstOrDefault
      If oldCtrlConfig IsNot Nothing Then
        ctrlConfigList.Remove(oldCtrlConfig)
      End If

      Me.FormConfigInfo.Configuration = ConfigurationManager.SerializeControlsConfig(ctrlConfigList)
      FormConfigManager.Save(Me.FormConfigInfo)
    End If
  End Sub

  Friend ReadOnly Property FormDataSources As IEnumerable(Of DataSourceConfig)
    Get
      ' Returns Nothing when the record is missing or its DataSources text is blank.
      If Me.FormConfigInfo Is Nothing OrElse String.IsNullOrWhiteSpace(Me.FormConfigInfo.DataSources) Then Return Nothing
      Return ConfigurationManager.GetDataSourcesConfig(Me.FormConfigInfo)
    End Get
  End Property

  Friend Sub SaveDataSourceConfig(dsConfig As DataSourceConfig)
    Dim currentConfig = ConfigurationManager.GetDataSourcesConfig(Me.FormConfigInfo)
    Dim dsConfigList As List(Of DataSourceConfig) = If(currentConfig Is Nothing, Nothing, currentConfig.ToList)
    If dsConfigList Is Nothing Then dsConfigList = New List(Of DataSourceConfig)

    ' As with controls, an equal data source is replaced and the new one goes to the end before
    ' the record is saved.
    If dsConfigList.Contains(dsConfig) Then
      dsConfigList.Remove(dsConfig)
    End If
    dsConfigList.Add(dsConfig)

    Me.FormConfigInfo.DataSources = ConfigurationManager.SerializeDataSourcesConfig(dsConfigList)
    FormConfigManager.Save(Me.FormConfigInfo)
  End Sub

  ''' <summary>
  '''   Updates the DataSources configuration on the Form to remove any configuration not required
  '''   by the selected provider
  ''' </summary>
  ''' <param name="dsIdentifier">The Identifier value for the DataSource to be removed from the configuration</param>
  Friend Sub RemoveDataSourcesConfig(dsIdentifier As String)
    Dim currentConfig = ConfigurationManager.GetDataSourcesConfig(Me.FormConfigInfo)
    Dim dsConfigList As List(Of DataSourceConfig) = If(currentConfig Is Nothing, Nothing, currentConfig.ToList)

    If dsConfigList IsNot Nothing Then
      ' The match ignores case and drops only the first hit. The list is then saved whether or not
      ' an entry was removed.
      Dim oldDs = (From c In dsConfigList Where c.Identifier.Equals(dsIdentifier, StringComparison.InvariantCultureIgnoreCase)).Select(Function(c) c).FirstOrDefault
      If oldDs IsNot Nothing Then
        dsConfigList.Remove(oldDs)
      End If

      Me.FormConfigInfo.DataSources = ConfigurationManager.SerializeDataSourcesConfig(dsConfigList)
      FormConfigManager.Save(Me.FormConfigInfo)
    End If
  End Sub
End Class
