' Holds one menu: alias, editors, readers and languages text, a system flag, an owner number, and
' its MenuItem entries. The Items relation and MenuItem.ParentMenu name the same column,
' MEI_N_MEN_N_ID, so both sides of the menu-to-item link rest on one key held on the item table.
' Equality and hashing go by Id.
Imports System.Collections.Generic
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.Library
<Serializable()> _
<DMPTableClass("WFFramework", "WFMEN_MENU")> _
Public Class Menu
    Public Sub New()

    End Sub
  Private _Id As Int32
  <DMPIdProperty("MEN_N_ID", 0, False)> _
  Public Overridable Property Id() As Int32
    Get
      Return _Id
    End Get
    Set(ByVal value As Int32)
      _Id = value
    End Set
  End Property

  Private _Alias As [String]
  <DMPProperty("MEN_C_ALIAS", 50, Nothing, False, False)> _
  Public Overridable Property MenuAlias() As [String]
    Get
      ' Both getter and setter go through ReturnValue, so a read value has passed through it
      ' twice; Editors, Readers and Languages work the same way.
      Return _Alias.ReturnValue
    End Get
    Set(ByVal value As [String])
      _Alias = value.ReturnValue
    End Set
  End Property

  Private _Editors As [String]
  <DMPProperty("MEN_C_EDITORS", 100, Nothing, False, False)> _
  Public Overridable Property Editors() As [String]
    Get
      Return _Editors.ReturnValue
    End Get
    Set(ByVal value As [String])
      _Editors = value.ReturnValue
    End Set
  End Property

  Private _Readers As [String]
  <DMPProperty("MEN_C_READERS", 200, Nothing, False, False)> _
  Public Overridable Property Readers() As [String]
    Get
      Return _Readers.ReturnValue
    End Get
    Set(ByVal value As [String])
      _Readers = value.ReturnValue
    End Set
  End Property

  Private _Languages As [String]
  <DMPProperty("MEN_C_LANGUAGES", 50, Nothing, False, False)> _
  Public Overridable Property Languages() As [String]
    Get
      Return _Languages.ReturnValue
    End Get
    Set(ByVal value As [String])
      _Languages = value.ReturnValue
    End Set
  End Property

  Private _SystemMenu As Boolean
  <DMPProperty("MEN_N_SYSTEMMENU", 0, Nothing, False, False)> _
  Public Overridable Property SystemMenu As Boolean
    Get
      Return _SystemMenu
    End Get
    Set(ByVal value As Boolean)
      _SystemMenu = value
    End Set
  End Property

  Private _Owner As Int32
  <DMPProperty("MEN_N_OWNER", 0, Nothing, False, False)> _
  Public Overridable Property Owner() As Int32
    Get
      Return _Owner
    End Get
    Set(ByVal value As Int32)
      _Owner = value
    End Set
  End Property

  ''' <summary>
  ''' Stays Nothing until the mapper or a caller assigns a list; the getter hands out the stored
  ''' list itself, so edits to it change this menu's list.
  ''' </summary>
  Private _Items As IList(Of MenuItem)
  <DMPOneToMany(GetType(MenuItem), "MEI_N_MEN_N_ID", DMPCascade.None, True, True)> _
  Public Overridable Property Items() As IList(Of MenuItem)
    Get
      Return _Items
    End Get
    Set(ByVal value As IList(Of MenuItem))
      _Items = value
    End Set
  End Property

  Public Overrides Function Equals(ByVal obj As Object) As Boolean

    ' Compares only Id: a Menu with Id 3 equals any other Menu with Id 3, whatever its alias or
    ' items.
    If Me.Id = CType(obj, Menu).Id Then
      Return True
    Else
      Return False
    End If

  End Function
  Public Overrides Function GetHashCode() As Integer
    Return Me.Id

  End Function

End Class
