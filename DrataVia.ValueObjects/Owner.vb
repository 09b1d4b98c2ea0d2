' Maps an owner, made of an Id and a Name, to WFOWN_OWNER, with a list of Menu rows linked through
' the MEN_N_OWNER column. An Owner can be built empty or from an Id and a Name.
Imports System
Imports System.Collections.Generic
Imports DrataVia.Data.DAOAttributes


<Serializable(), DAOClass("WFOWN_OWNER", "WFFramework"), Obsolete("This class is obsolete. Use DrataVia.Objects instead.")> _
Public Class Owner

    Private intId As Integer
    Private strName As String

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Writes the fields directly, so a Nothing Name is kept and later read back as an empty
    ''' string.
    ''' </summary>
    Public Sub New(ByVal Id As Integer, ByVal Name As String)
        intId = Id
        strName = Name
    End Sub

    <DAOProperty("OWN_N_ID", CType(0, Int16), True, True)> _
    Public Overridable Property Id() As Integer
        Get
            Return intId
        End Get
        Set(ByVal Value As Integer)
            intId = Value
        End Set
    End Property


    <DAOProperty("OWN_C_NAME", CType(50, Int16))> _
    Public Overridable Property Name() As String
        Get
            If strName Is Nothing Then
                Return ""
            Else
                Return strName
            End If
        End Get
        Set(ByVal Value As String)
            strName = Value
        End Set
    End Property


    Private _menus As IList(Of Menu)

    ''' <summary>
    ''' Unlike MenuStyle.Menus, this relationship's last argument is True, and the list stays
    ''' Nothing until assigned.
    ''' </summary>
    <DAOProperty("MEN_N_OWNER"), DAORelationship(DAORelationships.OneToMany, GetType(Menu), "WFMEN_MENU", "", DAOCascade.None, True, True)> _
    Public Overridable Property Menus() As IList(Of Menu)
        Get
            Return _menus
        End Get
        Set(ByVal Value As IList(Of Menu))
            _menus = Value
        End Set
    End Property


End Class
