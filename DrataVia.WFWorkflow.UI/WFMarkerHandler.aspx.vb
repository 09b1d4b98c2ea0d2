' Serves a marker's detailed listing as JSON, given a ContentId and a Key in the query string.
' Page_Load checks both parameters, loads the marker configuration and compares its key. It then
' calls ListDetailed on a deep copy of the configuration, polling while the result is still a
' waiting placeholder. Each item is flattened by ToReturnValue into a dictionary whose keys come
' from the configuration's visible fields, with ClearName shaping title-based keys and TryAdd
' letting the first key win. Every outcome, errors included, is written as a JSON array and the
' response is ended there.
Imports System.Web
Imports System.Web.UI
Imports DrataVia.ValdaRex.Management.Rules
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.Library
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services.Listagens
Imports DrataVia.WFWorkflow.Objects.WF_Item
Imports DrataVia.BaseProviders
Imports Newtonsoft.Json
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text.RegularExpressions
Imports System.Threading
Imports DrataVia.WFWorkflow.Objects.MarkerList
Imports Lorvavex.APIs

Public Class WFMarkerHandler
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Errors and results share one shape, a list of dictionaries. Each validation failure sets
    ''' status 400 and adds one Error entry. An empty listing keeps the default status and adds one
    ''' Empty entry.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim contentId As String = Me.Page.Request.QueryString("ContentId")
        Dim key As String = Me.Page.Request.QueryString("Key")

        Dim returnValue As New List(Of Dictionary(Of String, Object))

        ' Verificação dos parâmetros recebidos
        If String.IsNullOrWhiteSpace(contentId) OrElse
           String.IsNullOrWhiteSpace(key) Then

            returnValue.Add(New Dictionary(Of String, Object) From {
                {"Error", "Invalid parameters received"}
            })

            Response.StatusCode = 400
        Else
            ' Carrega as configurações do marker
            Dim markerConfig = DrataVia.WFWorkflow.Services.Listagens.Markers.GetMarkerConfiguration(DrataVia.Library.Encryption.DecNumber(contentId))

            ' ContentId is passed through DecNumber before the lookup. A missing configuration, or
            ' one whose ContentId is below 1, counts as not found.
            If markerConfig Is Nothing OrElse markerConfig.ContentId < 1 Then
                returnValue.Add(New Dictionary(Of String, Object) From {
                    {"Error", "Marker configuration not found"}
                })

                Response.StatusCode = 400
            Else
                ' Verificação da chave de acesso
                If String.IsNullOrWhiteSpace(markerConfig.Key) OrElse
                   Not markerConfig.Key.ToLower.Trim = key.ToLower.Trim Then
                    ' Reached when the stored key is blank or differs from the query Key after
                    ' both are trimmed and lower-cased. So " AbC " matches "abc", and a
                    ' configuration with no key rejects every request.
                    returnValue.Add(New Dictionary(Of String, Object) From {
                    {"Error", "Invalid access key"}
                    })

                    Response.StatusCode = 400
                Else
                    ' The listing runs on a deep copy with FormatarAPI switched on, so the loaded
                    ' markerConfig keeps its own FormatarAPI value. ToReturnValue still reads the
                    ' field layout from the original.
                    Dim markerConfigClone = CloneObject(markerConfig)
                    markerConfigClone.FormatarAPI = True
                    Dim resultFilter = DrataVia.WFWorkflow.Services.Listagens.Markers.ListDetailed(markerConfigClone, New List(Of MarkerList.FiltroListagem), 0, 0)

                    ' The deadline comes from the Lorvavex.Markers.APITimeout setting, in seconds,
                    ' and defaults to 300. With 5-second sleeps, that allows about 60 retries
                    ' after the first call.
                    Dim endDateTime = Now.AddSeconds(DrataVia.Library.Settings.GetSetting(Of Integer)("Lorvavex.Markers.APITimeout", 300))

                    ' Retries while the result's runtime type name contains waitingresults
                    ' (case-insensitive) and the deadline has not passed. A Nothing result ends
                    ' the loop at once, and the request thread stays blocked for the whole wait.
                    While resultFilter IsNot Nothing AndAlso resultFilter.GetType.Name.ToLower.Contains("waitingresults") AndAlso
                    endDateTime > Now
                        Thread.Sleep(5000)
                        resultFilter = DrataVia.WFWorkflow.Services.Listagens.Markers.ListDetailed(markerConfigClone, New List(Of MarkerList.FiltroListagem), 0, 0)
                    End While

                    ' A Nothing or empty result gives a single Empty entry. Otherwise each item
                    ' becomes one dictionary, built against the original configuration.
                    If resultFilter IsNot Nothing AndAlso resultFilter.Any Then
                        returnValue.AddRange(resultFilter.Select(Function(m) ToReturnValue(m, markerConfig)))
                    Else
                        returnValue.Add(New Dictionary(Of String, Object) From {
                            {"Empty", "No values found for the request"}
                        })
                    End If
                End If
            End If
        End If


        ' Clear drops anything already buffered, so only the JSON array is sent. no-cache keeps
        ' clients from reusing an earlier listing, and End stops the page so no markup follows the
        ' JSON.
        Response.Clear()
        Response.ContentType = "application/json; charset=utf-8"
        Response.CacheControl = "no-cache"
        Response.Write(JsonConvert.SerializeObject(returnValue))
        Response.End()
    End Sub

    ''' <summary>
    ''' Walks the fields with Mostrar set, ordered by Ordem then TituloCampo, and resolves each
    ''' Identificador to a property name through GetFieldName, skipping blank names. Known names add
    ''' a fixed group of related values; any other name adds one value. With UseTitleAsPropertyName,
    ''' keys are the cleaned title plus suffixes such as _id, _value, _color or _txt; otherwise
    ''' fixed property names are used. Because of TryAdd and the ordering, the earlier field wins
    ''' any key clash.
    ''' </summary>
    Public Function ToReturnValue(mInfo As DrataVia.WFWorkflow.Objects.Listagem.MarkerItem, markerConfig As DrataVia.WFWorkflow.Objects.MarkerList.Configuracao) As Dictionary(Of String, Object)
        Dim returnValue As New Dictionary(Of String, Object)

        For Each field As CampoListagem In (From c In markerConfig.Campos Where c.Mostrar Select c Order By c.Ordem, c.TituloCampo)
            Dim propertyName = DrataVia.WFWorkflow.Services.Listagens.Markers.GetFieldName(field.Identificador, markerConfig)
            ' Computed for every field, but only used in the UseTitleAsPropertyName branches.
            Dim cleanName = ClearName(field.TituloCampo)

            If Not String.IsNullOrWhiteSpace(propertyName) Then
                Select Case propertyName
                    ' In title mode, the raw value goes under the bare title and the text under
                    ' title_txt. This is the reverse of most other groups, which put the text
                    ' under the bare title.
                    Case "Finished"
                        If markerConfig.UseTitleAsPropertyName Then
                            TryAdd(returnValue, cleanName, mInfo.GetMarkerPropertyValue("Finished"))
                            TryAdd(returnValue, $"{cleanName}_txt", mInfo.GetMarkerPropertyValue("FinishedText"))
                        Else
                            TryAdd(returnValue, "Finished", mInfo.GetMarkerPropertyValue("Finished"))
                            TryAdd(returnValue, "FinishedText", mInfo.GetMarkerPropertyValue("FinishedText"))
                        End If

                    Case "ItemOwner"
                        ' CType turns a Nothing owner into 0. When no owner name was stored, the
                        ' name is looked up from that id through Tools.GetUserName.
                        Dim itemOwner As Integer = CType(mInfo.GetMarkerPropertyValue("ItemOwner"), Integer)
                        Dim itemOwnerName As String = CType(mInfo.GetMarkerPropertyValue("ItemOwnerName"), String)
                        If String.IsNullOrWhiteSpace(itemOwnerName) Then
                            itemOwnerName = Services.Tools.GetUserName(itemOwner)
                        End If

                        If markerConfig.UseTitleAsPropertyName Then
                            TryAdd(returnValue, $"{cleanName}_id", itemOwner)
                            TryAdd(returnValue, cleanName, itemOwnerName)
                        Else
                            TryAdd(returnValue, "ItemOwner", itemOwner)
                            TryAdd(returnValue, "ItemOwnerName", itemOwnerName)
                        End If

                    Case "ProcessId"
                        If markerConfig.UseTitleAsPropertyName Then
                            TryAdd(returnValue, $"{cleanName}_id", mInfo.GetMarkerPropertyValue("ProcessId"))
                            TryAdd(returnValue, cleanName, mInfo.GetMarkerPropertyValue("ProcessName"))
                        Else
                            TryAdd(returnValue, "ProcessId", mInfo.GetMarkerPropertyValue("ProcessId"))
                            TryAdd(returnValue, "ProcessName", mInfo.GetMarkerPropertyValue("ProcessName"))
                        End If

                    Case "ProcessSLA"
                        If markerConfig.UseTitleAsPropertyName Then
                            TryAdd(returnValue, $"{cleanName}_id", mInfo.GetMarkerPropertyValue("ProcessSLA"))
                            TryAdd(returnValue, cleanName, mInfo.GetMarkerPropertyValue("ProcessSLAName"))
                            ' Only the SLA group adds a third key, for its colour.
                            TryAdd(returnValue, $"{cleanName}_color", mInfo.GetMarkerPropertyValue("ProcessSLAColor"))
                        Else
                            TryAdd(returnValue, "ProcessSLA", mInfo.GetMarkerPropertyValue("ProcessSLA"))
                            TryAdd(returnValue, "ProcessSLAName", mInfo.GetMarkerPropertyValue("ProcessSLAName"))
                            TryAdd(returnValue, "ProcessSLAColor", mInfo.GetMarkerPropertyValue("ProcessSLAColor"))
                        End If

                    Case "ITEM_ATTACHED"
                        If markerConfig.UseTitleAsPropertyName Then
                            TryAdd(returnValue, $"{cleanName}_id", mInfo.GetMarkerPropertyValue("StepAttachedUserId"))
                            TryAdd(returnValue, cleanName, mInfo.GetMarkerPropertyValue("StepAttachedUserName"))
                        Else
                            TryAdd(returnValue, "StepAttachedUserId", mInfo.GetMarkerPropertyValue("StepAttachedUserId"))
                            TryAdd(returnValue, "StepAttachedUserName", mInfo.GetMarkerPropertyValue("StepAttachedUserName"))
                        End If

                    Case "ITEM_STEPSTART"
                        If markerConfig.UseTitleAsPropertyName Then
                            TryAdd(returnValue, cleanName, mInfo.GetMarkerPropertyValue("StepStart"))
                        Else
                            TryAdd(returnValue, "StepStart", mInfo.GetMarkerPropertyValue("StepStart"))
                        End If

                    Case "ITEM_TERMINOETAPA"
                        If markerConfig.UseTitleAsPropertyName Then
                            TryAdd(returnValue, cleanName, mInfo.GetMarkerPropertyValue("StepEnd"))
                        Else
                            TryAdd(returnValue, "StepEnd", mInfo.GetMarkerPropertyValue("StepEnd"))
                        End If

                    Case "ITEM_ETAPA"
                        If markerConfig.UseTitleAsPropertyName Then
                            TryAdd(returnValue, $"{cleanName}_id", mInfo.GetMarkerPropertyValue("StepId"))
                            TryAdd(returnValue, cleanName, mInfo.GetMarkerPropertyValue("StepName"))
                        Else
                            TryAdd(returnValue, "StepId", mInfo.GetMarkerPropertyValue("StepId"))
                            TryAdd(returnValue, "StepName", mInfo.GetMarkerPropertyValue("StepName"))
                        End If

                    Case "ITEM_ETAPASLA"
                        If markerConfig.UseTitleAsPropertyName Then
                            TryAdd(returnValue, $"{cleanName}_id", mInfo.GetMarkerPropertyValue("StepSLA"))
                            TryAdd(returnValue, cleanName, mInfo.GetMarkerPropertyValue("StepSLAText"))
                        Else
                            TryAdd(returnValue, "StepSLA", mInfo.GetMarkerPropertyValue("StepSLA"))
                            TryAdd(returnValue, "StepSLAText", mInfo.GetMarkerPropertyValue("StepSLAText"))
                        End If

                    ' Time groups use _value for the raw figure and the bare title for its text.
                    ' For example, a field titled "Time in step" gives the keys time_in_step_value
                    ' and time_in_step.
                    Case "ITEM_TEMPONAETAPA"
                        If markerConfig.UseTitleAsPropertyName Then
                            TryAdd(returnValue, $"{cleanName}_value", mInfo.GetMarkerPropertyValue("StepTime"))
                            TryAdd(returnValue, cleanName, mInfo.GetMarkerPropertyValue("StepTimeText"))
                        Else
                            TryAdd(returnValue, "StepTime", mInfo.GetMarkerPropertyValue("StepTime"))
                            TryAdd(returnValue, "StepTimeText", mInfo.GetMarkerPropertyValue("StepTimeText"))
                        End If

                    Case "ITEM_ETAPAFINALIZADA"
                        If markerConfig.UseTitleAsPropertyName Then
                            TryAdd(returnValue, $"{cleanName}_value", mInfo.GetMarkerPropertyValue("StepFinished"))
                            TryAdd(returnValue, cleanName, mInfo.GetMarkerPropertyValue("StepFinishedText"))
                        Else
                            TryAdd(returnValue, "StepFinished", mInfo.GetMarkerPropertyValue("StepFinished"))
                            TryAdd(returnValue, "StepFinishedText", mInfo.GetMarkerPropertyValue("StepFinishedText"))
                        End If

                    Case "ITEM_ETAPADEADLINE"
                        If markerConfig.UseTitleAsPropertyName Then
                            TryAdd(returnValue, cleanName, mInfo.GetMarkerPropertyValue("StepDeadline"))
                        Else
                            TryAdd(returnValue, "StepDeadline", mInfo.GetMarkerPropertyValue("StepDeadline"))
                        End If

                    Case "ITEM_TEMPOPROCESSO"
                        If markerConfig.UseTitleAsPropertyName Then
                            TryAdd(returnValue, $"{cleanName}_value", mInfo.GetMarkerPropertyValue("ProcessTime"))
                            TryAdd(returnValue, cleanName, mInfo.GetMarkerPropertyValue("ProcessTimeText"))
                        Else
                            TryAdd(returnValue, "ProcessTime", mInfo.GetMarkerPropertyValue("ProcessTime"))
                            TryAdd(returnValue, "ProcessTimeText", mInfo.GetMarkerPropertyValue("ProcessTimeText"))
                        End If

                    Case "SubProcessId"
                        If markerConfig.UseTitleAsPropertyName Then
                            TryAdd(returnValue, $"{cleanName}_id", mInfo.GetMarkerPropertyValue("SubProcessId"))
                            TryAdd(returnValue, cleanName, mInfo.GetMarkerPropertyValue("SubProcessName"))
                        Else
                            TryAdd(returnValue, "SubProcessId", mInfo.GetMarkerPropertyValue("SubProcessId"))
                            TryAdd(returnValue, "SubProcessName", mInfo.GetMarkerPropertyValue("SubProcessName"))
                        End If

                    ' Any other property name gives one key holding
                    ' GetMarkerPropertyValue(propertyName), under the cleaned title or under the
                    ' property name itself.
                    Case Else
                        If markerConfig.UseTitleAsPropertyName Then
                            TryAdd(returnValue, cleanName, mInfo.GetMarkerPropertyValue(propertyName))
                        Else
                            TryAdd(returnValue, propertyName, mInfo.GetMarkerPropertyValue(propertyName))
                        End If

                End Select
            End If
        Next

        Return returnValue
    End Function

    ''' <summary>
    ''' Turns a title into a key: spaces become underscores, the text is lower-cased and passed
    ''' through RemoveAccents, and every character other than letters, digits, slash and underscore
    ''' is dropped. Example: "Step - Name" becomes "step_-_name", then "step__name", and the final
    ''' Replace gives "step_name". That Replace makes one left-to-right pass, so three underscores
    ''' in a row leave two.
    ''' </summary>
    Private Function ClearName(propertyName As String) As String
        propertyName = propertyName.Replace(" ", "_").ToLower()
        Return Regex.Replace(DrataVia.Library.Text.RemoveAccents(propertyName), "[^A-Za-z0-9/_]", String.Empty).Replace("__", "_")
    End Function

    ''' <summary>
    ''' Keeps the first value stored for a key and ignores later ones. So two fields whose cleaned
    ''' titles match do not raise the duplicate-key error that Dictionary.Add would.
    ''' </summary>
    Public Sub TryAdd(ByRef dicValues As Dictionary(Of String, Object), keyValue As String, value As Object)
        If Not dicValues.ContainsKey(keyValue) Then
            dicValues.Add(keyValue, value)
        End If
    End Sub

    ''' <summary>
    ''' Round-trips the object through ConvertObjectToString and GetObjectFromString in the Binary
    ''' format, then returns it as T. T must therefore survive that serialization round trip.
    ''' </summary>
    Public Function CloneObject(Of T)(objectInfo As T) As T
        'Com deep copy
        Dim strInfo As String = DrataVia.Library.Objects.ConvertObjectToString(objectInfo, System.Configuration.SettingsSerializeAs.Binary)
        Return DrataVia.Library.Objects.GetObjectFromString(GetType(T), System.Configuration.SettingsSerializeAs.Binary, strInfo)
    End Function
End Class
