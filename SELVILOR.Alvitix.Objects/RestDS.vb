''' <summary>
''' Objeto de acceso a datos a traves de servicios REST
''' </summary>
<Serializable()>
Public Class RestDS
    Inherits DataSource

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New(ByVal objDataSource As DataSource)
        MyBase.New(objDataSource)
        ' A ControlClass copied from the source object is kept; it is set only when blank.
        If String.IsNullOrWhiteSpace(Me.ControlClass) Then Me.ControlClass = "WF.Alvitix.Objects.RestDS"
    End Sub

    ''' <summary>
    ''' Default constructor
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' Each new instance gets its own identifier.
        Me.GUID = System.Guid.NewGuid.ToString
        Me.ControlClass = "WF.Alvitix.Objects.RestDS"
    End Sub

    ''' <summary>
    ''' Address of the REST service.
    ''' </summary>
    Public Property EndPointUrl As String
        Get
            Return ReadConfiguration("EndPointUrl", "")
        End Get
        Set(value As String)
            WriteConfiguration("EndPointUrl", value)
        End Set
    End Property

    ''' <summary>
    ''' Calls the service with GET, the parameters as name=value in its query string, and reads its JSON
    ''' answer: an array gives a row per object, an object one row, each property a text column.
    ''' </summary>
    Public Overrides Function ExecuteDataSource(ByVal params As List(Of DataSource.Parameter), Optional ByVal useTestValues As Boolean = False) As DataTable
        If String.IsNullOrWhiteSpace(EndPointUrl) Then Return Nothing
        Dim url As New System.Text.StringBuilder(EndPointUrl)
        If params IsNot Nothing Then
            For Each p In params
                url.Append(If(url.ToString().Contains("?"), "&", "?")).Append(Uri.EscapeDataString(p.Name)).Append("=")
                url.Append(Uri.EscapeDataString(If(If(useTestValues, p.TestValue, p.ExecValue), String.Empty)))
            Next
        End If
        Dim answer As Newtonsoft.Json.Linq.JToken
        Using client As New System.Net.WebClient With {.Encoding = System.Text.Encoding.UTF8}
            answer = Newtonsoft.Json.Linq.JToken.Parse(client.DownloadString(url.ToString()))
        End Using
        Dim res As New DataTable(DataSourceName)
        Dim items As IEnumerable(Of Newtonsoft.Json.Linq.JToken) = If(TypeOf answer Is Newtonsoft.Json.Linq.JArray, CType(answer.Children(), IEnumerable(Of Newtonsoft.Json.Linq.JToken)), {answer})
        For Each item In items.OfType(Of Newtonsoft.Json.Linq.JObject)()
            Dim row As DataRow = res.NewRow()
            For Each prop In item.Properties()
                If Not res.Columns.Contains(prop.Name) Then res.Columns.Add(prop.Name, GetType(String))
                row(prop.Name) = prop.Value.ToString()
            Next
            res.Rows.Add(row)
        Next
        Return res
    End Function

End Class
