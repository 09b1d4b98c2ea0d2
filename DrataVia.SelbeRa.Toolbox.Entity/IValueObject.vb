''' <summary>
''' Records that are read and written by property name, report emptiness, and can be disposed and
''' cloned.
''' </summary>
Public Interface IValueObject
  Inherits System.IDisposable, ICloneable

  Sub Clear()
  Sub SetProperty(PropertyName As String, Value As Object)
  Function GetProperty(PropertyName As String) As Object
  Function IsEmpty() As Boolean

End Interface
