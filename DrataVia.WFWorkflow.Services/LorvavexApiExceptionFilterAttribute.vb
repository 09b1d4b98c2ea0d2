' Turns exceptions escaping Web API actions into HTTP responses. OnException picks a status and
' reason from the exception's type or its exact message, logs the failure as a workflow error
' event, and rethrows either the original exception or an HttpResponseException built by
' CreateResponseException.
Imports System.Net
Imports System.Net.Http
Imports System.Runtime.ExceptionServices
Imports System.Text
Imports System.Web.Http
Imports System.Web.Http.Filters
Imports DrataVia.Monitoring.Events
Imports DrataVia.Monitoring

Public Class LorvavexApiExceptionFilterAttribute
    Inherits ExceptionFilterAttribute
    Public Overrides Sub OnException(ctx As HttpActionExecutedContext)
        Dim exc As Exception = ctx.Exception
        Dim newException As Exception = exc

        ' Type checks run before message checks, so an ArgumentException whose message is
        ' "INACTIVE" gets 400 with its own message, not the fixed Portuguese text.
        If TypeOf exc Is ArgumentException Then
            newException = CreateResponseException(HttpStatusCode.BadRequest, exc.Message)
        ElseIf TypeOf exc Is Mobile.ItemNotFoundException Then
            newException = CreateResponseException(HttpStatusCode.NotFound, exc.Message)
        ElseIf TypeOf exc Is HttpResponseException Then
            Dim sb As StringBuilder = New StringBuilder()
            sb.AppendLine(newException.ToString())
            Dim httpException As HttpResponseException = TryCast(exc, HttpResponseException)
            sb.AppendLine(httpException.Response.ToString())

            ' An HttpResponseException is passed on unchanged. Its log entry adds the response
            ' text, and the general log below skips it.
            Raise(EventTypes.Error, "Lorvavex API", sb.ToString(), EventCodes.Workflow)
        ElseIf "INVALIDUSER".Equals(exc.Message, StringComparison.OrdinalIgnoreCase) Then
            newException = CreateResponseException(HttpStatusCode.Forbidden, "Este usuário não pode iniciar ítens do processo solicitado.")
        ElseIf "INACTIVE".Equals(exc.Message, StringComparison.OrdinalIgnoreCase) Then
            newException = CreateResponseException(HttpStatusCode.BadRequest, "É necessário ativar o processo para poder iniciar ítens.")
        ElseIf "INVALIDPROCESS".Equals(exc.Message, StringComparison.OrdinalIgnoreCase) Then
            newException = CreateResponseException(HttpStatusCode.BadRequest, "O processo informado não é válido.")
        End If

        If Not TypeOf exc Is HttpResponseException Then Raise(EventTypes.Error, "Lorvavex API", newException.ToString() & ControlChars.NewLine & exc.ToString(), EventCodes.Workflow)

        ' When no case applied, the original is rethrown through ExceptionDispatchInfo so its
        ' stack trace survives.
        If newException Is exc Then ExceptionDispatchInfo.Capture(exc).Throw()
        Throw newException
    End Sub

    Protected Shared Function CreateResponseException(code As HttpStatusCode, Optional reason As String = Nothing) As HttpResponseException
        Dim result As HttpResponseException = New HttpResponseException(code)
        Try
            ' A null or whitespace reason leaves only the status code. Otherwise "a\r\nb" becomes
            ' "ab" and is also copied to a Reason-Phrase header. Any failure there is swallowed
            ' and the bare status is returned.
            If Not String.IsNullOrWhiteSpace(reason) Then
                ' Reason phrase should not contain newlines.
                reason = reason.Replace(ControlChars.Cr, String.Empty).Replace(ControlChars.Lf, String.Empty)
                result.Response.ReasonPhrase = reason
                result.Response.Headers.Add("Reason-Phrase", result.Response.ReasonPhrase)
            End If
        Catch ex As Exception

        End Try
        Return result
    End Function

End Class
