' A serializable row object for table WPPAG_PAGE. Most properties map to a column through DMP
' attributes, and the string getters return String.Empty for Nothing. Status is not
' attribute-mapped and sits beside the mapped StatusInt; StatusStr turns Status into localized
' text through the Glossary. Each page belongs to an Area through PAG_N_ARE_N_ID, and IsHomePage
' reads that area's HomePageId. Equality and hashing use only Id.
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.ValdaRex.ValueObjects.Constants
Imports System.Web

''' <summary>
''' Portal Page Object
''' </summary>
<Serializable()> _
<DMPTableClass("ValdaRex", "WPPAG_PAGE")> _
Public Class PortalPage

#Region "Private Fields"

    ''' <summary>
    ''' Nothing stored in any of these fields is exposed by its getter as String.Empty.
    ''' </summary>
    Private _title As String
    Private _alias As String
    Private _metaTags As String
    Private _keywords As String
    Private _readers As String
    Private _editors As String
    Private _creator As String
    Private _lastPublisher As String

#End Region

#Region "Public Properties"

    <DMPIdProperty("PAG_N_ID", 0, False)>
    Public Overridable Property Id As Integer


    <DMPProperty("PAG_C_TITLE")>
    Public Overridable Property Title() As String
        Get
            Return If(_title, String.Empty)
        End Get
        Set(ByVal Value As String)
            _title = Value
        End Set
    End Property

    <DMPProperty("PAG_C_ALIAS")>
    Public Overridable Property [Alias]() As String
        Get
            Return If(_alias, String.Empty)
        End Get
        Set(ByVal Value As String)
            _alias = Value
        End Set
    End Property

    ''' <summary>
    ''' StatusInt is the column-mapped value. Assigning it does not change Status, and assigning
    ''' Status does not change it, since each has its own storage here.
    ''' </summary>
    <DMPProperty("PAG_N_STATUS")>
    Public Overridable Property StatusInt As Integer

    Public Overridable Property Status() As [Constants].PageStatus


    ''' <summary>
    ''' StatusStr is computed from Status, not StatusInt. RevisionApproval and CreateApproval both
    ''' give the "approval" glossary text. Any other unlisted value returns the literal "N/A"
    ''' without a glossary lookup.
    ''' </summary>
    Public Overridable ReadOnly Property StatusStr() As String
        Get
            Select Case Status
                Case [Constants].PageStatus.RevisionApproval, [Constants].PageStatus.CreateApproval
                    Return DrataVia.Globalization.Glossary.GetText("approval", Nothing)
                Case [Constants].PageStatus.Creation
                    Return DrataVia.Globalization.Glossary.GetText("creation", Nothing)
                Case [Constants].PageStatus.Published
                    Return DrataVia.Globalization.Glossary.GetText("published", Nothing)
                Case [Constants].PageStatus.Revision
                    Return DrataVia.Globalization.Glossary.GetText("revision", Nothing)
                Case Else
                    Return "N/A"
            End Select
        End Get
    End Property

    <DMPProperty("PAG_C_METATAGS")>
    Public Overridable Property MetaTags() As String
        Get
            Return If(_metaTags, String.Empty)
        End Get
        Set(ByVal Value As String)
            _metaTags = Value
        End Set
    End Property

    <DMPProperty("PAG_C_KEYWORDS")>
    Public Overridable Property Keywords() As String
        Get
            Return If(_keywords, String.Empty)
        End Get
        Set(ByVal Value As String)
            _keywords = Value
        End Set
    End Property

    <DMPProperty("PAG_C_READERS")>
    Public Overridable Property Readers() As String
        Get
            Return If(_readers, String.Empty)
        End Get
        Set(ByVal Value As String)
            _readers = Value
        End Set
    End Property

    <DMPProperty("PAG_C_EDITORS")>
    Public Overridable Property Editors() As String
        Get
            Return If(_editors, String.Empty)
        End Get
        Set(ByVal Value As String)
            _editors = Value
        End Set
    End Property

    ''' <summary>
    ''' Creation is nullable, so a row without a date maps to Nothing rather than a default date.
    ''' </summary>
    <DMPProperty("PAG_D_CREATION")>
    Public Overridable Property Creation As Date?

    <DMPProperty("PAG_C_CREATOR")>
    Public Overridable Property Creator() As String
        Get
            Return If(_creator, String.Empty)
        End Get
        Set(ByVal Value As String)
            _creator = Value
        End Set
    End Property

    <DMPProperty("PAG_D_LASTPUBLISH")>
    Public Overridable Property LastPublish As Date?

    <DMPProperty("PAG_C_LASTPUBLISHER")>
    Public Overridable Property LastPublisher() As String
        Get
            Return If(_lastPublisher, String.Empty)
        End Get
        Set(ByVal Value As String)
            _lastPublisher = Value
        End Set
    End Property

    ''' <summary>
    ''' The Published flag has its own column and is stored independently of Status.
    ''' </summary>
    <DMPProperty("PAG_N_PUBLISHED")>
    Public Overridable Property Published As Boolean

    <DMPProperty("PAG_N_LOCALONLY")>
    Public Overridable Property LocalOnly As Boolean

    <DMPProperty("PAG_N_SYSTEMPAGE")>
    Public Overridable Property SystemPage As Boolean

    ''' <summary>
    ''' The column name matches the one on Area.Pages, which links each page to the area that lists
    ''' it.
    ''' </summary>
    <DMPManyToOne(GetType(Area), "PAG_N_ARE_N_ID")>
    Public Overridable Property Area As Area

    ''' <summary>
    ''' IsHomePage reads the backing field _Area directly, bypassing any override of Area. Area must
    ''' be set before this is read; with Area Nothing the member access throws
    ''' NullReferenceException.
    ''' </summary>
    Public Overridable ReadOnly Property IsHomePage As Boolean
        Get
            ' For example, with Area.HomePageId = 12, a page with Id 12 returns True and a page
            ' with Id 5 returns False.
            If _Area.HomePageId = Id Then
                Return True
            End If
            Return False
        End Get
    End Property

#End Region

#Region "Equality"

    Public Overrides Function Equals(obj As Object) As Boolean
        ' The type check requires exactly PortalPage, so derived instances never compare equal.
        If obj Is Nothing OrElse Not obj.GetType() Is GetType(PortalPage) Then Return False
        If Id = CType(obj, PortalPage).Id Then Return True
        Return False
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Me.Id
    End Function

#End Region

End Class
