' Groups the SLA values for a step, or for the process when IsProcessSLA is set; SLAValues stays
' Nothing until assigned.
Imports System.Collections.Generic
Imports DrataVia.WFWorkflow.Objects.Constantes
Namespace Execucao
<Serializable>
Public Class SLAExecInfo
    Public EtapaId As Integer
    Public IsProcessSLA As Boolean
    Public Property SLAValues As IList(Of SLAValueDefinition)
    Public Structure SLAValueDefinition
        Public SLAId As Integer
        Public SLAValue As String
        Public SLAType As TipoPrazo
    End Structure
End Class
End Namespace
