' Code-behind for a user control that sets up a web-service data source: the user enters an
' endpoint URL, loads that service's methods into a drop-down, picks one, and the method's
' parameters are passed to the enclosing configuration form. The DataSource being edited lives in
' ViewState, so it survives postbacks, and every handler wraps it in a WebServiceDS, changes it
' and stores it back. Endpoints on the current site are kept as relative paths and only made
' absolute when the service is contacted. Column names and types from a test run become the data
' source's return values.
Imports MngGlossary = SELVILOR.Alvitix.Management.MngGlossary
Imports DataSource = SELVILOR.Alvitix.Objects.DataSource
Imports DrataVia.ValdaRex.Management
Imports SELVILOR.Alvitix.Management
Imports SELVILOR.Alvitix.Objects
Imports System.Web.UI.WebControls

Partial Public Class DataSourceWebService
    Inherits System.Web.UI.UserControl

#Region "Public Properties"

    Public Property DataSourceInfo As SELVILOR.Alvitix.Objects.DataSource
        Get
            ' Values kept in ViewState must be serializable, so DataSource has to be.
            If ViewState("DataSourceInfo") Is Nothing Then
                Return Nothing
            Else
                Return DirectCast(ViewState("DataSourceInfo"), DataSource)
            End If
        End Get
        Set(value As SELVILOR.Alvitix.Objects.DataSource)
            ViewState.Add("DataSourceInfo", value)
        End Set
    End Property

    Public ReadOnly Property ConfigForm As DataSourceConfig
        Get
            ' Relies on the control sitting exactly four levels below a DataSourceConfig; the
            ' parent is converted to that type when returned.
            Return Parent.Parent.Parent.Parent
        End Get
    End Property

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Labels are set first, then any saved endpoint, method and parameters are restored.
    ''' </summary>
    Public Sub InitializeControl()
        LoadGlobalization()
        LoadWSItem()
    End Sub

    Private Sub LoadGlobalization()
        lblUrl.Text = MngGlossary.GetText("serviceurl")
        btnWSCheckUrl.Text = MngGlossary.GetText("serviceloadmethods")
        lblWSMethod.Text = MngGlossary.GetText("servicemethods")
    End Sub

    Private Sub LoadWSItem()
        If DataSourceInfo IsNot Nothing Then
            Dim ws As New WebServiceDS(DataSourceInfo)
            If Not String.IsNullOrWhiteSpace(ws.EndPointUrl) Then
                txtUrl.Text = ws.EndPointUrl
                LoadWSMethods()
                ' FindByValue returns Nothing when the saved method is no longer offered, so the
                ' selection is left unchanged in that case.
                If ddlWSMethod.Items.FindByValue(ws.MethodName) IsNot Nothing Then
                    ddlWSMethod.ClearSelection()
                    ddlWSMethod.Items.FindByValue(ws.MethodName).Selected = True
                End If
                LoadWSParams()
            End If
        End If
    End Sub

    Private Sub btnWSCheckUrl_Click(sender As Object, e As EventArgs) Handles btnWSCheckUrl.Click
        txtUrl.Text = txtUrl.Text.Replace(Settings.Request.SiteURL, String.Empty)
        If Not txtUrl.Text.StartsWith("http") AndAlso Not txtUrl.Text.StartsWith("/") Then
            txtUrl.Text = "/" & txtUrl.Text
        End If
        Dim ws As WebServiceDS
        If DataSourceInfo Is Nothing Then
            ws = New WebServiceDS
        Else
            ws = New WebServiceDS(DataSourceInfo)
        End If
        ws.EndPointUrl = txtUrl.Text
        DataSourceInfo = ws
        LoadWSMethods()
        LoadWSParams()
    End Sub

    Private Sub LoadWSMethods()
        If DataSourceInfo IsNot Nothing Then
            Dim ws As New WebServiceDS(DataSourceInfo)
            Try
                Dim wsWebService = GetWebService()
                ddlWSMethod.DataSource = wsWebService.Methods
                ddlWSMethod.DataBind()
                ' Errors while reading the service are swallowed, so the list keeps its previous
                ' items.
                ddlWSMethod.Items.Insert(0, New ListItem("Selecione um método", String.Empty))
            Catch ex As Exception
            End Try
        End If

    End Sub

    Private Function GetWebService() As DrataVia.Library.WebServices
        Dim ws As New WebServiceDS(DataSourceInfo)
        If (ws.EndPointUrl.StartsWith("/")) Then
            Dim myEndPoint As String = Settings.Request.SiteURL + ws.EndPointUrl
            myEndPoint = myEndPoint.Substring(0, 10) + myEndPoint.Substring(10).Replace("//", "/")
            Return New DrataVia.Library.WebServices(myEndPoint)
        End If
        Return New DrataVia.Library.WebServices(ws.EndPointUrl)
    End Function

    Private Sub ddlWSMethod_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlWSMethod.SelectedIndexChanged
        Dim ws As New WebServiceDS(DataSourceInfo)
        ' Changing the method means its parameter list must be read again.
        ws.MethodName = ddlWSMethod.SelectedValue
        DataSourceInfo = ws
        LoadWSParams()
    End Sub

    Private Sub LoadWSParams()
        Try
            If String.IsNullOrWhiteSpace(ddlWSMethod.SelectedValue) Then
                ConfigForm.LoadParams(Nothing)
            End If
            Dim ws As New WebServiceDS(DataSourceInfo)
            Dim wsMethodParameters As Dictionary(Of String, Type)
            wsMethodParameters = CType(GetWebService(), DrataVia.Library.WebServices).GetParameters(ddlWSMethod.SelectedValue)
            Dim lstParams As List(Of DataSource.Parameter) = Nothing
            If wsMethodParameters IsNot Nothing AndAlso wsMethodParameters.Count > 0 Then
                lstParams = New List(Of DataSource.Parameter)
                ' Builds the parameters from the method signature: each one gets its name and the
                ' short name of its type.
                For i As Integer = 0 To wsMethodParameters.Count - 1
                    Dim dps As New DataSource.Parameter()
                    dps.Name = wsMethodParameters.ElementAt(i).Key
                    dps.Type = wsMethodParameters.ElementAt(i).Value.Name
                    lstParams.Add(dps)
                Next
                ' Values already entered are carried over by name. If "id" was saved with
                ' TestValue 5 and the method now takes "id" and "name", "id" keeps 5 and "name"
                ' starts empty.
                If ws.Parameters IsNot Nothing Then
                    For Each p In lstParams
                        Dim savedParam = (From sp In ws.Parameters Where sp.Name = p.Name Select sp).FirstOrDefault()
                        If savedParam IsNot Nothing Then
                            p.ExecValue = savedParam.ExecValue
                            p.TestValue = savedParam.TestValue
                        End If
                    Next
                End If
                ws.Parameters = lstParams
            ElseIf wsMethodParameters IsNot Nothing Then
                ' Nothing means the method's parameters could not be read; the saved ones are kept.
                ws.Parameters = Nothing
            End If
            DataSourceInfo = ws
            ConfigForm.LoadParams(lstParams)
        Catch ex As Exception
            ' Any failure while reading parameters or updating the form is shown to the user as a
            ' localized alert.
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", String.Format("alert('{0}');", MngGlossary.GetText("serviceloaderror")), True)
        End Try
    End Sub

    Public Function TestDataSource(parameters As List(Of SELVILOR.Alvitix.Objects.DataSource.Parameter)) As IEnumerable(Of SELVILOR.Alvitix.Objects.DataSource.ReturnValue)
        If DataSourceInfo Is Nothing Then
            Return Nothing
        Else
            Dim ws As New WebServiceDS(DataSourceInfo)
            ws.Parameters = parameters
            Dim returnValues As New List(Of SELVILOR.Alvitix.Objects.DataSource.ReturnValue)
            ' The True argument is passed along with the test parameters; the result is used only
            ' for its column schema.
            Dim dt As DataTable = ws.ExecuteDataSource(parameters, True)
            ' An empty or missing result clears the stored return values, because Nothing is
            ' assigned to them below.
            If dt Is Nothing OrElse dt.Rows.Count < 1 Then
                returnValues = Nothing
            Else
                ' e.g. columns Id (Int32) and Name (String) become the return values Id/Int32 and
                ' Name/String.
                For i = 0 To dt.Columns.Count - 1
                    returnValues.Add(New SELVILOR.Alvitix.Objects.DataSource.ReturnValue With {.Name = dt.Columns(i).ColumnName, .Type = dt.Columns(i).DataType.Name})
                Next
            End If
            ws.ReturnValues = returnValues
            DataSourceInfo = ws
            Return returnValues
        End If
    End Function

#End Region

End Class
