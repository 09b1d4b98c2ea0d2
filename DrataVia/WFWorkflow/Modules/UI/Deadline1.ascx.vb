' Manages the deadline definitions attached to a workflow activity and turns them into scheduled
' actions for a process item. RecuperaConfig serializes an activity's deadlines, GravaConfig reads
' them back with remapped ids and upserts them, and DeleteItem removes them. At run time
' BlindExecute checks whether every deadline can be resolved to a date without the user; if so,
' ExecMethod schedules them directly. Otherwise Initialize calls BindList, which schedules what it
' can resolve and lists the rest in the repeater, and btnok_Click saves the entered dates and
' raises ReturnItem. ItemParams lives in ViewState across postbacks, while the two flags only live
' for one request.
Imports DrataVia.ValdaRex.Management
Imports DrataVia.WFWorkflow.Modules.Domain
Imports System.Web.UI.WebControls
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports System.Text
Imports DrataVia.WFWorkflow.Objects.Constantes.Importacao
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.Processo
Imports DrataVia.WFWorkflow.Modules.Objects
Imports DrataVia.WFWorkflow.Services.UI

Namespace WFWorkflow.Modules.UI
Partial Public Class Deadline1
    Inherits LorvavexComponentFactory
    Implements IWFLModule
    Implements IWFLBlindExec

    ''' <summary>
    ''' Reset by BindList just before DataBind and set to True by lstdeadlines_ItemDataBound when a
    ''' bound row is mandatory; BindList reads it right after binding to pick the label text.
    ''' </summary>
    Private _hasRequiredValues As Boolean
    ''' <summary>
    ''' Set by BindList when at least one deadline was scheduled from its dynamic value; Initialize
    ''' reads it to decide whether to finish silently.
    ''' </summary>
    Private _presetUsed As Boolean

#Region "Properties"
    Public ReadOnly Property IsInteractive As Boolean Implements IWFLModule.IsInteractive
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property ModuleGuid() As String Implements IWFLModule.ModuleGuid
        Get
            Return "B84B5761-79EC-4773-AF92-9D00E2843DE1"
        End Get
    End Property

    ''' <summary>
    ''' Kept in ViewState so the item is still available when btnok_Click runs on a postback; the
    ''' stored object therefore has to be serializable.
    ''' </summary>
    Private Property ItemParams() As ItemParametro
        Get
            Return DirectCast(ViewState("ItemParams"), ItemParametro)
        End Get
        Set(ByVal value As ItemParametro)
            ViewState.Add("ItemParams", value)
        End Set
    End Property
