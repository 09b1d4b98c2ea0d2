Imports DrataVia.WFWorkflow.Objects.Abstractions
Imports DrataVia.WFWorkflow.Objects.Interfaces

Namespace Engine
    ''' <summary>
    ''' Contexto entregue a um módulo de workflow (BaseWorkflowModule) que a execução chama
    ''' diretamente: a solicitação, o fluxo, o subprocesso, a etapa em execução, a atividade e o
    ''' usuário que executa.
    ''' </summary>
    Public Class ModuleExecutionContext
        Implements IExecutionContext

        Public Sub New(itemProcesso As IWItemProcesso, subProcesso As IWSubprocess, etapaItem As IStepExecution, atividade As IActivity, usuario As DrataVia.Objects.Interfaces.IUserInfo)
            Me.RequestFlow = itemProcesso
            Me.RequestSequence = subProcesso
            Me.StepExecution = etapaItem
            Me.Activity = atividade
            Me.User = usuario
        End Sub

        Public ReadOnly Property Request As IWItemWorkflow Implements IExecutionContext.Request
            Get
                Return If(RequestFlow Is Nothing, Nothing, RequestFlow.Item)
            End Get
        End Property

        Public ReadOnly Property RequestFlow As IWItemProcesso Implements IExecutionContext.RequestFlow

        Public ReadOnly Property RequestSequence As IWSubprocess Implements IExecutionContext.RequestSequence

        ''' <summary>
        ''' 0 outside a subprocess.
        ''' </summary>
        Public ReadOnly Property RequestSequenceId As Integer Implements IExecutionContext.RequestSequenceId
            Get
                Return If(RequestSequence Is Nothing, 0, RequestSequence.Id)
            End Get
        End Property

        Public ReadOnly Property StepExecution As IStepExecution Implements IExecutionContext.StepExecution

        Public ReadOnly Property Activity As IActivity Implements IExecutionContext.Activity

        Public ReadOnly Property User As DrataVia.Objects.Interfaces.IUserInfo Implements IExecutionContext.User

    End Class
End Namespace
