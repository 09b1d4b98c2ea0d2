' A serializable row object for table WPARE_AREA, with a DMP attribute on each property naming its
' column. The string getters turn a stored Nothing into String.Empty. An area links upward to one
' Portal and downward to a list of PortalPage objects. Both links use foreign-key column names
' that match the opposite ends declared in Portal and PortalPage. Equality and hashing depend only
' on Id, so what makes two areas equal is the stored key, not their field values.
Imports DrataVia.DataMapper.DMPAttributes

<Serializable()>
<DMPTableClass("ValdaRex", "WPARE_AREA")>
Public Class Area

#Region "Private Fields"

    ''' <summary>
    ''' These backing fields stay Nothing until set, but the getters below never return Nothing to
    ''' callers.
    ''' </summary>
    Private _name As String
    Private _alias As String
    Private _folder As String
    Private _readers As String
    Private _templateFile As String


#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Id is the sole input to Equals and GetHashCode, so two new instances that both still hold
    ''' the default 0 compare equal.
    ''' </summary>
    <DMPIdProperty("ARE_N_ID", 0, False)>
    Public Overridable Property Id As Integer

    <DMPProperty("ARE_C_NAME")>
    Public Overridable Property Name() As String
        Get
            Return If(_name, String.Empty)
        End Get
        Set(ByVal Value As String)
            _name = Value
        End Set
    End Property

    <DMPProperty("ARE_C_ALIAS")>
    Public Overridable Property [Alias]() As String
        Get
            Return If(_alias, String.Empty)
        End Get
        Set(ByVal Value As String)
            _alias = Value
        End Set
    End Property

    <DMPProperty("ARE_N_ADMROLE")>
    Public Overridable Property AdminId() As Integer

    <DMPProperty("ARE_C_FOLDER")>
    Public Overridable Property Folder() As String
        Get
            Return If(_folder, String.Empty)
        End Get
        Set(ByVal Value As String)
            _folder = Value
        End Set
    End Property

    ''' <summary>
    ''' PortalPage.IsHomePage compares this value against a page's Id to decide whether that page is
    ''' the home page.
    ''' </summary>
    <DMPProperty("ARE_N_HOMEPAGE_ID")>
    Public Overridable Property HomePageId() As Integer

    <DMPProperty("ARE_C_READERS")>
    Public Overridable Property Readers() As String
        Get
            Return If(_readers, String.Empty)
        End Get
        Set(ByVal Value As String)
            _readers = Value
        End Set
    End Property

    <DMPProperty("ARE_N_SYSTEMAREA")>
    Public Overridable Property SystemArea As Boolean

    <DMPProperty("ARE_C_TEMPLATEFILE")>
    Public Overridable Property TemplateFile() As String
        Get
            Return If(_templateFile, String.Empty)
        End Get
        Set(ByVal Value As String)
            _templateFile = Value
        End Set
    End Property

    <DMPProperty("ARE_N_MEN_N_ID")>
    Public Overridable Property MenuId() As Integer

#End Region

#Region "Assocation Properties"

    ''' <summary>
    ''' ARE_N_POR_N_ID is the same column that Portal.Areas names, so both ends of the portal link
    ''' rely on one column.
    ''' </summary>
    <DMPManyToOne(GetType(Portal), "ARE_N_POR_N_ID")>
    Public Overridable Property Portal As Portal


    ''' <summary>
    ''' PAG_N_ARE_N_ID matches the column on PortalPage.Area.
    ''' </summary>
    <DMPOneToMany(GetType(PortalPage), "PAG_N_ARE_N_ID")>
    Public Overridable Property Pages As IList(Of PortalPage)

#End Region


#Region "Equality"

    Public Overrides Function Equals(obj As Object) As Boolean
        ' The check requires an exact type match, so an instance of a class derived from Area
        ' never equals an Area.
        If obj Is Nothing OrElse Not obj.GetType() Is GetType(Area) Then Return False
        If Id = CType(obj, Area).Id Then Return True
        Return False
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Me.Id
    End Function

#End Region


End Class
