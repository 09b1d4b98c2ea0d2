Imports DrataVia.Library.ContextManagement
Imports DrataVia.WFWorkflow.Objects.Execucao

Namespace Context
    ''' <summary>
    ''' Contexto corrente dos provedores de contexto (ItemData, ItemInfo, StepInfo, ActivityExec). Os
    ''' valores ficam no contexto da requisição, ou da thread fora de uma requisição. Com parâmetros
    ''' de execução correntes os ids vêm deles; senão, dos ids dados a SetParams (0 quando nenhum).
    ''' </summary>
    Public Module ContextManager

        Private Const ExecParamsKey As String = "Lorvavex.Context.ExecParams"
        Private Const ParamsKey As String = "Lorvavex.Context.Params"

        ''' <summary>
        ''' Setting the execution parameters replaces the ids given to SetParams.
        ''' </summary>
        Public Property CurrentExecParams As ItemParametro
            Get
                Return TryCast(DrataVia.Library.ContextManagement.ContextManager.GetFromContext(ExecParamsKey), ItemParametro)
            End Get
            Set(value As ItemParametro)
                DrataVia.Library.ContextManagement.ContextManager.SaveToContext(ExecParamsKey, value)
                DrataVia.Library.ContextManagement.ContextManager.SaveToContext(ParamsKey, Nothing)
            End Set
        End Property

        ''' <summary>
        ''' Sets the current process, item, step item and subprocess without execution parameters,
        ''' as the rule editors do for a process alone (-1 for the others).
        ''' </summary>
        Public Sub SetParams(processId As Integer, itemWorkflowId As Integer, stepItemId As Integer, subProcessId As Integer)
            DrataVia.Library.ContextManagement.ContextManager.SaveToContext(ExecParamsKey, Nothing)
            DrataVia.Library.ContextManagement.ContextManager.SaveToContext(ParamsKey, New Integer() {processId, itemWorkflowId, stepItemId, subProcessId})
        End Sub

        Private Function GetParam(index As Integer) As Integer
            Dim ids = TryCast(DrataVia.Library.ContextManagement.ContextManager.GetFromContext(ParamsKey), Integer())
            Return If(ids Is Nothing, 0, ids(index))
        End Function

        Public ReadOnly Property CurrentProcessId As Integer
            Get
                Dim params = CurrentExecParams
                If params IsNot Nothing Then Return If(params.ItemProcesso?.ProcessoId, 0)
                Return GetParam(0)
            End Get
        End Property

        Public ReadOnly Property CurrentItemWorkflowId As Integer
            Get
                Dim params = CurrentExecParams
                If params IsNot Nothing Then Return If(params.ItemProcesso?.Item?.Id, 0)
                Return GetParam(1)
            End Get
        End Property

        Public ReadOnly Property CurrentStepItemId As Integer
            Get
                Dim params = CurrentExecParams
                If params IsNot Nothing Then Return If(params.EtapaItem?.Id, 0)
                Return GetParam(2)
            End Get
        End Property

        Public ReadOnly Property CurrentSubProcessId As Integer
            Get
                Dim params = CurrentExecParams
                If params IsNot Nothing Then Return params.SubProcessId
                Return GetParam(3)
            End Get
        End Property

        Public ReadOnly Property CurrentActivityId As Integer
            Get
                Dim params = CurrentExecParams
                Return If(params Is Nothing, 0, params.AtividadeId)
            End Get
        End Property

        ''' <summary>
        ''' The attachment fields of the process's activities (Tools.ContextManager) as context
        ''' variables: the field name, its "%%...%%" path and the module's icon.
        ''' </summary>
        Public Function ListProcessContextData(processId As Integer) As IEnumerable(Of ContextVariable)
            Dim items = Tools.ContextManager.GetDetailedValueList(processId)
            If items Is Nothing Then Return Nothing
            Return items.Select(Function(i) New ContextVariable With {
                                    .Category = i.ModuleName,
                                    .ContextIdentifier = i.ActivityId.ToString,
                                    .Description = i.ItemName,
                                    .Icon = i.ModuleImageURL,
                                    .Name = i.ItemName,
                                    .Path = i.ItemVariable}).ToArray
        End Function

        ''' <summary>
        ''' The text with each known context path (process data, item info, and the providers' own
        ''' variables) shown as "[name]"; empty when the text holds no known path.
        ''' </summary>
        Public Function GetContextValueDescription(processId As Integer, contextText As String) As String
            If String.IsNullOrWhiteSpace(contextText) Then Return String.Empty
            Dim variables As New List(Of ContextVariable)
            variables.AddRange(If(ListProcessContextData(processId), New ContextVariable() {}))
            variables.AddRange(ContextData.ListItemInfoValues())
            variables.AddRange(DrataVia.Library.ContextManagement.ContextManager.ListContextVariables())

            Dim result As String = contextText
            For Each variable In variables.Where(Function(v) Not String.IsNullOrWhiteSpace(v.Path)).OrderByDescending(Function(v) v.Path.Length)
                result = result.Replace(variable.Path, $"[{variable.Name}]")
            Next
            Return If(result = contextText, String.Empty, result)
        End Function

    End Module
End Namespace
