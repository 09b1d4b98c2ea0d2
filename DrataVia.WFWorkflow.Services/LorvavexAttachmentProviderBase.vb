Imports System.ComponentModel.Composition
Imports DrataVia.WFWorkflow.Objects.ViewModels

''' <summary>
''' Basic class to interface attachment providers. Inheriting classes can be discovered and instantiated via MEF.
''' </summary>
<InheritedExport>
Public MustInherit Class LorvavexAttachmentProviderBase

    ''' <summary>
    ''' GetProvider matches this ignoring case. Providers with Enabled False are never returned.
    ''' </summary>
    Public MustOverride ReadOnly Property Identifier As String

    Public MustOverride ReadOnly Property Enabled As Boolean

    Public MustOverride Function CanAddAttachment(itemId As Integer, processId As Integer, attAlias As String) As Boolean

    Public MustOverride Function AddAttachment(itemId As Integer, processId As Integer, attAlias As String, content As IEnumerable(Of ParamDetail)) As Integer

End Class
