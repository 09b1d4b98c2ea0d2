' Exposes token-authenticated Web API endpoints that start a workflow process for the calling user
' and release a step item from the current user. StartItem checks the caller, resolves the process
' identifier through GetProcessId, checks it against an optional item workflow, then hands off to
' LorvavexProcessExec and turns its numeric status into an HTTP response. UnbindItem decodes the
' step item id, unbinds the item in Engine and then runs the detach extensions. Both endpoints
' catch any exception and answer 500 with its message, so errors thrown by GetProcessId are
' returned that way.
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports DrataVia.Api
Imports DrataVia.AccessManagement
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.DataMapper
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.Objects.Interfaces
Imports DrataVia.ValdaRex.Management
Imports DrataVia.WFWorkflow.Domain
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.ViewModels

''' <summary>
''' The Lorvavex exec controller.
''' This API Controller calls the execution of WFWorkflow processes.
''' </summary>
<ApiAuthenticationFilter(ApiAuthenticationType.Token)>
<LorvavexApiExceptionFilter>
Public Class LorvavexExecController
    Inherits WFApiController

    Private MyManager As Manager
    Private ReturnStatus As String

    ''' <summary>
    ''' Starts the request.
    ''' </summary>
    ''' <param name="execParams">The exec parameters.</param>
    ''' <returns>HttpResponseMessage.</returns>
    <HttpPost>
    Public Function StartItem(execParams As LorvavexItemExec) As HttpResponseMessage
        Try

            Dim currentUser As IUserInfo = UserInfoManager.CurrentUser

            ' A missing user is logged as a security event and rejected with 401 before any
            ' process lookup happens.
            If currentUser Is Nothing Then
                Events.RaiseSecurity("Lorvavex.StartRequest.AuthFailed", "User not identified", "API Authentication Failed")
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, "Authentication Failed!")
            Else
                Events.RaiseSecurity("Lorvavex.StartItem", currentUser.FullName, "Start Item Access Granted")
            End If

            Dim processId = GetProcessId(execParams.ProcessIdentifier)

            ' Zero means the identifier was blank or matched nothing. A name shared by several
            ' processes or an inactive process throws instead, and the Catch returns 500.
            If processId = 0 Then
                Return Request.CreateResponse(HttpStatusCode.BadRequest, $"The process {execParams.ProcessIdentifier} could not be loaded!")
            End If

            ' The ownership check runs only when an item workflow id above zero is given. Its
            ' ProcessoOrigem must equal the resolved process id.
            If execParams.ItemWorkflowId > 0 Then
                Dim itemwkf = ItemWorkflow.GetInfo(execParams.ItemWorkflowId, Nothing)
                If itemwkf.ProcessoOrigem <> processId Then
                    Return Request.CreateResponse(HttpStatusCode.BadRequest, $"The process {execParams.ProcessIdentifier} does not belong to the item workflow informed!")
                End If
            End If

            Dim _zurExec = New LorvavexProcessExec()
            Dim _result = _zurExec.StartRequest(currentUser, processId, execParams)

            ' Only 404, 400 and 500 are mapped. Any other StatusCode from the result, for example
            ' 201, is returned as 200 OK with the result as body.
            If _result.StatusCode = 404 Then
                Return Request.CreateResponse(HttpStatusCode.NotFound, _result)
            End If

            If _result.StatusCode = 400 Then
                Return Request.CreateResponse(HttpStatusCode.BadRequest, _result)
            End If

            If _result.StatusCode = 500 Then
                Return Request.CreateResponse(HttpStatusCode.InternalServerError, _result)
            End If

            Return Request.CreateResponse(HttpStatusCode.OK, _result)
        Catch ex As Exception
            Return Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' <para>Unbinds the item from the current user.</para>
    ''' </summary>
    ''' <param name="stepItemId">The item identifier.</param>
    ''' <returns></returns>
    <HttpGet>
    Public Function UnbindItem(stepItemId As String) As HttpResponseMessage
        Try

            ' A blank id gets a 404 response rather than a 400.
            If String.IsNullOrWhiteSpace(stepItemId) Then
                Return Request.CreateResponse(HttpStatusCode.NotFound, $"StepItemId not defined!")
            End If

            ' The id arrives encoded, and Encryption.DecNumber turns it into a number before the
            ' step item lookup.
            Dim _item = ItemProcesso.EtapaItem.GetInfo(Encryption.DecNumber(stepItemId), Nothing)

            If _item Is Nothing Then
                Return Request.CreateResponse(HttpStatusCode.NotFound, $"StepItemId {stepItemId} not found!")
            End If

            Engine.DesvinculaItem(_item.Id, ValdaRex.Management.Settings.CurrentUser.Id)

            ' The extensions run only after the unbind call has returned without throwing.
            DetachStepItemExt.RunExtensions(_item)

            Return Request.CreateResponse(HttpStatusCode.OK, $"Item {stepItemId} unbinded")
        Catch ex As Exception
            Return Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Tries the identifier as a numeric id, then as a GUID, then as a case-insensitive process
    ''' name. Each stage runs only if the one before found no process with a nonzero Id. For
    ''' example, "Invoice" skips the numeric lookup; if no GUID matches and two processes are named
    ''' "invoice", it throws that the process is not unique.
    ''' </summary>
    Private Function GetProcessId(identifier As String) As Integer
        If Not String.IsNullOrWhiteSpace(identifier) Then

            Dim process As Objects.Processo = Nothing

            If IsNumeric(identifier) Then
                process = Processo.GetInfo(CInt(identifier))
            End If

            If process Is Nothing OrElse process.Id = 0 Then
                process = Processo.GetInfobyGuid(identifier)
            End If

            If process Is Nothing OrElse process.Id = 0 Then
                ' A unique name match returns its Id at once and never reaches the active check
                ' below.
                Dim _proclist = Processo.List(0, True).Where(Function(p) p.Nome.Equals(identifier, StringComparison.InvariantCultureIgnoreCase)).Select(Function(p) p)
                If _proclist IsNot Nothing AndAlso _proclist.Any AndAlso _proclist.Count = 1 Then
                    Return _proclist.First.Id
                ElseIf _proclist IsNot Nothing AndAlso _proclist.Any AndAlso _proclist.Count > 1 Then
                    Throw New Exception($"The process {identifier} is not unique!")
                End If
            End If

            ' A process found by id or GUID that is not active throws an exception instead of
            ' returning 0.
            If process IsNot Nothing AndAlso process.Id > 0 Then
                If process.Ativo Then
                    Return process.Id
                Else
                    Throw New Exception($"The process {identifier} is not activated!")
                End If
            End If

        End If

        Return 0
    End Function

End Class
