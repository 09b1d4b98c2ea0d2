' Defines the import module's own exception type and a generic helper that copies an object by
' serializing it to a binary string and reading it back.
Imports System.Configuration
Imports System.ComponentModel.Composition
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Execucao.Export
Imports DrataVia.DataMapper
Imports DrataVia.Library

Partial Public Module Import

   Public Class FileXMLException
      Inherits Exception

      Public Sub New(ByVal message As String)
         MyBase.New(message)
      End Sub
   End Class

   Private Function CloneMetaObject(Of T)(baseObj As T) As T
      Dim serializedObject As String = Library.Objects.ConvertObjectToString(baseObj, SettingsSerializeAs.Binary)
      ' This reads back with the same Binary format used to write the string, so the two steps
      ' must stay in step.
      Return CType(Library.Objects.GetObjectFromString(GetType(T), SettingsSerializeAs.Binary, serializedObject), T)
   End Function

End Module
