Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes.Atividade
Imports DrataVia.WFWorkflow.Services

Imports DrataVia.Monitoring
Imports DrataVia.WFWorkflow.Objects.Interfaces

Public Class SelectForm
    Inherits System.Web.UI.UserControl
    Implements IWFLModule, IWFLBlindExec, IWMessage

    ''' <summary>
    ''' Module identifier for Formulary Action
    ''' </summary>
    Friend Const FormModuleGUID As String = "A3A3FE21-4268-4814-B2B1-AFEB23FC4B61"

#Region " WFLWDBExec Module Implementation "


#Region " IWFLModule Implementation "

    Public ReadOnly Property IsInteractive() As Boolean Implements IWFLModule.IsInteractive
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property ModuleGuid() As String Implements IWFLModule.ModuleGuid
        Get
            Return FormModuleGUID
        End Get
    End Property

    Public ReadOnly Property MessageConfigurationControl() As String Implements IWMessage.MessageConfigurationControl
        Get
            Return "SelbeRaMSG.ascx"
        End Get
    End Property

    Public ReadOnly Property MessagePresentationControl() As String Implements IWMessage.MessagePresentationControl
        Get
            Return "SelbeRaMSG.ascx"
        End Get
    End Property

    ''' <summary>
    ''' Declared to satisfy the interface; nothing in this class raises it.
    ''' </summary>
    Public Event ReturnItem As IWFLModule.ReturnItemEventHandler Implements IWFLModule.ReturnItem

#End Region

#Region " IWFLBlindExec Implementation "

    ''' <summary>
    ''' Stores nothing, which is why RecuperaConfig always returns "".
    ''' </summary>
    Sub GravaConfig(ByVal importIdentifier As String, ByVal processoId As Integer, ByVal atividadeId As Integer, ByVal configuracao As String, updateValue As Boolean) Implements IWFLModule.GravaConfig

    End Sub


    Function RecuperaConfig(ByVal atividadeId As Integer) As String Implements IWFLModule.RecuperaConfig
        Return ""

    End Function

    Function RelatedItems(ByVal atividadeId As Integer) As System.Collections.Generic.IEnumerable(Of RelatedItemsInfo) Implements IWFLModule.RelatedItems

        ' Returns Nothing rather than an empty sequence, so callers must check for Nothing before
        ' enumerating.
        Return Nothing


    End Function


#End Region

#Region " IWFLBlindExec Member Implementation "

    ''' <summary>
    ''' Reports success for any activity because the module keeps no per-activity data.
    ''' </summary>
    Public Function DeleteItem(ByVal AtividadeId As Integer) As Boolean Implements IWFLModule.DeleteItem

        Return True

    End Function

    Public Function BlindExecute(ByVal AtividadeId As Integer) As Boolean Implements IWFLBlindExec.BlindExecute

        Return True

    End Function
#End Region

#Region " IWFLExec Member Implementation "

    Public Sub Initialize(ByVal Item As Execucao.ItemParametro, ByVal ParamId As Integer) Implements IWFLModule.Initialize

    End Sub

    Public Function ExecMethod(ByRef ExecParams As Execucao.ExecParametros) As Constantes.RetornoAtividade Implements IWFLBlindExec.ExecMethod
        Try
            ' The Try body cannot throw, so ExecMethod returns ConcluidoSucesso on every call and
            ' the catch branch is never reached.
            Return Constantes.RetornoAtividade.ConcluidoSucesso
        Catch ex As Exception
            Monitoring.Events.Raise(EventTypes.MustBeCorrected, "FormExport Exec", ex.ToString)
            Return Constantes.RetornoAtividade.NaoConcluido
        End Try
    End Function

#End Region

#End Region
End Class
