' Defines the contract user code implements: Run receives an execution context and returns a
' RetornoAtividade.
Imports DrataVia.WFWorkflow.Objects.Constantes

Namespace Abstractions
    Public Interface IUserCode
        Function Run(context As UserCode.UserCodeExecutionContext) As RetornoAtividade
    End Interface
End Namespace
