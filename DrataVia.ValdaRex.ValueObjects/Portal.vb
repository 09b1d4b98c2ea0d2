' A serializable row object for table WPPOR_PORTAL. Its string getters return String.Empty in
' place of Nothing. The portal owns a list of Area objects, joined through the ARE_N_POR_N_ID
' column, which Area.Portal also uses from the other side. Like the other mapped objects, a Portal
' is equal to another only when the Id values match and the runtime type is exactly Portal.
Imports DrataVia.DataMapper.DMPAttributes

<Serializable()> _
<DMPTableClass("ValdaRex", "WPPOR_PORTAL")> _
Public Class Portal

#Region "Private Fields"

    ''' <summary>
    ''' These backing fields may hold Nothing, but each getter substitutes String.Empty.
    ''' </summary>
    Private _name As String
    Private _alias As String
    Private _folder As String
    Private _readers As String
    Private _language As String

#End Region

#Region "Public Properties"

    <DMPIdProperty("POR_N_ID", 0, False)> _
    Public Overridable Property Id As Integer

    <DMPProperty("POR_C_NAME")> _
    Public Overridable Property Name() As String
        Get
            Return If(_name, String.Empty)
        End Get
        Set(ByVal Value As String)
            _name = Value
        End Set
    End Property

    <DMPProperty("POR_C_ALIAS")> _
    Public Overridable Property [Alias]() As String
        Get
            Return If(_alias, String.Empty)
        End Get
        Set(ByVal Value As String)
            _alias = Value
        End Set
    End Property

    <DMPProperty("POR_C_FOLDER")> _
    Public Overridable Property Folder() As String
        Get
            Return If(_folder, String.Empty)
        End Get
        Set(ByVal Value As String)
            _folder = Value
        End Set
    End Property

    <DMPProperty("POR_N_ADMROLE")> _
    Public Overridable Property AdminId() As Integer

    ''' <summary>
    ''' RootAreaId is a plain integer column and is separate from the Areas list.
    ''' </summary>
    <DMPProperty("POR_N_ROOTAREA")> _
    Public Overridable Property RootAreaId() As Integer

    <DMPProperty("POR_C_READERS")> _
    Public Overridable Property Readers() As String
        Get
            Return If(_readers, String.Empty)
        End Get
        Set(ByVal Value As String)
            _readers = Value
        End Set
    End Property

    <DMPProperty("POR_N_SYSTEMPORTAL")> _
    Public Overridable Property SystemPortal As Boolean

    <DMPProperty("POR_N_LOCALONLY")> _
    Public Overridable Property LocalOnly As Boolean

    <DMPProperty("POR_C_LANGUAGE", 5)> _
    Public Overridable Property Language() As String
        Get
            Return If(_language, String.Empty)
        End Get
        Set
            _language = Value
        End Set
    End Property

#End Region

#Region "Assocation Properties"

    ''' <summary>
    ''' The foreign-key name must stay equal to the one on Area.Portal for the two ends to describe
    ''' the same link.
    ''' </summary>
    <DMPOneToMany(GetType(Area), "ARE_N_POR_N_ID")> _
    Public Overridable Property Areas As IList(Of Area)

#End Region

#Region "Equality"

    Public Overrides Function Equals(obj As Object) As Boolean
        ' An object of a derived type returns False here even when its Id matches.
        If obj Is Nothing OrElse Not obj.GetType() Is GetType(Portal) Then Return False
        If Id = CType(obj, Portal).Id Then Return True
        Return False
    End Function

    ''' <summary>
    ''' The hash is the Id itself, which keeps it consistent with Equals.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return Me.Id
    End Function

#End Region

End Class
