Imports DrataVia.DataMapper.DMPAttributes

''' <summary>
''' One data source of a form, stored in NDTS_DATASOURCE. Only Id, FormId, Title, GUID,
''' ControlClass and MetaData have their own columns; the parameters, return values and the
''' settings of each kind of source go through ReadConfiguration and WriteConfiguration. The
''' subclasses (ProcedureDS, WebServiceDS, XMLFileDS, ...) read and run the source; this base
''' class holds what they share.
''' </summary>
<Serializable()>
<DMPTableClass("AlvitixMobile", "NDTS_DATASOURCE")>
Public Class DataSource
    Inherits MetaDataFactory

    ''' <summary>
    ''' One value a data source expects. ExecValue is used when the form runs and TestValue when
    ''' the source is tried in the designer. Type is the type name as text.
    ''' </summary>
    <Serializable()>
    Public Class Parameter
        Public Property Name As String
        Public Property Type As String
        Public Property ExecValue As String
        Public Property TestValue As String
    End Class

    ''' <summary>
    ''' A parameter whose value comes from a form field, written as "%@FIELD@%" or
    ''' "%@FIELD.property@%". For example, "%@PLACE.latitude@%" gives FieldName "PLACE" and
    ''' FieldProperty "latitude"; without a dot FieldProperty is empty.
    ''' </summary>
    <Serializable()>
    Public Class FieldParameter
        Inherits Parameter

        Public ReadOnly Property FieldName As String
            Get
                Dim reference As String = GetReference()
                If reference.Contains(".") Then Return reference.Substring(0, reference.IndexOf("."))
                Return reference
            End Get
        End Property

        Public ReadOnly Property FieldProperty As String
            Get
                Dim reference As String = GetReference()
                If reference.Contains(".") Then Return reference.Substring(reference.IndexOf(".") + 1)
                Return String.Empty
            End Get
        End Property

        Private Function GetReference() As String
            If String.IsNullOrWhiteSpace(ExecValue) OrElse Not ExecValue.StartsWith(DataSourceValue.DataSourceIdentifier) Then Return String.Empty
            Return ExecValue.Substring(DataSourceValue.DataSourceIdentifier.Length).Replace(DataSourceValue.DataSourceIdentifierInverted, String.Empty).Trim
        End Function
    End Class

    ''' <summary>
    ''' One column of the table a data source returns, with its type name.
    ''' </summary>
    <Serializable()>
    Public Class ReturnValue
        Public Property Name As String
        Public Property Type As String
    End Class

#Region "Constructors"

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Copies the stored columns, so a typed source built from a plain one keeps all its settings.
    ''' </summary>
    Public Sub New(ByVal objDataSource As DataSource)
        MyBase.New()
        Id = objDataSource.Id
        FormId = objDataSource.FormId
        Title = objDataSource.Title
        GUID = objDataSource.GUID
        ControlClass = objDataSource.ControlClass
        MetaData = objDataSource.MetaData
    End Sub

#End Region

#Region "Properties"

    Private _Id As Integer
    <DMPIdProperty("DTS_N_ID", 0, False)>
    Public Overridable Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

    Private _FormId As Integer
    <DMPProperty("DTS_FOR_N_ID", 0)>
    Public Overridable Property FormId() As Integer
        Get
            Return _FormId
        End Get
        Set(ByVal value As Integer)
            _FormId = value
        End Set
    End Property

    Private _Title As String
    <DMPProperty("DTS_C_TITLE", 0)>
    Public Overridable Property Title() As String
        Get
            Return _Title
        End Get
        Set(ByVal value As String)
            _Title = value
        End Set
    End Property

    Private _GUID As String
    <DMPProperty("DTS_C_IDENTIFIER", 0)>
    Public Overridable Property GUID() As String
        Get
            Return _GUID
        End Get
        Set(ByVal value As String)
            _GUID = value
        End Set
    End Property

    Private _ControlClass As String
    <DMPProperty("DTS_C_CONTROLCLASS", 0)>
    Public Overridable Property ControlClass() As String
        Get
            Return _ControlClass
        End Get
        Set(ByVal value As String)
            _ControlClass = value
        End Set
    End Property

    ''' <summary>
    ''' Also written to JSON, so a source read back as a plain DataSource (published
    ''' configurations, exports) keeps the settings of its own kind.
    ''' </summary>
    Private _MetaData As String
    <DMPProperty("DTS_C_METADATA", 0)>
    <Newtonsoft.Json.JsonProperty()>
    Protected Friend Overrides Property MetaData() As String
        Get
            Return _MetaData
        End Get
        Set(ByVal value As String)
            _MetaData = value
        End Set
    End Property

    ''' <summary>
    ''' An overridable source may be replaced by data mapped from an earlier workflow step.
    ''' </summary>
    Public Overridable Property [Overridable] As Boolean
        Get
            Return ReadConfiguration(Of Boolean)("Overridable", False)
        End Get
        Set(value As Boolean)
            WriteConfiguration("Overridable", value)
        End Set
    End Property

    ''' <summary>
    ''' Read anew from the configuration on every access, so changes to the list only stick once
    ''' the list is assigned back.
    ''' </summary>
    Public Overridable Property Parameters As IList(Of Parameter)
        Get
            Return ReadConfiguration(Of IList(Of Parameter))("Parameters", Nothing)
        End Get
        Set(value As IList(Of Parameter))
            WriteConfiguration("Parameters", value)
        End Set
    End Property

    Public Overridable Property ReturnValues As List(Of ReturnValue)
        Get
            Return ReadConfiguration(Of List(Of ReturnValue))("ReturnValues", Nothing)
        End Get
        Set(value As List(Of ReturnValue))
            WriteConfiguration("ReturnValues", value)
        End Set
    End Property

#End Region

#Region "Interface to implement"

    ''' <summary>
    ''' Name of the datasource. Control will use it to name the DataTable in the response
    ''' </summary>
    Public Overridable ReadOnly Property DataSourceName As String
        Get
            Return Title
        End Get
    End Property

    ''' <summary>
    ''' Image to show in the UI designer for this datasource
    ''' </summary>
    Public Overridable ReadOnly Property ImageFile As String
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Datasource type
    ''' </summary>
    Public Overridable ReadOnly Property Type As String
        Get
            Return String.Empty
        End Get
    End Property

    Public Overridable ReadOnly Property [IsEditable] As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Names of the form fields whose values the parameters read, or Nothing when there are none.
    ''' </summary>
    Public Overridable Function GetDependencyFields() As IEnumerable(Of String)
        Return Nothing
    End Function

    ''' <summary>
    ''' True when one of the dependency fields has this name, ignoring case.
    ''' </summary>
    Public Function HasDependency(ByVal fieldName As String) As Boolean
        Dim fields As IEnumerable(Of String) = GetDependencyFields()
        If fields Is Nothing OrElse String.IsNullOrWhiteSpace(fieldName) Then Return False
        Return fields.Any(Function(f) fieldName.Equals(f, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Executes the datasource and returns the results. A source with no reader of its own
    ''' returns Nothing.
    ''' </summary>
    Public Overridable Function ExecuteDataSource(ByVal params As List(Of Parameter), Optional ByVal useTestValues As Boolean = False) As DataTable
        Return Nothing
    End Function

    ''' <summary>
    ''' Removes what the source keeps outside the database (files). Nothing here.
    ''' </summary>
    Public Overridable Sub Delete()
    End Sub

    ''' <summary>
    ''' Files the source keeps beside the form, or Nothing.
    ''' </summary>
    Public Overridable Function GetAttachments() As IEnumerable(Of String)
        Return Nothing
    End Function

#End Region

End Class
