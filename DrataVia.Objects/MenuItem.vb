' Holds one menu entry: display name and name key, link URL and target, hierarchy text, image,
' icon, status bar text, CSS class, language, readers, local-only and system flags, and the Menu
' it belongs to. Unlike Menu and MenuTranslation, its string properties store and return values
' exactly as assigned, with no ReturnValue or length calls. MenuTree inherits it to add child
' nodes. Equality and hashing go by Id.
Imports DrataVia.DataMapper.DMPAttributes
<Serializable()> _
<DMPTableClass("WFFramework", "WFMEI_MENUITEM")> _
Public Class MenuItem
    Public Sub New()

    End Sub
  Private _Id As Int32
  ''' <summary>
  ''' Properties here carry no access modifier, which in Visual Basic makes them Public, as visible
  ''' as the explicitly Public ones on Menu.
  ''' </summary>
  <DMPIdProperty("MEI_N_ID", 0, False)> _
  Overridable Property Id() As Int32
    Get
      Return _Id
    End Get
    Set(ByVal value As Int32)
      _Id = value
    End Set
  End Property

  Private _Readers As [String]
  <DMPProperty("MEI_C_READERS", 200, Nothing, False, False)> _
  Overridable Property Readers() As [String]
    Get
      Return _Readers
    End Get
    Set(ByVal value As [String])
      _Readers = value
    End Set
  End Property

  Private _Name As [String]
  <DMPProperty("MEI_C_NAME", 100, Nothing, False, False)> _
  Overridable Property Name() As [String]
    Get
      Return _Name
    End Get
    Set(ByVal value As [String])
      _Name = value
    End Set
  End Property

  Private _Url As [String]
  <DMPProperty("MEI_C_URL", 1000, Nothing, False, False)> _
  Overridable Property Url() As [String]
    Get
      Return _Url
    End Get
    Set(ByVal value As [String])
      _Url = value
    End Set
  End Property

  Private _Target As [String]
  <DMPProperty("MEI_C_TARGET", 20, Nothing, False, False)> _
  Overridable Property Target() As [String]
    Get
      Return _Target
    End Get
    Set(ByVal value As [String])
      _Target = value
    End Set
  End Property

  Private _Hierarchy As [String]
  <DMPProperty("MEI_C_HIERARCHY", 45, Nothing, False, False)> _
  Overridable Property Hierarchy() As [String]
    Get
      Return _Hierarchy
    End Get
    Set(ByVal value As [String])
      _Hierarchy = value
    End Set
  End Property

  Private _LocalOnly As Boolean
  <DMPProperty("MEI_N_LOCALONLY", 0, Nothing, False, False)> _
  Overridable Property LocalOnly() As Boolean
    Get
      Return _LocalOnly
    End Get
    Set(ByVal value As Boolean)
      _LocalOnly = value
    End Set
  End Property

  Private _SystemMenu As Boolean
  <DMPProperty("MEI_N_SYSTEMMENU", 0, Nothing, False, False)> _
  Overridable Property SystemMenu() As Boolean
    Get
      Return _SystemMenu
    End Get
    Set(ByVal value As Boolean)
      _SystemMenu = value
    End Set
  End Property


  Private _Image As [String]
  <DMPProperty("MEI_C_IMAGE", 100, Nothing, False, False)> _
  Overridable Property Image() As [String]
    Get
      Return _Image
    End Get
    Set(ByVal value As [String])
      _Image = value
    End Set
  End Property

  Private _Icon As [String]
  <DMPProperty("MEI_C_ICON", 1000, Nothing, False, False)> _
  Overridable Property Icon() As [String]
    Get
      Return _Icon
    End Get
    Set(ByVal value As [String])
      _Icon = value
    End Set
  End Property

  Private _Statusbar As [String]
  <DMPProperty("MEI_C_STATUSBAR", 150, Nothing, False, False)> _
  Overridable Property Statusbar() As [String]
    Get
      Return _Statusbar
    End Get
    Set(ByVal value As [String])
      _Statusbar = value
    End Set
  End Property

  Private _Language As [String]
  ''' <summary>
  ''' Language and NameKey have the same widths, 5 and 50, as MenuTranslation.Language and
  ''' MenuTranslation.NameKey.
  ''' </summary>
  <DMPProperty("MEI_C_LANGUAGE", 5, Nothing, False, False)> _
  Overridable Property Language() As [String]
    Get
      Return _Language
    End Get
    Set(ByVal value As [String])
      _Language = value
    End Set
  End Property

  Private _NameKey As [String]
  <DMPProperty("MEI_C_NAMEKEY", 50, Nothing, False, False)> _
  Overridable Property NameKey() As [String]
    Get
      Return _NameKey
    End Get
    Set(ByVal value As [String])
      _NameKey = value
    End Set
  End Property

  Private _CSSClass As [String]
  <DMPProperty("MEI_C_CSSCLASS", 30, Nothing, False, False)> _
  Overridable Property CSSClass() As [String]
    Get
      Return _CSSClass
    End Get
    Set(ByVal value As [String])
      _CSSClass = value
    End Set
  End Property

  Private _ParentMenu As Menu
  ''' <summary>
  ''' Names the same column as Menu.Items, MEI_N_MEN_N_ID, so this is the other end of that
  ''' one-to-many link; the setter stores only the reference and does not add this item to the
  ''' menu's Items list.
  ''' </summary>
  <DMPManyToOne(GetType(Menu), "MEI_N_MEN_N_ID", DMPCascade.None, True, False)> _
  Overridable Property ParentMenu() As Menu
    Get
      Return _ParentMenu
    End Get
    Set(ByVal value As Menu)
      _ParentMenu = value
    End Set
  End Property

  ''' <summary>
  ''' Only Ids are compared, and because MenuTree inherits this method, a MenuTree and a MenuItem
  ''' with the same Id, say 12, compare equal.
  ''' </summary>
  Public Overrides Function Equals(ByVal obj As Object) As Boolean

    If Me.Id = CType(obj, MenuItem).Id Then
      Return True
    Else
      Return False
    End If

  End Function
  ''' <summary>
  ''' Returns the Id, so it agrees with Equals: every item with Id 12 hashes to 12.
  ''' </summary>
  Public Overrides Function GetHashCode() As Integer
    Return Me.Id

  End Function

End Class
