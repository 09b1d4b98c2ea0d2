Imports Lorvavex.Forms.Objects
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Structs
Imports Lorvavex.Forms.Enums
Imports Lorvavex.Forms.Providers
Imports DrataVia
Imports Lorvavex.Forms.Engine.Configuration
Imports System.Reflection
Imports System.ComponentModel
Imports System.Web.UI.WebControls

''' <summary>
''' Base for provider-specific data source editors. Each instance finds its host DSConfiguration
''' and works on the form configuration held by that host's Master.
''' </summary>
Public MustInherit Class DataSourceControl
  Inherits System.Web.UI.UserControl

  ''' <summary>
  '''   This property must be identical to the Identifier property on the Provider that is configured by this control,
  '''   because is the value used to locate the proper control to load for the selected provider.
  ''' </summary>
  ''' <value>String value that must be unique</value>
  ''' <returns>String value that must be identical to the relative Provider Identifier property</returns>
  ''' <remarks>This property must be identical to the matching Provider on the Lorvavex.Forms.Provider assembly</remarks>
  Public MustOverride ReadOnly Property ProviderIdentifier() As String

  Public MustOverride Function SaveConfiguration() As Boolean

  Private _MyProvider As Providers.DataSourceProvider
  Friend ReadOnly Property MyProvider As Providers.DataSourceProvider
    Get
      ' The provider is looked up once per control instance by ProviderIdentifier and then
      ' reused.
      If _MyProvider Is Nothing Then _MyProvider = FormsDataSources.GetProvider(Me.ProviderIdentifier)
      Return _MyProvider
    End Get
  End Property

  Friend ReadOnly Property MainEditor As DSConfiguration
    Get
      Dim thisParent As Web.UI.Control = Parent
      If thisParent Is Nothing Then
        Return Nothing
      Else
        ' Checks the direct parent and up to ten more ancestors, then gives Nothing if no
        ' DSConfiguration was found.
        Dim tries As Integer = 1
        Do Until TypeOf thisParent Is DSConfiguration
          thisParent = thisParent.Parent
          If thisParent Is Nothing OrElse tries > 10 Then Return Nothing
          tries += 1
        Loop
        Return DirectCast(thisParent, DSConfiguration)
      End If
    End Get
  End Property

  ''' <summary>
  ''' Needs MainEditor to be found. FormId, AreaId and FormConfigInfo check MainEditor first and
  ''' give 0 or Nothing instead.
  ''' </summary>
  Public ReadOnly Property FormControl As EditorModal
    Get
      Return Me.MainEditor.Master
    End Get
  End Property

  Public ReadOnly Property FormId As Integer
    Get
      If Me.MainEditor Is Nothing Then Return 0
      Return Me.FormControl.FormId
    End Get
  End Property

  Public ReadOnly Property AreaId As Integer
    Get
      If Me.MainEditor Is Nothing OrElse Me.FormControl.FormConfigInfo Is Nothing Then Return 0
      Return Me.FormControl.FormConfigInfo.AreaId
    End Get
  End Property

  Friend ReadOnly Property FormConfigInfo As FormularioConfig
    Get
      If Me.MainEditor Is Nothing Then Return Nothing
      Return Me.FormControl.FormConfigInfo
    End Get
  End Property

  ''' <summary>
  ''' Removing an equal entry before adding replaces it and moves it to the end of the list.
  ''' DataSourceConfig's own equality decides what counts as equal. The whole list is serialized
  ''' and saved again.
  ''' </summary>
  Friend Sub SaveDataSourceConfig(dsConfig As DataSourceConfig)
    Dim currentConfig = ConfigurationManager.GetDataSourcesConfig(Me.FormConfigInfo)
    Dim dsConfigList As List(Of DataSourceConfig) = If(currentConfig Is Nothing, Nothing, currentConfig.ToList)
    If dsConfigList Is Nothing Then dsConfigList = New List(Of DataSourceConfig)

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
    ' When no data source configuration is stored, nothing is saved. Matching ignores case, and
    ' only the first match is removed.
    Dim currentConfig = ConfigurationManager.GetDataSourcesConfig(Me.FormConfigInfo)
    Dim dsConfigList As List(Of DataSourceConfig) = If(currentConfig Is Nothing, Nothing, currentConfig.ToList)

    If dsConfigList IsNot Nothing Then
      Dim oldDs = (From c In dsConfigList Where c.Identifier.Equals(dsIdentifier, StringComparison.InvariantCultureIgnoreCase)).Select(Function(c) c).FirstOrDefault
      If oldDs IsNot Nothing Then
        dsConfigList.Remove(oldDs)
      End If

      Me.FormConfigInfo.DataSources = ConfigurationManager.SerializeDataSourcesConfig(dsConfigList)
      FormConfigManager.Save(Me.FormConfigInfo)
    End If
  End Sub

  ''' <summary>
  '''   Generates a Safe name to be used as Datasource Identifier based on the name provided on a Textbox "dsName"
  ''' </summary>
  ''' <param name="textControl">Textbox control containing the name of the Datasource in its "Text" property</param>
  ''' <returns>String value containing the Identifier value for the DataSource based on its Name</returns>
  Friend Function GetIdentifier(ByRef textControl As TextBox) As String
    ' Strips a trailing " [n]" from the title before building the identifier. When the current
    ' source's identifier is this base plus "þ" and a number, that numbered identifier is kept.
    Dim ident = Me.RemoveFieldNUM(textControl.Text).SanitizeName.ToUpper
    If Me.FormControl.CurrentDataSource IsNot Nothing AndAlso Me.FormControl.CurrentDataSource.Identifier.StartsWith(String.Format("{0}þ", ident)) Then
      ident = Me.FormControl.CurrentDataSource.Identifier
    End If
    Return Me.ValidateDSIdentifier(ident, textControl)
  End Function

  ''' <summary>
  ''' A new source gets a unique identifier, and an unchanged one is kept. A renamed source keeps
  ''' its old identifier while any field still refers to it; otherwise it gets a unique
  ''' identifier. The title is then rewritten to match.
  ''' </summary>
  Private Function ValidateDSIdentifier(newIdentifier As String, ByRef textControl As TextBox) As String
    Dim ident = newIdentifier
    If Me.FormControl.FormDataSources IsNot Nothing Then
      If Me.FormControl.CurrentDataSource Is Nothing Then
        ident = Me.GetUniqueIdentifier(newIdentifier)
      ElseIf Me.FormControl.CurrentDataSource.Identifier.Equals(newIdentifier, StringComparison.InvariantCultureIgnoreCase) Then
        ident = newIdentifier
      ElseIf Me.FormControl.FormControlsConfig?.Any Then
        If (From c In Me.FormControl.FormControlsConfig Where Me.IsDependent(c, Me.FormControl.CurrentDataSource.Identifier) Select c).Any Then
          ident = Me.FormControl.CurrentDataSource.Identifier
        Else
          ident = Me.GetUniqueIdentifier(newIdentifier)
        End If
      Else
        ident = Me.GetUniqueIdentifier(newIdentifier)
      End If
    End If
    textControl.Text = Me.FixDSTitle(textControl.Text, ident)
    Return ident
  End Function

  ''' <summary>
  ''' Makes the title's bracketed number follow the identifier. "CLIENTSþ002" with title "Clients
  ''' [1]" gives "Clients [2]". With no "þ", a numeric bracket is removed from the title.
  ''' </summary>
  Private Function FixDSTitle(dsTitle As String, dsIdentifier As String) As String
    If String.IsNullOrWhiteSpace(dsIdentifier) Then Return dsTitle
    If dsIdentifier.Contains("þ") Then
      Dim number = CInt(dsIdentifier.Split("þ"c)(1))
      Return String.Format("{0} [{1}]", Me.RemoveFieldNUM(dsTitle), number)
    Else
      If dsTitle.Contains("[") Then
        Dim number = DrataVia.Library.Text.GetEnclosedContent(dsTitle, "[", "]")
        If IsNumeric(number) Then Return dsTitle.Replace(String.Format("[{0}]", number), String.Empty)
      End If
    End If
    Return dsTitle
  End Function

  ''' <summary>
  ''' Expects one separator character before the last "[", so "Orders [3]" becomes "Orders".
  ''' </summary>
  Private Function RemoveFieldNUM(fieldValue As String) As String
    If String.IsNullOrWhiteSpace(fieldValue) OrElse Not fieldValue.Contains("[") OrElse Not fieldValue.EndsWith("]") Then Return fieldValue
    Return fieldValue.Substring(0, fieldValue.LastIndexOf("[") - 1)
  End Function

  ''' <summary>
  ''' Numbers are three digits wide so that sorting by text also sorts by number up to 999. With
  ''' "ORDERS" and "ORDERSþ001" present, this gives "ORDERSþ002". With only "ORDERS", it gives
  ''' "ORDERSþ001".
  ''' </summary>
  Private Function GetUniqueIdentifier(baseIdentifier As String) As String
    Dim lastId = Me.FormControl.FormDataSources.Where(Function(d) d.Identifier.Equals(baseIdentifier) OrElse d.Identifier.StartsWith(String.Format("{0}þ", baseIdentifier))).Select(Function(d) d).OrderBy(Function(d) d.Identifier).LastOrDefault
    If lastId Is Nothing Then
      Return baseIdentifier
    Else
      If lastId.Identifier.Contains("þ") Then
        Dim numPart = CInt(lastId.Identifier.Split("þ"c)(1)) + 1
        baseIdentifier = String.Format("{0}þ{1}", baseIdentifier, numPart.ToString("000"))
      Else
        baseIdentifier = String.Format("{0}þ001", baseIdentifier)
      End If

      ' A collision shows an error and returns Nothing, which callers receive as the identifier.
      If (From d In Me.FormControl.FormDataSources Where d.Identifier.Equals(baseIdentifier) Select d).Any Then
        ShowError("@errdsname")
        Return Nothing
      End If
      Return baseIdentifier
    End If
  End Function

  ''' <summary>
  ''' A field depends on a data source when its default value or any value entry contains the
  ''' token "%%|IDENTIFIER|". This check is case-sensitive.
  ''' </summary>
  Private Function IsDependent(ctrlConfig As ControlConfig, identifier As String) As Boolean
    If Not String.IsNullOrWhiteSpace(ctrlConfig.DefaultValue) Then
      If ctrlConfig.DefaultValue.Contains(String.Format("%%|{0}|", identifier)) Then Return True
    End If
    If ctrlConfig.ValuesCollection?.Any Then
      For Each entry In ctrlConfig.ValuesCollection
        If Not String.IsNullOrWhiteSpace(entry.Value) AndAlso entry.Value.ToString.Contains(String.Format("%%|{0}|", identifier)) Then
          Return True
        End If
      Next
    End If
    Return False
  End Function

  ''' <summary>
  ''' Messages starting with "@" are glossary keys, looked up without the "@". Both branches
  ''' register under the key "ERROR", so only the first alert in a request is shown.
  ''' </summary>
  Friend Sub ShowError(message As String)
    If message.StartsWith("@") Then
      Page.ClientScript.RegisterStartupScript(GetType(String), "ERROR", String.Format("alert('{0}');", System.Web.HttpUtility.JavaScriptStringEncode(MngGlossary.GetText(message.Substring(1)))), True)
    Else
      Page.ClientScript.RegisterStartupScript(GetType(String), "ERROR", String.Format("alert('{0}');", System.Web.HttpUtility.JavaScriptStringEncode(message)), True)
    End If
  End Sub

  ''' <summary>
  ''' Nullable(Of Int32) gives "Int32", arrays give the full type name, and any failure falls back
  ''' to "String".
  ''' </summary>
  Friend Function GetPropertyTypeText(pType As Type) As String
    Try
      If pType.Name.StartsWith("Nullable") Then
        Return pType.GenericTypeArguments(0).Name
      ElseIf DrataVia.Library.Objects.IsArray(pType) Then
        Return pType.ToString
      Else
        Return pType.Name
      End If
    Catch ex As Exception
      Return GetType(String).Name
    End Try
  End Function

  ''' <summary>
  ''' Brings the actual Property Name value from the received property name string.
  ''' </summary>
  ''' <param name="pName">String value containing the Property name</param>
  ''' <returns>String value</returns>
  ''' <remarks>This is used since the received property name can be in the format "ITEM.PropertyName"</remarks>
  Friend Function GetPropertyName(pName As String) As String
    ' "ITEM.Name" gives "Name" and "Items.Price" gives "Price", with prefixes matched regardless
    ' of case. Any other name only loses its brackets, so "[Total]" gives "Total".
    If pName.ToLower.StartsWith("item.") Then
      Return pName.Substring(5)
    ElseIf pName.ToLower.StartsWith("items.") Then
      Return pName.Substring(6)
    Else
      Return pName.Replace("[", String.Empty).Replace("]", String.Empty)
    End If
  End Function
End Class
