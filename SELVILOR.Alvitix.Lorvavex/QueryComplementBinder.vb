Imports System.Net.Http
Imports System.Reflection
Imports System.Web.Http.Controllers
Imports System.Web.Http.Filters

''' <summary>
''' Completes an action's argument read from the request body with the values of the URL: each
''' writable property of the argument's type whose name (case ignored) is a route value or a
''' query-string key gets that value. For "api/alvitix/forms/12/items/40/sources/" an ApiFormData
''' read from the body gets FormId 12 and ItemId 40. With no body the argument is created empty.
''' </summary>
<AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
Public Class QueryComplementBinder
    Inherits ActionFilterAttribute

    Public Sub New(parameterName As String, parameterType As Type)
        Me.ParameterName = parameterName
        Me.ParameterType = parameterType
    End Sub

    Public ReadOnly Property ParameterName As String
    Public ReadOnly Property ParameterType As Type

    Public Overrides Sub OnActionExecuting(actionContext As HttpActionContext)
        Dim argument As Object = Nothing
        actionContext.ActionArguments.TryGetValue(ParameterName, argument)
        If argument Is Nothing Then argument = Activator.CreateInstance(ParameterType)

        Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each pair In actionContext.Request.GetQueryNameValuePairs
            values(pair.Key) = pair.Value
        Next
        For Each pair In actionContext.ControllerContext.RouteData.Values
            If pair.Value IsNot Nothing Then values(pair.Key) = pair.Value.ToString
        Next

        For Each prop As PropertyInfo In ParameterType.GetProperties(BindingFlags.Public Or BindingFlags.Instance)
            Dim value As String = Nothing
            If prop.CanWrite AndAlso values.TryGetValue(prop.Name, value) AndAlso Not String.IsNullOrEmpty(value) Then
                Dim targetType As Type = If(Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)
                prop.SetValue(argument, Convert.ChangeType(value, targetType, Globalization.CultureInfo.InvariantCulture), Nothing)
            End If
        Next
        actionContext.ActionArguments(ParameterName) = argument
    End Sub

End Class
