' Records SLA deadlines for a process item as a non-interactive workflow step. The activity
' configuration holds "tipoSLA", "etapaid" and per-SLA keys "SLA_<id>" (value) and "SLA_<id>_TYPE"
' (deadline type). At run time ExecMethod turns those keys into an SLAExecInfo and passes it, with
' the item's step record, to Services.Tools.AtualizaAcoesSLA. On import and export, RelatedItems
' reports which SLAs the configuration references, GravaConfig rewrites step and SLA ids through
' the import mapping, and UpdateActivity remaps a single key.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Services.ItemProcesso
Imports DrataVia.WFWorkflow.Services.Processo
Imports DrataVia.WFWorkflow.Services.UI

Public Class ItemSLA1

    Inherits LorvavexComponentFactory
    Implements Objects.Interfaces.IWFLModule,
               Objects.Interfaces.IWFLBlindExec,
               Objects.Interfaces.IWFLImportActivityUpdate

#Region " Object Properties "

    Public Event ReturnItem As Objects.Interfaces.IWFLModule.ReturnItemEventHandler Implements Objects.Interfaces.IWFLModule.ReturnItem

    ReadOnly Property IsInteractive As Boolean Implements Objects.Interfaces.IWFLModule.IsInteractive
        Get
            Return False
        End Get
    End Property

    ReadOnly Property ModuleGuid As String Implements Objects.Interfaces.IWFLModule.ModuleGuid
        Get
            Return "C4BBBE8E-E24A-473E-8B7B-692FDF939F6C"
        End Get
    End Property


#End Region

