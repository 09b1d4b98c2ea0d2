' Abstract contract for step-item detach providers; InheritedExport makes every subclass
' discoverable through MEF.
Imports System.ComponentModel.Composition
Imports DrataVia.WFWorkflow.Objects

Namespace Extensions

    <InheritedExport()>
    Public MustInherit Class AutoDetachedStepItem
        Public MustOverride Property Identifier As String
        Public MustOverride Sub DetachedStepItem(stepItemInfo As EtapaItem)
    End Class

End Namespace
