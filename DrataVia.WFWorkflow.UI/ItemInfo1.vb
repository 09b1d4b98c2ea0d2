' Writes configured values onto a process item as a workflow step that needs no user interaction.
' Name, status, ten parameters and a subprocess title go onto either the main workflow item or its
' subprocess record. Colour and priority go onto the item's process entry or the subprocess.
' GetConfig reads each setting from the activity configuration, resolves dynamic fields and packs
' the results into a "keyþvalue|" string. ItemInfoParams parses that string, or an older
' positional "|" list, back into properties, and ExecutaItem applies them. The %%EMPTY%% marker
' survives dynamic resolution and becomes an empty string only when written, which makes it the
' way to clear a field.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.Monitoring

Public Class ItemInfo1
    Inherits Services.UI.LorvavexComponentFactory
    Implements IWFLModule, IWFLBlindExec, IWFLDueExec
    ''' <summary>
    ''' False marks the module as running without user interaction.
    ''' </summary>
    Public ReadOnly Property IsInteractive() As Boolean Implements IWFLModule.IsInteractive
        Get
            Return False
        End Get
    End Property

    'Identificação do módulo de integração (OBS: substituir pelo Módulo de Integração)
    Public ReadOnly Property ModuleGuid() As String Implements IWFLModule.ModuleGuid
        Get
            Return "C54FD91E-6D86-488E-B448-F2BEED66537D"
        End Get
    End Property
    ''' <summary>
    ''' Accepts every activity unconditionally; the real work happens in ExecMethod.
    ''' </summary>
    Public Function BlindExecute(ByVal AtividadeId As Integer) As Boolean Implements IWFLBlindExec.BlindExecute
        Return True
    End Function

    'Método que apaga dados ao apagar o processo (nao implementado)
    Public Function DeleteItem(ByVal AtividadeId As Integer) As Boolean Implements IWFLModule.DeleteItem
        Return True
    End Function

    'Método que recupera os campos de configuração do módulo de integração (nao implementado)
    Public Function RecuperaConfig(ByVal AtividadeId As Integer) As String Implements IWFLModule.RecuperaConfig
        Return String.Empty
    End Function

    'Método que efetua o controle dos itens relacionados (nao implementado)
    Public Function RelatedItems(atividadeId As Integer) As IEnumerable(Of RelatedItemsInfo) Implements IWFLModule.RelatedItems
        ' Callers receive Nothing here, not an empty sequence.
        Return Nothing
    End Function

    Public Event ReturnItem As IWFLModule.ReturnItemEventHandler Implements IWFLModule.ReturnItem

    ''' <summary>
    ''' The class has no fields, and settings are read from the activity configuration on each
    ''' GetConfig call, so nothing is kept between calls.
    ''' </summary>
    Public Sub Initialize(ByVal Item As ItemParametro, ByVal ParamId As Integer) Implements IWFLModule.Initialize
    End Sub

    ''' <summary>
    ''' Does nothing; settings are read through Atividade.LeConfiguracao rather than stored by this
    ''' module.
    ''' </summary>
    Public Sub GravaConfig(ByVal importIdentifier As String, ByVal processoId As Integer, ByVal atividadeId As Integer, ByVal configuracao As String, ByVal updateValue As Boolean) Implements IWFLModule.GravaConfig
    End Sub

    ''' <summary>
    ''' Blind path: the configuration is resolved against ExecParams.ItemInfo and applied in the
    ''' same call, and the Boolean outcome is mapped to Sucesso or Erro. Failures are already logged
    ''' inside ExecutaItem.
    ''' </summary>
    Public Function ExecMethod(ByRef ExecParams As ExecParametros) As RetornoAtividade Implements IWFLBlindExec.ExecMethod
        If ExecutaItem(ExecParams.ItemInfo, ExecParams.UserId, GetConfig(ExecParams.ItemInfo.AtividadeId, ExecParams.ItemInfo)) Then
            Return RetornoAtividade.Sucesso
        Else
            Return RetornoAtividade.Erro
        End If
    End Function

    ''' <summary>
    ''' Due path: returns the resolved configuration string in the keyþvalue| format that the due
    ''' ExecMethod accepts as executeParams, so dynamic fields are evaluated when this runs.
    ''' </summary>
    Public Function PrepareExec(ByRef itemParams As ItemParametro) As String Implements IWFLDueExec.PrepareExec
        Return GetConfig(itemParams.AtividadeId, itemParams)
    End Function

    Private Function GetConfig(atividadeId As Integer, itemInfo As ItemParametro) As String
        ' Each setting is looked up by a fixed key, and the same keys are matched in
        ' ItemInfoParams, so a key renamed here must also be renamed there.
        Dim atividade = Services.Processo.Configuration.Atividade.GetInfo(atividadeId)
        Dim config As New System.Text.StringBuilder
        ' Every key is written even when its value is empty, and each pair ends with |, so the
        ' result always contains þ and is parsed by the keyed branch, not the legacy one. When
        ' parsed, a value containing | or þ is cut at that character.
        config.AppendFormat("nomeitemþ{0}|", ReplaceDynamic("nomeitem", atividade, itemInfo))
        config.AppendFormat("statusitemþ{0}|", ReplaceDynamic("statusitem", atividade, itemInfo))
        config.AppendFormat("coritemþ{0}|", ReplaceDynamic("coritem", atividade, itemInfo))
        config.AppendFormat("itemparam1þ{0}|", ReplaceDynamic("itemparam1", atividade, itemInfo))
        config.AppendFormat("itemparam2þ{0}|", ReplaceDynamic("itemparam2", atividade, itemInfo))
        config.AppendFormat("itemparam3þ{0}|", ReplaceDynamic("itemparam3", atividade, itemInfo))
        config.AppendFormat("itemparam4þ{0}|", ReplaceDynamic("itemparam4", atividade, itemInfo))
        config.AppendFormat("itemparam5þ{0}|", ReplaceDynamic("itemparam5", atividade, itemInfo))
        config.AppendFormat("itemparam6þ{0}|", ReplaceDynamic("itemparam6", atividade, itemInfo))
        config.AppendFormat("itemparam7þ{0}|", ReplaceDynamic("itemparam7", atividade, itemInfo))
        config.AppendFormat("itemparam8þ{0}|", ReplaceDynamic("itemparam8", atividade, itemInfo))
        config.AppendFormat("itemparam9þ{0}|", ReplaceDynamic("itemparam9", atividade, itemInfo))
        config.AppendFormat("itemparam10þ{0}|", ReplaceDynamic("itemparam10", atividade, itemInfo))
        config.AppendFormat("prioridadeþ{0}|", ReplaceDynamic("prioridade", atividade, itemInfo))
        config.AppendFormat("updatesptitleþ{0}|", ReplaceDynamic("updatesptitle", atividade, itemInfo))
        Return config.ToString()
    End Function

    Private Function ReplaceDynamic(propertyname As String, atividade As Atividade, itemInfo As ItemParametro) As String
        ' A setting that is not configured defaults to an empty string.
        Dim originalValue = atividade.LeConfiguracao(Of String)(propertyname, String.Empty)
        ' The marker is returned untouched so dynamic field processing cannot alter it; GetEmpty
        ' turns it into an empty string only at write time.
        If originalValue.Equals("%%EMPTY%%", StringComparison.InvariantCultureIgnoreCase) Then
            Return originalValue
        End If
        Return Tools.TrataCamposDinamicos(originalValue, itemInfo)
    End Function

    ''' <summary>
    ''' Rebuilds the item context from ids because only ids and the prepared string arrive here. A
    ''' failure is raised as an exception because this method has no return value to report it.
    ''' </summary>
    Public Sub ExecMethod(atividadeId As Integer, etapaItemId As Integer, itemProcessoId As Integer, userId As Integer, executeParams As String) Implements IWFLDueExec.ExecMethod
        Dim itemParams As New ItemParametro
        itemParams.ItemProcesso = Services.ItemProcesso.GetInfo(itemProcessoId)
        itemParams.EtapaItem = Services.ItemProcesso.EtapaItem.GetInfo(etapaItemId, Nothing)
        itemParams.AtividadeId = atividadeId
        If Not ExecutaItem(itemParams, userId, executeParams) Then
            Throw New Exception("WFWorkflow ItemInfo module error")
        End If
    End Sub

    Private Function ExecutaItem(ByRef ItemParams As ItemParametro, userId As Integer, executeParams As String) As Boolean
        Try
            ' Parsing happens inside the Try, so a legacy string with fewer than three entries, or
            ' a known key without þ, ends in the Catch and returns False.
            Dim _C As New ItemInfoParams(executeParams)
            Dim _UpdateMain As Boolean = True
            ' Only steps inside a subprocess read updatemain. Its text, which defaults to "false",
            ' is converted implicitly to Boolean: "true" sends name, status and parameters to the
            ' main workflow item, and "false" sends them to the subprocess record. Text that
            ' cannot be converted throws and is caught below.
            If ItemParams.EtapaItem.SubProcessId > 0 Then _UpdateMain = Services.Processo.Configuration.Atividade.GetInfo(ItemParams.AtividadeId).LeConfiguracao(Of String)("updatemain", "false")
            ' Loaded at most once and shared by both update blocks, so the subprocess is saved by
            ' a single Update at the end.
            Dim _SpInfo As IWSubprocess = Nothing
            ' Blank values are skipped, so unconfigured fields keep their current value; only
            ' %%EMPTY%% clears a field.
            If _C.UpdatesItemWorkflow Then
                If _UpdateMain Then
                    If Not String.IsNullOrWhiteSpace(_C.NomeItem) Then
                        ItemParams.ItemProcesso.Item.Nome = GetEmpty(_C.NomeItem)
                    End If
                    If Not String.IsNullOrWhiteSpace(_C.StatusItem) Then
                        ItemParams.ItemProcesso.Item.Status = GetEmpty(_C.StatusItem)
                    End If
                    If Not String.IsNullOrWhiteSpace(_C.ItemParam1) Then
                        ItemParams.ItemProcesso.Item.Param1 = GetEmpty(_C.ItemParam1)
                    End If
                    If Not String.IsNullOrWhiteSpace(_C.ItemParam2) Then
                        ItemParams.ItemProcesso.Item.Param2 = GetEmpty(_C.ItemParam2)
                    End If
                    If Not String.IsNullOrWhiteSpace(_C.ItemParam3) Then
                        ItemParams.ItemProcesso.Item.Param3 = GetEmpty(_C.ItemParam3)
                    End If
                    If Not String.IsNullOrWhiteSpace(_C.ItemParam4) Then
                        ItemParams.ItemProcesso.Item.Param4 = GetEmpty(_C.ItemParam4)
                    End If
                    If Not String.IsNullOrWhiteSpace(_C.ItemParam5) Then
                        ItemParams.ItemProcesso.Item.Param5 = GetEmpty(_C.ItemParam5)
                    End If
                    If Not String.IsNullOrWhiteSpace(_C.ItemParam6) Then
                        ItemParams.ItemProcesso.Item.Param6 = GetEmpty(_C.ItemParam6)
                    End If
                    If Not String.IsNullOrWhiteSpace(_C.ItemParam7) Then
                        ItemParams.ItemProcesso.Item.Param7 = GetEmpty(_C.ItemParam7)
                    End If
                    If Not String.IsNullOrWhiteSpace(_C.ItemParam8) Then
                        ItemParams.ItemProcesso.Item.Param8 = GetEmpty(_C.ItemParam8)
                    End If
                    If Not String.IsNullOrWhiteSpace(_C.ItemParam9) Then
                        ItemParams.ItemProcesso.Item.Param9 = GetEmpty(_C.ItemParam9)
                    End If
                    If Not String.IsNullOrWhiteSpace(_C.ItemParam10) Then
                        ItemParams.ItemProcesso.Item.Param10 = GetEmpty(_C.ItemParam10)
                    End If

                    ' Saves the main item with every field set above; SubprocessTitle is applied
                    ' only in the subprocess branch.
                    Services.ItemWorkflow.Update(ItemParams.ItemProcesso.Item)
                Else
                    ' Name and status go to the subprocess's ItemName and ItemStatus instead of
                    ' the main item. Nothing is saved here; the save happens after the process
                    ' block.
                    _SpInfo = Services.ItemProcesso.SubProcess.GetInfo(ItemParams.EtapaItem.SubProcessId)
                    If Not String.IsNullOrWhiteSpace(_C.NomeItem) Then
                        _SpInfo.ItemName = GetEmpty(_C.NomeItem)
                    End If
                    If Not String.IsNullOrWhiteSpace(_C.StatusItem) Then
                        _SpInfo.ItemStatus = GetEmpty(_C.StatusItem)
                    End If
                    If Not String.IsNullOrWhiteSpace(_C.ItemParam1) Then
                        _SpInfo.Param1 = GetEmpty(_C.ItemParam1)
                    End If
                    If Not String.IsNullOrWhiteSpace(_C.ItemParam2) Then
                        _SpInfo.Param2 = GetEmpty(_C.ItemParam2)
                    End If
                    If Not String.IsNullOrWhiteSpace(_C.ItemParam3) Then
                        _SpInfo.Param3 = GetEmpty(_C.ItemParam3)
                    End If
                    If Not String.IsNullOrWhiteSpace(_C.ItemParam4) Then
                        _SpInfo.Param4 = GetEmpty(_C.ItemParam4)
                    End If
                    If Not String.IsNullOrWhiteSpace(_C.ItemParam5) Then
                        _SpInfo.Param5 = GetEmpty(_C.ItemParam5)
                    End If
                    If Not String.IsNullOrWhiteSpace(_C.ItemParam6) Then
                        _SpInfo.Param6 = GetEmpty(_C.ItemParam6)
                    End If
                    If Not String.IsNullOrWhiteSpace(_C.ItemParam7) Then
                        _SpInfo.Param7 = GetEmpty(_C.ItemParam7)
                    End If
                    If Not String.IsNullOrWhiteSpace(_C.ItemParam8) Then
                        _SpInfo.Param8 = GetEmpty(_C.ItemParam8)
                    End If
                    If Not String.IsNullOrWhiteSpace(_C.ItemParam9) Then
                        _SpInfo.Param9 = GetEmpty(_C.ItemParam9)
                    End If
                    If Not String.IsNullOrWhiteSpace(_C.ItemParam10) Then
                        _SpInfo.Param10 = GetEmpty(_C.ItemParam10)
                    End If
                    If Not String.IsNullOrWhiteSpace(_C.SubprocessTitle) Then
                        _SpInfo.Title = GetEmpty(_C.SubprocessTitle)
                    End If
                End If
            End If
            ' Colour and priority follow the step's own SubProcessId, independent of updatemain,
            ' so a subprocess step puts the colour on the subprocess record even when updatemain
            ' is true.
            If _C.UpdatesItemProcess Then
                If ItemParams.EtapaItem.SubProcessId < 1 Then
                    If Not String.IsNullOrWhiteSpace(_C.CorItem) Then
                        ItemParams.ItemProcesso.StatusColor = GetEmpty(_C.CorItem)
                    End If
                    ' Priority is applied only when it is numeric and a matching Prioridade entry
                    ' exists for the item's process; the stored value is that entry's Valor.
                    ' Subprocess steps do not apply priority.
                    If Not String.IsNullOrWhiteSpace(_C.Prioridade) AndAlso IsNumeric(_C.Prioridade) Then
                        Dim prData = Configuration.Prioridade.GetInfobyValue(_C.Prioridade, ItemParams.ItemProcesso.ProcessoId)
                        If prData IsNot Nothing Then
                            ItemParams.ItemProcesso.Prioridade = prData.Valor
                        End If
                    End If

                    Services.ItemProcesso.Update(ItemParams.ItemProcesso)
                Else
                    If Not String.IsNullOrWhiteSpace(_C.CorItem) Then
                        ' Reuses the record loaded in the workflow block when the subprocess
                        ' branch ran, so both sets of changes land in one save.
                        If _SpInfo Is Nothing Then
                            _SpInfo = Services.ItemProcesso.SubProcess.GetInfo(ItemParams.EtapaItem.SubProcessId)
                        End If
                        _SpInfo.ItemColor = GetEmpty(_C.CorItem)
                    End If
                End If
            End If
            ' Set only when a subprocess branch ran. The SubProcessInfo held on the parameters is
            ' cleared before Engine.UpdateSubProcessInfo receives them.
            If _SpInfo IsNot Nothing Then
                Services.ItemProcesso.SubProcess.Update(_SpInfo)
                ItemParams.SubProcessInfo = Nothing
                Engine.UpdateSubProcessInfo(ItemParams)
            End If
            Return True
        Catch ex As Exception
            ' Collects whatever identifiers can be reached, checking each level for Nothing, since
            ' the exception may stem from a missing item, process entry or step.
            Dim sb As New System.Text.StringBuilder
            sb.AppendLine("WFWorkflow File Module Error")
            If ItemParams IsNot Nothing Then
                If ItemParams.ItemProcesso IsNot Nothing Then
                    If ItemParams.ItemProcesso.Item IsNot Nothing Then
                        sb.AppendFormat("ItemName : {0} ", ItemParams.ItemProcesso.Item.Nome)
                        sb.AppendFormat("ItemWorkflowID : {0} ", ItemParams.ItemProcesso.Item.Id)
                    Else
                        sb.AppendLine("ItemParams.ItemProcesso.Item is null ")
                    End If
                    sb.AppendFormat("ItemProcessoID : {0} ", ItemParams.ItemProcesso.Id)
                    sb.AppendFormat("CounterID : {0} ", ItemParams.ItemProcesso.CounterId)
                Else
                    sb.AppendLine("ItemParams.ItemProcesso is null ")
                End If
            Else
                sb.AppendLine("ItemParams is null ")
            End If

            sb.AppendLine("")
            sb.AppendLine(ex.ToString)
            Monitoring.Events.Raise(EventTypes.ErrorConfig, "WFWorkflow ItemInfo Module", sb.ToString, EventCodes.Fileinfomodule, Nothing)
            ' Failure is reported only through the monitoring event and this return value.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The comparison ignores case, so "%%empty%%" also clears. Every caller checks for blank
    ''' values first, so value is never Nothing here.
    ''' </summary>
    Private Function GetEmpty(value As String) As String
        If value.Equals("%%EMPTY%%", StringComparison.InvariantCultureIgnoreCase) Then
            Return String.Empty
        End If
        Return value
    End Function

    ''' <summary>
    ''' Parsed form of the configuration string. A property left Nothing means the setting was
    ''' absent, and callers treat blank values the same as absent ones.
    ''' </summary>
    Private Class ItemInfoParams
        Public Property NomeItem As String
        Public Property StatusItem As String
        Public Property CorItem As String
        Public Property ItemParam1 As String
        Public Property ItemParam2 As String
        Public Property ItemParam3 As String
        Public Property ItemParam4 As String
        Public Property ItemParam5 As String
        Public Property ItemParam6 As String
        Public Property ItemParam7 As String
        Public Property ItemParam8 As String
        Public Property ItemParam9 As String
        Public Property ItemParam10 As String
        Public Property Prioridade As String
        Public Property SubprocessTitle As String
        Public Sub New(paramConfig As String)
            If Not String.IsNullOrWhiteSpace(paramConfig) Then

                ' A string with no þ at all is read in the older positional format.
                If paramConfig.IndexOf("þ") = -1 Then
                    LoadCompatibilityValues(paramConfig)
                Else
                    Dim configs As New List(Of String)
                    ' Example: "nomeitemþ|statusitemþAprovado|" splits into three entries.
                    ' NomeItem becomes "", StatusItem becomes "Aprovado", and the trailing empty
                    ' entry has the key "", which matches no case. Unknown keys are ignored, and a
                    ' repeated key keeps its last value.
                    configs.AddRange(paramConfig.Split("|"))
                    For i = 0 To configs.Count - 1
                        ' A known key must be followed by þ; otherwise indexing the split result
                        ' at 1 throws.
                        Dim paramName = configs.Item(i).Split("þ")(0)
                        Select Case paramName
                            Case "nomeitem" : NomeItem = configs.Item(i).Split("þ")(1)
                            Case "statusitem" : StatusItem = configs.Item(i).Split("þ")(1)
                            Case "coritem" : CorItem = configs.Item(i).Split("þ")(1)
                            Case "itemparam1" : ItemParam1 = configs.Item(i).Split("þ")(1)
                            Case "itemparam2" : ItemParam2 = configs.Item(i).Split("þ")(1)
                            Case "itemparam3" : ItemParam3 = configs.Item(i).Split("þ")(1)
                            Case "itemparam4" : ItemParam4 = configs.Item(i).Split("þ")(1)
                            Case "itemparam5" : ItemParam5 = configs.Item(i).Split("þ")(1)
                            Case "itemparam6" : ItemParam6 = configs.Item(i).Split("þ")(1)
                            Case "itemparam7" : ItemParam7 = configs.Item(i).Split("þ")(1)
                            Case "itemparam8" : ItemParam8 = configs.Item(i).Split("þ")(1)
                            Case "itemparam9" : ItemParam9 = configs.Item(i).Split("þ")(1)
                            Case "itemparam10" : ItemParam10 = configs.Item(i).Split("þ")(1)
                            Case "prioridade" : Prioridade = configs.Item(i).Split("þ")(1)
                            Case "updatesptitle" : SubprocessTitle = configs.Item(i).Split("þ")(1)
                        End Select
                    Next
                End If
            End If
        End Sub
        ''' <summary>
        ''' Positions: 0 is name, 1 is status, 2 is colour, and 4 to 8 are parameters 1 to 5;
        ''' position 3 is not read. At least three entries are required. Example: "A|B|C|X|P1" has
        ''' five entries, so ItemParam1 is "P1" and ItemParam2 stays Nothing.
        ''' </summary>
        Private Sub LoadCompatibilityValues(paramConfig As String)
            Dim configs As New List(Of String)
            configs.AddRange(paramConfig.Split("|"))
            NomeItem = configs.Item(0)
            StatusItem = configs.Item(1)
            CorItem = configs.Item(2)
            If configs.Count > 4 Then ItemParam1 = configs.Item(4)
            If configs.Count > 5 Then ItemParam2 = configs.Item(5)
            If configs.Count > 6 Then ItemParam3 = configs.Item(6)
            If configs.Count > 7 Then ItemParam4 = configs.Item(7)
            If configs.Count > 8 Then ItemParam5 = configs.Item(8)
        End Sub

        ''' <summary>
        ''' Decides whether ExecutaItem touches the main item or the subprocess record at all.
        ''' Colour and priority are left out here because UpdatesItemProcess covers them.
        ''' </summary>
        Public ReadOnly Property UpdatesItemWorkflow As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(NomeItem) OrElse
                       Not String.IsNullOrWhiteSpace(StatusItem) OrElse
                       Not String.IsNullOrWhiteSpace(ItemParam1) OrElse
                       Not String.IsNullOrWhiteSpace(ItemParam2) OrElse
                       Not String.IsNullOrWhiteSpace(ItemParam3) OrElse
                       Not String.IsNullOrWhiteSpace(ItemParam4) OrElse
                       Not String.IsNullOrWhiteSpace(ItemParam5) OrElse
                       Not String.IsNullOrWhiteSpace(ItemParam6) OrElse
                       Not String.IsNullOrWhiteSpace(ItemParam7) OrElse
                       Not String.IsNullOrWhiteSpace(ItemParam8) OrElse
                       Not String.IsNullOrWhiteSpace(ItemParam9) OrElse
                       Not String.IsNullOrWhiteSpace(ItemParam10) OrElse
                       Not String.IsNullOrWhiteSpace(SubprocessTitle)
            End Get
        End Property

        ''' <summary>
        ''' A non-numeric priority still makes this True, so ItemProcesso.Update can run with only a
        ''' colour change or with no change at all.
        ''' </summary>
        Public ReadOnly Property UpdatesItemProcess As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(CorItem) OrElse
                       Not String.IsNullOrWhiteSpace(Prioridade)
            End Get
        End Property
    End Class
End Class
