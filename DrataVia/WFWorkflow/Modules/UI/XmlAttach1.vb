' Copies an attachment that another activity produced for the current process item into an XML
' file in the item's folder, then registers that file as a new attachment. ExecMethod reads the
' source activity from this activity's "SelectedActivity" setting, finds its attachment, and
' writes the content. The content is written indented when it parses as XML and unchanged
' otherwise. Every path ends in RetornoItem, which logs any error message and returns Done. The
' other interface members do no work and return fixed values.
Imports DrataVia.Monitoring
Imports DrataVia.ValdaRex.Management
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.UI
Imports System.IO
Imports System.Xml.Linq

Namespace WFWorkflow.Modules.UI

    Public Class XmlAttach1
        Inherits LorvavexComponentFactory
        Implements IWFLModule
        Implements IWFLBlindExec

#Region "iWFLModule Implementation"


        ''' <summary>
        ''' Nothing is deleted: GravaConfig stores nothing, so there is no per-activity data to
        ''' remove.
        ''' </summary>
        Public Function DeleteItem(ByVal AtividadeId As Integer) As Boolean Implements WFWorkflow.Objects.Interfaces.IWFLModule.DeleteItem
            Return True

        End Function


        ''' <summary>
        ''' False, so the engine can run this module without user input.
        ''' </summary>
        Public ReadOnly Property IsInteractive As Boolean Implements WFWorkflow.Objects.Interfaces.IWFLModule.IsInteractive
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property ModuleGuid As String Implements WFWorkflow.Objects.Interfaces.IWFLModule.ModuleGuid
            Get
                Return "3089F45D-6915-4727-903D-84E7F4074D1F"
            End Get
        End Property

        Public Sub GravaConfig(importIdentifier As String, processoId As Integer, atividadeId As Integer, configuracao As String, updateValue As Boolean) Implements WFWorkflow.Objects.Interfaces.IWFLModule.GravaConfig

        End Sub

        ''' <summary>
        ''' Returns empty. ExecMethod reads the settings it needs straight from the activity with
        ''' LeConfiguracao.
        ''' </summary>
        Public Function RecuperaConfig(ByVal atividadeId As Integer) As String Implements WFWorkflow.Objects.Interfaces.IWFLModule.RecuperaConfig
            Return String.Empty
        End Function

        Public Function RelatedItems(atividadeId As Integer) As System.Collections.Generic.IEnumerable(Of WFWorkflow.Objects.RelatedItemsInfo) Implements WFWorkflow.Objects.Interfaces.IWFLModule.RelatedItems
            Return Nothing
        End Function

        Public Event ReturnItem As WFWorkflow.Objects.Interfaces.IWFLModule.ReturnItemEventHandler Implements WFWorkflow.Objects.Interfaces.IWFLModule.ReturnItem

#End Region

        ''' <summary>
        ''' Reports success without doing anything. The copying is done in ExecMethod.
        ''' </summary>
        Public Function BlindExecute(ByVal AtividadeId As Integer) As Boolean Implements WFWorkflow.Objects.Interfaces.IWFLBlindExec.BlindExecute
            Return True
        End Function

        Public Sub Initialize(ByVal Item As WFWorkflow.Objects.Execucao.ItemParametro, ByVal ParamId As Integer) Implements WFWorkflow.Objects.Interfaces.IWFLModule.Initialize

        End Sub

        Public Function ExecMethod(ByRef ExecParams As WFWorkflow.Objects.Execucao.ExecParametros) As WFWorkflow.Objects.Constantes.RetornoAtividade Implements WFWorkflow.Objects.Interfaces.IWFLBlindExec.ExecMethod
            Try
                Dim ativId = ExecParams.ItemInfo.AtividadeId
                Dim ativ = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(ativId)
                If ativ Is Nothing Then
                    Return RetornoItem($"Activity [{ativId}] is null")
                End If
                ' The default "0" is used when the setting is missing. The value is passed
                ' unchanged to Anexo.GetInfo, and a null result there ends the run at the check
                ' below.
                Dim selAtividade = ativ.LeConfiguracao(Of String)("SelectedActivity", "0")
                Dim anexo = DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.GetInfo(ExecParams.ItemInfo.ItemProcesso.Id, selAtividade, True)

                If anexo Is Nothing Then
                    Return RetornoItem($"Activity to attach [{selAtividade}] is null")
                End If

                Dim itemPath = DrataVia.WFWorkflow.Services.ItemWorkflow.GetItemPath(ExecParams.ItemInfo.ItemProcesso.Item.Id, True)

                ' Name precedence is the source alias, then the source name, then this activity's
                ' name. For example, a blank alias and the name "Pedido" give "Pedido.xml". If
                ' both are blank and the activity is "Export", the file is "Export.xml".
                Dim fileName = If(String.IsNullOrWhiteSpace(anexo.AliasAtiv), anexo.Nome, anexo.AliasAtiv)
                If String.IsNullOrWhiteSpace(fileName) Then
                    fileName = ativ.Nome
                End If
                fileName &= ".xml"

                ' File.WriteAllText overwrites any file already at this path, so a rerun replaces
                ' the earlier copy.
                itemPath = System.IO.Path.Combine(itemPath, fileName)

                ' try to save xml formatted
                Try
                    ' XElement.ToString indents the output and leaves out any XML declaration.
                    ' Content that is not a single well-formed element makes Parse throw, which
                    ' sends it to the raw write below.
                    Dim xContent = XElement.Parse(anexo.Content)
                    File.WriteAllText(itemPath, xContent.ToString())
                Catch ex As Exception
                    ' write plain text
                    File.WriteAllText(itemPath, anexo.Content)
                End Try

                ' The record's Content is empty because the data lives in the file named by
                ' NomeArquivo. Nome, ListaAcesso and ProcessoId come from the source attachment,
                ' while AliasAtiv and AtividadeId come from this activity.
                Dim itemAnexo As New AnexoItem With {
                    .AliasAtiv = ativ.AliasAnexo,
                    .AtividadeId = ativId,
                    .Ativo = True,
                    .Content = String.Empty,
                    .Descricao = $"Arquivo inserido a partir da atividade {ativ.Nome}",
                    .Inclusao = Date.Now,
                    .Item = ExecParams.ItemInfo.ItemProcesso.Item,
                    .ListaAcesso = anexo.ListaAcesso,
                    .Modulo = "Anexar Dados",
                    .Nome = anexo.Nome,
                    .NomeArquivo = fileName,
                    .ProcessoId = anexo.ProcessoId,
                    .TipoAnexo = Constantes.TipoAnexo.Arquivo,
                    .UserId = Settings.CurrentUser.Id,
                    .SubProcessId = GetSubProcessId(ExecParams),
                    .EtapaId = ExecParams.ItemInfo.StepId
                }
                DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.Create(itemAnexo)

                Return RetornoItem(Nothing)
            Catch ex As Exception
                ' The full exception text, stack included, goes to the error event, yet the
                ' activity still finishes as Done.
                Return RetornoItem(ex.ToString())
            End Try
        End Function

        ''' <summary>
        ''' A null or blank message means success. Any other message raises a GeneralWorkflowFailure
        ''' error event. Done is returned in both cases, so the caller cannot tell success from
        ''' failure. Only the monitoring event shows that something went wrong.
        ''' </summary>
        Private Function RetornoItem(ByVal msgError As String) As Constantes.RetornoAtividade

            If Not String.IsNullOrWhiteSpace(msgError) Then
                Monitoring.Events.Raise(EventTypes.Error, $"BlindExecModule XmlAttach", msgError, EventCodes.GeneralWorkflowFailure, Nothing)
            End If

            Return Constantes.RetornoAtividade.Done
        End Function
    End Class

End Namespace