#Region " Methods "

    ''' <summary>
    ''' Does no work and reports success; the SLA update happens in ExecMethod.
    ''' </summary>
    Public Function BlindExecute(ByVal AtividadeId As Integer) As Boolean Implements Objects.Interfaces.IWFLBlindExec.BlindExecute

        Return True

    End Function

    Public Function DeleteItem(ByVal AtividadeId As Integer) As Boolean Implements Objects.Interfaces.IWFLModule.DeleteItem

        Return True

    End Function

    Public Function RecuperaConfig(ByVal AtividadeId As Integer) As String Implements Objects.Interfaces.IWFLModule.RecuperaConfig
        ' No configuration text is exported; the settings are read from individual activity keys
        ' instead.
        Return String.Empty

    End Function

    ''' <summary>
    ''' Get related items for export
    ''' </summary>
    Public Function RelatedItems(atividadeId As Integer) As IEnumerable(Of RelatedItemsInfo) Implements Interfaces.IWFLModule.RelatedItems

        Dim atividadeInfo = Configuration.Atividade.GetInfo(atividadeId)
        ' Gives Nothing rather than an empty list when "slaitem" is blank, so callers must check
        ' for Nothing.
        If String.IsNullOrWhiteSpace(atividadeInfo.LeConfiguracao(Of String)("slaitem", String.Empty)) Then

            Return Nothing

        Else

            Dim rItemsList As New List(Of RelatedItemsInfo)
            Dim slaList = Configuration.SLA.List()

            ' If we have the list of item to transfer
            For Each sla In slaList
                ' Each registered SLA is tested, and only those with a non-blank "SLA_<id>" value
                ' count. For example, SLA 7 with "SLA_7" set to "48" yields an SLAID entry for 7
                ' named after that SLA.
                If Not String.IsNullOrWhiteSpace(atividadeInfo.LeConfiguracao(Of String)(String.Format("SLA_{0}", sla.Id), String.Empty)) Then

                    Dim activiryIds As New RelatedItemsInfo(Constantes.Importacao.TipoMapeamento.SLAID, sla.Id)
                    activiryIds.ItemName = sla.Nome
                    rItemsList.Add(activiryIds)

                End If
            Next

            ' return the result
            Return rItemsList

        End If

    End Function

    ''' <summary>
    ''' Save the configuration in the activity
    ''' </summary>
    Public Sub GravaConfig(importIdentifier As String, processoId As Integer, atividadeId As Integer, configuracao As String, updateValue As Boolean) Implements Objects.Interfaces.IWFLModule.GravaConfig

        Dim activityInfo As Atividade = Configuration.Atividade.GetInfo(atividadeId)

        Dim tipoSLA As String = activityInfo.LeConfiguracao(Of String)("tipoSLA", String.Empty)
        Dim etapaId As Integer = activityInfo.LeConfiguracao(Of Integer)("etapaid", 0)

        ' The SLA keys, including the "_TYPE" ones, are copied before ClearConfig wipes the
        ' activity. Moving this after the clear would lose them.
        Dim slaCfgs = activityInfo.ListConfigs()
        Dim currentSlaConfigs As New Dictionary(Of String, String)
        For Each cfg As String In slaCfgs
            If cfg.StartsWith("SLA_") Then
                currentSlaConfigs.Add(cfg, activityInfo.LeConfiguracao(Of String)(cfg, String.Empty))
            End If
        Next

        ' Removes every key. Only tipoSLA, etapaid for STEP, and the SLA keys are written back, so
        ' any other key is dropped.
        activityInfo.ClearConfig()

        activityInfo.GravaConfiguracao("tipoSLA", tipoSLA)
        ' Only step SLAs store a step id. For other types, etapaid is not rewritten.
        If (tipoSLA = "STEP") Then
            activityInfo.GravaConfiguracao("etapaid", Services.Processo.Import.GetMappedValue(importIdentifier, Objects.Constantes.Importacao.TipoMapeamento.Etapa, etapaId))
        End If

        For Each SLA In currentSlaConfigs.Keys
            ' Extracts the source id from both key forms. For example, "SLA_12_TYPE" gives "12";
            ' if that maps to "30", the key becomes "SLA_30_TYPE" with the old value.
            Dim SLAOriginalID As String = SLA.Replace("SLA_", String.Empty).Replace("_TYPE", String.Empty)
            Dim slaDestinoID As String = Services.Processo.Import.GetMappedValue(importIdentifier, Objects.Constantes.Importacao.TipoMapeamento.SLAID, SLAOriginalID)
            Dim dstSlaCfg As String = SLA.Replace(SLAOriginalID, slaDestinoID)
            activityInfo.GravaConfiguracao(dstSlaCfg, currentSlaConfigs(SLA))

            ' Reports each rewritten key to the import so later mapping passes can act on it.
            Services.Processo.Import.UpdateActivityConfig(importIdentifier, atividadeId, dstSlaCfg)
        Next

    End Sub

    Public Sub Initialize(ByVal Item As Objects.Execucao.ItemParametro, ByVal ParamId As Integer) Implements Objects.Interfaces.IWFLModule.Initialize

    End Sub

    ''' <summary>
    ''' Allows update the if info from the relatedItemInfo
    ''' </summary>
    Public Sub UpdateActivity(ByRef activityInfo As Atividade, mappingInfo As Objects.Abstractions.ImportMapping, configName As String, configValue As String) Implements Interfaces.IWFLImportActivityUpdate.UpdateActivity

        ' The value is looked up through the Etapa mapping. A blank result leaves the existing key
        ' unchanged.
        Dim newSlaId As String = mappingInfo.GetMappedValue(Constantes.Importacao.TipoMapeamento.Etapa, configValue)

        If Not String.IsNullOrWhiteSpace(newSlaId) Then

            activityInfo.GravaConfiguracao(configName, newSlaId)

        End If

    End Sub

    ''' <summary>
    ''' Main execution flow
    ''' </summary>
    ''' <returns>RetornoAtividade value, no next execution time in this activity, no info returned (Success/Fail)</returns>
    ''' <remarks>No context in this execution, no processo</remarks>
    Public Function ExecMethod(ByRef ExecParams As Objects.Execucao.ExecParametros) As Objects.Constantes.RetornoAtividade Implements Objects.Interfaces.IWFLBlindExec.ExecMethod

        Try

            Dim etapaInfo As Objects.EtapaItem

            Dim activityInfo As Atividade = Configuration.Atividade.GetInfo(ExecParams.ItemInfo.AtividadeId)

            ' Create the SLAExecInfo object
            Dim slaExecInfo As New Execucao.SLAExecInfo
            slaExecInfo.EtapaId = activityInfo.LeConfiguracao(Of Integer)("etapaid", 0)
            ' Only the exact text "PROC" marks a process SLA; any other value, including blank, is
            ' handled as a step SLA.
            slaExecInfo.IsProcessSLA = activityInfo.LeConfiguracao(Of String)("tipoSLA", String.Empty).Equals("PROC")
            slaExecInfo.SLAValues = New List(Of Execucao.SLAExecInfo.SLAValueDefinition)

            ' Load SLA values from configuration
            For Each slaCfg In (From sc As String In activityInfo.ListConfigs Where sc.StartsWith("SLA_") And Not sc.EndsWith("_TYPE"))

                Dim slaDef As Execucao.SLAExecInfo.SLAValueDefinition

                ' A non-numeric id makes CInt throw, which ends in the catch block and returns
                ' Erro.
                slaDef.SLAId = CInt(slaCfg.Replace("SLA_", String.Empty))
                Dim slaType As Short = 0
                ' If the type is missing or unparsable, slaType stays 0 and the SLA gets deadline
                ' type 0.
                Short.TryParse(activityInfo.LeConfiguracao(Of String)(String.Format("SLA_{0}_TYPE", slaDef.SLAId), String.Empty), slaType)
                slaDef.SLAType = CType(slaType, Constantes.TipoPrazo)
                slaDef.SLAValue = activityInfo.LeConfiguracao(Of String)(String.Format("SLA_{0}", slaDef.SLAId), String.Empty)

                ' SLAs with a blank value are not passed on.
                If Not String.IsNullOrWhiteSpace(slaDef.SLAValue) Then
                    slaExecInfo.SLAValues.Add(slaDef)
                End If

            Next

            ' Load etapa info, if is not PROC SLA 
            etapaInfo = Nothing
            If slaExecInfo.IsProcessSLA = False Then

                ' Find the item in etapa
                ' Pega o item etapa relacionado ao item na etapa carregada.
                etapaInfo = Services.ItemProcesso.EtapaItem.List(ExecParams.ItemInfo.ItemProcesso.Id, slaExecInfo.EtapaId, False, 0, Nothing).FirstOrDefault

            Else

                ' Process SLAs use the process's initial step, and etapaInfo stays Nothing.
                slaExecInfo.EtapaId = ExecParams.ItemInfo.Processo.EtaInicial

            End If

            ' Atualiza as informações
            ' Gravar informação para o primeiro e o último para não ficar muita atividade gravando informação de SLA
            DrataVia.WFWorkflow.Services.Tools.AtualizaAcoesSLA(ExecParams.ItemInfo, etapaInfo, slaExecInfo)

            Return Objects.Constantes.RetornoAtividade.Sucesso

        Catch ex As Exception

            ' Any failure is logged as critical and reported as Erro instead of being rethrown.
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Critical, "ItemSLA.Exec", ex.ToString, DrataVia.Monitoring.EventCodes.ExceptionCaught, Nothing)
            Return Objects.Constantes.RetornoAtividade.Erro

        End Try

    End Function

#End Region


End Class
