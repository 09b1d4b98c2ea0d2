' Keeps the form and data source ids in view state, reading them from the query string only on the
' first request, and hands the loaded data source to whichever kind's control the type list
' selects. Switching the kind empties the parameter and result lists and restarts the new control
' with no data source. The parameter grid is filled by LoadParams and read back by ReadParams, so
' tests and saves use the values as typed. Saving takes the data source from the active control
' and, when its Id is 0, creates it and keeps the id that Create leaves on it.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.Globalization
Imports DrataVia.Library
Imports SELVILOR.Alvitix.Management
Imports SELVILOR.Alvitix.Objects

''' <summary>
''' Edit dialog of one data source of a form (DataSourceConfig.aspx?FORMID=..&amp;DSID=.., both
''' encrypted; DSID 0 or empty adds one). The kind's own control (procedure, web service or XML
''' file) sits in a view of mvType, four levels below this page, and calls back LoadParams and
''' TestDataSource through its ConfigForm property.
''' </summary>
Partial Public Class DataSourceConfig
    Inherits System.Web.UI.Page

    Public Property FormId As Integer
        Get
            ' A missing value reads as 0, which btnok treats as no form and refuses to save.
            If ViewState("FormId") Is Nothing Then Return 0
            Return CInt(ViewState("FormId"))
        End Get
        Set(value As Integer)
            ViewState("FormId") = value
        End Set
    End Property

    Public Property DataSourceId As Integer
        Get
            ' 0 means a new source: Page_Load looks nothing up and the active control starts
            ' without a data source.
            If ViewState("DataSourceId") Is Nothing Then Return 0
            Return CInt(ViewState("DataSourceId"))
        End Get
        Set(value As Integer)
            ViewState("DataSourceId") = value
        End Set
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            ' On postbacks the ids come from view state, so the query string is not read again.
            If Not String.IsNullOrWhiteSpace(Request("FORMID")) Then FormId = Encryption.DecNumber(Request("FORMID"))
            If Not String.IsNullOrWhiteSpace(Request("DSID")) Then DataSourceId = Encryption.DecNumber(Request("DSID"))
            lblTitle.Text = MngGlossary.GetText("title")
            lblType.Text = MngGlossary.GetText("datasourcetype")
            btnTest.Text = MngGlossary.GetText("test")
            btnok.Text = Glossary.GetText("ok", Nothing)
            ddlType.Items.Add(New ListItem(MngGlossary.GetText("procedure"), "procedure"))
            ddlType.Items.Add(New ListItem(MngGlossary.GetText("webservice"), "webservice"))
            ddlType.Items.Add(New ListItem(MngGlossary.GetText("xmlfile"), "xml"))

            Dim ds As Objects.DataSource = Nothing
            ' Only a positive id is looked up; if the lookup gives Nothing, the page behaves as
            ' for a new source.
            If DataSourceId > 0 Then ds = Management.DataSource.GetInfo(DataSourceId, True)
            If ds IsNot Nothing Then
                txtTitle.Text = ds.Title
                ' An existing source's kind is fixed, so it cannot be moved to another kind's
                ' control.
                ddlType.Enabled = False
                ' A source that is neither a web service nor XML keeps the list's first item,
                ' "procedure", which ShowType also maps to the procedure view.
                If TypeOf ds Is WebServiceDS Then
                    ddlType.SelectedValue = "webservice"
                ElseIf TypeOf ds Is XMLFileDS Then
                    ddlType.SelectedValue = "xml"
                End If
            End If
            ' Runs for new sources too, with ds Nothing, so the default procedure control is
            ' initialized.
            ShowType(ds)
        End If
    End Sub

    Private Sub ddlType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlType.SelectedIndexChanged
        ' The old kind's parameters and test results do not fit the new kind, so both lists are
        ' cleared before the new control starts empty.
        LoadParams(Nothing)
        ShowType(Nothing)
    End Sub

    Private Sub ShowType(ds As Objects.DataSource)
        ' Any value other than "webservice" or "xml" shows the procedure view.
        Select Case ddlType.SelectedValue
            Case "webservice"
                mvType.SetActiveView(vwWebService)
                ucWebService.DataSourceInfo = ds
                ucWebService.InitializeControl()
            Case "xml"
                mvType.SetActiveView(vwXML)
                ucXML.DataSourceInfo = ds
                ucXML.InitializeControl()
            Case Else
                mvType.SetActiveView(vwProcedure)
                ucProcedure.DataSourceInfo = ds
                ucProcedure.InitializeControl()
        End Select
    End Sub

    ''' <summary>
    ''' The data source as the active kind's control holds it.
    ''' </summary>
    Private Property CurrentDataSource As Objects.DataSource
        Get
            ' Follows the active view rather than ddlType, so it matches what ShowType last
            ' activated.
            If mvType.GetActiveView Is vwWebService Then Return ucWebService.DataSourceInfo
            If mvType.GetActiveView Is vwXML Then Return ucXML.DataSourceInfo
            Return ucProcedure.DataSourceInfo
        End Get
        Set(value As Objects.DataSource)
            If mvType.GetActiveView Is vwWebService Then
                ucWebService.DataSourceInfo = value
            ElseIf mvType.GetActiveView Is vwXML Then
                ucXML.DataSourceInfo = value
            Else
                ucProcedure.DataSourceInfo = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Shows the parameters of the source with their run and test values; Nothing clears them.
    ''' </summary>
    Public Sub LoadParams(parameters As List(Of Objects.DataSource.Parameter))
        ' Binding Nothing gives zero rows, which ReadParams then reports as Nothing.
        rptParams.DataSource = parameters
        rptParams.DataBind()
        ' Earlier test results are cleared, since they may not match the new parameters.
        rptReturn.DataSource = Nothing
        rptReturn.DataBind()
    End Sub

    Private Sub rptParams_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptParams.ItemDataBound
        ' Header, footer and separator rows carry no data item, so only item rows are filled.
        If e.Item.ItemType = ListItemType.Item OrElse e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim p As Objects.DataSource.Parameter = DirectCast(e.Item.DataItem, Objects.DataSource.Parameter)
            DirectCast(e.Item.FindControl("lblName"), Label).Text = p.Name
            ' The type is kept in a hidden field so ReadParams can rebuild each parameter on
            ' postback.
            DirectCast(e.Item.FindControl("hidType"), HiddenField).Value = p.Type
            DirectCast(e.Item.FindControl("txtExecValue"), TextBox).Text = p.ExecValue
            DirectCast(e.Item.FindControl("txtTestValue"), TextBox).Text = p.TestValue
        End If
    End Sub

    ''' <summary>
    ''' The parameters as typed in the list, or Nothing when it is empty.
    ''' </summary>
    Private Function ReadParams() As List(Of Objects.DataSource.Parameter)
        ' Nothing instead of an empty list lets btnok keep the parameters the source already
        ' holds.
        If rptParams.Items.Count = 0 Then Return Nothing
        Dim parameters As New List(Of Objects.DataSource.Parameter)
        For Each item As RepeaterItem In rptParams.Items
            ' Built from the controls in grid order, so the values typed by the user are used, not
            ' the ones bound.
            parameters.Add(New Objects.DataSource.Parameter With {
                .Name = DirectCast(item.FindControl("lblName"), Label).Text,
                .Type = DirectCast(item.FindControl("hidType"), HiddenField).Value,
                .ExecValue = DirectCast(item.FindControl("txtExecValue"), TextBox).Text,
                .TestValue = DirectCast(item.FindControl("txtTestValue"), TextBox).Text})
        Next
        Return parameters
    End Function

    ''' <summary>
    ''' Runs the source with its test values through the active kind's control and lists the
    ''' columns it returns.
    ''' </summary>
    Public Function TestDataSource(parameters As List(Of Objects.DataSource.Parameter)) As IEnumerable(Of Objects.DataSource.ReturnValue)
        ' The kinds' controls may pass Nothing; the grid as typed is used then.
        If parameters Is Nothing Then parameters = ReadParams()
        Dim returnValues As IEnumerable(Of Objects.DataSource.ReturnValue)
        Try
            If mvType.GetActiveView Is vwWebService Then
                returnValues = ucWebService.TestDataSource(parameters)
            ElseIf mvType.GetActiveView Is vwXML Then
                returnValues = ucXML.TestDataSource(parameters)
            Else
                returnValues = ucProcedure.TestDataSource(parameters)
            End If
            ' Nothing from the control shows the "nodata" text; any sequence, even an empty one,
            ' clears the message.
            lblMessage.Text = If(returnValues Is Nothing, MngGlossary.GetText("nodata"), String.Empty)
        Catch ex As Exception
            returnValues = Nothing
            ' Any exception from the control is shown to the user, the result grid is emptied and
            ' Nothing is returned.
            lblMessage.Text = ex.Message
        End Try
        rptReturn.DataSource = returnValues
        rptReturn.DataBind()
        Return returnValues
    End Function

    Private Sub btnTest_Click(sender As Object, e As EventArgs) Handles btnTest.Click
        TestDataSource(ReadParams())
    End Sub

    Private Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        Dim ds As Objects.DataSource = CurrentDataSource
        ' Without a source from the active control or a form id of at least 1, nothing is saved
        ' and the dialog stays open.
        If ds Is Nothing OrElse FormId < 1 Then Exit Sub
        ds.Title = txtTitle.Text
        ds.FormId = FormId
        Dim parameters = ReadParams()
        ' Nothing means the grid has no rows, so the source keeps its current parameters.
        If parameters IsNot Nothing Then ds.Parameters = parameters
        ' Id 0 marks a source not yet stored.
        If ds.Id = 0 Then
            Management.DataSource.Create(ds)
            ' Kept in view state so later postbacks carry the stored id.
            DataSourceId = ds.Id
        Else
            Management.DataSource.Update(ds)
        End If
        ' Hands the saved object back to the active control, so a second OK sees its nonzero Id
        ' and takes the Update path.
        CurrentDataSource = ds
        ' The designer's data list rebinds on this event argument.
        ClientScript.RegisterStartupScript(Me.GetType(), "Close", "if (window.parent && window.parent.__doPostBack) {window.parent.__doPostBack('','UpdateDataPanel');}", True)
    End Sub

End Class
