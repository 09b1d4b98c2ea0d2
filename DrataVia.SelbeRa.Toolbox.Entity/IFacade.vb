''' <summary>
''' Exposes key-based save, get and delete, plus cloning, over value objects.
''' </summary>
Public Interface IFacade
  Function Save(ByVal Item As IValueObject) As IValueObject
  Function GetByPK(ByVal Item As IValueObject) As IValueObject
  Function DeleteByPK(ByVal Item As IValueObject) As Boolean
  Function CloneValueObject() As IValueObject
End Interface
