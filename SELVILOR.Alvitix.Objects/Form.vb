' Maps one form record to columns of the NFOR_FORM table through the data mapper attributes, each
' attributed property pairing a backing field with a column name. Five boolean settings have no
' column of their own. They are read and written through ReadConfiguration and WriteConfiguration,
' inherited from MetaDataFactory, under string keys with False as the default. Identity rests on
' the integer Id alone, which both Equals and GetHashCode use. FormContent, in the same file, maps
' a separate table whose rows pair a form id with a content id.
Imports DrataVia.DataMapper.DMPAttributes



<Serializable()>
<DMPTableClass("AlvitixMobile", "NFOR_FORM")>
Public Class Form
    Inherits MetaDataFactory

    ''' <summary>
    ''' Gives each new instance a fresh GUID string, so a Form has a non-empty identifier before it
    ''' is ever saved. The GUID setter can still replace it afterwards.
    ''' </summary>
    Public Sub New()
        Me.GUID = System.Guid.NewGuid.ToString()
    End Sub

    Private _Id As Integer
    ''' <summary>
    ''' Primary key column, marked with the id attribute rather than the plain property attribute.
    ''' Equals and GetHashCode depend only on this value, so changing it after a Form is placed in a
    ''' hash-based collection leaves the Form filed under its old hash.
    ''' </summary>
    <DMPIdProperty("FOR_N_ID", 0, False)>
    Public Overridable Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

    Private _GUID As String
    ''' <summary>
    ''' Unlike Id, this identifier takes no part in equality, so two Forms with the same GUID but
    ''' different Ids are unequal.
    ''' </summary>
    <DMPProperty("FOR_C_IDENTIFIER", 0)>
    Public Overridable Property GUID As String
        Get
            Return Me._GUID
        End Get
        Set(value As String)
            Me._GUID = value
        End Set
    End Property

    Private _AreaId As Integer
    <DMPProperty("FOR_ARE_N_ID", 0)>
    Public Overridable Property AreaId() As Integer
        Get
            Return _AreaId
        End Get
        Set(ByVal value As Integer)
            _AreaId = value
        End Set
    End Property

    Private _ReleaseIdentifier As String
    <DMPProperty("FOR_C_RELEASEID", 0)>
    Public Overridable Property ReleaseIdentifier() As String
        Get
            Return _ReleaseIdentifier
        End Get
        Set(ByVal value As String)
            _ReleaseIdentifier = value
        End Set
    End Property

    Private _ReleaseNumber As Integer
    <DMPProperty("FOR_N_RELEASENUM", 0)>
    Public Overridable Property ReleaseNumber() As Integer
        Get
            Return _ReleaseNumber
        End Get
        Set(ByVal value As Integer)
            _ReleaseNumber = value
        End Set
    End Property


    Private _Title As String
    <DMPProperty("FOR_C_TITLE", 0)>
    Public Overridable Property Title() As String
        Get
            Return _Title
        End Get
        Set(ByVal value As String)
            _Title = value
        End Set
    End Property

    Private _TableName As String
    <DMPProperty("FOR_C_TABLENAME", 0)>
    Public Overridable Property TableName() As String
        Get
            Return _TableName
        End Get
        Set(ByVal value As String)
            _TableName = value
        End Set
    End Property


    Private _DesignHTML As String
    <DMPProperty("FOR_C_SOURCE", 0)>
    Public Overridable Property DesignHTML() As String
        Get
            Return _DesignHTML
        End Get
        Set(ByVal value As String)
            _DesignHTML = value
        End Set
    End Property

    Private _MetaData As String
    ''' <summary>
    ''' Overrides the Protected Friend property of MetaDataFactory, so it is reachable only within
    ''' this assembly and from derived types. It is still mapped to FOR_C_METADATA like the public
    ''' properties.
    ''' </summary>
    <DMPProperty("FOR_C_METADATA", 0)>
    Protected Friend Overrides Property MetaData() As String
        Get
            Return _MetaData
        End Get
        Set(ByVal value As String)
            _MetaData = value
        End Set
    End Property

    Private _TemplateFile As String
    <DMPProperty("FOR_C_TEMPLATEFILE", 0)>
    Public Overridable Property TemplateFile() As String
        Get
            Return _TemplateFile
        End Get
        Set(ByVal value As String)
            _TemplateFile = value
        End Set
    End Property

    Private _CreateDate As Nullable(Of DateTime)
    ''' <summary>
    ''' Nullable, so a Form not yet given a creation date holds Nothing rather than a default
    ''' DateTime.
    ''' </summary>
    <DMPProperty("FOR_D_CREATEDATE", 0)>
    Public Overridable Property CreateDate() As Nullable(Of DateTime)
        Get
            Return _CreateDate
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            _CreateDate = value
        End Set
    End Property

    Private _CreatorId As Integer
    <DMPProperty("FOR_N_CREATOR", 0)>
    Public Overridable Property CreatorId() As Integer
        Get
            Return _CreatorId
        End Get
        Set(ByVal value As Integer)
            _CreatorId = value
        End Set
    End Property

    Private _PublishDate As Nullable(Of DateTime)
    ''' <summary>
    ''' Also Nullable: it stays Nothing until a publish date is assigned, which lets callers tell a
    ''' form with no publish date from one with a real date.
    ''' </summary>
    <DMPProperty("FOR_D_PUBLISHDATE", 0)>
    Public Overridable Property PublishDate() As Nullable(Of DateTime)
        Get
            Return _PublishDate
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            _PublishDate = value
        End Set
    End Property

    Private _PublisherId As Integer
    <DMPProperty("FOR_N_PUBLISHER", 0)>
    Public Overridable Property PublisherId() As Integer
        Get
            Return _PublisherId
        End Get
        Set(ByVal value As Integer)
            _PublisherId = value
        End Set
    End Property

    Private _IsEditing As Boolean
    <DMPProperty("FOR_B_ISEDITING", 0)>
    Public Overridable Property IsEditing() As Boolean
        Get
            Return _IsEditing
        End Get
        Set(ByVal value As Boolean)
            _IsEditing = value
        End Set
    End Property

    Private _EditorId As Integer
    <DMPProperty("FOR_N_EDITORID", 0)>
    Public Overridable Property EditorId() As Integer
        Get
            Return _EditorId
        End Get
        Set(ByVal value As Integer)
            _EditorId = value
        End Set
    End Property

    ''' <summary>
    ''' ReadOnly is bracketed because it is a Visual Basic keyword. In this and the four properties
    ''' below, the key written by the setter must match the key read by the getter. A mismatch would
    ''' make a written value read back as the False default.
    ''' </summary>
    Public Overridable Property [ReadOnly] As Boolean
        Get
            Return ReadConfiguration(Of Boolean)("ReadOnly", False)
        End Get
        Set(value As Boolean)
            WriteConfiguration("ReadOnly", value)
        End Set
    End Property

    Public Overridable Property MobileEnabled As Boolean
        Get
            Return ReadConfiguration(Of Boolean)("MobileEnabled", False)
        End Get
        Set(value As Boolean)
            WriteConfiguration("MobileEnabled", value)
        End Set
    End Property

    Public Overridable Property ExistingTable As Boolean
        Get
            Return ReadConfiguration(Of Boolean)("ExistingTable", False)
        End Get
        Set(value As Boolean)
            WriteConfiguration("ExistingTable", value)
        End Set
    End Property

    Public Overridable Property AttachToUser As Boolean
        Get
            Return ReadConfiguration(Of Boolean)("AttachToUser", False)
        End Get
        Set(value As Boolean)
            WriteConfiguration("AttachToUser", value)
        End Set
    End Property

    Public Overridable Property CompatibleFormat() As Boolean
        Get
            Return ReadConfiguration(Of Boolean)("CompatibleFormat", False)
        End Get
        Set(ByVal value As Boolean)
            WriteConfiguration("CompatibleFormat", value)
        End Set
    End Property

    ''' <summary>
    ''' TryCast yields Nothing for Nothing or any non-Form argument, which gives False. Otherwise
    ''' only Id is compared. A Form with Id 5 titled A equals one with Id 5 titled B, and two
    ''' unsaved Forms whose Id is still 0 also compare equal.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim objForm As Form = TryCast(obj, Form)
        Dim result As Boolean

        If objForm IsNot Nothing AndAlso (Me.Id = objForm.Id) Then
            result = True
        Else
            result = False
        End If
        Return result
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Returns Id itself, which keeps it consistent with Equals: Forms that are equal share an
        ' Id and so share a hash code.
        Return Me.Id
    End Function

End Class

''' <summary>
''' Each row links one form id to one content id. Both properties carry the id attribute, so a row
''' is identified by the pair, and one form id can appear with several content ids.
''' </summary>
<Serializable()>
<DMPTableClass("AlvitixMobile", "NFXC_FORM_CONTENT")>
Public Class FormContent

    <DMPIdProperty("FXM_FOR_N_ID", 0, True)>
    Public Property FormId() As Integer

    <DMPIdProperty("FXM_CTT_N_ID", 0, True)>
    Public Property ContentId() As Integer

End Class
