Imports System.ComponentModel.Composition

Namespace Providers
	<Serializable()>
	<InheritedExport> _
  Public MustInherit Class FormulaProvider
		' Unique provider identifier
		Public MustOverride ReadOnly Property Identifier As String
		'Title used on designer
		Public MustOverride ReadOnly Property Title As String
		''' <summary>
		''' Unlike DataSourceProvider, Enabled has no default here, so every formula provider must
		''' implement it.
		''' </summary>
		Public MustOverride ReadOnly Property Enabled As Boolean
		'Category which will group all related formulas
		Public MustOverride ReadOnly Property Category As String
		Public MustOverride ReadOnly Property Parameters As IEnumerable(Of Structs.FormulaParameter)

    Public MustOverride Function ExecuteFormula(params As Dictionary(Of String, Object)) As Object
	End Class
End Namespace
