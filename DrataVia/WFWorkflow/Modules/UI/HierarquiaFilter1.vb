' Keeps hierarchy records tied to a workflow activity. When an item passes through that activity
' without user input, it turns a value read from an XML file into a role restriction on the item
' for the next activity. ExecMethod asks BuscaEtapaSeguinte for the successor activity and
' GetRoleId for the role, and creates the restriction only when the role is nonzero. For
' configuration transfer, RecuperaConfig serializes an activity's records, GravaConfig
' deserializes and recreates them under a given process and activity, and DeleteItem removes them.
' GravaConfig shares parent-id mappings with other imports of the same process through two context
' dictionaries keyed by the process id.
Imports DrataVia.Objects
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Services
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports Telerik.Web.UI

Namespace WFWorkflow.Modules.UI
Public Class HierarquiaFilter1
    Inherits Services.UI.LorvavexComponentFactory
    Implements IWFLModule,IWFLBlindExec


    Public ReadOnly Property IsInteractive As Boolean Implements Interfaces.IWFLModule.IsInteractive
        Get
            Return False
        End Get
    End Property


    Public ReadOnly Property ModuleGuid As String Implements Interfaces.IWFLModule.ModuleGuid
        Get
            Return "79CA6394-5884-42FF-9946-87CD68763CA2"
        End Get
    End Property


    Public Function BlindExecute(ByVal AtividadeId As Integer) As Boolean Implements IWFLBlindExec.BlindExecute
        Return True
    End Function

    ''' <summary>
    ''' Returns True when the activity is missing or has id 0, and also after deleting every
    ''' hierarchy record listed for the activity's process and id, one at a time by Codigo.
    ''' </summary>
    Public Function DeleteItem(ByVal AtividadeId As Integer) As Boolean Implements IWFLModule.DeleteItem
        Dim _Atividade = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(AtividadeId)
        If (_Atividade Is Nothing) OrElse (_Atividade.Id = 0) Then Return True

        Dim arlListaTrans = Modules.Domain.Hierarquia.List(_Atividade.ProcessoId, _Atividade.Id)

        For Each objInnerHierarquia In arlListaTrans
            Modules.Domain.Hierarquia.Delete(objInnerHierarquia.Codigo)
        Next
        Return True
    End Function


    Public Function RecuperaConfig(AtividadeId As Integer) As String Implements Interfaces.IWFLModule.RecuperaConfig
        Dim Atividade = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(AtividadeId)
        ' An unknown activity yields an empty string rather than Nothing.
        If (Atividade Is Nothing) OrElse (Atividade.Id = 0) Then Return ""

        Dim arlListaTrans = Modules.Domain.Hierarquia.List(Atividade.ProcessoId, Atividade.Id)

        ' Each record is cast into a list typed List(Of Hierarquia), so the serialized text has
        ' the same type that GravaConfig passes to GetObjectFromString when reading it back.
        Dim arlListaSerializacao As List(Of Modules.Objects.Hierarquia) = New List(Of Modules.Objects.Hierarquia)
        For contInt As Integer = 0 To CInt(arlListaTrans.Count()) - 1
            arlListaSerializacao.Add(CType(arlListaTrans(contInt), Modules.Objects.Hierarquia))
        Next

        Return DrataVia.Library.Objects.ConvertObjectToString(arlListaSerializacao)
    End Function

    Public Function RelatedItems(atividadeId As Integer) As IEnumerable(Of DrataVia.WFWorkflow.Objects.RelatedItemsInfo) Implements Interfaces.IWFLModule.RelatedItems
        Dim Atividade = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(atividadeId)
        ' Unlike RecuperaConfig, an unknown activity yields Nothing rather than an empty result.
        If (Atividade Is Nothing) OrElse (Atividade.Id = 0) Then Return Nothing

        Dim arlListaTrans = Modules.Domain.Hierarquia.List(Atividade.ProcessoId, Atividade.Id)
        Dim arlListaSerializacao As List(Of DrataVia.WFWorkflow.Objects.RelatedItemsInfo) = New List(Of DrataVia.WFWorkflow.Objects.RelatedItemsInfo)
        For contInt As Integer = 0 To CInt(arlListaTrans.Count()) - 1
            ' RoleId is an integer used as a condition, so only records with a nonzero RoleId are
            ' reported. Each is reported as an ATTRIBUTE mapping, the same mapping type
            ' GravaConfig uses to translate RoleId on import.
            If arlListaTrans(contInt).RoleId Then
                arlListaSerializacao.Add(New DrataVia.WFWorkflow.Objects.RelatedItemsInfo(Constantes.Importacao.TipoMapeamento.ATTRIBUTE, arlListaTrans(contInt).RoleId))
            End If
        Next
        Return arlListaSerializacao
    End Function

    Public Sub GravaConfig(ByVal importIdentifier As String, ByVal processoId As Integer, ByVal atividadeId As Integer, ByVal configuracao As String, ByVal updateValue As Boolean) Implements Interfaces.IWFLModule.GravaConfig
        Dim _Importing As Integer
        Dim _HasParent As Boolean
        ' With updateValue, the activity's existing records are deleted first; without it, the
        ' imported records are added alongside any already there.
        If updateValue Then DeleteItem(atividadeId)

        'recuperar lista
        Dim arlListaTransacao As List(Of Modules.Objects.Hierarquia) = CType(Library.Objects.GetObjectFromString(GetType(List(Of Modules.Objects.Hierarquia)), configuracao), List(Of Modules.Objects.Hierarquia))

        'recupera lista de dependencias das hierarquias
        Dim _ImportHash As Dictionary(Of Integer, Integer) = CType(Library.Context.GetContextValue("PRO" & processoId & "_HIERPARENTS"), Dictionary(Of Integer, Integer))
        ' HIERPARENTS maps a parent id from the imported data to the id it received in this
        ' process; this method reads it but does not add to it.
        If _ImportHash Is Nothing Then _ImportHash = New Dictionary(Of Integer, Integer)

        'recupera hierarquias cujo parent nao foi ainda importado
        Dim _ChildList As Dictionary(Of Integer, Integer) = CType(Library.Context.GetContextValue("PRO" & processoId & "_HIERCHILDS"), Dictionary(Of Integer, Integer))
        ' HIERCHILDS collects records whose parent was not found in HIERPARENTS, keyed by their
        ' new id with the unmapped parent id as value; it is written back to the context after the
        ' loop.
        If _ChildList Is Nothing Then _ChildList = New Dictionary(Of Integer, Integer)

        'iterar por ela
        For contInt As Integer = 0 To arlListaTransacao.Count - 1
            'create a new id for the entity, so it doesn't overlap with the id being imported
            arlListaTransacao(contInt).Codigo = 0
            arlListaTransacao(contInt).AtividadeId = atividadeId
            arlListaTransacao(contInt).ProcessoId = processoId
            ' Example: with HIERPARENTS holding 15 to 42, a record with Parent 15 is stored with
            ' Parent 42, while a record with Parent 99 keeps 99 and, if Create gives it id 120, is
            ' queued in HIERCHILDS as 120 to 99.
            If _ImportHash.ContainsKey(arlListaTransacao(contInt).Parent) Then
                arlListaTransacao(contInt).Parent = _ImportHash(arlListaTransacao(contInt).Parent)
                ' _HasParent is False once the parent has been remapped and True while it still
                ' needs resolving, so it marks a pending parent rather than the presence of one.
                _HasParent = False
            Else
                _HasParent = True
            End If

            ' Translates the role id from the source data through the import mapping for this
            ' importIdentifier, under the ATTRIBUTE type.
            arlListaTransacao(contInt).RoleId = Services.Processo.Import.GetMappedValue(importIdentifier, Constantes.Importacao.TipoMapeamento.ATTRIBUTE, arlListaTransacao(contInt).RoleId)

            ' Create returns the new id; any value below 1 stops the import with an exception.
            _Importing = Modules.Domain.Hierarquia.Create(arlListaTransacao(contInt))
            If _Importing < 1 Then Throw New Exception("Error importing hierarchy info!")

            ' Dictionary.Add throws if the new id is already a key in HIERCHILDS.
            If _HasParent Then _ChildList.Add(_Importing, arlListaTransacao(contInt).Parent)
        Next

        Library.Context.SetContextValue("PRO" & processoId & "_HIERCHILDS", _ChildList)
    End Sub

    Public Event ReturnItem As IWFLModule.ReturnItemEventHandler Implements IWFLModule.ReturnItem

    Public Sub Initialize(Item As ItemParametro, ParamId As Integer) Implements Interfaces.IWFLModule.Initialize
    End Sub


    ''' <summary>
    ''' Returns Erro only when an exception escapes this method. Failures inside GetRoleId are
    ''' logged there and yield 0, so the item then gets no restriction and OK is returned.
    ''' </summary>
    Public Function ExecMethod(ByRef ExecParams As ExecParametros) As RetornoAtividade Implements Interfaces.IWFLBlindExec.ExecMethod
        Dim _Atividade As DrataVia.WFWorkflow.Objects.Atividade
        Dim _Restricao As ItemRestricao


        Try

            _Atividade = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(ExecParams.ItemInfo.AtividadeId)
            _Restricao = New ItemRestricao()
            ' BuscaEtapaSeguinte returns 0 when it finds no successor activity, and that 0 is used
            ' as the AcaoId unchanged.
            _Restricao.AcaoId = Me.BuscaEtapaSeguinte(ExecParams.ItemInfo.AtividadeId)
            _Restricao.AcaoTipo = ComponenteProcesso.Atividade
            _Restricao.Item = CType(ExecParams.ItemInfo.ItemProcesso, DrataVia.WFWorkflow.Objects.ItemProcesso)
            _Restricao.Restricao = GetRoleId(ExecParams.ItemInfo, ExecParams.UserId)
            ' A zero role means no restriction is created for the item.
            If _Restricao.Restricao <> 0 Then
                Services.ItemProcesso.CriaRestricao(_Restricao)
            End If

            Return RetornoAtividade.OK

        Catch ex As Exception
            Dim sb As StringBuilder = New StringBuilder
            sb.AppendLine("WFWorkflow File Module Error")
            sb.AppendFormat("ItemName : {0} ", ExecParams.ItemInfo.ItemProcesso.Item.Nome)
            sb.AppendFormat("ItemWorkflowID : {0} ", ExecParams.ItemInfo.ItemProcesso.Item.Id)
            sb.AppendFormat("ItemProcessoID : {0} ", ExecParams.ItemInfo.ItemProcesso.Id)
            sb.AppendFormat("CounterID : {0} ", ExecParams.ItemInfo.ItemProcesso.CounterId)


            sb.AppendLine("")
            sb.AppendLine(ex.ToString)
            ' Logged as MethodError, whereas GetRoleId logs its own failures as MethodFailure.
            Monitoring.Events.Raise(Monitoring.EventTypes.MethodError, "WFWorkflow HierarchyFilter Module", sb.ToString, Monitoring.EventCodes.ERROR_WFWF_MODULE, Nothing)
            Return RetornoAtividade.Erro
        End Try
    End Function

    Public Function BuscaEtapaSeguinte(ByVal AtividadeId As Integer) As Integer

        Dim _Atividade = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(AtividadeId)
        Dim Saidas = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.ListSaidas(AtividadeId)
        Dim eventos As IEnumerable(Of Evento)
        Dim escalateEventId As Integer = 0

        ' An activity with no outputs has no next step, so 0 is returned; otherwise only the first
        ' output is followed.
        If Saidas.Count < 1 Then Return 0

        eventos = DrataVia.WFWorkflow.Services.Processo.Configuration.Evento.List(_Atividade.ProcessoId, Saidas(0).Id, 12)
        Dim Evt As Evento

        ' The first event leading straight to an activity wins. An event leading to an exception
        ' event is only remembered, and a later one overwrites an earlier one.
        For Each Evt In eventos
            If Evt.SucessorTipo = ComponenteProcesso.Atividade Then
                Return Evt.SucessorId
            Else
                If Evt.SucessorTipo = ComponenteProcesso.ExceptionEvent Then
                    escalateEventId = Evt.SucessorId
                End If
            End If
        Next

        ' Falls back to the events of the remembered exception event and returns the first
        ' activity they lead to; 0 is returned when neither search finds one.
        If escalateEventId > 0 Then
            eventos = DrataVia.WFWorkflow.Services.Processo.Configuration.Evento.List(_Atividade.ProcessoId, escalateEventId, 5)
            For Each Evt In eventos
                If Evt.SucessorTipo = ComponenteProcesso.Atividade Then
                    Return Evt.SucessorId
                End If
            Next
        End If

        Return 0
    End Function


    Public Function GetRoleId(ByVal ItemParams As DrataVia.WFWorkflow.Objects.Execucao.ItemParametro, UserId As Integer) As Integer
        Try

            Dim filePath As String
            Dim fileName As String
            Dim nameAttr As String
            Dim valueAttr As Integer

            ' Example: for item process id 37, the file read is Hierarquia_37.xml, appended to the
            ' path GetItemPath returns for the item.
            filePath = DrataVia.WFWorkflow.Services.ItemWorkflow.GetItemPath(ItemParams.ItemProcesso.Item,True) & "Hierarquia_" & ItemParams.ItemProcesso.Id.ToString & ".xml"

            Dim doc As New System.Xml.XmlDocument
            doc.Load(filePath)

            Dim root As System.Xml.XmlElement
            Dim Hier As Modules.Objects.Hierarquia
            root = doc.DocumentElement

            ' The root element must carry name and value attributes. A missing attribute, or a
            ' value that cannot convert to Integer, raises an exception that lands in the catch
            ' below.
            nameAttr = root.Attributes("name").Value
            valueAttr = root.Attributes("value").Value

            ' Finds the record configured for this process and activity that matches the value; no
            ' match is treated as an error.
            Hier = Modules.Domain.Hierarquia.GetRelated(ItemParams.Processo.Id, ItemParams.AtividadeId, valueAttr)
            If Hier Is Nothing Then Throw New Exception(String.Format("The mapping hierarchy cannot be found for value {0}", valueAttr))

            ' The history entry records the name attribute at Debug level, formatted into the
            ' glossary text hieradded.
            Services.ItemWorkflow.Historico.Create(ItemParams, String.Format(Modules.Domain.MngGlossary.GetText("hieradded"), nameAttr), HistoryLogLevel.Debug,0,UserId)
            Return Hier.RoleId

        Catch ex As Exception
            Dim sb As StringBuilder = New StringBuilder
            sb.AppendLine("WFWorkflow Hierarchy Filter Module Error")
            sb.AppendFormat("ItemName : {0} ", ItemParams.ItemProcesso.Item.Nome)
            sb.AppendFormat("ItemWorkflowID : {0} ", ItemParams.ItemProcesso.Item.Id)
            sb.AppendFormat("ItemProcessoID : {0} ", ItemParams.ItemProcesso.Id)
            sb.AppendFormat("CounterID : {0} ", ItemParams.ItemProcesso.CounterId)

            sb.AppendLine("")
            sb.AppendLine(ex.ToString)
            Monitoring.Events.Raise(Monitoring.EventTypes.MethodFailure, "WFWorkflow HierarchyFilter Module", sb.ToString, Monitoring.EventCodes.ERROR_WFWF_MODULE, Nothing)
            ' Every failure, from loading the file to the record lookup, returns 0, which
            ' ExecMethod reads as no restriction.
            Return 0
        End Try
    End Function

End Class
End Namespace
