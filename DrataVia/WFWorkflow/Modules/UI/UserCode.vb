' Plugs user-written code into the workflow engine as a non-interactive module, run either during
' routing or as a due execution. The blind path loads the activity's configuration by id and hands
' it, with the execution parameters, to the domain executor. It returns that result, or AbortRoute
' on any failure. The due path is split in two: PrepareExec turns the configuration into a string,
' and the later ExecMethod rebuilds the configuration from that string alone, so the item and user
' ids it receives play no part. Import, deletion and documentation members do nothing or return
' fixed values.
Imports DrataVia.WFWorkflow.Modules.Domain
Imports DrataVia.WFWorkflow.Modules.Objects
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.Objects
Imports DrataVia.Library.Objects
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Services.UI
Imports DrataVia.WFWorkflow.Modules.UI
Imports DrataVia.Globalization
Imports DrataVia.WFWorkflow.Services.Processo
Imports Newtonsoft.Json
Imports DrataVia.Monitoring

Namespace WFWorkflow.Modules.UI
Public Class UserCode : Inherits LorvavexComponentFactory
    Implements IWFLModule, IWFLBlindExec, IWFLDocumentation, IWFLDueExec

#Region "Implementação de propriedades e métodos de interface"

    ''' <summary>
    ''' Declared for the interface, but nothing in this class raises it.
    ''' </summary>
    Public Event ReturnItem(ByVal RetornoAtividadeId As RetornoAtividade, configCodes As List(Of Integer)) Implements IWFLModule.ReturnItem

    ''' <summary>
    ''' Informa se o módulo tem interface
    ''' </summary>
    Public ReadOnly Property IsInteractive() As Boolean Implements IWFLModule.IsInteractive
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Identificador único do componente.
    ''' </summary>
    Public ReadOnly Property ModuleGuid() As String Implements IWFLModule.ModuleGuid
        Get
            Return "9E900659-89D6-4134-9C0A-2DBB53166824"
        End Get
    End Property
#End Region


#Region "Métodos de implementação de IWFLModule"

    ''' <summary>
    ''' Cria o módulo sem passar configuração
    ''' </summary>
    ''' <param name="processoId">processo pai</param>
    ''' <remarks>não é bem um importar, mas serve</remarks>
    Public Sub GravaConfig(ByVal importIdentifier As String, ByVal processoId As Integer, ByVal atividadeId As Integer, ByVal configuracao As String, ByVal updateValue As Boolean) Implements IWFLModule.GravaConfig


    End Sub

    Public Sub Initialize(ByVal Item As ItemParametro, ByVal ParamId As Integer) Implements IWFLModule.Initialize

    End Sub

    Public Function RecuperaConfig(ByVal atividadeId As Integer) As String Implements IWFLModule.RecuperaConfig

        ' Returns a name built from the activity id, not stored settings, so activity 7 gives
        ' "USERCODE_7".
        Return $"USERCODE_{atividadeId}"
    End Function

    Public Function RelatedItems(atividadeId As Integer) As IEnumerable(Of RelatedItemsInfo) Implements IWFLModule.RelatedItems

        Return Nothing

    End Function

    ''' <summary>
    ''' Reports success without deleting anything.
    ''' </summary>
    Public Function DeleteItem(AtividadeId As Integer) As Boolean Implements IWFLModule.DeleteItem
        Return True
    End Function

    Public Function BlindExecute(AtividadeId As Integer) As Boolean Implements IWFLBlindExec.BlindExecute
        Return True
    End Function

    Public Function GetDescription(itemId As Integer) As String Implements IWFLDocumentation.GetDescription
        Return String.Empty
    End Function

    Public Function GetComments(itemId As Integer) As String Implements IWFLDocumentation.GetComments
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns Nothing, not an empty list.
    ''' </summary>
    Public Function GetExternalDependencies(itemId As Integer) As List(Of String) Implements IWFLDocumentation.GetExternalDependencies
        Return Nothing
    End Function

    Public Function GetInternalDependencies(itemId As Integer) As List(Of String) Implements IWFLDocumentation.GetInternalDependencies
        Return Nothing
    End Function

#End Region

#Region "ExecMethod(ExecParams)"

    'This method supposes the module belong's to an activity that does not generate any form, as it does not return 'aguarde'
    'It only supports 'finalizar', 'prosseguir e abortar'
    Public Function ExecMethod(ByRef ExecParams As ExecParametros) As RetornoAtividade Implements IWFLBlindExec.ExecMethod

        ' Declared outside the Try so the catch can log it. It stays Nothing when ReadConfig
        ' itself fails.
        Dim config As Objects.UserCodeConfig = Nothing
        Try

            config = Domain.UserCode.ReadConfig(ExecParams.ItemInfo.AtividadeId)
            Return Domain.UserCode.Execute(New Domain.UserCode.UserCodeExecutionContext(config, ExecParams))

        Catch ex As Exception

            ' The anonymous object gives JSON with properties named config and ExecParams.
            Dim execParamsJson As String = JsonConvert.SerializeObject(New With {config, ExecParams})

            Dim ae = New ApplicationException("User code module execution error for: " & execParamsJson, ex)
            ' Every failure is reported under this one event code with the full exception text.
            ' Nothing is rethrown, so control falls through to the AbortRoute return.
            Monitoring.Events.Raise(EventTypes.Exception, "UserCode.ExecMethod(ExecParams)", ex.ToString, EventCodes.ExecutionComponentNotFound, Nothing)

        End Try

        ' Reached only after a failure, because the Try returns on success.
        Return RetornoAtividade.AbortRoute

    End Function

#End Region

#Region "IWFLDueExec"

    Public Function PrepareExec(ByRef itemParams As ItemParametro) As String Implements IWFLDueExec.PrepareExec
        Dim config As Objects.UserCodeConfig = Domain.UserCode.ReadConfig(itemParams.AtividadeId)
        ' A missing configuration throws here, before any string is produced for the later run.
        If config Is Nothing Then
            Throw New ApplicationException($"UserCode configuration not found for AtividadeId {itemParams.AtividadeId}")
        End If
        ' The due ExecMethod rebuilds the configuration from this string with ParsePreparedConfig,
        ' so the two must agree on its format.
        Return Domain.UserCode.PrepareConfig(config, itemParams)
    End Function

    ''' <summary>
    ''' Only executeParams is read. The activity, step, item and user ids are not used.
    ''' </summary>
    Public Sub ExecMethod(atividadeId As Integer, etapaItemId As Integer, itemProcessoId As Integer, userId As Integer, executeParams As String) Implements IWFLDueExec.ExecMethod

        Dim config As Objects.UserCodeConfig = Nothing
        Try

            config = Domain.UserCode.ParsePreparedConfig(executeParams)
            ' This context is built from the configuration alone, without the item's execution
            ' parameters.
            Domain.UserCode.Execute(New Domain.UserCode.DueExecUserCodeExecutionContext(config))

        Catch ex As Exception

            Dim configJson As String = JsonConvert.SerializeObject(New With {config})

            Dim ae = New ApplicationException("User code module execution error for: " & configJson, ex)
            Monitoring.Events.Raise(EventTypes.Exception, "[IWFLDueExec] UserCode.ExecMethod(ExecParams)", ex.ToString, EventCodes.ExecutionComponentNotFound, Nothing)
            ' Unlike the blind ExecMethod, failures here are rethrown, with the configuration as
            ' JSON in the message and the original exception as the inner one.
            Throw ae

        End Try

    End Sub

#End Region

End Class
End Namespace
