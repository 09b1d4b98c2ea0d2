Imports System.Globalization
Imports System.IO
Imports System.Web.Mvc
Imports System.Web.Script.Serialization

''' <summary>
''' Reads JSON request bodies for MVC model binding like the stock JsonValueProviderFactory, but
''' without its body size limit, so large forms and attachments can be posted
''' (setting Lorvavex.SetMaxJsonSize).
''' </summary>
Public NotInheritable Class CustomJsonValueProviderFactory
    Inherits ValueProviderFactory

    Public Overrides Function GetValueProvider(controllerContext As ControllerContext) As IValueProvider
        Dim jsonData As Object = GetDeserializedObject(controllerContext)
        If jsonData Is Nothing Then Return Nothing

        Dim backingStore As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        AddToBackingStore(backingStore, String.Empty, jsonData)
        Return New DictionaryValueProvider(Of Object)(backingStore, CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' Nothing when the request is not JSON or has no body.
    ''' </summary>
    Private Shared Function GetDeserializedObject(controllerContext As ControllerContext) As Object
        Dim request = controllerContext.HttpContext.Request
        If request.ContentType Is Nothing OrElse Not request.ContentType.StartsWith("application/json", StringComparison.OrdinalIgnoreCase) Then
            Return Nothing
        End If

        Dim bodyText As String = New StreamReader(request.InputStream).ReadToEnd()
        If String.IsNullOrEmpty(bodyText) Then Return Nothing

        Dim serializer As New JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}
        Return serializer.DeserializeObject(bodyText)
    End Function

    ''' <summary>
    ''' Flattens the JSON into model binding keys: "a.b" for members and "a[0]" for list items.
    ''' </summary>
    Private Shared Sub AddToBackingStore(backingStore As Dictionary(Of String, Object), prefix As String, value As Object)
        Dim dictionary = TryCast(value, IDictionary(Of String, Object))
        If dictionary IsNot Nothing Then
            For Each entry In dictionary
                AddToBackingStore(backingStore, If(String.IsNullOrEmpty(prefix), entry.Key, prefix & "." & entry.Key), entry.Value)
            Next
            Return
        End If

        Dim list = TryCast(value, IList)
        If list IsNot Nothing Then
            For index As Integer = 0 To list.Count - 1
                AddToBackingStore(backingStore, prefix & "[" & index.ToString(CultureInfo.InvariantCulture) & "]", list(index))
            Next
            Return
        End If

        backingStore(prefix) = value
    End Sub

End Class
