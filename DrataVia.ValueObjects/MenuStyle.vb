' Maps one menu style to WFMST_MENUSTYLE: an alias, an OpenOnClick flag, three MenuPattern
' references and a list of Menu rows. RootPattern, SubPattern and SelPattern use the same columns
' as the RootStyles, SubStyles and SelStyles lists in MenuPattern, so the two classes describe the
' two sides of one link.
Imports System
Imports System.Collections.Generic
Imports DrataVia.Data.DAOAttributes


<Serializable(), DAOClass("WFMST_MENUSTYLE", "WFFramework")> _
Public Class MenuStyle

    Private intId As Integer
    Private strAlias As String
    ''' <summary>
    ''' These three fields hold MenuPattern objects and are Nothing until assigned or loaded.
    ''' </summary>
    Private intRootPatternt As MenuPattern
    Private intSubPattern As MenuPattern
    Private intSelPattern As MenuPattern
    Private blnOpenOnClick As Boolean


    ''' <summary>
    ''' Equality is by Id alone; MenuPattern.Styles relies on this through Contains to skip
    ''' duplicates. Nothing or another type returns False.
    ''' </summary>
    Public Overrides Function Equals(ByVal Obj As Object) As Boolean
        Dim m As MenuStyle = TryCast(Obj, MenuStyle)
        If m IsNot Nothing AndAlso m.Id = intId Then
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' MenuPattern.Styles skips any style whose Id matches one already merged, so two styles that
    ''' share an Id cannot both appear there.
    ''' </summary>
    <DAOProperty("MST_N_ID", CType(0, Int16), True)> _
    Public Overridable Property Id() As Integer
        Get
            Return intId
        End Get
        Set(ByVal Value As Integer)
            intId = Value
        End Set
    End Property

    <DAOProperty("MST_C_ALIAS", CType(50, Int16))> _
    Public Overridable Property StyleAlias() As String
        Get
            If strAlias Is Nothing Then
                Return ""
            Else
                Return strAlias
            End If
        End Get
        Set(ByVal Value As String)
            ' The attribute gives 50, but the setter keeps any length, and Nothing reads back as
            ' an empty string.
            strAlias = Value
        End Set
    End Property

    ''' <summary>
    ''' ManyToOne back to MenuPattern through MST_N_ROOTPATTERNID, the same column that drives
    ''' MenuPattern.RootStyles.
    ''' </summary>
    <DAOProperty("MST_N_ROOTPATTERNID"), DAORelationship(DAORelationships.ManyToOne, GetType(MenuPattern), "", "", DAOCascade.None, False, False)> _
    Public Overridable Property RootPattern() As MenuPattern
        Get
            Return intRootPatternt
        End Get
        Set(ByVal Value As MenuPattern)
            intRootPatternt = Value
        End Set
    End Property

    <DAOProperty("MST_N_SUBPATTERNID"), DAORelationship(DAORelationships.ManyToOne, GetType(MenuPattern), "", "", DAOCascade.None, False, False)> _
    Public Overridable Property SubPattern() As MenuPattern
        Get
            Return intSubPattern
        End Get
        Set(ByVal Value As MenuPattern)
            intSubPattern = Value
        End Set
    End Property

    <DAOProperty("MST_N_SELPATTERNID"), DAORelationship(DAORelationships.ManyToOne, GetType(MenuPattern), "", "", DAOCascade.None, False, False)> _
    Public Overridable Property SelPattern() As MenuPattern
        Get
            Return intSelPattern
        End Get
        Set(ByVal Value As MenuPattern)
            intSelPattern = Value
        End Set
    End Property

    ''' <summary>
    ''' A true Boolean, unlike the string MenuPattern.FntBold, so it defaults to False.
    ''' </summary>
    <DAOProperty("MST_N_OPENONCLICK")> _
    Public Overridable Property OpenOnClick() As Boolean
        Get
            Return blnOpenOnClick

        End Get
        Set(ByVal Value As Boolean)
            blnOpenOnClick = Value

        End Set
    End Property


    Private _menus As IList(Of Menu)
    ''' <summary>
    ''' OneToMany to Menu rows in WFMEN_MENU through the MEN_N_MST_N_ID column, and the getter
    ''' returns Nothing until the list is assigned.
    ''' </summary>
    <DAOProperty("MEN_N_MST_N_ID"), DAORelationship(DAORelationships.OneToMany, GetType(Menu), "WFMEN_MENU", "", DAOCascade.None, True, False)> _
    Public Overridable Property Menus() As IList(Of Menu)
        Get
            Return _menus
        End Get
        Set(ByVal Value As IList(Of Menu))
            _menus = Value
        End Set
    End Property


End Class
