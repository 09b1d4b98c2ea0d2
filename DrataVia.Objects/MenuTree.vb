' Extends MenuItem with an unmapped list of child nodes.
Imports System.Collections.Generic
Imports DrataVia.DataMapper.DMPAttributes

<Serializable()> _
Public Class MenuTree
    Inherits MenuItem
    Public Sub New()

    End Sub
  Private _Children As List(Of MenuTree)

  Public Property Children() As List(Of MenuTree)
    Get
      ' This empty list is not stored, so items added to it are lost; assign Children first.
      If _Children Is Nothing Then
        Return New List(Of MenuTree)
      End If
      Return _Children
    End Get
    Set(ByVal value As List(Of MenuTree))
      _Children = value
    End Set
  End Property
End Class
