Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.Library.ContextManagement

''' <summary>
''' Static service facade over the domain helpers: dynamic fields and context values, users and
''' recipients, stored procedures, deadline e-mails and settings.
''' </summary>
Public Class Tools

    ''' <summary>
    ''' Replaces the %%[...]%% fields of texto with the item's values.
    ''' </summary>
    Public Shared Function TrataCamposDinamicos(texto As String, itemParams As ItemParametro) As String
        Return Domain.Tools.Dados.TrataCamposDinamicos(texto, itemParams)
    End Function

    ''' <summary>
    ''' Same, with the fields read from a step item of an item process.
    ''' </summary>
    Public Shared Function TrataCamposDinamicos(texto As String, etapaItemId As Integer, itemProcessoId As Integer) As String
        Dim itemParams As New ItemParametro With {.EtapaItem = ItemProcesso.EtapaItem.GetInfo(etapaItemId), .ItemProcesso = ItemProcesso.GetInfo(itemProcessoId)}
        Return Domain.Tools.Dados.TrataCamposDinamicos(texto, itemParams)
    End Function

    ''' <summary>
    ''' True when the portal runs its new page template: the "Lorvavex.Content.UseNewTemplate" setting,
    ''' or "ztemplate2022.aspx" as the default template (the rule of the portal's module settings page).
    ''' </summary>
    Public Shared Function IsNewTemplate() As Boolean
        Return Library.Settings.GetSetting(Of Boolean)("Lorvavex.Content.UseNewTemplate", False) OrElse ValdaRex.Management.Settings.AppSettings.DefaultTemplate = "ztemplate2022.aspx"
    End Function

    Public Shared Function GetDataValue(itemParams As ItemParametro, valuePath As String) As Object
        Return Domain.Tools.Dados.GetItemValue(itemParams, valuePath)
    End Function

    Public Shared Function GetValueList(processoId As Integer) As Dictionary(Of String, String)
        Return Domain.Tools.Dados.GetValueList(processoId)
    End Function

    Public Shared Function ListDataValues(processoId As Integer) As Dictionary(Of String, String)
        Return Domain.Tools.Dados.GetValueList(processoId)
    End Function

    Public Shared Function GetDetailedValueList(processoId As Integer) As IEnumerable(Of ContextItems)
        Return Domain.Tools.ContextManager.GetDetailedValueList(processoId)
    End Function

    Public Shared Function ListContext() As Dictionary(Of String, String)
        Return Domain.Tools.Context.List()
    End Function

    Public Shared Function ListAttachmentsWithValue(processoId As Integer) As Dictionary(Of String, String)
        Return Domain.Tools.Dados.ListAttachmentsWithValue(processoId)
    End Function

    Public Shared Sub SetContextParams(processId As Integer, itemWorkflowId As Integer, stepItemId As Integer, subProcessId As Integer)
        Domain.Context.ContextManager.SetParams(processId, itemWorkflowId, stepItemId, subProcessId)
    End Sub

    Public Shared Function ListProcessContextData(processId As Integer) As IEnumerable(Of ContextVariable)
        Return Domain.Context.ContextManager.ListProcessContextData(processId)
    End Function

    Public Shared Function GetUserName(userId As Integer) As String
        Return Domain.Tools.Dados.GetUserName(userId)
    End Function

    Public Shared Function GetUserLogin(userId As Integer) As String
        Return Domain.Tools.Dados.GetUserLogin(userId)
    End Function

    ''' <summary>
    ''' Users of an access list, by id with their names.
    ''' </summary>
    Public Shared Function GetAllUsers(listaAcesso As String) As Dictionary(Of Integer, String)
        Return Domain.Tools.Dados.GetAllUsers(listaAcesso)
    End Function

    Public Shared Function GetAllUserIds(listaAcesso As String) As List(Of Integer)
        Return Domain.Engine.Execucao.GetAllUsers(listaAcesso)
    End Function

    ''' <summary>
    ''' The e-mail addresses of a recipient list with agent tokens. Without replaceExecUsers the
    ''' agent tokens are kept.
    ''' </summary>
    Public Shared Function GetDestinatariosEmail(itemParams As ItemParametro, listaDestinatarios As String, Optional replaceExecUsers As Boolean = True) As String
        Return Domain.Engine.Acao.getDestinatarios(itemParams, listaDestinatarios, replaceExecUsers)
    End Function

    Public Shared Sub AtualizaAcoesSLA(ByRef itemParams As ItemParametro, ByRef etapaItemInfo As Objects.EtapaItem, slaDefinitions As SLAExecInfo)
        Domain.Engine.SLAExec.AtualizaAcoesSLA(itemParams, etapaItemInfo, slaDefinitions)
    End Sub

    ''' <summary>
    ''' True when the deadline value, after its dynamic fields are replaced, fits its type.
    ''' </summary>
    Public Shared Function ValidaPrazo(prazoTipo As Constantes.TipoPrazo, valorPrazo As String, itemParams As ItemParametro) As Boolean
        Try
            Domain.Engine.Acao.ValidaPrazo(Domain.Tools.Dados.TrataCamposDinamicos(valorPrazo, itemParams), prazoTipo)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function GetProcedureParams(connectionAlias As String, procedureName As String) As DataTable
        Return Domain.Tools.Dados.GetProcedureParams(connectionAlias, procedureName)
    End Function

    Public Shared Function ExecuteProcedure(connectionAlias As String, procedureName As String, procedureParams As ArrayList, itemParams As ItemParametro) As DataTable
        Return Domain.Tools.Dados.ExecuteProcedure(connectionAlias, procedureName, procedureParams, itemParams)
    End Function

    ''' <summary>
    ''' Aliases of the configured connection strings.
    ''' </summary>
    Public Shared Function ListConnectionStrings() As ArrayList
        Return New DrataVia.ConnectionString.Connection().ListAliases()
    End Function

    ''' <summary>
    ''' The e-mail of a deadline; it is stored under the deadline's id.
    ''' </summary>
    Public Shared Function GetEmailInfo(prazoId As Integer) As Objects.Email
        Return Domain.Email.GetInfo(prazoId)
    End Function

    Public Shared Function CreateEmailInfo(ByRef emailInfo As Objects.Email) As Integer
        Return Domain.Email.Create(emailInfo)
    End Function

    Public Shared Sub UpdateEmailInfo(ByRef emailInfo As Objects.Email)
        Domain.Email.Update(emailInfo)
    End Sub

    Public Shared Function GetTimespanFromConfig(configTag As String) As TimeSpan?
        Return Domain.Tools.Dados.GetTimespanFromConfig(configTag)
    End Function

    Public Shared Function isGUID(value As String) As Boolean
        Dim parsed As Guid
        Return Guid.TryParse(value, parsed)
    End Function

End Class
