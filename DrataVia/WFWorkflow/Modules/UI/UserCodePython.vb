' Runs Python code configured for a workflow activity and can save its result as an XML attachment
' to the item. There are two entry points: the ExecMethod that takes ExecParametros runs at once,
' while the deferred path goes through PrepareExec, which serializes the ItemParametro to JSON,
' and the string-based ExecMethod, which reads that JSON back. Both paths go through ExecItem,
' which reads the activity config, builds the parameters, runs the code and handles the result.
' Exceptions are caught and raised as monitoring error events instead of being rethrown.
Imports Newtonsoft.Json
Imports DrataVia.WFWorkflow.Modules.Objects
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Services.UI

Namespace WFWorkflow.Modules.UI
    Public Class UserCodePython
        Inherits LorvavexComponentFactory
        Implements IWFLModule, IWFLBlindExec, IWFLDocumentation, IWFLDueExec

#Region "IWFLModule"

        Public ReadOnly Property IsInteractive As Boolean Implements IWFLModule.IsInteractive
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property ModuleGuid As String Implements IWFLModule.ModuleGuid
            Get
                Return "9AED8EDD-742F-4058-ADF7-55EB68FA3905"
            End Get
        End Property

        Public Event ReturnItem As IWFLModule.ReturnItemEventHandler Implements IWFLModule.ReturnItem

        Public Sub GravaConfig(importIdentifier As String, processoId As Integer, atividadeId As Integer, configuracao As String, updateValue As Boolean) Implements IWFLModule.GravaConfig
        End Sub

        Public Sub Initialize(Item As ItemParametro, ParamId As Integer) Implements IWFLModule.Initialize
        End Sub

        ''' <summary>
        ''' recupera o identificador do componente da atividade
        ''' </summary>
        Public Function RecuperaConfig(atividadeId As Integer) As String Implements IWFLModule.RecuperaConfig
            ' For atividadeId 42 this returns "USERCODEPYTHON_42".
            Return String.Format("USERCODEPYTHON_{0}", atividadeId)
        End Function

        Public Function RelatedItems(atividadeId As Integer) As IEnumerable(Of RelatedItemsInfo) Implements IWFLModule.RelatedItems
            ' Returns Nothing rather than an empty sequence, so callers must handle a null value.
            Return Nothing
        End Function

#End Region

#Region "IWFLBlindExec"

        Public Function DeleteItem(AtividadeId As Integer) As Boolean Implements IWFLModule.DeleteItem
            Return True
        End Function

        Public Function BlindExecute(AtividadeId As Integer) As Boolean Implements IWFLBlindExec.BlindExecute
            ' Returns True without running any code; the Python code runs only through the
            ' ExecMethod overloads.
            Return True
        End Function

#End Region

#Region "IWFLDocumentation"

        Public Function GetDescription(itemId As Integer) As String Implements IWFLDocumentation.GetDescription
            Return String.Empty
        End Function

        Public Function GetComments(itemId As Integer) As String Implements IWFLDocumentation.GetComments
            Return String.Empty
        End Function

        Public Function GetExternalDependencies(itemId As Integer) As List(Of String) Implements IWFLDocumentation.GetExternalDependencies
            ' Both dependency lookups return Nothing, while the text lookups above return empty
            ' strings.
            Return Nothing
        End Function

        Public Function GetInternalDependencies(itemId As Integer) As List(Of String) Implements IWFLDocumentation.GetInternalDependencies
            Return Nothing
        End Function

#End Region

#Region "IWFLDueExec"

        Public Function ExecMethod(ByRef ExecParams As ExecParametros) As RetornoAtividade Implements IWFLBlindExec.ExecMethod
            Dim config As Objects.UserCodePythonConfig = Nothing
            Try
                ' A run where the Python result flag is false becomes Aguardar rather than a
                ' failure status.
                Return If(ExecItem(ExecParams.ItemInfo), RetornoAtividade.Sucesso, RetornoAtividade.Aguardar)
            Catch ex As Exception
                Dim ajson As String = JsonConvert.SerializeObject(New With {Key config, Key ExecParams})
                Dim appEx As New ApplicationException("UserCodePython module execution error for: " & ajson, ex)
                ' The error event carries the full exception text and this method's name as its
                ' source; the exception is then swallowed.
                Global.DrataVia.Monitoring.Events.Raise(Global.DrataVia.Monitoring.EventTypes.Error, "UserCodePython.ExecMethod(ExecParams)", ex.ToString(), Global.DrataVia.Monitoring.EventCodes.ProcessingError, Nothing)
            End Try
            ' Reached only after a caught exception, so a thrown error gives the same Aguardar
            ' status as a false Python result.
            Return RetornoAtividade.Aguardar
        End Function

        Public Function PrepareExec(ByRef itemParams As ItemParametro) As String Implements IWFLDueExec.PrepareExec
            ' The JSON produced here must stay readable by the DeserializeObject call in the
            ' string-based ExecMethod below.
            Return JsonConvert.SerializeObject(itemParams)
        End Function

        ''' <summary>
        ''' Only executeParams is used here; the activity, step, item and user ids are ignored. The
        ''' Boolean returned by ExecItem is discarded, so this path reports no status.
        ''' </summary>
        Public Sub ExecMethod(atividadeId As Integer, etapaItemId As Integer, itemProcessoId As Integer, userId As Integer, executeParams As String) Implements IWFLDueExec.ExecMethod

            Dim config As Objects.UserCodePythonConfig = Nothing
            Try
                Dim itemParams As ItemParametro = JsonConvert.DeserializeObject(Of ItemParametro)(executeParams)
                ExecItem(itemParams)
            Catch ex As Exception
                Dim ajson As String = JsonConvert.SerializeObject(New With {Key config})
                Dim appEx As New ApplicationException("UserCodePython module execution error for: " & ajson, ex)
                Global.DrataVia.Monitoring.Events.Raise(Global.DrataVia.Monitoring.EventTypes.Error, "[IWFLDueExec] UserCodePython.ExecMethod(ExecParams)", ex.ToString(), Global.DrataVia.Monitoring.EventCodes.ProcessingError, Nothing)
            End Try
        End Sub

        ''' <summary>
        ''' Any exception from reading the config, running the code, parsing the XML or saving the
        ''' attachment propagates to the calling ExecMethod, which reports it.
        ''' </summary>
        Private Function ExecItem(itemParametro As ItemParametro) As Boolean
            ' Recuperar dados da atividade
            Dim config As Objects.UserCodePythonConfig = Global.DrataVia.WFWorkflow.Modules.Domain.UserCodePython.ReadConfig(itemParametro.AtividadeId)

            ' Inserir campos a serem exportados
            Dim adic As Dictionary(Of String, String) = Global.DrataVia.WFWorkflow.Modules.Domain.UserCodePython.PrepareParams(config, itemParametro)

            ' Executar
            Dim resPython As (res As Boolean, strRes As String) = Global.DrataVia.WFWorkflow.Modules.Domain.UserCodePython.Run(config.Code, adic)

            ' The result is processed only when the run succeeded and the configured mode is not
            ' None. XElement.Parse throws if ProcessResult does not return well-formed XML.
            If resPython.res AndAlso config.ResultMode <> Objects.UserCodePythonConfig.UserCodePythonResultMode.None Then
                Dim xml As XElement = XElement.Parse(Global.DrataVia.WFWorkflow.Modules.Domain.UserCodePython.ProcessResult(config.ResultAlias, resPython.strRes, config.ResultMode))

                ' Gravar como anexo
                Global.DrataVia.WFWorkflow.Modules.Domain.UserCodePython.SaveAttachment(itemParametro, xml, config.Name, config.ResultAlias, $"Dados gerados a partir da atividade {config.Name}", Nothing)
            End If

            ' Returns only the Python success flag, because any failure while saving the
            ' attachment surfaces as an exception instead.
            Return resPython.res
        End Function

#End Region

    End Class

End Namespace
