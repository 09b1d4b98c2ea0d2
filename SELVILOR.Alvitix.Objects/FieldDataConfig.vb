' Holds one data slot of a form field, mapped by the DataMapper attributes to the
' NFDC_FIELD_DATACONFIG table. Id, NameKey, FieldType and MetaData each carry a column attribute,
' and Field links back to the owning FormField through FDC_CFG_N_ID. The remaining settings have
' no column of their own: they go through the inherited ReadConfiguration and WriteConfiguration
' by key, with the second argument as the fallback value. Identity rests on Id alone.
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports System.Web
Imports Newtonsoft.Json

<Serializable(), DMPTableClass("AlvitixMobile", "NFDC_FIELD_DATACONFIG")> Public Class FieldDataConfig
    Inherits MetaDataFactory


    Public Sub New()
        MyBase.New()
        ' Set after MyBase.New, so a fresh entry is Text unless the caller's object initializer
        ' says otherwise.
        FieldType = Constants.FieldTypeValues.Text
    End Sub

    Private _Id As Integer
    <DMPIdProperty("FDC_N_ID", 0, False)> Public Overridable Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

    Private _NameKey As String


    <DMPProperty("FDC_C_NAMEKEY")> Public Overridable Property NameKey As String
        Get
            Return _NameKey
        End Get
        Set(value As String)
            _NameKey = value
        End Set
    End Property

    Private _FieldType As Constants.FieldTypeValues
    <DMPProperty("FDC_N_FIELDTYPE")> Public Overridable Property FieldType As Constants.FieldTypeValues
        Get
            Return _FieldType
        End Get
        Set(value As Constants.FieldTypeValues)
            _FieldType = value
        End Set
    End Property

    Private _MetaData As String
    <DMPProperty("FDC_C_METADATA")> Protected Friend Overrides Property MetaData As String
        Get
            Return _MetaData
        End Get
        Set(value As String)
            _MetaData = value
        End Set
    End Property

    Private _Field As FormField
    ''' <summary>
    ''' JsonIgnore breaks the cycle formed by a field, its DataFields list and this back-reference,
    ''' which the field classes point at themselves.
    ''' </summary>
    <DMPManyToOne(GetType(FormField), "FDC_CFG_N_ID")>
    <JsonIgnore>
    Public Overridable Property Field As FormField
        Get
            Return _Field
        End Get
        Set(value As FormField)
            _Field = value
        End Set
    End Property

    Public Overridable Property NeedsCustomConfig() As Boolean
        Get
            Return ReadConfiguration(Of Boolean)("NeedsCustomConfig", True)
        End Get
        Set(ByVal value As Boolean)
            WriteConfiguration("NeedsCustomConfig", value)
        End Set
    End Property

    Public Overridable Property IsMultiple() As Boolean
        Get
            ' Defaults to False; ActionField's default entry sets it to True, which makes its
            ' read-back code look up the owning field by ColumnName.
            Return ReadConfiguration(Of Boolean)("IsMultiple", False)
        End Get
        Set(ByVal value As Boolean)
            WriteConfiguration("IsMultiple", value)
        End Set
    End Property

    Public Overridable Property IsNullable() As Boolean
        Get
            Return ReadConfiguration(Of Boolean)("IsNullable", True)
        End Get
        Set(ByVal value As Boolean)
            WriteConfiguration("IsNullable", value)
        End Set
    End Property

    Public Overridable Property DefaultValue() As String
        Get
            Return ReadConfiguration(Of String)("DefaultValue", "")
        End Get
        Set(ByVal value As String)
            WriteConfiguration("DefaultValue", value)
        End Set
    End Property

    ''' <summary>
    ''' Composite format applied with the field's Name as {0}. The default "{0}" yields the plain
    ''' name, while "Data.{0}" would turn "txtA" into "Data.txtA".
    ''' </summary>
    Public Overridable Property FieldFormat() As String
        Get
            Return ReadConfiguration(Of String)("FieldFormat", "{0}")
        End Get
        Set(ByVal value As String)
            WriteConfiguration("FieldFormat", value)
        End Set
    End Property

    Public Overridable Property FieldSize() As Integer
        Get
            Return ReadConfiguration(Of Integer)("FieldSize", 100)
        End Get
        Set(ByVal value As Integer)
            WriteConfiguration("FieldSize", value)
        End Set
    End Property

    Public Overridable Property IsHiddenField As Boolean
        Get
            Return ReadConfiguration(Of Boolean)("IsHiddenField", False)
        End Get
        Set(value As Boolean)
            WriteConfiguration("IsHiddenField", value)
        End Set
    End Property

    ''' <summary>
    ''' Equality and hash use only Id, so two unsaved entries that both still have Id 0 compare
    ''' equal and collapse into one in a hash set.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other As FieldDataConfig = TryCast(obj, FieldDataConfig)
        If other IsNot Nothing AndAlso Me.Id = other.Id Then
            Return True
        End If

        Return False
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Id
    End Function


End Class
