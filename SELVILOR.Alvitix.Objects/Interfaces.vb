' Declares two contracts for working with DBBaseObject items through form field definitions. Both
' cover create, read, update, delete and list, building an item from a primary key and field
' values, producing XML for a loaded item, and reading or writing single properties by name.
' IAlvitixEngine adds field and definition retrieval and a loaded flag, while IAlvitixManagerForm
' adds MoveAttachments.
Imports System
Imports System.Collections
Imports System.Collections.Generic

Public Interface IAlvitixEngine
      Function ItemType() As Type
  Function GetObject() As DBBaseObject
  ''' <summary>
  ''' The field list comes before the values dictionary here. IAlvitixManagerForm takes them in the
  ''' reverse order.
  ''' </summary>
  Function GetObject(ByVal pkValue As Integer, _
                           ByVal fields As IEnumerable(Of FormField), ByVal values As Dictionary(Of String, Object)) As DBBaseObject

  Function GetInfo(ByVal itemId As Integer) As DBBaseObject


  Function Create(ByVal itemInfo As DBBaseObject) As Integer
  Sub Update(ByVal itemInfo As DBBaseObject)
  Sub Delete(ByVal itemId As Integer)


  Function List() As IEnumerable(Of DBBaseObject)


  Function GetFormFields() As IEnumerable(Of FormField)
  ''' <summary>
  ''' The fields are passed in, so a caller can give it the result of GetFormFields or any other
  ''' field sequence.
  ''' </summary>
  Function GetDefinition(ByVal formFields As IEnumerable(Of FormField)) As IEnumerable(Of Object)

  Function GetXMLData(ByVal loadedItem As DBBaseObject) As String

  ''' <summary>
  ''' itemInfo is ByRef, so an implementation may replace the caller's variable with a different
  ''' object rather than only set a property on it. The same holds for IAlvitixManagerForm.SetValue.
  ''' </summary>
  Sub SetValue(ByRef itemInfo As DBBaseObject, ByVal propertyName As String, ByVal value As Object)
  Function GetValue(ByVal itemInfo As DBBaseObject, ByVal propertyName As String) As Object

  ReadOnly Property IsLoaded() As Boolean
End Interface

Public Interface IAlvitixManagerForm
  Function ItemType() As Type
  Function GetObject() As DBBaseObject
  ''' <summary>
  ''' The values come before formFields, the opposite of IAlvitixEngine.GetObject.
  ''' </summary>
  Function GetObject(ByVal pkValue As Integer, _
                           ByVal values As Dictionary(Of String, Object), ByVal formFields As IEnumerable(Of FormField)) As DBBaseObject

  Function GetInfo(ByVal itemId As Integer) As DBBaseObject


  Function Create(ByVal itemInfo As DBBaseObject) As Integer
  Sub Update(ByVal itemInfo As DBBaseObject)
  Sub Delete(ByVal itemId As Integer)


  Function List() As IEnumerable(Of DBBaseObject)


  Function GetXMLData(ByVal loadedItem As DBBaseObject) As String

  Sub SetValue(ByRef itemInfo As DBBaseObject, ByVal propertyName As String, ByVal value As Object)
  Function GetValue(ByVal itemInfo As DBBaseObject, ByVal propertyName As String) As Object

  ''' <summary>
  ''' mover takes three strings and returns a string. The contract leaves to each implementation
  ''' when and how often it is called.
  ''' </summary>
  Sub MoveAttachments(ByVal itemInfo As DBBaseObject, mover As System.Func(Of String, String, String, String))

End Interface
