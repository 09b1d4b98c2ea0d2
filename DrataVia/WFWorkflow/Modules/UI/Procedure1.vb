' Runs a stored SQL procedure as a non-interactive workflow activity and keeps that activity's
' configuration through Domain.Procedure. GravaConfig deserializes an imported configuration and
' rewrites it, while RecuperaConfig serializes it back to a string. Both ExecMethod overloads
' funnel into ExecItem. ExecItem builds the parameter list, runs the procedure through
' Services.Tools.ExecuteProcedure and, when ExportXML is set, turns the result table into XML with
' GetExportContent and stores it as an item attachment. ExecItem never throws: failures are sent
' to Monitoring and become False, which the blind path reports as Pendencia and the due path
' rethrows as a generic exception.
Imports System.Text
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Modules.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes.Importacao

Namespace WFWorkflow.Modules.UI
    Public Class Procedure1
        Inherits DrataVia.WFWorkflow.Services.UI.LorvavexComponentFactory
        Implements IWFLModule, IWFLBlindExec, IWFLDueExec, IWFLDocumentation

        ''' <summary>
        ''' Fixed at False, so the engine runs this module without a user step.
        ''' </summary>
        Public ReadOnly Property IsInteractive As Boolean Implements IWFLModule.IsInteractive
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Constant identifier for this module type, returned unchanged on every call.
        ''' </summary>
        Public ReadOnly Property ModuleGuid As String Implements IWFLModule.ModuleGUID
            Get
                Return "9B13B80D-2A64-4266-B023-9A9C48E88C54"
            End Get
        End Property

        ''' <summary>
        ''' Ignores the activity id and always reports success; the procedure itself runs only
        ''' through ExecMethod.
        ''' </summary>
        Public Function BlindExecute(ByVal AtividadeId As Integer) As Boolean Implements IWFLBlindExec.BlindExecute
            Return True
        End Function

        ''' <summary>
        ''' Any exception from Delete is caught and reported only as False, so the caller gets no
        ''' error detail.
        ''' </summary>
        Public Function DeleteItem(ByVal AtividadeId As Integer) As Boolean Implements IWFLModule.DeleteItem
            Try
                Domain.Procedure.Delete(AtividadeId)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Serialized counterpart of GravaConfig, which reads the same string back with
        ''' GetObjectFromString.
        ''' </summary>
        Public Function RecuperaConfig(ByVal AtividadeId As Integer) As String Implements IWFLModule.RecuperaConfig
            Return DrataVia.Library.Objects.ConvertObjectToString(Domain.Procedure.GetInfo(AtividadeId))
        End Function

        ''' <summary>
        ''' Monta a lista de entidades relacionadas para o processamento de importação
        ''' </summary>
        ''' <param name="atividadeId">Identificador da atividade</param>
        ''' <returns>Lista de itens relacionados, ou nulo quando não há lista de acesso</returns>
        Public Function RelatedItems(atividadeId As Integer) As IEnumerable(Of RelatedItemsInfo) Implements IWFLModule.RelatedItems
            ' No stored configuration, or a blank access list, yields Nothing rather than an empty
            ' list.
            Dim procObj As Objects.Procedure = Domain.Procedure.GetInfo(atividadeId)
            If procObj Is Nothing Then Return Nothing

            Dim groupList As String = procObj.ListaAcesso
            If String.IsNullOrWhiteSpace(groupList) Then Return Nothing

            Dim tmpList As New List(Of String)
            ' Splitting on ';' keeps empty pieces: "A;;B;" gives "A", "", "B", "", and the loop
            ' drops the blanks to return two items. Entries are not trimmed, so " A" is kept with
            ' its space.
            tmpList.AddRange(groupList.Split(";"c))

            Dim retList As New List(Of RelatedItemsInfo)
            For idx As Integer = 0 To tmpList.Count - 1
                If String.IsNullOrWhiteSpace(tmpList(idx)) Then Continue For
                retList.Add(New RelatedItemsInfo(TipoMapeamento.ListaObjetos, tmpList(idx)))
            Next

            Return retList
        End Function

        Public Sub GravaConfig(ByVal importIdentifier As String, ByVal processoId As Integer, ByVal atividadeId As Integer, ByVal configuracao As String, ByVal updateValue As Boolean) Implements IWFLModule.GravaConfig
            ' Whatever activity id the serialized text carries is replaced by the target
            ' atividadeId before saving.
            Dim ativObj As Objects.Procedure = CType(DrataVia.Library.Objects.GetObjectFromString(GetType(Objects.Procedure), configuracao), Objects.Procedure)
            ativObj.AtividadeId = atividadeId
            ' The access list and the parameter string both pass through the import service's
            ' replacement routines, keyed by importIdentifier, before anything is stored.
            ativObj.ListaAcesso = Services.Processo.Import.ReplaceAccessList(importIdentifier, ativObj.ListaAcesso)
            ativObj.Parametros = Services.Processo.Import.ReplaceActivityIds(importIdentifier, ativObj.Parametros)

            ' Update happens only when updateValue is True and a stored record with a positive
            ' AtividadeId exists. In every other case, including updateValue True with nothing
            ' stored, the code falls through to Create.
            If updateValue Then
                Dim paramObj As Objects.Procedure = Domain.Procedure.GetInfo(atividadeId)
                If paramObj IsNot Nothing AndAlso paramObj.AtividadeId > 0 Then
                    Domain.Procedure.Update(ativObj)
                    Return
                End If
            End If

            Domain.Procedure.Create(ativObj)
        End Sub

        Public Event ReturnItem As IWFLModule.ReturnItemEventHandler Implements IWFLModule.ReturnItem

        Public Sub Initialize(ByVal Item As ItemParametro, ByVal ParamId As Integer) Implements IWFLModule.Initialize
            'nao faz nada!!
        End Sub


        ''' <summary>
        ''' The "execproc" glossary text is a format template that receives the procedure name as
        ''' {0}.
        ''' </summary>
        Public Function GetDescription(itemId As Integer) As String Implements IWFLDocumentation.GetDescription
            Dim execObj As Objects.Procedure = Domain.Procedure.GetInfo(itemId)
            Return String.Format(Domain.MngGlossary.GetText("execproc"), execObj.NomeProcedure)
        End Function

        Public Function GetExternalDependencies(itemId As Integer) As List(Of String) Implements IWFLDocumentation.GetExternalDependencies
            Dim execObj As Objects.Procedure = Domain.Procedure.GetInfo(itemId)
            Dim retList As New List(Of String)
            ' The "depproc" template receives the procedure name as {0} and the connection alias
            ' as {1}; the list always holds exactly this one entry.
            retList.Add(String.Format(Domain.MngGlossary.GetText("depproc"), execObj.NomeProcedure, execObj.ConnectionAlias))
            Return retList
        End Function

        Public Function GetComments(itemId As Integer) As String Implements IWFLDocumentation.GetComments
            Return String.Empty
        End Function

        ''' <summary>
        ''' Returns Nothing rather than an empty list, so callers must handle Nothing.
        ''' </summary>
        Public Function GetInternalDependencies(itemId As Integer) As List(Of String) Implements IWFLDocumentation.GetInternalDependencies
            Return Nothing
        End Function

        Public Function ExecMethod(ByRef ExecParams As ExecParametros) As Constantes.RetornoAtividade Implements IWFLBlindExec.ExecMethod
            ' Passing ItemInfo as itemParams makes ExecItem read parameters from the stored
            ' configuration, so the empty executeParams here is never parsed.
            If ExecItem(ExecParams.ItemInfo.AtividadeId, ExecParams.ItemInfo.ItemProcesso.Id, ExecParams.UserId, String.Empty, ExecParams.ItemInfo) Then
                Return Constantes.RetornoAtividade.ConcluidoSucesso
            Else
                ' A failed execution, already logged by ExecItem, becomes a pending state instead
                ' of an exception.
                Return Constantes.RetornoAtividade.Pendencia
            End If
        End Function

        ''' <summary>
        ''' Nova rotina de execução de itens workflow do tipo procedimento, preparada para nova chamada
        ''' </summary>
        ''' <param name="atividadeId">Identificador de atividade a ser utilizada</param>
        ''' <param name="itemProcessoId">Identificador de item de processo a ser utilizada</param>
        ''' <param name="userId">Identificação de usuário</param>
        ''' <param name="executeParams">Parâmetros de execução do item (descontinuado)</param>
        Public Sub ExecMethod(atividadeId As Integer, etapaItemId As Integer, itemProcessoId As Integer, userId As Integer, executeParams As String) Implements IWFLDueExec.ExecMethod
            ' Passing Nothing for itemParams makes ExecItem parse executeParams instead of the
            ' stored configuration. Error detail went only to Monitoring, so this exception
            ' carries just a generic text.
            If Not ExecItem(atividadeId, itemProcessoId, userId, executeParams, Nothing) Then
                Throw New Exception("Execute procedure error!")
            End If
        End Sub

        ''' <summary>
        ''' Prepara o procedimento a ser executado para geração da lista de parâmetros a ser
        ''' enviada para execução pela rotina
        ''' </summary>
        ''' <param name="itemParams">Informações de item de execução</param>
        ''' <returns>Lista de parâmetros do procedimento, no caso do SQL Server no formato PARAM1='XOXO', PARAM2='XAXA'</returns>
        Public Function PrepareExec(ByRef itemParams As ItemParametro) As String Implements IWFLDueExec.PrepareExec
            'carrega as informaçoes da atividade
            Dim execInfo As Objects.Procedure = Domain.Procedure.GetInfo(itemParams.AtividadeId)
            ' Unlike ExecItem, this path throws straight to the caller when the configuration is
            ' missing or has an id below 1.
            If execInfo Is Nothing OrElse execInfo.AtividadeId < 1 Then Throw New Exception("Procedure information not found!")

            ' The stored parameter string is parsed into configs, and each value is rewritten in
            ' place by resolving dynamic fields against itemParams. GetParameters then renders the
            ' configs back into a single string.
            Dim customParams As IEnumerable(Of ProcedureConfig) = Domain.Procedure.SetParameters(execInfo.Parametros)
            For Each config As ProcedureConfig In customParams
                config.ParamValue = Services.Tools.TrataCamposDinamicos(config.ParamValue, itemParams)
            Next
            Return Domain.Procedure.GetParameters(customParams)
        End Function

        ''' <summary>
        ''' Realiza a execução de um item workflow, baseado em um procedimento SQL qualquer
        ''' </summary>
        ''' <param name="atividadeId">Identificação da atividade, em Services.Processo.Configuration.Atividade</param>
        ''' <param name="itemProcessoId">Identificação do item de processo, em Services.Workflow.Execution.Item</param>
        ''' <param name="userId">Identificação de usuário solicitante da execução, buscar configuração</param>
        ''' <param name="executeParams">Lista de parâmetros para acionamento da procedure, correspondendo a "param1:param2:params3"</param>
        ''' <returns>Retorna um valor falso, caso não haja registros de retorno ou ocorra exceção</returns>
        Private Function ExecItem(ByVal atividadeId As Integer,
                                  ByVal itemProcessoId As Integer,
                                  ByVal userId As Integer,
                                  ByVal executeParams As String,
                                  ByVal itemParams As ItemParametro) As Boolean
            ' Looked up before the Try so the Catch block can put the item's name and ids into the
            ' log; an exception here reaches the caller.
            Dim itemInfo As WFWorkflow.Objects.Interfaces.IWItemProcesso = Services.ItemProcesso.GetInfo(itemProcessoId)
            Try
                Dim execInfo As Objects.Procedure = Domain.Procedure.GetInfo(atividadeId)
                If execInfo Is Nothing OrElse execInfo.AtividadeId < 1 Then Throw New Exception("Procedure information not found!")
                Dim activityInfo As WFWorkflow.Objects.Atividade = Services.Processo.Configuration.Atividade.GetInfo(atividadeId)
                Dim customParams As IEnumerable(Of ProcedureConfig)
                ' itemParams decides the parameter source: the executeParams string on the due
                ' path, the stored Parametros on the blind path.
                If itemParams Is Nothing Then
                    customParams = Domain.Procedure.SetParameters(executeParams)
                Else
                    customParams = Domain.Procedure.SetParameters(execInfo.Parametros)
                End If
                Dim confList As New ArrayList
                If Not customParams Is Nothing Then
                    For Each config As ProcedureConfig In customParams
                        ' Name and value are concatenated with no separator, so any separator must
                        ' already be inside ParamName or ParamValue. For example, "@ID=" and "5"
                        ' give "@ID=5".
                        confList.Add($"{config.ParamName}{config.ParamValue}")
                    Next
                End If

                ' itemParams is forwarded as received, so it is Nothing on the due path.
                Dim responseData As DataTable = Services.Tools.ExecuteProcedure(execInfo.ConnectionAlias, execInfo.NomeProcedure, confList, itemParams)

                ' Without ExportXML the result table is neither checked nor stored, and success
                ' only means the call did not throw.
                If execInfo.ExportXML Then
                    'trata os problemas de retorno da procedure, considerando a lista de erros possíveis
                    If responseData Is Nothing OrElse (Not execInfo.AllowEmpty AndAlso responseData.Rows.Count < 1) Then
                        Dim errorMsg As StringBuilder = New StringBuilder()
                        errorMsg.AppendFormat("The procedure {0} is expected to generate information!", execInfo.NomeProcedure)
                        errorMsg.AppendLine()
                        errorMsg.AppendLine("Parameters used:")
                        For Each parameter As Object In confList
                            errorMsg.AppendFormat(" - {0}", parameter.ToString())
                            errorMsg.AppendLine()
                        Next
                        Throw New Exception(errorMsg.ToString())
                    End If

                    Dim anexoInserir As New WFWorkflow.Objects.AnexoItem
                    With anexoInserir
                        .AliasAtiv = execInfo.AliasAnexo
                        .AtividadeId = atividadeId
                        .Ativo = True
                        ' An empty table allowed through by AllowEmpty still produces XML, as a
                        ' placeholder row.
                        .Content = GetExportContent(atividadeId, responseData, execInfo.AliasAnexo)
                        .Descricao = String.Format(Domain.MngGlossary.GetText("dataacquired"), activityInfo.Nome)
                        .Inclusao = Now
                        .Item = itemInfo.Item
                        .ListaAcesso = execInfo.ListaAcesso
                        .Modulo = Domain.MngGlossary.GetText("procedure")
                        ' A non-zero subprocess id is added to the name: activity 12 with
                        ' subprocess 3 gives "PROCEDURE X [12/3]", otherwise "PROCEDURE X [12]".
                        If itemParams IsNot Nothing AndAlso itemParams.SubProcessId <> 0 Then
                            .Nome = $"PROCEDURE {execInfo.NomeProcedure} [{atividadeId}/{itemParams.SubProcessId}]"
                        Else
                            .Nome = $"PROCEDURE {execInfo.NomeProcedure} [{atividadeId}]"
                        End If
                        .NomeArquivo = String.Empty
                        .ProcessoId = itemInfo.ProcessoId
                        .TipoAnexo = Constantes.TipoAnexo.XML
                        .UserId = userId
                        .SubProcessId = GetSubProcessId(itemParams)
                        ' The step id is only known on the blind path; on the due path EtapaId
                        ' keeps its default.
                        If itemParams IsNot Nothing Then .EtapaId = itemParams.StepId
                    End With

                    ' A returned id below 1 counts as failure and is routed through the Catch
                    ' block like any other error.
                    If Services.ItemWorkflow.Anexo.Create(anexoInserir) < 1 Then Throw New Exception("Item attachment could not be created!")
                End If
                Return True
            Catch exc As Exception
                Dim excMsg As New StringBuilder

                excMsg.AppendLine("WFWorkflow Procedure Module Error")
                ' AppendFormat adds no line break, so these four fields end up on one line
                ' separated by trailing spaces, with the full exception text after a blank line.
                excMsg.AppendFormat("ItemName : {0} ", itemInfo.Item.Nome)
                excMsg.AppendFormat("ItemWorkflowID : {0} ", itemInfo.Item.Id)
                excMsg.AppendFormat("ItemProcessoID : {0} ", itemInfo.Id)
                excMsg.AppendFormat("CounterID : {0} ", itemInfo.CounterId)

                excMsg.AppendLine("")
                excMsg.AppendLine(exc.ToString)

                Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvent, "WFWorkflow Procedure Module", excMsg.ToString, Monitoring.EventCodes.Workflow, Nothing)
                ' Every failure ends here after raising a Workflow error event, which is how both
                ' ExecMethod overloads detect it.
                Return False
            End Try

        End Function


        ''' <summary>
        ''' Gera o arquivo de saída padrão do WFXMLPath
        ''' </summary>
        ''' <param name="responseData">Tabela com dados da consulta</param>
        ''' <returns>Conteúdo XML gerado a partir dos dados da consulta</returns>
        Friend Shared Function GetExportContent(ByVal atividadeId As Integer, ByVal responseData As DataTable, ByVal aliasAnexo As String) As String

            Dim conteudo As New System.Text.StringBuilder
            ' The root element defaults to PROCEXEC_ plus the activity id, for example
            ' PROCEXEC_12, and is replaced by aliasAnexo when that is not blank.
            Dim ativAlias As String = $"PROCEXEC_{atividadeId}"
            If (Not String.IsNullOrWhiteSpace(aliasAnexo)) Then ativAlias = aliasAnexo

            Using TW As New IO.StringWriter(conteudo)
                Dim XW As New System.Xml.XmlTextWriter(TW)
                XW.WriteStartElement(ativAlias)

                Dim row, col As Integer
                ' An empty table still yields a single ITEM holding every column. Integer, Long,
                ' Double and Single columns get "0"; any other type, Decimal included, gets an
                ' empty value.
                If responseData.Rows.Count < 1 Then
                    XW.WriteStartElement("ITEM")
                    For col = 0 To responseData.Columns.Count - 1
                        XW.WriteStartElement(responseData.Columns(col).ColumnName)
                        If responseData.Columns(col).DataType Is GetType(Integer) _
                            OrElse responseData.Columns(col).DataType Is GetType(Long) _
                            OrElse responseData.Columns(col).DataType Is GetType(Double) _
                            OrElse responseData.Columns(col).DataType Is GetType(Single) Then
                            XW.WriteString("0")
                        Else
                            XW.WriteString(String.Empty)
                        End If
                        XW.WriteEndElement()
                    Next
                    XW.WriteEndElement()
                Else
                    ' Each row becomes one ITEM, with one child per column named after the column.
                    ' Values are written as CDATA from ToString, so a DBNull cell becomes empty
                    ' CDATA.
                    For row = 0 To responseData.Rows.Count - 1
                        XW.WriteStartElement("ITEM")
                        For col = 0 To responseData.Columns.Count - 1
                            XW.WriteStartElement(responseData.Columns(col).ColumnName)
                            XW.WriteCData(responseData.Rows(row)(col).ToString)
                            XW.WriteEndElement()
                        Next
                        XW.WriteEndElement()
                    Next
                End If

                XW.WriteEndElement()

                ' Closing the writer flushes pending output into the StringBuilder before it is
                ' read.
                XW.Close()
            End Using

            ' The writer emitted no declaration, so one is prepended by hand, followed by CRLF.
            ' Its encoding label is fixed text and does not come from the StringWriter.
            Return $"<?xml version=""1.0"" encoding=""ISO-8859-1""?>{vbCrLf}{conteudo.ToString}"
        End Function
    End Class
End Namespace
