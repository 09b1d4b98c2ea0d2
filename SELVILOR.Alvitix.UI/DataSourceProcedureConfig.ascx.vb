' Edits a stored-procedure data source inside a parent DataSourceConfig form and keeps the data
' source object in ViewState between postbacks. InitializeControl fills the labels and the
' connection list from the configuration file, then restores the saved alias and procedure name.
' When a name is present, it also loads that procedure's parameters. LoadProcedureParams, which
' the load button also runs, merges the fetched parameters with the saved values, stores the
' result and hands the list to the parent form. TestDataSource runs the procedure with the given
' parameters and records each result column as a return value.
Imports System.Web.UI.WebControls
Imports SELVILOR.Alvitix.Management
Imports SELVILOR.Alvitix.Objects

Public Class DataSourceProcedure
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Get or sets the datasource in ViewState
    ''' </summary>
    ''' <value>The DS datasource</value>
    ''' <returns>It recover the info in ViewState</returns>
    Public Property DataSourceInfo As SELVILOR.Alvitix.Objects.DataSource
        Get
            Return If(Me.ViewState("DataSourceInfo") Is Nothing, Nothing, DirectCast(Me.ViewState("DataSourceInfo"), SELVILOR.Alvitix.Objects.DataSource))
        End Get
        Set(value As SELVILOR.Alvitix.Objects.DataSource)
            ' ViewState.Add replaces any earlier value under the same key, so each assignment
            ' overwrites the stored data source.
            Me.ViewState.Add("DataSourceInfo", value)
        End Set
    End Property

    ''' <summary>
    ''' Get the parent control
    ''' </summary>
    ''' <value>DataSourceConfig form</value>
    ''' <returns>DataSourceConfig form</returns>
    Public ReadOnly Property ConfigForm As DataSourceConfig
        Get
            ' Walks exactly four levels up the control tree, so the cast throws if this control is
            ' not nested at that depth under a DataSourceConfig.
            Return DirectCast(Me.Parent.Parent.Parent.Parent, DataSourceConfig)
        End Get
    End Property

    ''' <summary>
    ''' Initialize the control and load the form data
    ''' </summary>
    Public Sub InitializeControl()
        ' The order matters because the connection list must be filled before LoadProcedureItem
        ' tries to select the saved alias in it.
        LoadGlobalization()
        LoadConnections()
        LoadProcedureItem()
    End Sub

    ''' <summary>
    ''' Load the globalization
    ''' </summary>
    Private Sub LoadGlobalization()
        ' The button text works as a loaded flag, so later calls skip the glossary lookups once
        ' the labels have text.
        If String.IsNullOrWhiteSpace(Me.btnLoadProcedure.Text) Then
            Me.lblConnString.Text = MngGlossary.GetText("connection")
            Me.lblProcName.Text = MngGlossary.GetText("procname")
            Me.btnLoadProcedure.Text = MngGlossary.GetText("procload")
        End If
    End Sub

    ''' <summary>
    ''' Load the connection list
    ''' </summary>
    Private Sub LoadConnections()
        ' Fills only an empty list, so a postback keeps the user's current selection.
        If Me.ddlConnString.Items.Count = 0 Then

            Dim cnStrList = System.Configuration.ConfigurationManager.ConnectionStrings

            If Not cnStrList Is Nothing AndAlso cnStrList.Count > 0 Then
                Dim connList As New List(Of ListItem)
                For Index = 0 To cnStrList.Count - 1
                    ' The connection name serves as both the shown text and the value, and the
                    ' value is what the procedure data source stores as its alias.
                    connList.Add(New ListItem(cnStrList(Index).Name, cnStrList(Index).Name))
                Next
                Me.ddlConnString.DataSource = connList
                Me.ddlConnString.DataBind()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Load the Procedure datasource data
    ''' </summary>
    Private Sub LoadProcedureItem()
        If DataSourceInfo IsNot Nothing Then

            Dim dsItem As New ProcedureDS(DataSourceInfo)

            ' A saved alias that is missing from the configuration leaves the default selection in
            ' place instead of throwing.
            If Me.ddlConnString.Items.FindByValue(dsItem.ConnectionStringAlias) IsNot Nothing Then
                Me.ddlConnString.ClearSelection()
                Me.ddlConnString.SelectedValue = dsItem.ConnectionStringAlias
            End If

            Me.txtProcName.Text = dsItem.ProcedureName

            If Not String.IsNullOrWhiteSpace(Me.txtProcName.Text) Then
                LoadProcedureParams()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Load the parameters to calibrate the form
    ''' </summary>
    Private Sub LoadProcedureParams()

        ' Starts from an empty item when nothing is stored yet, so a first load from the button
        ' still works.
        Dim dsItem As New ProcedureDS

        If DataSourceInfo IsNot Nothing Then
            dsItem = New ProcedureDS(DataSourceInfo)
        End If

        dsItem.ProcedureName = Me.txtProcName.Text
        dsItem.ConnectionStringAlias = Me.ddlConnString.SelectedValue

        Try
            Dim listParams = SELVILOR.Alvitix.Management.DataSource.GetProcedureParams(Me.ddlConnString.SelectedValue, Me.txtProcName.Text)

            ' In this branch nothing is stored and the parent form is not updated, and the alert
            ' appears when the page next renders.
            If listParams Is Nothing Then
                Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", String.Format("alert('{0}');", MngGlossary.GetText("procloaderror")), True)
                Exit Sub
            End If

            ' Keeps values the user already entered. For example, a stored @Id with TestValue 5
            ' and a fetched list of @Id and @Name gives @Id TestValue 5, while @Name keeps what
            ' GetProcedureParams returned.
            If dsItem.Parameters IsNot Nothing Then
                For Each p In listParams

                    Dim aux = From pr In dsItem.Parameters
                              Where pr.Name = p.Name
                              Select pr

                    Dim refParam = aux.FirstOrDefault

                    If refParam IsNot Nothing Then
                        p.ExecValue = refParam.ExecValue
                        p.TestValue = refParam.TestValue
                    End If
                Next
            End If

            dsItem.Parameters = listParams.ToList

            Me.DataSourceInfo = dsItem

            Me.ConfigForm.LoadParams(listParams.ToList)
        Catch ex As Exception
            ' Any exception from fetching or merging ends the same way as a Nothing result: an
            ' alert is shown, and the stored item is left as it was.
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", String.Format("alert('{0}');", MngGlossary.GetText("procloaderror")), True)
        End Try
    End Sub

    ''' <summary>
    ''' Recover the parameters in procedure source defined in the text field
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub btnLoadProcedure_Click(sender As Object, e As EventArgs) Handles btnLoadProcedure.Click
        LoadProcedureParams()
    End Sub

    ''' <summary>
    ''' Method to Test the data source and extract the return values
    ''' </summary>
    ''' <returns>An enumerable with the different return values for the datasource</returns>
    Public Function TestDataSource(parameters As List(Of SELVILOR.Alvitix.Objects.DataSource.Parameter)) As IEnumerable(Of SELVILOR.Alvitix.Objects.DataSource.ReturnValue)

        ' Without a stored data source there is nothing to run, so callers get Nothing rather than
        ' an empty list.
        If DataSourceInfo Is Nothing Then Return Nothing

        Dim dsItem As New ProcedureDS(DataSourceInfo)
        dsItem.Parameters = parameters

        Dim returnValues As New List(Of SELVILOR.Alvitix.Objects.DataSource.ReturnValue)

        Dim res = dsItem.ExecuteDataSource(parameters, True)

        ' A result that has columns but no rows is treated like no result, so ReturnValues becomes
        ' Nothing rather than an empty list.
        If res Is Nothing OrElse res.Rows.Count < 1 Then
            returnValues = Nothing
        Else
            For Index As Integer = 0 To res.Columns.Count - 1
                ' Adds one return value per column. For example, a column Total of type Decimal
                ' gives Name "Total" and Type "Decimal".
                returnValues.Add(New SELVILOR.Alvitix.Objects.DataSource.ReturnValue With {.Name = res.Columns.Item(Index).ColumnName, .Type = res.Columns.Item(Index).DataType.Name})
            Next
        End If

        dsItem.ReturnValues = returnValues
        ' Writing back keeps the tested parameters and the return values for later postbacks.
        DataSourceInfo = dsItem

        Return returnValues
    End Function

End Class
