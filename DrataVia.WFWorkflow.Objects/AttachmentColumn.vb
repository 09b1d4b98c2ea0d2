' Abstract base for pluggable attachment-list columns. InheritedExport makes each subclass a MEF
' export that supplies a title, a key, the attachment type it applies to and a cell control per
' attachment.
Imports System.ComponentModel.Composition
Imports DrataVia.WFWorkflow.Objects.Listagem
Imports System.Web.UI

<Serializable()> <InheritedExport()>
Public MustInherit Class AttachmentColumn
  Public MustOverride ReadOnly Property ColumnTitle As String
  Public MustOverride ReadOnly Property ColumnKey As String
  Public MustOverride ReadOnly Property AppliesTo As Constantes.TipoAnexo
  Public MustOverride Function GetCellContent(attachmentInfo As Anexo) As Control
  ''' <summary>
  ''' Returns Nothing unless a subclass overrides it to add page script.
  ''' </summary>
  Public Overridable Function PageScript() As String
    Return Nothing
  End Function
End Class