#End Region


    ''' <summary>
    ''' Deletes each of the activity's deadlines by Id and returns True; an exception from Delete is
    ''' not caught and reaches the caller.
    ''' </summary>
    Public Function DeleteItem(AtividadeId As Integer) As Boolean Implements IWFLModule.DeleteItem
        Dim deadlineList As IEnumerable(Of Modules.Objects.Deadline) = Domain.Deadline.List(AtividadeId)

        For i As Integer = 0 To deadlineList.Count - 1
            Domain.Deadline.Delete(deadlineList.ElementAtOrDefault(i).Id)
        Next

        Return True
    End Function

    ''' <summary>
    ''' The serialized type is List(Of Deadline), the same type GravaConfig deserializes, so the two
    ''' methods must change together.
    ''' </summary>
    Public Function RecuperaConfig(AtividadeId As Integer) As String Implements IWFLModule.RecuperaConfig
        Dim deadlineList As IEnumerable(Of Modules.Objects.Deadline) = Domain.Deadline.List(AtividadeId)
        Dim lprazos As New List(Of Modules.Objects.Deadline)

        For i As Integer = 0 To deadlineList.Count - 1
            lprazos.Add(deadlineList.ElementAtOrDefault(i))
        Next

        Return Library.Objects.ConvertObjectToString(lprazos)
    End Function

    Public Function RelatedItems(atividadeId As Integer) As IEnumerable(Of RelatedItemsInfo) Implements IWFLModule.RelatedItems
        Return Nothing
    End Function


    ''' <summary>
    ''' With updateValue False every incoming deadline is created. With True, a stored deadline with
    ''' the same mapped PrazoId is updated in place, and stored ones left unmatched are deleted.
    ''' Example: stored PrazoIds 5 and 7, incoming mapped to 5 and 9, gives 5 updated, 9 created and
    ''' 7 deleted.
    ''' </summary>
    Public Sub GravaConfig(importIdentifier As String, processoId As Integer, atividadeId As Integer, configuracao As String, ByVal updateValue As Boolean) Implements IWFLModule.GravaConfig
        Dim lPrazos As List(Of Modules.Objects.Deadline) = DirectCast(Library.Objects.GetObjectFromString(GetType(List(Of Modules.Objects.Deadline)), configuracao), List(Of Modules.Objects.Deadline))
        Dim lprazosdb As New List(Of Modules.Objects.Deadline)
        If updateValue Then
            lprazosdb = Domain.Deadline.List(atividadeId).ToList
        End If

        For Each pr1 As Modules.Objects.Deadline In lPrazos
            Dim deadlineItem As Modules.Objects.Deadline = pr1
            ' Clearing the Id keeps ids from the exported data out of Update; only a match below
            ' gives the item a local Id.
            deadlineItem.Id = 0
            deadlineItem.AtividadeId = atividadeId

            ' The mapping must happen before the match below, which compares against local
            ' PrazoIds.
            deadlineItem.PrazoId = Import.GetMappedValue(importIdentifier, TipoMapeamento.Prazo, deadlineItem.PrazoId)

            If updateValue Then
                Dim pz As Modules.Objects.Deadline = lprazosdb.Where(Function(d) d.PrazoId = deadlineItem.PrazoId).Select(Function(d) d).FirstOrDefault
                If pz IsNot Nothing Then
                    deadlineItem.Id = pz.Id
                    ' Removing the match leaves only unmatched rows for the delete loop. A second
                    ' incoming deadline with the same PrazoId then finds no match and is created.
                    lprazosdb.Remove(pz)
                End If
            End If

            If deadlineItem.Id > 0 Then
                Domain.Deadline.Update(deadlineItem)
            Else
                Domain.Deadline.Create(deadlineItem)
            End If

        Next

        ' The list is empty when updateValue is False, so nothing is deleted in that case.
        If lprazosdb IsNot Nothing Then
            For i As Integer = 0 To lprazosdb.Count - 1
                Domain.Deadline.Delete(lprazosdb(i).Id)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Raised when the interactive step ends, with OK or Erro and an empty id list.
    ''' </summary>
    Public Event ReturnItem(ByVal result As RetornoAtividade, ByVal coutersId As List(Of Integer)) Implements IWFLModule.ReturnItem

    ''' <summary>
    ''' Returns True when the activity needs no user input: there are no deadlines, or every
    ''' ValorDinamico is non-blank and resolves to a date. Any exception is logged and counts as
    ''' False.
    ''' </summary>
    Public Function BlindExecute(AtividadeId As Integer) As Boolean Implements IWFLBlindExec.BlindExecute
        Try
            Dim dlCollection As IEnumerable(Of Modules.Objects.Deadline) = Domain.Deadline.List(AtividadeId)
            If dlCollection Is Nothing OrElse dlCollection.Count = 0 Then Return True

            Dim idList As List(Of String) = (From l As Modules.Objects.Deadline In dlCollection Select l.ValorDinamico).ToList
            If idList Is Nothing Then Return False

            Dim itemInfo As ItemParametro = Nothing
            ' Values are resolved against the request's WFLParams item when there is an HTTP
            ' context with that item.
            If System.Web.HttpContext.Current IsNot Nothing Then
                itemInfo = TryCast(System.Web.HttpContext.Current.Items("WFLParams"), ItemParametro)
            End If

            For i As Integer = 0 To idList.Count - 1
                'If values are not defined return false so the interface is called to user to fill
                If String.IsNullOrWhiteSpace(idList(i)) Then Return False
                Dim valueParam As Object = Nothing

                If itemInfo IsNot Nothing Then
                    valueParam = Services.Tools.GetDataValue(itemInfo, idList(i))
                Else
                    ' Without that item the stored ValorDinamico text itself has to parse as a
                    ' date.
                    valueParam = idList(i)
                End If

                ' IsDate accepts Date values and strings that parse as dates in the current
                ' culture.
                If valueParam Is Nothing OrElse Not IsDate(valueParam) Then Return False
            Next

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Exception, "DaedLine.BlindExecute()", ex.ToString, Monitoring.EventCodes.ActivityExecution, Nothing)
            Return False
        End Try

        Return True
    End Function


    ''' <summary>
    ''' Resolves and schedules each deadline against ExecParams.ItemInfo. A blank or non-date value
    ''' throws; the Catch logs the item identifiers and returns Erro, and schedules already created
    ''' for earlier deadlines stay in place.
    ''' </summary>
    Public Function ExecMethod(ByRef ExecParams As ExecParametros) As RetornoAtividade Implements IWFLBlindExec.ExecMethod
        Try
            Dim deadlines As IEnumerable(Of Modules.Objects.Deadline) = Domain.Deadline.List(ExecParams.ItemInfo.AtividadeId)

            Dim prazoInfo As Prazo
            For Each deadlineItem As Modules.Objects.Deadline In deadlines

                prazoInfo = Configuration.Prazo.GetInfo(deadlineItem.PrazoId)

                If String.IsNullOrWhiteSpace(deadlineItem.ValorDinamico) Then
                    Throw New Exception(String.Format("Interface needed for activity {0}", ExecParams.ItemInfo.AtividadeId))
                End If

                Dim valueParam As Object = Services.Tools.GetDataValue(ExecParams.ItemInfo, deadlineItem.ValorDinamico)
                If valueParam Is Nothing OrElse Not IsDate(valueParam) Then
                    Throw New Exception(String.Format("Interface needed for activity {0} the date received is not valid {1} [{2}]", ExecParams.ItemInfo.AtividadeId, deadlineItem.ValorDinamico, valueParam))
                End If

                CriaAcaoItem(prazoInfo, CDate(valueParam), ExecParams.ItemInfo)

            Next
            Return Constantes.RetornoAtividade.OK

        Catch ex As Exception
            Dim sb As New StringBuilder
            sb.AppendLine("ElvaNo File Module Error")
            sb.AppendFormat("ItemName : {0} ", ExecParams.ItemInfo.ItemProcesso.Item.Nome)
            sb.AppendFormat("ItemWorkflowID : {0} ", ExecParams.ItemInfo.ItemProcesso.Item.Id)
            sb.AppendFormat("ItemProcessoID : {0} ", ExecParams.ItemInfo.ItemProcesso.Id)
            sb.AppendFormat("CounterID : {0} ", ExecParams.ItemInfo.ItemProcesso.CounterId)
            sb.AppendLine("")
            sb.AppendLine(ex.ToString)

            Monitoring.Events.Raise(Monitoring.EventTypes.ExecError, "ElvaNo Deadline Module", sb.ToString, Monitoring.EventCodes.ModuleDeadline, Nothing)
            Return Constantes.RetornoAtividade.Erro
        End Try
    End Function

    ''' <summary>
    ''' When BindList leaves no rows to show, the step finishes at once with OK. If deadlines were
    ''' scheduled from presets this is silent; otherwise a warning is logged first. When rows
    ''' remain, the control waits for btnok_Click.
    ''' </summary>
    Public Sub Initialize(Item As ItemParametro, ParamId As Integer) Implements IWFLModule.Initialize
        ItemParams = Item
        _presetUsed = False
        BindList()

        ' Items.Count counts only the rows BindList bound, that is, deadlines that were given a
        ' NomePrazo.
        If _presetUsed AndAlso lstdeadlines.Items.Count = 0 Then
            RaiseEvent ReturnItem(RetornoAtividade.OK, New List(Of Integer))
        ElseIf lstdeadlines.Items.Count = 0 Then
            Dim atividadeInfo As Atividade = Configuration.Atividade.GetInfo(Item.AtividadeId)

            Monitoring.Events.Raise(Monitoring.EventTypes.ExecWarn, "ElvaNo Execution", "No deadlines found to be defined : " & atividadeInfo.Nome & " - Item : " & Item.ItemProcesso.Item.Nome, Monitoring.EventCodes.ModuleDeadline, Nothing)

            RaiseEvent ReturnItem(RetornoAtividade.OK, New List(Of Integer))
        End If
    End Sub

    ''' <summary>
    ''' Deadlines whose dynamic value resolves to a date and whose Prazo exists (Id &gt;= 1) are
    ''' scheduled now and skipped. The others get a display name, "N/A" or "Name [Stage]". The
    ''' DataSource filter depends on the NomePrazo values set in this loop, so enumerating lstprazos
    ''' a second time must return the same objects.
    ''' </summary>
    Private Sub BindList()
        Dim lstprazos As IEnumerable(Of Modules.Objects.Deadline) = Domain.Deadline.List(ItemParams.AtividadeId)

        Dim prazoINfo As Prazo
        For Each deadlineItem As Modules.Objects.Deadline In lstprazos
            prazoINfo = Configuration.Prazo.GetInfo(deadlineItem.PrazoId)

            If Not String.IsNullOrWhiteSpace(deadlineItem.ValorDinamico) Then
                Dim valueParam As Object = Services.Tools.GetDataValue(ItemParams, deadlineItem.ValorDinamico)
                If valueParam IsNot Nothing AndAlso IsDate(valueParam) AndAlso prazoINfo IsNot Nothing AndAlso prazoINfo.Id >= 1 Then
                    CriaAcaoItem(prazoINfo, CDate(valueParam), ItemParams)
                    _presetUsed = True
                    ' Skipping the naming step means the filter below leaves this deadline out of
                    ' the list, unless it already had a NomePrazo when it was loaded.
                    Continue For
                End If
            End If

            If prazoINfo Is Nothing OrElse prazoINfo.Id < 1 Then
                deadlineItem.NomePrazo = "N/A"
            Else
                deadlineItem.NomePrazo = String.Format("{0} [{1}]", prazoINfo.Nome, prazoINfo.Etapa.Nome)
            End If
        Next

        ' Must be reset before DataBind, because ItemDataBound sets it while binding and the check
        ' below reads it afterwards.
        _hasRequiredValues = False
        lstdeadlines.DataSource = (From p As Modules.Objects.Deadline In lstprazos Where Not String.IsNullOrWhiteSpace(p.NomePrazo) Select p).ToArray
        lstdeadlines.DataBind()

        If Not _hasRequiredValues Then
            Me.lblselect.Text = Domain.MngGlossary.GetText("informdeadlines") & Domain.MngGlossary.GetText("deadlinenreq")
        Else
            Me.lblselect.Text = Domain.MngGlossary.GetText("informdeadlines") & Domain.MngGlossary.GetText("deadlinereq")
        End If

        btnok.Text = Globalization.Glossary.GetText("ok", Nothing)
    End Sub

    ''' <summary>
    ''' Handles only data rows (Item and AlternatingItem), not headers or footers. It writes the
    ''' title and, when Obrigatorio is 1, adds an asterisk and turns on the validator. It also
    ''' stores the PrazoId in a hidden field that btnok_Click reads back.
    ''' </summary>
    Private Sub lstdeadlines_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles lstdeadlines.ItemDataBound
        If e.Item.ItemType <> ListItemType.AlternatingItem And e.Item.ItemType <> ListItemType.Item Then Exit Sub

        Dim deadlineItem As Modules.Objects.Deadline = DirectCast(e.Item.DataItem, Modules.Objects.Deadline)

        Dim lblTitle As Label = CType(e.Item.FindControl("lbltitle"), Label)
        lblTitle.Text = deadlineItem.NomePrazo

        Dim reqDeadline As RequiredFieldValidator = DirectCast(e.Item.FindControl("reqDeadline"), RequiredFieldValidator)

        If reqDeadline IsNot Nothing Then
            If deadlineItem.Obrigatorio = 1 Then
                _hasRequiredValues = True
                reqDeadline.Enabled = True
                reqDeadline.Visible = True
                reqDeadline.ErrorMessage = String.Format("* {0}", Domain.MngGlossary.GetText("msgreq"))
                lblTitle.Text = String.Format("* {0}", lblTitle.Text)
            Else
                reqDeadline.ErrorMessage = String.Empty
                reqDeadline.Visible = False
            End If
        End If

        ' The FindControl result is used without a check, so the item template must contain
        ' hiditemid.
        Dim itemid = DirectCast(e.Item.FindControl("hiditemid"), HiddenField)
        itemid.Value = deadlineItem.PrazoId.ToString

    End Sub

    ''' <summary>
    ''' For each row with a valid date, the entered day is set to 23:59:59. An existing scheduled
    ''' action for this item and Prazo is updated; otherwise a new one is created. Rows with a blank
    ''' or invalid date are skipped. Example: today's date becomes today at 23:59:59, which is later
    ''' than Now, so it is accepted; yesterday's date is rejected.
    ''' </summary>
    Private Sub btnok_Click(sender As Object, e As System.EventArgs) Handles btnok.Click
        Try

            For i As Integer = 0 To lstdeadlines.Items.Count - 1
                Dim lblDeadline As ServerControls.DatePicker = DirectCast(lstdeadlines.Items.Item(i).FindControl("dtdeadline"), ServerControls.DatePicker)

                If Not String.IsNullOrWhiteSpace(lblDeadline.Text) AndAlso IsDate(lblDeadline.Text) Then
                    Dim strid As String = CType(lstdeadlines.Items.Item(i).FindControl("hiditemid"), HiddenField).Value
                    Dim prazoInfo As Prazo = Configuration.Prazo.GetInfo(CInt(strid))

                    If prazoInfo IsNot Nothing AndAlso prazoInfo.Id >= 1 Then
                        Dim acaoItemInfo As AcaoItem = Services.ItemProcesso.AcaoItem.GetInfo(ItemParams.ItemProcesso.Id, prazoInfo.Id)
                        ' The text is parsed with CDate, so the current culture decides how day
                        ' and month are read.
                        Dim execDate As New Date(CDate(lblDeadline.Text).Year, CDate(lblDeadline.Text).Month, CDate(lblDeadline.Text).Day, 23, 59, 59)

                        ' A past date shows an alert and leaves without raising ReturnItem. Rows
                        ' before it in the list have already been saved.
                        If execDate < Now Then
                            SetModuleStartupScript("Error", String.Format("alert('{0}');", Domain.MngGlossary.GetText("errdeadelinedate")))
                            Exit Sub
                        End If

                        If acaoItemInfo Is Nothing OrElse acaoItemInfo.Id < 1 Then
                            'Nao existe nenhum agendamento para este prazo criado
                            CriaAcaoItem(prazoInfo, execDate, ItemParams)
                        Else
                            'Escreve com a nova data input
                            acaoItemInfo.Execucao = execDate
                            Services.ItemProcesso.AcaoItem.Update(acaoItemInfo)
                        End If
                    End If
                End If

            Next

            ' Reached only when every row was handled, which completes the interactive step.
            RaiseEvent ReturnItem(RetornoAtividade.OK, New List(Of Integer))
        Catch ex As Exception
            Dim sb As New StringBuilder
            sb.AppendLine("ElvaNo Module Error")
            sb.AppendFormat("ItemName : {0} ", ItemParams.ItemProcesso.Item.Nome)
            sb.AppendFormat("ItemWorkflowID : {0} ", ItemParams.ItemProcesso.Item.Id)
            sb.AppendFormat("ItemProcessoID : {0} ", ItemParams.ItemProcesso.Id)
            sb.AppendFormat("CounterID : {0} ", ItemParams.ItemProcesso.CounterId)
            sb.AppendLine("")
            sb.AppendLine(ex.ToString)

            Monitoring.Events.Raise(Monitoring.EventTypes.ExecError, "ElvaNo Deadline Module", sb.ToString, Monitoring.EventCodes.ModuleDeadline, Nothing)

            ' Any failure is logged with the item identifiers and ends the step with Erro.
            RaiseEvent ReturnItem(RetornoAtividade.Erro, New List(Of Integer))
        End Try
    End Sub

    ''' <summary>
    ''' Creates a "PRAZO" schedule for the item's process and subprocess. A CreateAgendamento result
    ''' below 1 is treated as failure and throws, and each caller's Catch reports it.
    ''' </summary>
    Private Sub CriaAcaoItem(ByVal prazoInfo As Prazo, ByVal execDate As Date, ByVal parametroItem As ItemParametro)
        Dim agendamento As New AgendamentoItem

        'Cria um novo agendamento
        agendamento.Execucao = execDate
        agendamento.ItemProcessoId = parametroItem.ItemProcesso.Id
        agendamento.PrazoId = prazoInfo.Id
        agendamento.Tipo = "PRAZO"
        agendamento.SubprocessId = parametroItem.SubProcessId

        If Services.ItemProcesso.AcaoItem.CreateAgendamento(agendamento) < 1 Then
            Throw New Exception("Could not create scheduled activity")
        End If

        ' The history entry is written only after the schedule exists. The glossary text
        ' "deadlinecreated" receives the short date as {0} and the deadline name as {1}.
        Services.ItemWorkflow.Historico.Create(parametroItem, String.Format(Domain.MngGlossary.GetText("deadlinecreated"), execDate.ToShortDateString, prazoInfo.Nome), HistoryLogLevel.System, 0, Settings.CurrentUser.Id)

    End Sub
End Class
End Namespace
