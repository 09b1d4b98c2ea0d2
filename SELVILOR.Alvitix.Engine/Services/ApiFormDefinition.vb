Namespace Global.SELVILOR.Alvitix.Services

    ''' <summary>
    ''' What the mobile app gets to show a form: the field definitions (see
    ''' IAlvitixEngine.GetDefinition) and the url that answers the fields' data source updates.
    ''' </summary>
    Public Class ApiFormDefinition
        Public Property FormId As Integer
        Public Property Title As String
        Public Property SourcesUrl As String
        Public Property Fields As IEnumerable(Of Object)
    End Class

End Namespace
