' Abstract base exported through MEF's InheritedExport, so subclasses are discovered and supply an
' identifier and an Anexo viewer URL.
Imports System.ComponentModel.Composition
Imports DrataVia.WFWorkflow.Objects.Listagem

<Serializable()>
<InheritedExport()>
Public MustInherit Class ModuleAttachmentViewer
    Public MustOverride ReadOnly Property Identifier As String
    Public MustOverride ReadOnly Property GetViewerURL(attInfo As Anexo, isHistoryMode As Boolean) As String
End Class
