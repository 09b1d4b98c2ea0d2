' Thin service facade over the domain work-area listing. List returns the item workflows,
' ListGroupValues returns the grouping values for the chosen process and SLA groupings, and Count
' returns the total. Each passes the same ListParameters straight to
' Domain.AreadeTrabalho.Listagem unchanged.
Imports System.Collections.Generic
Imports System.Linq
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.AreadeTrabalho

Namespace Listagens
    Public Module AreadeTrabalho
        ''' <summary>
        ''' Produces list of ItemWorkflows for current Area de Trabalho
        ''' </summary>
        Function List(ByVal listParams As ListParameters) As IEnumerable(Of Listagem.Item)
            Return Domain.AreadeTrabalho.Listagem.List(listParams)
        End Function

        Function ListGroupValues(ByVal listParams As ListParameters, groupByProcess As Boolean, groupByProcessSLA As Boolean, groupByStepSLA As Boolean) As IEnumerable(Of Listagem.ItemAgrupador)
            Return Domain.AreadeTrabalho.Listagem.ListGroupValues(listParams, groupByProcess, groupByProcessSLA, groupByStepSLA)
        End Function

        Function Count(ByVal listParams As ListParameters) As Integer
            Return Domain.AreadeTrabalho.Listagem.Count(listParams)
        End Function
    End Module
End Namespace
