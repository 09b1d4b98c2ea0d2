' Abstract MEF-exported base; each subclass decides whether an identifier counts as sensible data.
Imports System.ComponentModel.Composition

<Serializable()>
<InheritedExport()>
Public MustInherit Class SensibleDataSource
    Public MustOverride Function IsSensibleData(ByVal identifier As String) As Boolean
End Class
