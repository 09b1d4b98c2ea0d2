' Attaches a user, taken from the activity's "seluser" setting, to a step item without showing any
' UI. The setting may contain dynamic fields, which TrataCamposDinamicos resolves. There are two
' ways to run it. ExecMethod with ExecParametros resolves and executes at once. Alternatively,
' PrepareExec resolves the value to be saved, and the five-argument ExecMethod later receives that
' saved string. Both paths end in ExecutaItem, which stores the user on the step item, writes a
' history entry, and logs any failure. RelatedItems reports the configured users as AcessoUsuario
' mapping entries.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports System.Text
Imports System.Web

Public Class AtribuiUsuario1
    Inherits DrataVia.WFWorkflow.Services.UI.LorvavexComponentFactory
    Implements Interfaces.IWFLModule
    Implements Interfaces.IWFLBlindExec
    Implements Interfaces.IWFLDueExec

#Region " PROPRIEDADES INTERFACE WFL"

#Region "IWFLModule"

    ''' <summary>
    ''' False because the work is done by the ExecMethod overloads instead of by user input.
    ''' </summary>
    Public ReadOnly Property IsInteractive() As Boolean Implements IWFLModule.IsInteractive
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property ModuleGuid() As String Implements IWFLModule.ModuleGuid
        Get
            Return "ACFDE8CE-9386-4C0D-A6B5-E6E8FA7EC3C7"
        End Get
    End Property

    Public Function DeleteItem(AtividadeId As Integer) As Boolean Implements IWFLModule.DeleteItem
        Return True
    End Function

    Public Function RecuperaConfig(ByVal AtividadeId As Integer) As String Implements IWFLModule.RecuperaConfig
        ' For example, activity 12 gives "ATRIBUIUSUARIO_12".
        Return String.Format("ATRIBUIUSUARIO_{0}", AtividadeId)
    End Function

    Public Function RelatedItems(atividadeId As Integer) As IEnumerable(Of RelatedItemsInfo) Implements IWFLModule.RelatedItems
        Dim strconfig As String
        Dim strconfig1 As String

        strconfig = Services.Processo.Configuration.Atividade.GetInfo(atividadeId).LeConfiguracao(Of String)("seluser", String.Empty)

        ' A blank setting returns Nothing rather than an empty list.
        If Not String.IsNullOrWhiteSpace(strconfig) Then
            ' A bare number is normalised to the list form, so "42" becomes "u42;". Any other text
            ' is passed on unchanged.
            If IsNumeric(strconfig) Then
                strconfig1 = String.Format("u{0};", strconfig)
            Else
                strconfig1 = strconfig
            End If
        Else
            Return Nothing
        End If

        Dim splitconfig As New List(Of String)
        splitconfig.AddRange(strconfig1.Split(";"c))

        Dim lst As New List(Of RelatedItemsInfo)

        ' Blank pieces are skipped; "u42;" splits into "u42" and "", which yields one entry.
        For idx As Integer = 0 To splitconfig.Count - 1
            If Not String.IsNullOrWhiteSpace(splitconfig(idx)) Then
                lst.Add(New RelatedItemsInfo(Importacao.TipoMapeamento.AcessoUsuario, splitconfig(idx)))
            End If
        Next

        Return lst
    End Function

    Public Sub GravaConfig(ImportIdentifier As String, ProcessoId As Integer, AtividadeId As Integer, Configuracao As String, UpdateValue As Boolean) Implements IWFLModule.GravaConfig

    End Sub

    Public Event ReturnItem(ByVal flag As RetornoAtividade, ByVal userList As System.Collections.Generic.List(Of Integer)) Implements IWFLModule.ReturnItem


    Public Sub Initialize(ByVal Item As ItemParametro, ByVal ParamId As Integer) Implements IWFLModule.Initialize
    End Sub
#End Region

#Region "IWFLBlindExec"


#End Region


#End Region


    Public Function BlindExecute(AtividadeId As Integer) As Boolean Implements IWFLBlindExec.BlindExecute
        ' Always returns True.
        Return True
    End Function

    Public Function ExecMethod(ByRef ExecParams As ExecParametros) As RetornoAtividade Implements IWFLBlindExec.ExecMethod

        ' This reads the configured value and resolves dynamic fields with TrataCamposDinamicos,
        ' as PrepareExec does.
        Dim user As String = Services.Processo.Configuration.Atividade.GetInfo(ExecParams.ItemInfo.AtividadeId).LeConfiguracao(Of String)("seluser", String.Empty)
        user = Tools.TrataCamposDinamicos(user, ExecParams.ItemInfo)

        ' The executing user is passed for the history record, and the resolved setting is passed
        ' as the value to attach.
        Dim IsOK As Boolean = ExecutaItem(ExecParams.ItemInfo.AtividadeId, ExecParams.ItemInfo.EtapaItem.Id, ExecParams.ItemInfo.ItemProcesso.Id, ExecParams.UserId, user)

        ' ExecutaItem has already logged any failure, so the caller only sees Erro.
        Return If(IsOK, RetornoAtividade.Continua, RetornoAtividade.Erro)

    End Function

    ''' <summary>
    ''' Preparar a linha de execução que será salva na tabela de Execução de Item.
    ''' </summary>
    ''' <param name="itemParams">Dados do item</param>
    ''' <returns>String preparada com dados que serão usados na execução em si.</returns>
    ''' <remarks>Não é obrigatório ter dados no ExecuteLine, então se não for um método parametrizável, basta retornar String.Empty para evitar gravação de dados.</remarks>
    Public Function PrepareExec(ByRef itemParams As Execucao.ItemParametro) As String Implements WFWorkflow.Objects.Interfaces.IWFLDueExec.PrepareExec
        Dim atividade As Atividade = Services.Processo.Configuration.Atividade.GetInfo(itemParams.AtividadeId)
        Dim varUser As String = atividade.LeConfiguracao(Of String)("seluser", String.Empty)

        ' The string returned here is what the five-argument ExecMethod receives later, so dynamic
        ' fields are fixed when the step is prepared, not when it executes.
        Return String.Format("{0}", Tools.TrataCamposDinamicos(varUser, itemParams))
    End Function

    Public Sub ExecMethod(atividadeId As Integer, etapaItemId As Integer, itemProcessoId As Integer, userId As Integer, executeParams As String) Implements WFWorkflow.Objects.Interfaces.IWFLDueExec.ExecMethod

        ' This overload has no return value, so a failed ExecutaItem is reported to the caller by
        ' throwing.
        If Not ExecutaItem(atividadeId, etapaItemId, itemProcessoId, userId, executeParams) Then Throw New Exception("WFWorkflow AttachUser module error")

    End Sub


    ''' <summary>
    ''' Common to both execution paths; executeParams is the already resolved user value, as text.
    ''' </summary>
    Private Function ExecutaItem(ByVal atividadeId As Integer, ByVal etapaItemId As Integer, ByVal itemProcessoId As Integer, ByVal userId As Integer, ByVal executeParams As String) As Boolean


        Dim user As String = executeParams

        ' Both lookups run before the Try, so a failure here reaches the caller instead of being
        ' logged and returning False.
        Dim itemProc As Objects.Interfaces.IWItemProcesso = Services.ItemProcesso.GetInfo(itemProcessoId)
        Dim etapaItemObj As Objects.EtapaItem = Services.ItemProcesso.EtapaItem.GetInfo(etapaItemId)

        Try

            ' The resolved value must be a numeric id. Text such as "u42" makes CInt throw, which
            ' is caught below and returns False before any history is written.
            etapaItemObj.UsuVinculado = CInt(user)
            Services.ItemProcesso.EtapaItem.Update(etapaItemObj)

            Dim userSel = UserInfoManager.GetUser(etapaItemObj.UsuVinculado)

            Dim historico As String
            ' An id with no matching user still counts as success, and the history records "N/A"
            ' as the name.
            If userSel IsNot Nothing Then
                historico = String.Format(MngGlossary.GetText("itemattached"), userSel.FullName)
            Else
                historico = String.Format(MngGlossary.GetText("itemattached"), "N/A")
            End If


            ' The history entry is credited to the executing userId, not to the user being
            ' attached.
            Services.ItemWorkflow.Historico.Create(etapaItemObj, itemProc, historico, Constantes.HistoryLogLevel.Success, ComponenteProcesso.Atividade, 0, 0, userId)

            Return True

        Catch ex As Exception
            ' The logged report gathers the item's name and ids ahead of the exception text, so
            ' the failing item can be identified.
            Dim builder As New Text.StringBuilder

            builder.AppendLine("WFWorkflow File Module Error")
            builder.AppendFormat("ItemName : {0} ", itemProc.Item.Nome)
            builder.AppendFormat("ItemWorkflowID : {0} ", itemProc.Item.Id)
            builder.AppendFormat("ItemProcessoID : {0} ", itemProc.Id)
            builder.AppendFormat("CounterID : {0} ", itemProc.CounterId)
            builder.AppendLine("")
            builder.AppendLine(ex.ToString)

            Monitoring.Events.Raise(Monitoring.EventTypes.EventError, "WFWorkflow AttachUser Module", builder.ToString, Monitoring.EventCodes.WFWorkflowProcessError)
            Return False
        End Try

    End Function


End Class
