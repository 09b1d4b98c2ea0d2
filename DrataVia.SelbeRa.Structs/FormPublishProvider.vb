' Abstract hook: InheritedExport exports every subclass under this type for MEF, each overriding
' FormPublished to receive a confFormulario.
Option Strict On
Option Explicit On
Option Infer Off

Imports DrataVia.SelbeRa.Structs.ValueObjects
Imports System.ComponentModel.Composition

<Serializable()> _
<InheritedExport()> _
Public MustInherit Class FormPublishProvider

	Public MustOverride Sub FormPublished(ByVal formConfig As confFormulario)

End Class
