' Copies one of a workflow item's attachments into a destination folder that is set in the
' activity's configuration, running without user interaction. The configuration is stored through
' Domain.MoveAnexo: GravaConfig parses a serialized string and creates or updates it,
' RecuperaConfig serializes it back, and DeleteItem removes it. At run time ExecMethod loads that
' configuration, finds the attachment by numeric activity id or by alias, and resolves the
' destination through dynamic-field substitution. It then creates the folder and copies the file.
' Any failure is logged and reported as RetornoAtividade.ExceptionHandler instead of being thrown
' to the caller.
Imports System.Web
Imports DrataVia.WFWorkflow.Modules.Domain
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.UI

Namespace WFWorkflow.Modules.UI

    Public Class MoveAnexo1
        Inherits LorvavexComponentFactory
        Implements IWFLModule
        Implements IWFLBlindExec

        Public ReadOnly Property IsInteractive() As Boolean Implements IWFLModule.IsInteractive
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property ModuleGuid() As String Implements IWFLModule.ModuleGuid
            Get
                Return "F63F5263-4B61-4B89-BE5F-470B6FC788FF"
            End Get
        End Property

        ''' <summary>
        ''' No work is done here; the real execution happens in ExecMethod.
        ''' </summary>
        Public Function BlindExecute(ByVal AtividadeId As Integer) As Boolean Implements IWFLBlindExec.BlindExecute
            Return True
        End Function

        ''' <summary>
        ''' Exceptions from the delete are swallowed and reported only as False.
        ''' </summary>
        Public Function DeleteItem(ByVal AtividadeId As Integer) As Boolean Implements IWFLModule.DeleteItem
            Try
                Domain.MoveAnexo.Delete(AtividadeId)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Serializes the stored configuration so that GravaConfig can later parse it back.
        ''' </summary>
        Public Function RecuperaConfig(ByVal AtividadeId As Integer) As String Implements IWFLModule.RecuperaConfig
            Return Library.Objects.ConvertObjectToString(Domain.MoveAnexo.GetInfo(AtividadeId))
        End Function

        Public Function RelatedItems(ByVal atividadeId As Integer) As IEnumerable(Of RelatedItemsInfo) Implements IWFLModule.RelatedItems
            Return Nothing
        End Function

        ''' <summary>
        ''' The atividadeId argument overrides any id inside the serialized text, so the
        ''' configuration attaches to the target activity. An update happens only when updateValue
        ''' is True and a stored record with a positive AtividadeId exists; for example, updateValue
        ''' True with no stored record still falls through to Create.
        ''' </summary>
        Public Sub GravaConfig(ByVal importIdentifier As String, ByVal processoId As Integer, ByVal atividadeId As Integer, ByVal configuracao As String, ByVal updateValue As Boolean) Implements IWFLModule.GravaConfig
            Dim atividadeInfo As Objects.MoveAnexo = Library.Objects.GetObjectFromString(GetType(Objects.MoveAnexo), configuracao)
            atividadeInfo.AtividadeId = atividadeId
            If updateValue Then
                Dim item1 As Objects.MoveAnexo = Domain.MoveAnexo.GetInfo(atividadeId)
                If item1 IsNot Nothing AndAlso item1.AtividadeId > 0 Then
                    Domain.MoveAnexo.Update(atividadeInfo)
                    Exit Sub
                End If
            End If
            Domain.MoveAnexo.Create(atividadeInfo)
        End Sub

        Public Event ReturnItem As IWFLModule.ReturnItemEventHandler Implements IWFLModule.ReturnItem

        Public Sub Initialize(ByVal Item As Execucao.ItemParametro, ByVal ParamId As Integer) Implements IWFLModule.Initialize
        End Sub

        Public Function ExecMethod(ByRef ExecParams As ExecParametros) As Constantes.RetornoAtividade Implements IWFLBlindExec.ExecMethod

            Try

                ' A missing configuration, or one with AtividadeId 0, is sent to the Catch as a
                ' failure.
                Dim atividade As Modules.Objects.MoveAnexo = Domain.MoveAnexo.GetInfo(ExecParams.ItemInfo.AtividadeId)
                If atividade Is Nothing OrElse atividade.AtividadeId = 0 Then
                    Throw New Exception($"Module configuration not found for {ExecParams.ItemInfo.AtividadeId}!")
                End If

                Dim itemPath As String = Services.ItemWorkflow.GetItemPath(ExecParams.ItemInfo.ItemProcesso.Item, True)

                Dim anexo As IWAnexo
                ' A numeric identifier such as "42" selects attachments whose AtividadeId is 42;
                ' any other text is matched against AliasAtiv. The two List calls differ only in
                ' their last flag, and the first match wins.
                If IsNumeric(atividade.AnexoIdentifier) Then
                    anexo = Services.ItemWorkflow.Anexo.List(ExecParams.ItemInfo.ItemProcesso.Item.Id, ExecParams.ItemInfo.ItemProcesso.ProcessoId, True, True).Where(Function(a) a.AtividadeId = CInt(atividade.AnexoIdentifier)).Select(Function(a) a).FirstOrDefault
                Else
                    anexo = Services.ItemWorkflow.Anexo.List(ExecParams.ItemInfo.ItemProcesso.Item.Id, ExecParams.ItemInfo.ItemProcesso.ProcessoId, True, False).Where(Function(a) a.AliasAtiv = atividade.AnexoIdentifier).Select(Function(a) a).FirstOrDefault
                End If

                ' An attachment without a file name counts as not found.
                If anexo Is Nothing OrElse String.IsNullOrWhiteSpace(anexo.NomeArquivo) Then
                    Throw New Exception($"Attachment not found {atividade.AnexoIdentifier}!")
                End If

                ' No separator is inserted here, so itemPath must already end with one.
                Dim sourceFile As String = $"{itemPath}{anexo.NomeArquivo}"
                Dim destinationFile As String = Services.Tools.TrataCamposDinamicos(atividade.Destino, ExecParams.ItemInfo)
                'create destination folder
                Library.Folders.Create(destinationFile, Nothing)
                'copy file
                If destinationFile.Contains("/") Then destinationFile = HttpContext.Current.Server.MapPath(destinationFile)
                ' Once a virtual path containing "/" has been mapped to a physical one, a trailing
                ' backslash is added. For example, "D:\Out" becomes "D:\Out\report.pdf" rather
                ' than "D:\Outreport.pdf".
                If Not destinationFile.EndsWith("\") Then destinationFile &= "\"
                destinationFile &= anexo.NomeArquivo
                ' The overwrite flag replaces any existing file of the same name, and the source
                ' file is left in place.
                IO.File.Copy(sourceFile, destinationFile, True)
                'activity completed
                Return RetornoAtividade.Concluida

            Catch ex As Exception

                ' The catch reads ExecParams.ItemInfo again to build the log text.
                Dim log As New System.Text.StringBuilder
                log.AppendLine("WFWorkflow Move File Module Error")
                log.AppendFormat("ItemName : {0} ", ExecParams.ItemInfo.ItemProcesso.Item.Nome)
                log.AppendFormat("ItemWorkflowID : {0} ", ExecParams.ItemInfo.ItemProcesso.Item.Id)
                log.AppendFormat("ItemProcessoID : {0} ", ExecParams.ItemInfo.ItemProcesso.Id)
                log.AppendFormat("CounterID : {0} ", ExecParams.ItemInfo.ItemProcesso.CounterId)
                log.AppendLine("")
                log.AppendLine(ex.ToString)
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "WFWorkflow Move File Module", log.ToString, Monitoring.EventCodes.Unknow_Error, Nothing)

                ' Errors are returned as a status instead of being rethrown.
                Return RetornoAtividade.ExceptionHandler

            End Try

        End Function

    End Class

End Namespace
