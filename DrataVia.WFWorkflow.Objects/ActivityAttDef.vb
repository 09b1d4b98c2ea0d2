''' <summary>
''' Plain data holder that implements the attachment-definition interface; each property just stores
''' the value the interface exposes, and the empty constructor leaves every member at its default
''' (0, Nothing or False) until a caller assigns it.
''' </summary>
Public Class ActivityAttDef
    Implements Objects.Abstractions.IActivityAttachmentDef

    Public Property Id As Integer Implements Abstractions.IActivityAttachmentDef.Id
    Public Property Identifier As String Implements Abstractions.IActivityAttachmentDef.Identifier
    Public Property FlowId As Integer Implements Abstractions.IActivityAttachmentDef.FlowId
    Public Property Title As String Implements Abstractions.IActivityAttachmentDef.Title
    Public Property [Alias] As String Implements Abstractions.IActivityAttachmentDef.Alias
    Public Property IsExternalFile As Boolean Implements Abstractions.IActivityAttachmentDef.IsExternalFile
    Public Property Properties As IEnumerable(Of Schema.SchemaProperty) Implements Abstractions.IActivityAttachmentDef.Properties

    Sub New()
    End Sub


End Class
