' Pairs a lookup key with the command text stored under it.
Namespace Attribute
  Public Interface ICommandText
    ReadOnly Property Key As String
    ReadOnly Property CommandText As String
  End Interface
End Namespace
