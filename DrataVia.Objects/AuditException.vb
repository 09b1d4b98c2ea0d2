Imports DrataVia.DataMapper.DMPAttributes
<Serializable()> _
<DMPTableClass("WFFramework", "WFADX_AUDITEXCEPTION")> _
Public Class AuditException
  Public Sub New()

  End Sub
  Private _Id As Int32
  <DMPIdProperty("ADX_N_ID", 0, False)> _
  Public Overridable Property Id() As Int32
    Get
      Return _Id
    End Get
    Set(ByVal value As Int32)
      _Id = value
    End Set
  End Property
  Private _EventCategory As String
  <DMPProperty("ADX_C_CATEGORY", 100, Nothing, False, False)> _
  Public Overridable Property EventCategory() As String
    Get
      Return _EventCategory
    End Get
    Set(ByVal value As String)
      _EventCategory = value
    End Set
  End Property
  ''' <summary>
  ''' Two instances with the same Id, say 5, are equal whatever their categories hold.
  ''' </summary>
  Public Overrides Function Equals(ByVal obj As Object) As Boolean

    If Me.Id = CType(obj, AuditException).Id Then
      Return True
    Else
      Return False
    End If

  End Function
  Public Overrides Function GetHashCode() As Integer
    Return Me.Id

  End Function
End Class
