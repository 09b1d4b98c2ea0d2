' Holds one form's import outcome in three plain read-write properties over private fields, with
' no checks on the values set, and the Serializable attribute lets runtime serializers copy its
' fields.
Namespace DEVOPS
   ''' <summary>
   ''' Outcome of importing one form: its id, whether the import succeeded, and a message.
   ''' </summary>
   <Serializable>
   Public Class ImportResult
      Private _FormId As Integer
      ''' <summary>
      ''' Defaults to False, so a result whose flag is never set reads as a failed import.
      ''' </summary>
      Private _IsSuccessImport As Boolean
      ''' <summary>
      ''' Stays Nothing until assigned.
      ''' </summary>
      Private _Message As String

      Public Property FormId As Integer
         Get
            Return _FormId
         End Get
         Set(value As Integer)
            _FormId = value
         End Set
      End Property

      Public Property IsSuccessImport As Boolean
         Get
            Return _IsSuccessImport
         End Get
         Set(value As Boolean)
            _IsSuccessImport = value
         End Set
      End Property

      Public Property Message As String
         Get
            Return _Message
         End Get
         Set(value As String)
            _Message = value
         End Set
      End Property
   End Class
End Namespace
