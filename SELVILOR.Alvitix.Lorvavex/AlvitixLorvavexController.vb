' Serves the routes mapped by AlvitixAppLoader. UpdateLocationOutOfRange writes the exit times
' posted for location fields into the latest stored form record of a workflow item, saves it and
' creates an attachment. GetFormItemDataSources loads the posted values into the form's published
' fields, except those that depend on the trigger, and returns the values the execution service
' recalculates. ListOffline returns the stored configurations of the current user's offline forms,
' and ExecOffline passes a device's data for one offline form to the service that runs it. Errors
' in the last three actions are raised as monitoring events before an error response is returned.
Imports SELVILOR.Alvitix.Lorvavex.Objects
Imports Newtonsoft.Json.Linq
Imports System.Net.Http
Imports DrataVia.Api

''' <summary>
''' Applies runtime authentication to every action. GetFormItemDataSources also carries a Basic
''' authentication filter.
''' </summary>
<ApiAuthenticationFilter(ApiAuthenticationType.Runtime)>
Public Class AlvitixLorvavexController
    Inherits WFApiController

    <System.Web.Http.HttpPost, System.Web.Http.HttpPut, QueryComplementBinder("info", GetType(ApiFormData))>
    Public Function UpdateLocationOutOfRange(ByVal itemProcessId As Integer, ByVal activityid As Integer, ByVal info As ApiFormData) As System.Net.Http.HttpResponseMessage
        ' Stays BadRequest unless at least one exit time is written. A form with no location
        ' fields, or a payload that names none of them, therefore returns 400.
        Dim StatusCode As System.Net.HttpStatusCode = Net.HttpStatusCode.BadRequest
        ' info.Data must be a JSON object. Nested objects stay as JObject values in the
        ' dictionary, which the TryCast in the loop relies on.
        Dim data As Dictionary(Of String, Object) = DirectCast(info.Data, JObject).ToObject(Of Dictionary(Of String, Object))()
        Dim objFormInfo As SELVILOR.Alvitix.Objects.Form = SELVILOR.Alvitix.Services.Management.FormInfo.GetInfo(info.FormId)
        Dim objFormFields As IEnumerable(Of SELVILOR.Alvitix.Objects.FormField) = SELVILOR.Alvitix.Services.Management.FormInfo.GetPublishedFields(objFormInfo.Id)
        Dim modified As Boolean = False
        If Not objFormFields Is Nothing Then
            ' Keeps only fields whose runtime type is LocationField.
            Dim objLocationFields() As SELVILOR.Alvitix.Objects.FormField = objFormFields.Where(Function(f) TypeOf (f) Is SELVILOR.Alvitix.Objects.LocationField).Select(Function(f) f).ToArray
            If Not objLocationFields Is Nothing AndAlso objLocationFields.Any Then
                Dim objConfig As Objects.FormProcessConfig = Lorvavex.Management.FormProcessConfig.GetInfo(activityid)
                Dim objItemProcess As DrataVia.WFWorkflow.Objects.Interfaces.IWItemProcesso = DrataVia.WFWorkflow.Services.ItemProcesso.GetInfo(itemProcessId)
                Dim intFormPkId As Integer = 0
                Dim objLastForm As Objects.FormItemWorkflow = Nothing
                ' The last FormItemWorkflow record for the item and the form's table supplies the
                ' primary key. If there is no record, intFormPkId stays 0 and the engine is asked
                ' for key 0.
                objLastForm = Lorvavex.Management.FormItemWorkflow.List(objItemProcess.Item.Id, objFormInfo.TableName).LastOrDefault
                If Not objLastForm Is Nothing Then
                    intFormPkId = objLastForm.FormPkId
                End If
                Dim objEngine As SELVILOR.Alvitix.Objects.IAlvitixEngine = SELVILOR.Alvitix.Services.Execution.GetExecEngine(info.FormId)
                Dim objItem As SELVILOR.Alvitix.Objects.DBBaseObject = objEngine.GetInfo(intFormPkId)
                For Each objLocationField As SELVILOR.Alvitix.Objects.FormField In objLocationFields
                    If data.ContainsKey(objLocationField.Name) Then
                        ' The field's value must itself be a JSON object, such as {"ExitTime":
                        ' ...}. Strings, numbers and other tokens are skipped.
                        Dim objJsonPosition As JObject = TryCast(data.Item(objLocationField.Name), JObject)
                        If Not objJsonPosition Is Nothing Then
                            Dim objPosition As PositionInfo = objJsonPosition.ToObject(Of PositionInfo)()
                            If Not objPosition Is Nothing Then
                                If objPosition.ExitTime.HasValue Then
                                    ' The exit time goes to a companion column named after the
                                    ' field plus "_OUT". For example, field "Site" writes
                                    ' "Site_OUT".
                                    objEngine.SetValue(objItem, objLocationField.Name & "_OUT", objPosition.ExitTime.Value)
                                    modified = True
                                End If
                            End If
                        End If
                    End If
                Next
                ' Saving and the attachment happen once, after all fields are processed, and only
                ' when something changed.
                If modified Then
                    objEngine.Update(objItem)
                    ' Uses the access list from the activity's FormProcessConfig, which was loaded
                    ' before the loop.
                    Lorvavex.Services.LorvavexForm.CreateLorvavexAttachment(activityid, info.FormId, 0, objItemProcess, objConfig.AccessList, objFormInfo, objItem)
                    StatusCode = Net.HttpStatusCode.OK
                End If
            End If
        End If
        Return Me.Request.CreateResponse(StatusCode)
    End Function

    <System.Web.Http.HttpPost, System.Web.Http.HttpPut, QueryComplementBinder("info", GetType(ApiFormData))>
    <ApiAuthenticationFilter(ApiAuthenticationType.Basic)>
    Public Function GetFormItemDataSources(ByVal info As ApiFormData) As System.Net.Http.HttpResponseMessage
        Dim lstFields As IEnumerable(Of SELVILOR.Alvitix.Objects.FormField) = SELVILOR.Alvitix.Services.Management.FormInfo.GetPublishedFields(info.FormId)
        Dim data As Dictionary(Of String, Object) = DirectCast(info.Data, JObject).ToObject(Of Dictionary(Of String, Object))()
        ' Fields returned here for the trigger are left out of the loop, so only the other fields
        ' take the posted values.
        Dim lstDependents As IEnumerable(Of String) = SELVILOR.Alvitix.Services.Execution.GetDependentFields(info.FormId, info.Trigger)
        ' Sets up the item's context before any field value is loaded or recalculated.
        SELVILOR.Alvitix.Lorvavex.Services.LorvavexForm.CreateLorvavexContext(info.ItemId)
        For Each FieldValues As SELVILOR.Alvitix.Objects.FormField In From f In lstFields Where Not lstDependents.Contains(f.Name) Select f
            If data.ContainsKey(FieldValues.Name) Then
                Try
                    ' A JObject value is loaded through LoadColumnValues with the field's column
                    ' name. Any other value is converted with CStr into DefaultValue, so the
                    ' number 5 becomes "5".
                    If TypeOf (data.Item(FieldValues.Name)) Is JObject Then
                        FieldValues.LoadColumnValues(FieldValues.ColumnName, data.Item(FieldValues.Name))
                    Else
                        FieldValues.DefaultValue = CStr(data.Item(FieldValues.Name))
                        System.Web.HttpContext.Current.Trace.Write("DataSource Param", String.Format("{0} : {1}", FieldValues.Name, FieldValues.DefaultValue))
                    End If
                    FieldValues.Updated = True
                Catch ex As Exception
                    DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "Alvitix DataSource Fields", ex.ToString, DrataVia.Monitoring.EventCodes.AlvitixBase)
                End Try
            End If

        Next
        Try
            ' Receives the same field objects the loop modified, now carrying the posted values
            ' and Updated flags.
            Dim objValues As Object = SELVILOR.Alvitix.Services.Execution.GetUpdatedValues(info.FormId, info.Trigger, lstFields)
            Return Me.Request.CreateResponse(Net.HttpStatusCode.OK, objValues)
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "Alvitix DataSources", ex.ToString, DrataVia.Monitoring.EventCodes.AlvitixBase)
            ' Any recalculation error gives a 500 response with a fixed message. The full
            ' exception text goes only to the monitoring event.
            Return Me.Request.CreateResponse(Of Object)(Net.HttpStatusCode.InternalServerError, "Error updating values on form fields!")
        End Try
    End Function

    ''' <summary>
    ''' The offline forms handed to the current user (api/alvitix/forms/offline/): the execution
    ''' context each one stored when the workflow created it.
    ''' </summary>
    <System.Web.Http.HttpGet>
    Public Function ListOffline() As System.Net.Http.HttpResponseMessage
        Dim currentUser = DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser
        ' Without a current user the action answers 401 and lists nothing.
        If currentUser Is Nothing Then Return Me.Request.CreateResponse(Net.HttpStatusCode.Unauthorized)
        Dim items As New List(Of JObject)
        Dim offlineForms As IEnumerable(Of Objects.OfflineForm) = Lorvavex.Management.OfflineForm.List(currentUser.Id)
        If offlineForms IsNot Nothing Then
            For Each offlineForm As Objects.OfflineForm In offlineForms
                ' Blank configurations are skipped. Every other configuration is parsed with
                ' JObject.Parse, so it must hold a JSON object.
                If Not String.IsNullOrWhiteSpace(offlineForm.Configuration) Then items.Add(JObject.Parse(offlineForm.Configuration))
            Next
        End If
        Return Me.Request.CreateResponse(Net.HttpStatusCode.OK, items)
    End Function

    ''' <summary>
    ''' Saves the data of an offline form filled on the device and moves its item on in the
    ''' workflow (api/alvitix/forms/offline/{offlineid}/exec/).
    ''' </summary>
    <System.Web.Http.HttpPost, System.Web.Http.HttpPut>
    Public Function ExecOffline(ByVal offlineid As Integer, <System.Web.Http.FromBody> ByVal execData As JObject) As System.Net.Http.HttpResponseMessage
        ' A missing or empty body is rejected with 400 before the service is called.
        If execData Is Nothing Then Return Me.Request.CreateResponse(Net.HttpStatusCode.BadRequest)
        Try
            Lorvavex.Services.LorvavexForm.ExecOfflineSync(offlineid, execData)
            Return Me.Request.CreateResponse(Net.HttpStatusCode.OK)
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "Alvitix Offline Exec", ex.ToString, DrataVia.Monitoring.EventCodes.AlvitixBase)
            ' The 500 response carries the exception's message, while the monitoring event holds
            ' its full text.
            Return Me.Request.CreateResponse(Of Object)(Net.HttpStatusCode.InternalServerError, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Binding target for a location field's JSON. Only ExitTime is read, and a missing or null
    ''' ExitTime leaves HasValue False, so the field is skipped.
    ''' </summary>
    Private Class PositionInfo
        Public Property ExitTime As Date?
    End Class
End Class
