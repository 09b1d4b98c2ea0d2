' Holds one translated menu text: a message for a language and a name key. Every string property
' goes through ReturnValue when set and when read. Equality and hashing go by Id.
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.Library
<Serializable()> _
<DMPTableClass("WFFramework", "WFMET_MENUTRANSLATION")> _
Public Class MenuTranslation
    Public Sub New()

    End Sub
  Private _Id As Int32
  <DMPIdProperty("MET_N_ID", 0, False)> _
  Public Overridable Property Id() As Int32
    Get
      Return _Id
    End Get
    Set(ByVal value As Int32)
      _Id = value
    End Set
  End Property

  Private _Language As [String]
  ''' <summary>
  ''' This width of 5, and the width of 50 on NameKey, match MenuItem.Language and MenuItem.NameKey.
  ''' </summary>
  <DMPProperty("MET_C_LANGUAGE", 5, Nothing, False, False)> _
  Public Overridable Property Language() As [String]
    Get
      Return _Language.ReturnValue
    End Get
    Set(ByVal value As [String])
      _Language = value.ReturnValue
    End Set
  End Property

  Private _Namekey As [String]
  <DMPProperty("MET_C_NAMEKEY", 50, Nothing, False, False)> _
  Public Overridable Property NameKey() As [String]
    Get
      Return _Namekey.ReturnValue
    End Get
    Set(ByVal value As [String])
      _Namekey = value.ReturnValue
    End Set
  End Property

  Private _Message As [String]
  <DMPProperty("MET_C_MESSAGE", 300, Nothing, False, False)> _
  Public Overridable Property Message() As [String]
    Get
      Return _Message.ReturnValue
    End Get
    Set(ByVal value As [String])
      _Message = value.ReturnValue
    End Set
  End Property

  ''' <summary>
  ''' Only Id counts: two translations with Id 4 are equal even if their languages differ.
  ''' </summary>
  Public Overrides Function Equals(ByVal obj As Object) As Boolean

    If Me.Id = CType(obj, MenuTranslation).Id Then
      Return True
    Else
      Return False
    End If

  End Function
  Public Overrides Function GetHashCode() As Integer
    Return Me.Id

  End Function

End Class
