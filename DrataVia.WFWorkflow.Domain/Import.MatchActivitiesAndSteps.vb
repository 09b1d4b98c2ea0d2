' Reconciles import operations with the activities and steps already stored for a process. For
' each imported activity or step operation, the first stored record accepted by OpExistsIn turns
' that operation into an Update carrying the record's Id in MappedId, and the record is consumed
' so it cannot match twice. Stored records left unmatched are appended as Insert operations with
' an Existing source. Steps first get a pass through UpdateStepIdentifier, which fills blank
' identifiers from matching Update operations before matching runs.
Imports DrataVia.Globalization
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects.Execucao.Export
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.Library
Partial Public Module Import

#Region " Update operations "


  Private Sub UpdateActivities(processId As Integer, ByRef operations As List(Of ImportExecution))

    Dim activities = GetList(Of Objects.Atividade)(Atividade.List(processId, "", "", Nothing))

    ' update activities
    Dim actOp = GetArray(operations.Where(Function(o) o.Type = ImportComponent.Activity).Select(Function(o) o))
    If actOp?.Any Then
      If activities?.Any Then
        For Each op In actOp
          Dim activity = activities.Where(Function(a) OpExistsIn(op, a)).FirstOrDefault
          If activity IsNot Nothing Then
            ' Each matched operation is removed and added back, so it ends up at the end of the
            ' list.
            operations.Remove(op)
            op.Operation = OperationType.Update
            op.MappedId = activity.Id
            operations.Add(op)

            ' Removing the matched activity keeps two operations from mapping to one record and
            ' leaves only unmatched activities for the insert pass.
            activities.Remove(activity)
          End If
        Next
      End If
    End If

    ' insert activities
    If activities?.Any Then
      ' This runs even when there were no activity operations, so in that case every stored
      ' activity becomes an Insert.
      For Each a In activities
        operations.Add(New ImportExecution With {.Id = a.Id,
                                              .Identifier = a.Identifier,
                                              .Name = a.Nome,
                                              .Operation = OperationType.Insert,
                                              .Source = SourceType.Existing,
                                              .Type = ImportComponent.Activity})
      Next
    End If

  End Sub

  Private Sub UpdateSteps(processId As Integer, ByRef operations As List(Of ImportExecution))

    Dim actOp = GetArray(operations.Where(Function(o) o.Type = ImportComponent.StepInfo).Select(Function(o) o))

    ' update identifiers for steps
    If actOp IsNot Nothing AndAlso actOp.Any() AndAlso String.IsNullOrWhiteSpace(actOp.First.Identifier) Then
      ' Only the first step operation's identifier is tested. When it is blank, identifiers are
      ' filled in and the step operations are read again so the matching below sees the new
      ' values.
      UpdateStepIdentifier(processId, operations)
      actOp = GetArray(operations.Where(Function(o) o.Type = ImportComponent.StepInfo).Select(Function(o) o))
    End If

    ' steps starts empty and is filled only when there are both step operations and stored steps.
    ' Unlike activities, no Insert entries are added when either is missing.
    Dim steps As Collections.Generic.List(Of Objects.EtapaProcesso) = New List(Of Objects.EtapaProcesso)
    Dim stepColl As IEnumerable(Of Objects.EtapaProcesso) = EtapaProcesso.List(processId, Nothing)

    ' update steps
    If actOp?.Any AndAlso stepColl?.Any Then
      steps = stepColl.ToList
      For Each op In actOp
        Dim step_ As Objects.EtapaProcesso = steps.Where(Function(a) OpExistsIn(op, a)).FirstOrDefault
        If step_ IsNot Nothing Then
          operations.Remove(op)
          op.Operation = OperationType.Update
          op.MappedId = step_.Id
          operations.Add(op)
          steps.Remove(step_)
        End If
      Next
    End If

    ' insert steps
    If steps?.Any Then
      For Each s In steps
        operations.Add(New ImportExecution With {.Id = s.Id,
                                              .Identifier = s.Identifier,
                                              .Name = s.Nome,
                                              .Operation = OperationType.Insert,
                                              .Source = SourceType.Existing,
                                              .Type = ImportComponent.StepInfo})
      Next
    End If

  End Sub

  ''' <summary>
  ''' Example: an operation with a blank Identifier that OpExistsIn matches to an Update operation
  ''' with Identifier S1 receives S1, but only if a stored step has Identifier S1. Otherwise it is
  ''' left unchanged.
  ''' </summary>
  Private Sub UpdateStepIdentifier(processId As Integer, ByRef operations As List(Of ImportExecution))

    Dim actOpStep = GetArray(operations.Where(Function(o) o.Type = ImportComponent.StepInfo).Select(Function(o) o))
    ' parallelOps holds step operations already marked Update, which supply the identifiers copied
    ' below. When there are none, nothing changes.
    Dim parallelOps = GetArray(operations.Where(Function(o) o.Type = ImportComponent.StepInfo And o.Operation = OperationType.Update).Select(Function(o) o))

    Dim steps As List(Of Objects.EtapaProcesso) = New List(Of Objects.EtapaProcesso)
    Dim stepColl As IEnumerable(Of Objects.EtapaProcesso) = EtapaProcesso.List(processId, Nothing)

    ' update identifiers for steps
    If parallelOps?.Any AndAlso actOpStep?.Any AndAlso stepColl?.Any Then
      steps = stepColl.ToList
      For Each op In actOpStep
        Dim pOp = parallelOps.Where(Function(p) OpExistsIn(p, op)).FirstOrDefault
        If pOp IsNot Nothing Then
          Dim step_ As Objects.EtapaProcesso = steps.Where(Function(a) a.Identifier = pOp.Identifier).FirstOrDefault
          If step_ IsNot Nothing Then
            operations.Remove(op)
            ' Here step_.Identifier equals pOp.Identifier, so this copies the Update operation's
            ' identifier only when it names a stored step.
            op.Identifier = step_.Identifier
            operations.Add(op)
          End If
        End If
      Next

    End If

  End Sub


#End Region

End Module
