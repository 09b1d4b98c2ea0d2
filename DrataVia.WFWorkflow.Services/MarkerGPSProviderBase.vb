' Builds the ordered list of marker steps for one process item in a GPS progress view. GetPoints
' reads the view's JSON configuration and lists the marker values recorded for the item. Each
' recorded step counts as executed unless it is the last one and IsMarkerExecuted finds its
' process or subprocess still open. The configured values positioned after the last recorded match
' are then appended as pending steps. ValidValues narrows the configured values to those the
' process defines, and CreateConfigurator loads the editing control from an embedded resource
' named after the assembly.
Imports DrataVia.WFWorkflow.Objects

Friend MustInherit Class MarkerGPSProviderBase
    Inherits GPSViewProvider

    ''' <summary>
    ''' Null, empty or whitespace text yields Nothing without calling the deserializer, which makes
    ''' GetPoints return Nothing.
    ''' </summary>
    Protected Friend Shared Function DeserializeConfiguration(cfg As String) As ViewMarkerConfig
        Dim obj = Nothing
        If Not String.IsNullOrWhiteSpace(cfg) Then
            obj = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ViewMarkerConfig)(cfg)
        End If
        Return obj
    End Function
    Friend Shared Function SerializeConfiguration(obj As ViewMarkerConfig) As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(obj)
    End Function

    ''' <summary>
    ''' Returns Nothing only when the view has no configuration. Otherwise it returns recorded steps
    ''' followed by pending configured steps, possibly an empty array.
    ''' </summary>
    Protected Function GetPoints(itemProcessoId As Integer, subprocessId As Integer, view As Objects.ProcessGPSView) As StepInfo()
        Dim item As Interfaces.IWItemProcesso = DrataVia.WFWorkflow.Services.ItemProcesso.GetInfo(itemProcessoId)
        Dim resultList As List(Of StepInfo) = Nothing

        Dim configOrderedMaxPosition As Integer = 0

        Dim cfg As ViewMarkerConfig = DeserializeConfiguration(view.Configuration)
        If cfg IsNot Nothing Then
            Dim configValues As IList(Of ViewMarkerConfigValue)
            If item IsNot Nothing Then
                Dim steps = Domain.Markers.List.ListGPS(item.Item.Id, item.ProcessoId, cfg.Marker, subprocessId)
                If steps IsNot Nothing Then
                    Dim lastStep = steps.LastOrDefault()
                    Dim lastStepId As Integer = 0
                    Dim lastStepSteps As String = String.Empty
                    ' Only the last recorded step can stay unexecuted. When it is closed,
                    ' lastStepId stays 0, so every step whose Id is not 0 counts as executed.
                    If lastStep IsNot Nothing AndAlso Not IsMarkerExecuted(lastStep, item.ProcessoId, item.Item.Id) Then
                        lastStepId = lastStep.Id
                        lastStepSteps = lastStep.ItemSteps
                    End If

                    ' A step is pending only when both its Id and its ItemSteps equal those of the
                    ' open last step. Executor names are looked up once per step.
                    resultList = (From s In steps
                                  Select New StepInfo() With {
                            .Name = s.MarkerValue,
                            .Executed = (
                            lastStepId <> s.Id OrElse
                            lastStepSteps <> s.ItemSteps
                        ),
                            .ExecutionDate = s.ExecDate,
                            .ExecutorId = s.ExecUserId,
                            .Executor = GetUsername(s.ExecUserId)
                        }).ToList
                End If
                ' With a known item, configured values are kept only if the process defines them
                ' for this marker. Without one, every configured value is used.
                configValues = ValidValues(cfg.Values, cfg.Marker, item.ProcessoId)
            Else
                configValues = cfg.Values
            End If
            ' An empty list lets the pending configured steps still be appended when nothing is
            ' recorded.
            resultList = If(resultList Is Nothing, New List(Of StepInfo)(), resultList)

            Dim configValuesLower As String() = (From v In configValues Select v.Value.ToLowerInvariant()).ToArray()

            ' Matching ignores case, and the last recorded step that matches any configured value
            ' marks the progress point.
            Dim lastExistingStep As StepInfo = (From s In resultList
                                                Where configValuesLower.Contains(s.Name.ToLowerInvariant())
                                                ).LastOrDefault()
            If lastExistingStep IsNot Nothing Then
                ' Example: configured A@1, B@2, C@3 and last recorded "b" give position 2, so only
                ' C becomes pending. With duplicate values the smallest position wins. With no
                ' match the position stays 0.
                configOrderedMaxPosition = (From f In configValues
                                            Where f.Value.Equals(lastExistingStep.Name, StringComparison.OrdinalIgnoreCase)
                                            Order By f.Position
                                            Select f.Position).FirstOrDefault()
            End If

            ' Pending steps carry only a name, so Executed is False and executor fields are empty.
            Dim newSteps = (From f In configValues
                            Where f.Position > configOrderedMaxPosition
                            Order By f.Position Ascending
                            Select New StepInfo() With {
                    .Name = f.Value
                }
            )

            resultList.AddRange(newSteps)
        End If
        Return If(resultList Is Nothing, Nothing, resultList.ToArray())
    End Function

    ''' <summary>
    ''' Marker names compare exactly, but values ignore case. The result keeps baseValues order and
    ''' is empty when the process defines no value for the marker.
    ''' </summary>
    Private Function ValidValues(baseValues As IList(Of ViewMarkerConfigValue), markerName As String, processId As Integer) As IList(Of ViewMarkerConfigValue)
        Dim allMarkerValues = (From m In Domain.Marker.List(processId)
                               Where m.Nome = markerName
                               Select m.Valor.ToLowerInvariant()).Distinct().ToArray()

        Dim markerValues = If(allMarkerValues Is Nothing OrElse Not allMarkerValues.Any(),
                              New List(Of ViewMarkerConfigValue)(),
                              (From v In baseValues
                               Where allMarkerValues.Contains(v.Value.ToLowerInvariant())
                               Select v
                              ).ToList()
                             )
        Return markerValues
    End Function

    ''' <summary>
    ''' Checks every marker definition with the same name and value. Any definition found still open
    ''' returns False. True is returned when none is open, including when none matches.
    ''' </summary>
    Private Function IsMarkerExecuted(markerInfo As Interfaces.IWMarker, processId As Integer, itemWorkflowId As Integer) As Boolean
        For Each m In (From r In Domain.Marker.List(processId)
                       Where r.Nome = markerInfo.MarkerName AndAlso r.Valor = markerInfo.MarkerValue
                       Select r)
            ' For a process-level marker, the result is the finished flag of the item's process
            ' record, or False if there is none.
            If m.Componente = Constantes.ComponenteProcesso.Processo Then
                Dim processItem = Domain.ItemProcess.List(itemWorkflowId, processId, -1, "").FirstOrDefault()
                Return If(processItem Is Nothing, False, processItem.Finalizado)
            ElseIf m.Componente = Constantes.ComponenteProcesso.Subprocesso Then
                Dim subprocessId = m.IdComponente
                Dim h = ItemWorkflow.Historico.List(itemWorkflowId, subprocessId, -1, -1, -1, False, Constantes.HistoryLogLevel.RunAndEndLogs)
                ' Without history this definition decides nothing, and the loop moves to the next
                ' one.
                If h IsNot Nothing Then
                    If String.IsNullOrWhiteSpace(markerInfo.ItemSteps) Then
                        Dim sPast As Date? = (From s In h
                                              Where s.TipoAcao = Constantes.ComponenteProcesso.Subprocesso
                                              Select s.Gravacao).LastOrDefault()
                        Dim endedPast As Date? = (From e In h
                                                  Where e.TipoAcao = Constantes.ComponenteProcesso.FimSubprocesso
                                                  Select e.Gravacao).LastOrDefault()

                        ' Example: last start at 10:00 and end at 11:00 count as closed and go to
                        ' the next definition. An end at 09:00 returns False. A missing start
                        ' makes the comparison Nothing, which also counts as closed.
                        If endedPast IsNot Nothing Then
                            If Not (endedPast < sPast).GetValueOrDefault() Then
                                Continue For
                            End If
                        End If

                        Return False
                    Else
                        ' Only the first semicolon-separated entry is used as the step id, and
                        ' CInt throws if it is not numeric.
                        Dim stepId As Integer = CInt(markerInfo.ItemSteps.Split(";"c)(0))

                        Dim gS As Date? = (From s In h
                                           Where s.EtapaItemId = stepId AndAlso s.TipoAcao = Constantes.ComponenteProcesso.Subprocesso
                                           Select s.Gravacao).LastOrDefault()

                        Dim gF As Date? = (From s In h
                                           Where s.EtapaItemId = stepId AndAlso s.TipoAcao = Constantes.ComponenteProcesso.FimSubprocesso
                                           Select s.Gravacao).LastOrDefault()

                        If gF IsNot Nothing Then
                            If Not (gF < gS).GetValueOrDefault() Then
                                Continue For
                            End If
                        End If
                        Return False
                    End If
                End If
            End If
        Next
        Return True
    End Function

    Private Shared Function GetUsername(id As Integer) As String
        Dim u = AccessManagement.AdvancedManagement.UserInfoManager.GetUser(id)
        ' An unknown user, or one without a full name, shows as "-".
        Return If(u?.FullName, "-")
    End Function

    Public Overrides Function CreateConfigurator() As GPSConfigurator
        Dim ns As String = GetType(MarkerGPSProviderBase).Assembly.GetName().Name
        ' The path repeats the assembly name as folder and file prefix. TryCast gives Nothing if
        ' the loaded control is not a GPSConfigurator.
        Return TryCast((New System.Web.UI.Page()).LoadControl(String.Format("~/EmbeddedResource/{0}/{1}.MarkerGPSConfig.ascx", ns, ns)), GPSConfigurator)
    End Function

    Public Class StepInfo
        Public Property Name As String
        Public Property Executed As Boolean
        Public Property Executor As String
        Public Property ExecutorId As Integer
        Public Property ExecutionDate As Date?
    End Class

    Protected Friend Class ViewMarkerConfig
        Public Property Marker As String
        ''' <summary>
        ''' Starts as an empty list, so callers can enumerate it without a null check.
        ''' </summary>
        Public ReadOnly Property Values As IList(Of ViewMarkerConfigValue) = New List(Of ViewMarkerConfigValue)
        Public Property IgnoreNewValues As Boolean
    End Class

    ''' <summary>
    ''' As a structure, a missing position from FirstOrDefault falls back to 0.
    ''' </summary>
    Protected Friend Structure ViewMarkerConfigValue
        Public Property Value As String
        Public Property Position As Integer
    End Structure
End Class
