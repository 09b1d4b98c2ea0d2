' Abstract base for pluggable columns that are exported through MEF by InheritedExport. Each
' column builds one cell control per listed workflow item from the ids and step start date that
' are passed in a ColumnParams.
Imports System.ComponentModel.Composition
Imports System.Web.UI
Imports DrataVia.WFWorkflow

<Serializable()> <InheritedExport()>
Public MustInherit Class MarkerColumn
  Public MustOverride ReadOnly Property ColumnTitle As String
  Public MustOverride ReadOnly Property ColumnKey As String
  Public MustOverride Function GetCellContent(itemCellParams As ColumnParams) As Control
  Public Overridable Function PageScript() As String
    Return Nothing
  End Function
  ''' <summary>
  ''' Carries a row's identifiers into GetCellContent. InicioEtapa is nullable because a step may
  ''' have no start date.
  ''' </summary>
  Class ColumnParams
    Public ItemWorkflowId As Integer
    Public EtapaItemId As Integer
    Public EtapaId As Integer
    Public ProcessoId As Integer
    Public InicioEtapa As Date?
  End Class
End Class
