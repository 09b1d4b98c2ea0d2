' Base configuration object for one form field. DrataVia.DataMapper attributes name its table and
' the columns of its stored values, and control-specific subclasses such as TextBoxField extend
' it. Simple options (required, read-only, title, group and so on) go through the base class's
' ReadConfiguration and WriteConfiguration. The value columns live in the DataFields list of
' FieldDataConfig entries. References beginning with "%@" in DefaultValue and Title are collected
' by GetDataSourceIds and later replaced by ApplyDataSource. The GetUI... members emit lines of
' Visual Basic for a generated form, where each field lives in a property named "n" followed by
' Name.
Imports DrataVia.DataMapper.DMPAttributes
Imports System.Globalization
Imports DrataVia.Library

<Serializable()>
<DMPTableClass("AlvitixMobile", "NCFG_FIELD_CONFIG")>
Public Class FormField
  Inherits MetaDataFactory


      Private _Id As Integer
      Private _FormId As Integer
      Private _Name As String
      Private _GUID As String
      Private _ControlClass As String
  Private _PublishDate As Nullable(Of Date)
  Private _Delete As Boolean
  Private _Order As Integer
  Private _ColumnName As String
      Private _MetaData As String
      ''' <summary>
      ''' SetDataField replaces this list rather than editing it. The copy constructor shares the
      ''' same list object between the source and the copy.
      ''' </summary>
      Private _DataFields As IList(Of FieldDataConfig)
      ''' <summary>
      ''' Callers set this flag; while it is True, GetDataSourceIds reports no data sources.
      ''' </summary>
      Private _Updated As Boolean = False

  <DMPIdProperty("CFG_N_ID", 0S, False)>
  Public Property Id() As Integer
    Get
      Return _Id
    End Get
    Set(ByVal Value As Integer)
      _Id = Value
    End Set
  End Property

  <DMPProperty("CFG_FOR_N_ID", 0S, Nothing, False, False)>
  Public Property FormId() As Integer
    Get
      Return _FormId
    End Get
    Set(ByVal Value As Integer)
      _FormId = Value
    End Set
  End Property

  <DMPProperty("CFG_C_NAME", 0S, Nothing, False, False)>
  Public Property Name() As String
    Get
      Return _Name
    End Get
    Set(ByVal Value As String)
      _Name = Value
    End Set
  End Property

  <DMPProperty("CFG_C_IDENTIFIER", 0S, Nothing, False, False)>
  Public Property GUID() As String
          Get
              Return _GUID
          End Get
          Set(ByVal Value As String)
              _GUID = Value
          End Set
      End Property

  <DMPProperty("CFG_C_CONTROLCLASS", 0S, Nothing, False, False)>
  Public Property ControlClass() As String
    Get
      Return _ControlClass
    End Get
    Set(ByVal Value As String)
      _ControlClass = Value
    End Set
  End Property

      <DMPProperty("CFG_D_PUBLISHDATE", 0S, Nothing, False, False)>
  Public Property PublishDate() As Nullable(Of Date)
    Get
      Return _PublishDate
    End Get
    Set(ByVal Value As Nullable(Of Date))
      _PublishDate = Value
    End Set
  End Property

      <DMPProperty("CFG_N_DELETE", 0S, Nothing, False, False)>
  Public Property Delete() As Boolean
    Get
      Return _Delete
    End Get
    Set(ByVal Value As Boolean)
      _Delete = Value
    End Set
  End Property

  <DMPProperty("CFG_N_ORDER", 0S, Nothing, False, False)>
  Public Overridable Property Order As Integer
    Get
      Return _Order
    End Get
    Set(ByVal value As Integer)
      _Order = value
    End Set
  End Property

  <DMPProperty("CFG_C_COLUMNNAME", 0S, Nothing, False, False)>
  Public Property ColumnName() As String
    Get
      Return _ColumnName
    End Get
    Set(ByVal Value As String)
      _ColumnName = Value
    End Set
  End Property

  <DMPProperty("CFG_C_METADATA", 0S, Nothing, False, False)>
  Protected Friend Overrides Property MetaData() As String
    Get
      Return _MetaData
    End Get
    Set(ByVal Value As String)
      _MetaData = Value
    End Set
  End Property

  ' Saved and deleted with the field; a field left without data settings has its stored ones
  ' removed by the management (FormField.UpdateDataFields).
  <DMPOneToMany(GetType(FieldDataConfig), "FDC_CFG_N_ID", DMPCascade.All, False, True)>
  Public Overridable Property DataFields() As IList(Of FieldDataConfig)
    Get
      Return _DataFields
    End Get
    Set(ByVal Value As IList(Of FieldDataConfig))
      _DataFields = Value
    End Set
  End Property

  ''' <summary>
  ''' Unlike the other options, a field with no stored IsRequired value counts as required.
  ''' </summary>
  Public Overridable Property IsRequired() As Boolean
    Get
      Return ReadConfiguration(Of Boolean)("IsRequired", True)
    End Get
    Set(ByVal value As Boolean)
      WriteConfiguration("IsRequired", value)
    End Set
  End Property

  Public Overridable Property IsReadOnly() As Boolean
    Get
      Return ReadConfiguration(Of Boolean)("IsReadOnly", False)
    End Get
    Set(ByVal value As Boolean)
      WriteConfiguration("IsReadOnly", value)
    End Set
  End Property

  Public Overridable Property GroupName As String
    Get
      Return ReadConfiguration(Of String)("GroupName", "")
    End Get
    Set(ByVal value As String)
      WriteConfiguration("GroupName", value)
    End Set
  End Property

  Public Overridable Property ValidationGroup As String
    Get
      Return ReadConfiguration(Of String)("ValidationGroup", "")
    End Get
    Set(ByVal value As String)
      WriteConfiguration("ValidationGroup", value)
    End Set
  End Property

  Public Overridable Property Title() As String
    Get
      Return ReadConfiguration(Of String)("Title", "")
    End Get
    Set(ByVal value As String)
      WriteConfiguration("Title", value)
    End Set
  End Property

  Public Overridable Property UpdateSources As Boolean
    Get
      Return ReadConfiguration(Of Boolean)("UpdateSources", False)
    End Get
    Set(ByVal value As Boolean)
      WriteConfiguration("UpdateSources", value)
    End Set
  End Property

  Public Property Updated As Boolean
    Get
      Return _Updated
    End Get
    Set(ByVal value As Boolean)
      _Updated = value
    End Set
  End Property

  ''' <summary>
  ''' With exactly one data config, that config is returned whatever namekey says. Otherwise the
  ''' result is the first config whose NameKey equals namekey, or Nothing when none matches or the
  ''' list is empty. DataFields must not be Nothing.
  ''' </summary>
  Public Function GetDataField(Optional ByVal [namekey] As String = "") As FieldDataConfig
    If DataFields.Count = 1 Then
      Return DataFields(0)
    End If
    Return DataFields.Where(Function(f) f.NameKey = [namekey]).Select(Function(f) f).FirstOrDefault
  End Function

  ''' <summary>
  ''' Builds a new list with fieldData first and keeps every other entry whose NameKey differs
  ''' ignoring case, so [a, b] with a new A gives [A, b]. A one-entry list is replaced outright even
  ''' when the keys differ. A Nothing list is left as it is.
  ''' </summary>
  Public Sub SetDataField(ByVal fieldData As FieldDataConfig)
    If DataFields Is Nothing Then
      Exit Sub
    End If
    Dim dataFieldList As New List(Of FieldDataConfig)
    dataFieldList.Add(fieldData)
    If DataFields Is Nothing OrElse DataFields.Count = 1 Then
      DataFields = dataFieldList
    Else
      For i = 0 To DataFields.Count - 1
        If Not DataFields(i).NameKey.Equals(fieldData.NameKey, StringComparison.OrdinalIgnoreCase) Then
          dataFieldList.Add(DataFields(i))
        End If
      Next
      DataFields = dataFieldList
    End If
  End Sub


  ''' <summary>
  ''' Each new field gets a fresh GUID string. ControlClass records the runtime type, so a
  ''' TextBoxField stores its own full type name rather than FormField's.
  ''' </summary>
  Public Sub New()
    MyBase.New()

    GUID = System.Guid.NewGuid.ToString
    ControlClass = Me.GetType.FullName
    DataFields = New List(Of FieldDataConfig)
  End Sub
  ''' <summary>
  ''' Copies the stored columns, Id and GUID included, so the copy matches the source in Equals.
  ''' DataFields ends up as the same list object, Updated starts False, and ControlClass comes from
  ''' the source rather than from the new runtime type.
  ''' </summary>
  Public Sub New(ByVal objFormField As FormField)
    MyBase.New()

    Id = objFormField.Id
    FormId = objFormField.FormId
    Name = objFormField.Name
    GUID = objFormField.GUID
    ControlClass = objFormField.ControlClass
    PublishDate = objFormField.PublishDate
    Delete = objFormField.Delete
    MetaData = objFormField.MetaData
    Order = objFormField.Order
    DataFields = objFormField.DataFields
    ColumnName = objFormField.ColumnName
  End Sub
  ''' <summary>
  ''' A text for a string literal of the generated code, with its quotes doubled, the typographic ones
  ''' too, which Visual Basic also reads as quotes.
  ''' </summary>
  Protected Shared Function EscapeCodeString(ByVal value As String) As String
    ' Nothing gives an empty string; for example, Say "hi" becomes Say ""hi"".
    Return If(value, [String].Empty).Replace("""", """""").Replace(ChrW(&H201C), ChrW(&H201C) & ChrW(&H201C)).Replace(ChrW(&H201D), ChrW(&H201D) & ChrW(&H201D))
  End Function

  ''' <summary>
  ''' Once the type check passes, equality depends on Id alone, which agrees with GetHashCode
  ''' returning Id.
  ''' </summary>
  Public Overrides Function Equals(ByVal obj As Object) As Boolean
    If obj Is Nothing OrElse obj.GetType IsNot GetType(FormField) Then
      Return False
    End If
    If Id = CType(obj, FormField).Id Then
      Return True
    Else
      Return False
    End If
  End Function

  Public Overrides Function GetHashCode() As Integer
    Return Id
  End Function

  ''' <summary>
  ''' The base returns Nothing; subclasses build their own anonymous description object.
  ''' </summary>
  Public Overridable Function GetMobileConfig() As Object
    Return Nothing
  End Function

  ''' <summary>
  ''' Blank or whitespace input, or any failed conversion, returns defaultValue. Parsing uses the
  ''' invariant culture, so GetValue(Of Decimal?)("1.5", Nothing) gives 1.5 whatever the machine
  ''' culture is.
  ''' </summary>
  Public Function GetValue(Of t)(ByVal stringValue As String, ByVal defaultValue As t) As t
    Dim returnValue As t = defaultValue
    Try
      If Not String.IsNullOrWhiteSpace(stringValue) Then
        Dim conversionType As Type = GetType(t)
        ' Convert.ChangeType cannot target Nullable(Of T), so it converts to the underlying type
        ' and the result is cast back to t.
        If conversionType.IsGenericType AndAlso conversionType.GetGenericTypeDefinition() = GetType(Nullable(Of )) Then
          conversionType = Nullable.GetUnderlyingType(conversionType)
        End If
        returnValue = CType(Convert.ChangeType(stringValue, conversionType, CultureInfo.InvariantCulture), t)
      End If
    Catch ex As Exception
      returnValue = defaultValue
    End Try
    Return returnValue
  End Function

  ''' <summary>
  ''' In the base, DefaultValue, FieldSize and FieldType ignore assignments and report empty, 0 and
  ''' NotSet; TextBoxField routes all three to its first data config.
  ''' </summary>
  Public Overridable Property DefaultValue() As String
    Get
      Return String.Empty
    End Get
    Set(ByVal value As String)

    End Set
  End Property

  Public Overridable Property FieldSize As Integer
    Get
      Return 0
    End Get
    Set(ByVal value As Integer)

    End Set
  End Property

  Public Overridable Property FieldType As Constants.FieldTypeValues
    Get
      Return Objects.Constants.FieldTypeValues.NotSet
    End Get
    Set(ByVal value As Constants.FieldTypeValues)

    End Set
  End Property

  ''' <summary>
  ''' Returns Nothing when there are no data configs. The result maps each config's FieldFormat,
  ''' applied to columnName, to the response value filed under that config's NameKey.
  ''' </summary>
  Public Overridable Function LoadColumnValues(columnName As String, responseValue As Object) As Dictionary(Of String, Object)
    If DataFields Is Nothing OrElse DataFields.Count = 0 Then
      Return Nothing
    Else
      Dim returnValue = New Dictionary(Of String, Object)
      Dim dataValues As Dictionary(Of String, Object)
      ' A JObject response becomes a name/value dictionary; any other value is filed under the
      ' first config's NameKey. For example, FieldFormat "{0}", column "Age" and a plain 42 give
      ' {"Age": 42}.
      If TypeOf responseValue Is Newtonsoft.Json.Linq.JObject Then
        dataValues = CType(responseValue, Newtonsoft.Json.Linq.JObject).ToObject(Of Dictionary(Of String, Object))
      Else
        dataValues = New Dictionary(Of String, Object)
        Dim singleField = DataFields.FirstOrDefault()
        dataValues.Add(singleField.NameKey, responseValue)
      End If
      For Each fdc In DataFields
        Dim key = String.Format(fdc.FieldFormat, columnName)
        ' When two configs format to the same key, the first one wins. A config whose NameKey
        ' matches no response name, compared ignoring case, is left out of the result.
        If Not returnValue.ContainsKey(key) Then
          Dim matchingKey = (From k In dataValues.Keys
                                  Where k.Equals(fdc.NameKey, StringComparison.OrdinalIgnoreCase)
                                  Select k).FirstOrDefault()
          If Not String.IsNullOrWhiteSpace(matchingKey) Then
            returnValue.Add(key, dataValues(matchingKey))
          End If
        End If
      Next
      Return returnValue
    End If
  End Function

  ''' <summary>
  ''' Returns Nothing, not an empty list, when no reference is found or when Updated is True.
  ''' Otherwise it returns the distinct ids found in DefaultValue and then Title.
  ''' </summary>
  Public Overridable Function GetDataSourceIds() As IEnumerable(Of Integer)
    Dim dsList As List(Of Integer) = Nothing
    If Not Me.Updated Then
      AddDataSourceId(dsList, Me.DefaultValue)
      AddDataSourceId(dsList, Me.Title)
    End If
    Return dsList
  End Function


  ''' <summary>
  ''' dsList is passed ByRef so the list can be created on the first "%@" reference. Other values,
  ''' and ids already present, are skipped. The id comes from a DataSourceValue built from the whole
  ''' value.
  ''' </summary>
  Friend Sub AddDataSourceId(ByRef dsList As List(Of Integer), ByVal controlValue As String)
    If Not String.IsNullOrWhiteSpace(controlValue) AndAlso controlValue.StartsWith("%@") Then
      Dim controlDS As New DataSourceValue
      controlDS.Value = controlValue
      If dsList Is Nothing Then
        dsList = New List(Of Integer)
      End If
      If Not dsList.Contains(controlDS.DataSourceId) Then
        dsList.Add(controlDS.DataSourceId)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Only references to datasourceId change. When the table has no rows, a matching reference
  ''' becomes Nothing.
  ''' </summary>
  Public Overridable Sub ApplyDataSource(ByVal datasourceId As Integer, ByVal dataSourceValues As DataTable, ByVal replaceCurrentItems As Boolean)
    Me.DefaultValue = ApplyDataSourcetoField(Me.DefaultValue, datasourceId, dataSourceValues)
    Me.Title = ApplyDataSourcetoField(Me.Title, datasourceId, dataSourceValues)
  End Sub

  ''' <summary>
  ''' Blank input gives an empty string. A value that is not a reference, or that points to
  ''' another data source, is returned unchanged. A matching reference with no rows gives Nothing;
  ''' otherwise the result is the named column of the first row, empty when it is null.
  ''' </summary>
  Friend Function ApplyDataSourcetoField(ByVal fieldValue As String, ByVal datasourceId As Integer, ByVal dataSourceValues As DataTable) As String
    If String.IsNullOrWhiteSpace(fieldValue) Then
      Return String.Empty
    End If
    If Not fieldValue.StartsWith("%@") Then
      Return fieldValue
    End If
    Dim testDS = New DataSourceValue With {.Value = fieldValue}
    ' A reference to a different source is kept so that a later call for that source can still
    ' resolve it.
    If testDS.DataSourceId <> datasourceId Then
      Return fieldValue
    End If

    If dataSourceValues Is Nothing OrElse dataSourceValues.Rows.Count = 0 Then
      Return Nothing
    End If
    ' The column name comes from the reference itself, and a DBNull cell becomes an empty string.
    Return If(dataSourceValues.Rows(0).IsNull(testDS.DataSourceReturnValueName), String.Empty, CStr(dataSourceValues.Rows(0).Item(testDS.DataSourceReturnValueName)))
  End Function

  Public Overridable Sub PrepareInterface()
  End Sub

  ''' <summary>
  ''' The base ignores propertyName and answers with DefaultValue.
  ''' </summary>
  Public Overridable Function GetPropertyValue(ByVal propertyName As String) As String
    Return DefaultValue
  End Function

  ''' <summary>
  ''' Empty in the base, so a field type without an override adds no initialisation line to the
  ''' generated code.
  ''' </summary>
  Friend Overridable Function GetUIInitCode() As String
    Return String.Empty
  End Function

  ''' <summary>
  ''' For example, ("AlvitixText", "Age") gives "    Private Property nAge As
  ''' WF.Alvitix.Engine.AlvitixText" followed by CRLF.
  ''' </summary>
  Friend Shared Function GetUIDeclareCode(ByVal type As String, ByVal name As String) As String
    Return String.Format(CultureInfo.InvariantCulture, "    Private Property n{1} As WF.Alvitix.Engine.{2}{0}", vbCrLf, name, type)
  End Function

  ''' <summary>
  ''' Empty in the base, so a field type without an override declares no property in the generated
  ''' code.
  ''' </summary>
  Friend Overridable Function GetUIDeclareCode() As String
    Return String.Empty
  End Function

  ''' <summary>
  ''' Emits one indented call on the n-prefixed property; Name "Age" gives "
  ''' nAge.LoadField(fields)" followed by CRLF.
  ''' </summary>
  Friend Overridable Function GetUILoadItemCode() As String
    Return String.Format("        n{0}.LoadField(fields){1}", Name, vbCrLf)
  End Function

  ''' <summary>
  ''' Drops forminfo and defers to the one-argument overload, so a subclass that needs only the
  ''' field list overrides that overload.
  ''' </summary>
  Friend Overridable Function GetUIReadFieldCode(ByVal fields As IEnumerable(Of FormField), ByVal forminfo As SELVILOR.Alvitix.Objects.Form) As String
    Return GetUIReadFieldCode(fields)
  End Function

      ''' <summary>
      ''' Empty in the base, so a field type without an override reads nothing back.
      ''' </summary>
      Friend Overridable Function GetUIReadFieldCode(ByVal fields As IEnumerable(Of FormField)) As String
          Return String.Empty
      End Function

  End Class
