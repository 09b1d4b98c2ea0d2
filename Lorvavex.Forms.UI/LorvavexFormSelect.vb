' A non-interactive workflow module that completes its activity at once. ExecMethod returns
' Concluido without reading ExecParams, and BlindExecute returns True. Both message controls it
' advertises point to LorvavexFormsMsg.ascx. Its only work on stored data is DeleteItem, which
' removes form-workflow settings listed for the given activity id.
Imports Lorvavex.Forms.Interfaces
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.Monitoring.Events
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects

Public Class LorvavexFormSelect
    Inherits System.Web.UI.UserControl
    Implements IWFLModule, IWFLBlindExec, IWMessage

    Public ReadOnly Property IsInteractive As Boolean Implements IWFLModule.IsInteractive
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property ModuleGuid() As String Implements IWFLModule.ModuleGuid
        Get
            Return "0FA6FCD3-77F2-4F92-BF7C-D4748D429C24"
        End Get
    End Property

    Public ReadOnly Property MessageConfigurationControl As String Implements IWMessage.MessageConfigurationControl
        Get
            Return "LorvavexFormsMsg.ascx"
        End Get
    End Property
    ''' <summary>
    ''' Configuration and presentation of messages share one control.
    ''' </summary>
    Public ReadOnly Property MessagePresentationControl As String Implements IWMessage.MessagePresentationControl
        Get
            Return "LorvavexFormsMsg.ascx"
        End Get
    End Property

    Public Event ReturnItem As IWFLModule.ReturnItemEventHandler Implements IWFLModule.ReturnItem

    ''' <summary>
    ''' Stores nothing, and RecuperaConfig returns an empty string, so no configuration flows
    ''' through these hooks.
    ''' </summary>
    Public Sub GravaConfig(importIdentifier As String, processoId As Integer, atividadeId As Integer, configuracao As String, updateValue As Boolean) Implements IWFLModule.GravaConfig

    End Sub

    Public Function RecuperaConfig(atividadeId As Integer) As String Implements IWFLModule.RecuperaConfig
        Return String.Empty
    End Function

    Public Function RelatedItems(atividadeId As Integer) As IEnumerable(Of RelatedItemsInfo) Implements IWFLModule.RelatedItems
        Return Nothing
    End Function

    Public Function DeleteItem(AtividadeId As Integer) As Boolean Implements IWFLModule.DeleteItem
        ' If List returns Nothing, ?.Any yields Nothing, which the If treats as False, so nothing
        ' is deleted; otherwise only the first returned entry is passed to Delete.
        Dim lstWorkflows = Management.FormWorkflow.List(AtividadeId)

        If lstWorkflows?.Any Then
            'Deleta somente as parametrizações para o atividadeId indicado
            Management.FormWorkflow.Delete(lstWorkflows.First)
        End If

        ' Reports success whether or not anything was found to delete.
        Return True
    End Function

    Public Function BlindExecute(AtividadeId As Integer) As Boolean Implements IWFLBlindExec.BlindExecute
        Return True
    End Function

    Public Sub Initialize(Item As ItemParametro, ParamId As Integer) Implements IWFLModule.Initialize
        Return
    End Sub

    ''' <summary>
    ''' Mirrors LorvavexFormJSON: any exception is logged through Raise and mapped to LockError.
    ''' </summary>
    Public Function ExecMethod(ByRef ExecParams As ExecParametros) As RetornoAtividade Implements IWFLBlindExec.ExecMethod
        Try
            Return RetornoAtividade.Concluido
        Catch ex As Exception
            Raise(DrataVia.Monitoring.EventTypes.Error, $"{NameOf(LorvavexFormSelect)} Exec", ex.ToString(), DrataVia.Monitoring.EventCodes.PortalBase_unexpected_exception_occurred, Nothing)
            Return RetornoAtividade.LockError
        End Try
    End Function

End Class
