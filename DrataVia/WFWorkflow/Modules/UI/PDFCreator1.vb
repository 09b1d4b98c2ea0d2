' Fills a PDF form template, stored in the process's admin folder, with values taken from a
' workflow item, and saves the flattened result in the item's folder as a new attachment.
' ExecMethod hands off to ExecItem. ExecItem loads the Domain.PDFCreator configuration, stamps
' each configured field after dynamic-field substitution and HTML stripping, and writes the file.
' It then creates the attachment record, renames the file to include the attachment id, and
' updates the record. ExportFiles and ImportFiles move the template between the admin folder and a
' zip working directory. GravaConfig remaps the access list and activity ids of an imported
' configuration. The documentation methods build their text from glossary entries and the template
' file name.
Imports iTextSharp.text.pdf
Imports iTextSharp.text
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.ValdaRex.Management
Imports DrataVia.WFWorkflow.Modules.Domain
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.UI

Namespace WFWorkflow.Modules.UI

    Partial Public Class PDFCreator1
        Inherits LorvavexComponentFactory
        Implements IWFLModule
        Implements IWFLBlindExec
        Implements IWFLDocumentation
        Implements IActivityImport

#Region " PDFCreator For Export/Import "

        ''' <summary>
        ''' The template is copied only when the configuration names a file and that file exists in
        ''' the admin folder. Otherwise nothing is copied and True is still returned; only an
        ''' exception produces False.
        ''' </summary>
        Public Function ExportFiles(ByVal processInfo As WFWorkflow.Objects.Processo, ByVal activityId As Integer, ByVal zipDirectoryPath As String) As Boolean Implements IActivityImport.ExportFiles

            Try

                'get modules info
                Dim pdfCreatorInfo As Objects.PDFCreator = Domain.PDFCreator.GetInfo(activityId)
                If pdfCreatorInfo IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(pdfCreatorInfo.FileName) Then

                    'check if file exists
                    Dim adminPath As String = Services.Processo.GetAdminPath(processInfo, True)
                    Dim adminFilePath As String = IO.Path.Combine(adminPath, pdfCreatorInfo.FileName)
                    If IO.File.Exists(adminFilePath) Then

                        IO.Directory.CreateDirectory(zipDirectoryPath)
                        IO.File.Copy(adminFilePath, IO.Path.Combine(zipDirectoryPath, pdfCreatorInfo.FileName), True)

                    End If

                End If

                Return True

            Catch ex As Exception
                Monitoring.Events.Raise(EventTypes.Critical, "PDFCreator1.ExportFiles()", ex.ToString, EventCodes.WFLoad_ExceptionRaisedByAnotherComponent, Nothing)
                Return False

            End Try

        End Function

        ''' <summary>
        ''' The configuration is read under newActivityId, so it must already be saved for the new
        ''' activity. If it is not, nothing is copied and True is returned.
        ''' </summary>
        Public Function ImportFiles(ByVal processInfo As WFWorkflow.Objects.Processo, ByVal oldActivityId As Integer, ByVal newActivityId As Integer, ByVal zipDirectoryPath As String) As Boolean Implements IActivityImport.ImportFiles

            Try

                'get modules info
                Dim pdfCreatorInfo As Objects.PDFCreator = Domain.PDFCreator.GetInfo(newActivityId)
                If pdfCreatorInfo IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(pdfCreatorInfo.FileName) Then

                    'check if file exists
                    Dim tempFilePath As String = IO.Path.Combine(zipDirectoryPath, pdfCreatorInfo.FileName)
                    If IO.File.Exists(tempFilePath) Then

                        'process folder
                        Dim adminPath As String = Services.Processo.GetAdminPath(processInfo, True)
                        ' File.Copy does not create folders, so the admin folder is created first.
                        IO.Directory.CreateDirectory(adminPath)
                        IO.File.Copy(tempFilePath, IO.Path.Combine(adminPath, pdfCreatorInfo.FileName), True)

                    End If

                End If

                Return True

            Catch ex As Exception
                Monitoring.Events.Raise(EventTypes.Critical, "PDFCreator1.ImportFiles()", ex.ToString, EventCodes.WFLoad_ExceptionRaisedByAnotherComponent, Nothing)
                Return False

            End Try

        End Function

#End Region

#Region " Implements IWFLModule "

        Public ReadOnly Property IsInteractive() As Boolean Implements IWFLModule.IsInteractive
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property ModuleGuid() As String Implements IWFLModule.ModuleGuid
            Get
                Return "E7A2F199-EF79-40BD-B5F3-E99D97CC91F2"
            End Get
        End Property

        ''' <summary>
        ''' No work is done here; execution goes through ExecMethod and ExecItem.
        ''' </summary>
        Public Function BlindExecute(ByVal AtividadeId As Integer) As Boolean Implements IWFLBlindExec.BlindExecute
            Return True
        End Function

        ''' <summary>
        ''' Exceptions from the delete are swallowed and reported only as False.
        ''' </summary>
        Public Function DeleteItem(ByVal AtividadeId As Integer) As Boolean Implements IWFLModule.DeleteItem
            Try
                Domain.PDFCreator.Delete(AtividadeId)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Function RecuperaConfig(ByVal AtividadeId As Integer) As String Implements IWFLModule.RecuperaConfig
            Return Library.Objects.ConvertObjectToString(Domain.PDFCreator.GetInfo(AtividadeId))
        End Function

        ''' <summary>
        ''' Splits ListaAcesso on ";" and returns one group mapping per non-blank entry. For
        ''' example, "A;;B" yields A and B. A missing configuration or an empty list returns
        ''' Nothing.
        ''' </summary>
        Public Function RelatedItems(ByVal atividadeId As Integer) As IEnumerable(Of RelatedItemsInfo) Implements IWFLModule.RelatedItems
            Dim pdfCreatorInfo As Objects.PDFCreator = Domain.PDFCreator.GetInfo(atividadeId)
            If pdfCreatorInfo Is Nothing Then Return Nothing
            If String.IsNullOrWhiteSpace(pdfCreatorInfo.ListaAcesso) Then Return Nothing
            Dim gruposList As New List(Of String)
            gruposList.AddRange(pdfCreatorInfo.ListaAcesso.Split(";"c))
            Dim ret As New List(Of RelatedItemsInfo)
            For i As Integer = 0 To gruposList.Count - 1
                If Not String.IsNullOrWhiteSpace(gruposList(i)) Then
                    ret.Add(New RelatedItemsInfo(Constantes.Importacao.TipoMapeamento.Grupo, gruposList(i)))
                End If
            Next
            Return ret
        End Function

        ''' <summary>
        ''' Unlike a plain create or update, this always calls Save. Before saving, importIdentifier
        ''' is used to rewrite group references in ListaAcesso and activity-id references inside
        ''' Configuracao.
        ''' </summary>
        Public Sub GravaConfig(ByVal importIdentifier As String, ByVal processoId As Integer, ByVal atividadeId As Integer, ByVal configuracao As String, ByVal updateValue As Boolean) Implements IWFLModule.GravaConfig
            Dim atividadeInfo As Objects.PDFCreator = Library.Objects.GetObjectFromString(GetType(Objects.PDFCreator), configuracao)
            atividadeInfo.AtividadeId = atividadeId
            'updates exec code and grupos de acesso
            atividadeInfo.ListaAcesso = Services.Processo.Import.ReplaceAccessList(importIdentifier, atividadeInfo.ListaAcesso)
            atividadeInfo.Configuracao = Services.Processo.Import.ReplaceActivityIds(importIdentifier, atividadeInfo.Configuracao)
            Domain.PDFCreator.Save(atividadeInfo)
        End Sub

        Public Event ReturnItem As IWFLModule.ReturnItemEventHandler Implements IWFLModule.ReturnItem

#End Region

        Public Sub Initialize(ByVal Item As Execucao.ItemParametro, ByVal ParamId As Integer) Implements IWFLModule.Initialize
        End Sub

#Region "Implements IWFLBlindExec"

        Public Function ExecMethod(ByRef ExecParams As ExecParametros) As Constantes.RetornoAtividade Implements IWFLBlindExec.ExecMethod
            ' Turns the Boolean result of ExecItem into Concluida or ExceptionHandler.
            Return If(ExecItem(ExecParams.ItemInfo, ExecParams.UserId), Constantes.RetornoAtividade.Concluida, Constantes.RetornoAtividade.ExceptionHandler)
        End Function

        Private Function ExecItem(ByVal itemParams As ItemParametro, ByVal userId As Integer) As Boolean

            ' Declared outside the Try so the Finally block can close the reader on both the
            ' success and the failure path.
            Dim pdfTemplate As PdfReader = Nothing
            Try

                'get module configuration
                Dim moduleInfo As Objects.PDFCreator = Modules.Domain.PDFCreator.GetInfo(itemParams.AtividadeId)
                ' Any AtividadeId below 1 is treated as a missing configuration.
                If moduleInfo Is Nothing OrElse moduleInfo.AtividadeId < 1 Then Throw New Exception("PDFCreator information not found!")

                'get template file path
                Dim templateFileName As String = Services.Processo.GetAdminPath(Services.Processo.GetInfo(itemParams.Processo.Id), True)
                templateFileName = IO.Path.Combine(templateFileName, moduleInfo.FileName)

                'get target file path
                Dim targetFileName As String = Services.ItemWorkflow.GetItemPath(itemParams.ItemProcesso.Item.Id, True)
                targetFileName = IO.Path.Combine(targetFileName, moduleInfo.FileName)

                'delete target file if exists
                Files.DeleteFile(targetFileName, Nothing)

                'create the new file
                pdfTemplate = New PdfReader(templateFileName)
                ' FileMode.Create truncates any file already at the target path.
                Using fileStream As New IO.FileStream(targetFileName, IO.FileMode.Create)
                    Dim stamper As PdfStamper = Nothing
                    Try

                        'create the stamper
                        stamper = New PdfStamper(pdfTemplate, fileStream)

                        'Set the field values
                        For Each fieldInfo As Objects.PDFCreator.FieldConfig In moduleInfo.Parameters

                            ' Each FieldValue may contain dynamic fields that are resolved against
                            ' the current item before stamping.
                            Dim fieldValue As String = Services.Tools.TrataCamposDinamicos(fieldInfo.FieldValue, itemParams)
                            'change <br /> to "/" char
                            fieldValue = System.Text.RegularExpressions.Regex.Replace(fieldValue, "<br />", " / ", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                            ' After "<br />" is turned into " / ", every remaining tag is removed.
                            ' For example, "Rua A<br />Bairro <b>X</b>" becomes "Rua A / Bairro
                            ' X". A "<br>" without the space is simply dropped, with no separator.
                            fieldValue = System.Text.RegularExpressions.Regex.Replace(fieldValue, "<(.|\n)*?>", String.Empty, System.Text.RegularExpressions.RegexOptions.IgnoreCase)

                            'set value
                            stamper.AcroFields.SetField(fieldInfo.FieldName, fieldValue)

                        Next

                        'merge multiple fields with the same name to get a single field on the output document
                        ' Multiple field merging works only after calling PdfStamper.FormFlattening = true.
                        stamper.FormFlattening = True

                    Finally
                        ' Closing the stamper writes the PDF. It runs inside the Using block, so
                        ' the output is flushed before the FileStream is disposed.
                        If stamper IsNot Nothing Then stamper.Close()
                    End Try
                End Using

                'attach activity to item
                Dim activityInfo As WFWorkflow.Objects.Atividade = Services.Processo.Configuration.Atividade.GetInfo(itemParams.AtividadeId)
                Dim anexoItem As New WFWorkflow.Objects.AnexoItem()
                ' This runs before the new attachment is created, using the item, the activity,
                ' the subprocess and the Id of the still-unsaved AnexoItem.
                Services.ItemWorkflow.Anexo.EliminaAtivosAtividade(itemParams.ItemProcesso.Item.Id, itemParams.AtividadeId,
                                                          itemParams.EtapaItem.SubProcessId, anexoItem.Id)

                With anexoItem
                    .AliasAtiv = ""
                    .AtividadeId = itemParams.AtividadeId
                    .Ativo = True
                    .Content = ""
                    .Descricao = String.Format(Modules.Domain.MngGlossary.GetText("pdfcreated"), activityInfo.Nome)
                    .Inclusao = Now()
                    .Item = itemParams.ItemProcesso.Item
                    .ListaAcesso = moduleInfo.ListaAcesso
                    .Modulo = Modules.Domain.MngGlossary.GetText("pdfcreator")
                    .Nome = moduleInfo.FileName
                    .NomeArquivo = moduleInfo.FileName
                    .ProcessoId = itemParams.ItemProcesso.ProcessoId
                    .TipoAnexo = TipoAnexo.Modulo
                    ' When there is no current user, the attachment is recorded with user id 1.
                    If ValdaRex.Management.Settings.CurrentUser Is Nothing Then
                        .UserId = 1
                    Else
                        .UserId = ValdaRex.Management.Settings.CurrentUser.Id
                    End If
                    .SubProcessId = Me.GetSubProcessId(itemParams)
                    .EtapaId = itemParams.StepId
                End With

                ' A return value below 1 counts as failure. On success, anexoItem.Id is used to
                ' build the final file name.
                If Services.ItemWorkflow.Anexo.Create(anexoItem) < 1 Then
                    Throw New Exception("Item attachment could not be created!")
                End If

                'updates the attachament name to contain the attchment ID
                Dim newFileName As String = anexoItem.Nome.Insert(anexoItem.Nome.LastIndexOf("."), "_" & anexoItem.Id.ToString("000"))
                ' The id is inserted, padded to three digits, before the last dot. For example,
                ' "form.pdf" with Id 7 becomes "form_007.pdf". The file is renamed on disk, and
                ' then the record is updated to the new name.
                Files.RenameFile(targetFileName, targetFileName.Replace(anexoItem.NomeArquivo, newFileName))
                anexoItem.NomeArquivo = newFileName
                Services.ItemWorkflow.Anexo.Update(anexoItem)

                'action executed successfully
                Return True

            Catch ex As Exception

                ' The log identifies the item, the item-process, and the counter that failed.
                Dim log As New System.Text.StringBuilder
                log.AppendLine("WFWorkflow PDFCreator Module Error")
                log.AppendFormat("ItemName : {0} ", itemParams.ItemProcesso.Item.Nome)
                log.AppendFormat("ItemWorkflowID : {0} ", itemParams.ItemProcesso.Item.Id)
                log.AppendFormat("ItemProcessoID : {0} ", itemParams.ItemProcesso.Id)
                log.AppendFormat("CounterID : {0} ", itemParams.ItemProcesso.CounterId)
                log.AppendLine("")
                log.AppendLine(ex.ToString)
                Monitoring.Events.Raise(EventTypes.Error, "WFWorkflow PDFCreator Module", log.ToString, EventCodes.Unknow_Error, Nothing)

                ' ExecMethod maps this False to ExceptionHandler.
                Return False

            Finally
                ' The template reader is released whether the execution succeeded or failed.
                If pdfTemplate IsNot Nothing Then pdfTemplate.Close()

            End Try

        End Function

#End Region

#Region " IWFLDocumentation "

        ''' <summary>
        ''' Formats the "execpdfgen" glossary text with the configured template file name.
        ''' </summary>
        Public Function GetDescription(ByVal itemId As Integer) As String Implements IWFLDocumentation.GetDescription

            Dim moduleInfo As Objects.PDFCreator = Domain.PDFCreator.GetInfo(itemId)
            Return String.Format(Modules.Domain.MngGlossary.GetText("execpdfgen"), moduleInfo.FileName)

        End Function

        ''' <summary>
        ''' Lists a single dependency: the template file, described with the "deppdfgen" glossary
        ''' text.
        ''' </summary>
        Public Function GetExternalDependencies(ByVal itemId As Integer) As List(Of String) Implements IWFLDocumentation.GetExternalDependencies

            Dim moduleInfo As Objects.PDFCreator = Domain.PDFCreator.GetInfo(itemId)
            Dim result As New List(Of String)
            result.Add(String.Format(Modules.Domain.MngGlossary.GetText("deppdfgen"), moduleInfo.FileName))
            Return result

        End Function

        Public Function GetComments(itemId As Integer) As String Implements IWFLDocumentation.GetComments
            Return String.Empty
        End Function

        Public Function GetInternalDependencies(itemId As Integer) As List(Of String) Implements IWFLDocumentation.GetInternalDependencies
            Return Nothing
        End Function

#End Region

    End Class

End Namespace
