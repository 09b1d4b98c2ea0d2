' Front end for work-area listings. List and ListGroupValues pass straight through to the WorkArea
' listing. Count picks a counting routine from the list type, the GroupItems flag and whether
' maker filters are present.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.AreadeTrabalho
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Listagem

Namespace AreadeTrabalho
 Public Module Listagem
  Public Function List(listParams As ListParameters) As IEnumerable(Of Item)
   Return WFWorkflow.Domain.Listagens.WorkArea.List(listParams)
  End Function

  Public Function ListGroupValues(listParams As ListParameters, groupByProcess As Boolean, groupByProcessSLA As Boolean, groupByStepSLA As Boolean) As IEnumerable(Of ItemAgrupador)
   Return WFWorkflow.Domain.Listagens.WorkArea.ListGroupValues(listParams, groupByProcess, groupByProcessSLA, groupByStepSLA)
  End Function

  Public Function Count(listParams As ListParameters) As Integer
   ' Returns 0 without querying only when both MaximumRows and TamanhodaPagina are below 1; for
   ' example, 0 and 0 give 0, while 0 and 20 go on to count.
   If (listParams.MaximumRows < 1 And listParams.TamanhodaPagina < 1) Then
    Return 0
   Else

    Select Case listParams.ListType
     Case ListType.INBOX
      ' For the inbox, GroupItems plays no part; only maker filters send the count to WorkArea.
      If Listagens.WorkArea.HasMakerFilters(listParams) Then
       Return Listagens.WorkArea.Count(listParams)
      Else
       Return CaixadeEntrada.Count(listParams)
      End If
     Case ListType.MYITEMS
      ' Grouping or maker filters both require the WorkArea count; otherwise the list-specific
      ' counter is used.
      If listParams.GroupItems OrElse Listagens.WorkArea.HasMakerFilters(listParams) Then
       Return Listagens.WorkArea.Count(listParams)
      Else
       Return MeusProcessos.Count(listParams)
      End If
     Case ListType.OBSERVERS
      If listParams.GroupItems OrElse Listagens.WorkArea.HasMakerFilters(listParams) Then
       Return Listagens.WorkArea.Count(listParams)
      Else
       Return Observadores.Count(listParams)
      End If
     ' Unrecognized list types count as zero.
     Case Else
      Return 0
    End Select
   End If
  End Function

 End Module
End Namespace
