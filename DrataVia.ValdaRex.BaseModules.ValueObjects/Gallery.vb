' Maps a gallery and its items. Gallery owns a one-to-many Items collection, and GalleryItem
' points back through a many-to-one Gallery property, both on the ITM_N_GAL_N_ID column. Text
' properties keep the raw value in a private field and turn a missing value into an empty string
' on read, so callers never receive Nothing. Neither class overrides Equals, so instances compare
' by reference.
#Region " Imports "

Imports System.Collections.Generic
Imports DrataVia.DataMapper.DMPAttributes

#End Region

<Serializable()> _
<DMPTableClass("WFContent", "GLGAL_GALLERY")> _
Public Class Gallery

    Private _Description As String
    Private _Path As String

    <DMPIdProperty("GAL_N_ID", 0, False)> _
    Public Overridable Property Id() As Integer

#Region " Properties "

    <DMPProperty("GAL_C_DESCRIPTION", 200, Nothing, False, False)> _
    Public Overridable Property Description() As String
        Get
            ' IIf maps both Nothing and "" to String.Empty. The setter stores Nothing unchanged,
            ' so the field may hold Nothing even though the property never returns it.
            Return CStr(IIf(String.IsNullOrEmpty(_Description), String.Empty, _Description))
        End Get
        Set(ByVal value As String)
            _Description = value
        End Set
    End Property

    <DMPProperty("GAL_C_PATH", 200, Nothing, False, False)> _
    Public Overridable Property Path() As String
        Get
            Return CStr(IIf(String.IsNullOrEmpty(_Path), String.Empty, _Path))
        End Get
        Set(ByVal value As String)
            _Path = value
        End Set
    End Property

    <DMPProperty("GAL_N_ARE_N_ID", 0, Nothing, False, False)> _
    Public Overridable Property AreaId() As Integer

    ''' <summary>
    ''' Items is typed IEnumerable, so callers can read the items but cannot add or remove them
    ''' through this property.
    ''' </summary>
    <DMPOneToMany(GetType(GalleryItem), "ITM_N_GAL_N_ID", DMPCascade.Inherit, True, True)> _
    Public Overridable Property Items() As IEnumerable(Of GalleryItem)

#End Region


End Class

<Serializable()> _
<DMPTableClass("WFContent", "GLITM_GALLERY_ITEM")> _
Public Class GalleryItem

    Private _Description As String
    Private _FileName As String
    Private _Title As String

    <DMPIdProperty("ITM_N_ID", 0, False)> _
    Public Overridable Property Id() As Integer

#Region " Properties "

    <DMPProperty("ITM_C_DESCRIPTION", 200, Nothing, False, False)> _
    Public Overridable Property Description() As String
        Get
            Return CStr(IIf(String.IsNullOrEmpty(_Description), String.Empty, _Description))
        End Get
        Set(ByVal value As String)
            _Description = value
        End Set
    End Property

    <DMPProperty("ITM_C_FILENAME", 200, Nothing, False, False)> _
    Public Overridable Property FileName() As String
        Get
            Return CStr(IIf(String.IsNullOrEmpty(_FileName), String.Empty, _FileName))
        End Get
        Set(ByVal value As String)
            _FileName = value
        End Set
    End Property

    <DMPProperty("ITM_C_TITLE", 200, Nothing, False, False)> _
    Public Overridable Property Title() As String
        Get
            Return CStr(IIf(String.IsNullOrEmpty(_Title), String.Empty, _Title))
        End Get
        Set(ByVal value As String)
            _Title = value
        End Set
    End Property

    ''' <summary>
    ''' Order is stored as given, and nothing here sorts Items by it.
    ''' </summary>
    <DMPProperty("ITM_N_ORDER", 0, Nothing, False, False)> _
    Public Overridable Property Order() As Integer


    ''' <summary>
    ''' Uses the same ITM_N_GAL_N_ID column as Gallery.Items, so setting this property and adding to
    ''' that collection describe the same link.
    ''' </summary>
    <DMPManyToOne(GetType(Gallery), "ITM_N_GAL_N_ID", DMPCascade.Inherit, False, False)> _
    Public Overridable Property Gallery() As Gallery

#End Region
End Class
