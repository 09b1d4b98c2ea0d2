' Builds the editor for a data source backed by a stored procedure. The user picks a connection
' alias and a procedure name, the procedure's parameters are read into a RadGrid, and each
' parameter gets an execution value, a test value and a required flag. On save the grid is read
' back and the procedure is run with the test values. The columns of that run become the return
' values, and the config is then handed to FormControl. The working ProcedureConfig lives in
' ViewState, so every step across postbacks reads and writes the same object.
Imports System.Data
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.DataAccess
Imports DrataVia.DataAccess.Controls
Imports DrataVia.Monitoring
Imports DrataVia.ConnectionString
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Structs
Imports Lorvavex.Forms.Engine.ServerControls
Imports Lorvavex.Forms.Structs.Fields
Imports Lorvavex.Forms.Engine.DataSources.Procedures
Imports System.Linq
Imports Telerik.Web.UI

Public Class Procedures
    Inherits DataSourceControl

#Region " Controls "

    Protected WithEvents lblTitle As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents lblDSName As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtDSName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents vlAlias As Global.System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents chkRunAfterSave As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblconnection As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lstconnection As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblprocname As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtprocname As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnconfig As Global.System.Web.UI.WebControls.Button
    Protected WithEvents obrprocname As Global.System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents phParams As Global.System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents lblParams As Global.System.Web.UI.WebControls.Label
    Protected WithEvents grdParams As Global.Telerik.Web.UI.RadGrid

#End Region ' Controls

#Region " Overrides "

    Public Overrides ReadOnly Property ProviderIdentifier As String
        Get
            Return "PROCEDURE"
        End Get
    End Property

#End Region ' Overrides

#Region " Properties "

    ''' <summary>
    ''' ViewState holds the working config so it survives postbacks. The getter creates an empty
    ''' ProcedureConfig on first access, so callers never get Nothing. ProcedureConfig must be
    ''' serializable for ViewState to persist it.
    ''' </summary>
    Private Property LoadedConfig As ProcedureConfig
        Get
            If ViewState("LoadedConfig") Is Nothing Then
                ViewState.Add("LoadedConfig", New ProcedureConfig)
            End If

            Return ViewState("LoadedConfig")
        End Get
        Set(ByVal value As ProcedureConfig)
            ' StateBag.Add replaces any entry that already has this key, so repeated sets
            ' overwrite it.
            ViewState.Add("LoadedConfig", value)
        End Set
    End Property

#End Region ' Properties

#Region " Page Events "

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' This runs only on the first request, because the controls and the grid keep their state
        ' through view state afterwards. Connections must load before LoadConfiguration so the
        ' saved alias can be selected in the list.
        If Not Page.IsPostBack Then
            TrataRegionalization()
            LoadConnections()
            LoadConfiguration()
        End If
    End Sub

#End Region ' Page Events

#Region " Methods "

    Private Sub TrataRegionalization()
        ' Controles 
        lblTitle.Text = String.Format(MngGlossary.GetText("configtitle"), MyProvider.Title)
        lblDSName.Text = MngGlossary.GetText("dsname")
        lblconnection.Text = MngGlossary.GetText("T69")
        lblprocname.Text = MngGlossary.GetText("T68")
        obrprocname.Text = MngGlossary.GetText("T72")
        btnconfig.Text = MngGlossary.GetText("B11")
        chkRunAfterSave.Text = MngGlossary.GetText("execaftersave")
        ' Grid
        grdParams.Columns.FindByUniqueName("ParamName").HeaderText = MngGlossary.GetText("params")
        grdParams.Columns.FindByUniqueName("ParamType").HeaderText = MngGlossary.GetText("T79")
        grdParams.Columns.FindByUniqueName("ExecValue").HeaderText = MngGlossary.GetText("value")
        grdParams.Columns.FindByUniqueName("TestValue").HeaderText = MngGlossary.GetText("testvalue")
        grdParams.Columns.FindByUniqueName("ISREQUIRED").HeaderText = MngGlossary.GetText("T29")
        ' Validations
        vlAlias.ErrorMessage = MngGlossary.GetText("aliasfmt")
        ' Grid
        grdParams.MasterTableView.NoMasterRecordsText = MngGlossary.GetText("noparams")
    End Sub

    Private Sub LoadConnections()
        ' This guard skips filling when the list already has items, so aliases are never added
        ' twice.
        If lstconnection.Items.Count <= 0 Then
            Dim ConnManager As New DrataVia.ConnectionString.Connection

            ' Each alias becomes one item whose text and value are both the alias string.
            For Each [Alias] In ConnManager.ListAliases
                lstconnection.Items.Add(New ListItem([Alias]))
            Next
        End If
    End Sub

    Private Sub btnconfig_Click(sender As Object, e As EventArgs) Handles btnconfig.Click
        ' Return values from an earlier procedure are cleared so they cannot be saved with a
        ' different procedure. TestConfig rebuilds them on save.
        LoadedConfig.ReturnValues = Nothing
        LoadedConfig.ConnectionAlias = lstconnection.SelectedItem.Text
        LoadedConfig.ProcedureName = txtprocname.Text

        LoadProcedure()
        MainEditor.ClearResults()

        ' Only an empty data-source name gets a default taken from the procedure name. A name the
        ' user typed is kept.
        If String.IsNullOrWhiteSpace(txtDSName.Text) Then txtDSName.Text = txtprocname.Text.SanitizeName
    End Sub

    ''' <summary>
    ''' This fetches the live parameter list and merges in values saved earlier. If the lookup gives
    ''' nothing, or its exception is swallowed, an error shows and the grid keeps its previous rows.
    ''' </summary>
    Private Sub LoadProcedure()
        Try
            Dim oProcParams As List(Of ProcedureParams) = Nothing

            Try
                oProcParams = DAContext.GetProcedureParams(LoadedConfig.ConnectionAlias, LoadedConfig.ProcedureName)
            Catch ex As Exception
                ' Swallow this!
            End Try

            If oProcParams Is Nothing Then
                ShowError("@T93")
                Return
            End If

            phParams.Visible = True

            ' The saved parameters are copied before LoadedConfig.Parameters is replaced, so older
            ' values can still be looked up.
            Dim oTempParams As New List(Of DataSourceParameter)
            If LoadedConfig.Parameters IsNot Nothing Then
                oTempParams.AddRange(LoadedConfig.Parameters)
            End If

            Dim oNewParams As New List(Of DataSourceParameter)
            For Each oD As ProcedureParams In oProcParams
                Dim oParam As New DataSourceParameter With {
                    .ParameterName = oD.ParamName,
                    .ParameterType = oD.ParamType.ToString
            }

                ' Check if this one was saved before and reload it
                Dim oItem = oTempParams.Where(Function(p) p.ParameterName.Equals(oD.ParamName, StringComparison.InvariantCulture)).Select(Function(p) p).FirstOrDefault
                If oItem IsNot Nothing Then
                    oParam.ParameterValue = oItem.ParameterValue
                    oParam.TestValue = oItem.TestValue
                    oParam.IsRequired = oItem.IsRequired
                End If

                oNewParams.Add(oParam)
            Next

            ' The new list follows the procedure's parameter order, and the grid binds to that
            ' same list.
            LoadedConfig.Parameters = oNewParams
            grdParams.DataSource = oNewParams
            grdParams.DataBind()

        Catch ex As Exception
            ShowError("@E37")
        End Try
    End Sub

    Private Sub grdParams_ItemDataBound(sender As Object, e As GridItemEventArgs) Handles grdParams.ItemDataBound
        ' Only data rows carry a DataSourceParameter. Header, footer and other rows are skipped.
        If e.Item.ItemType = GridItemType.AlternatingItem OrElse e.Item.ItemType = GridItemType.Item Then
            Dim dsParam As DataSourceParameter = e.Item.DataItem

            Dim lblParamName As Label = e.Item.FindControl("lblParamName")
            lblParamName.Text = dsParam.ParameterName

            Dim lblParamType As Label = e.Item.FindControl("lblParamType")
            lblParamType.Text = dsParam.ParameterType

            Dim fpkExecValue As FormsFieldsPicker = e.Item.FindControl("fpkExecValue")
            fpkExecValue.FormId = FormConfigInfo.Id
            ' The picker's IncludeAfterSave follows the run-after-save checkbox as it stands at
            ' binding time.
            fpkExecValue.IncludeAfterSave = chkRunAfterSave.Checked
            fpkExecValue.Value = dsParam.ParameterValue

            Dim txtTestValue As TextBox = e.Item.FindControl("txtTestValue")
            txtTestValue.Text = dsParam.TestValue

            Dim chkRequired As CheckBox = e.Item.FindControl("chkRequired")
            chkRequired.Checked = dsParam.IsRequired
        End If
    End Sub

    ''' <summary>
    ''' Steps run in order: validate the names, read the grid, and test-run the procedure. Title,
    ''' provider and flags are set and persisted only after all three succeed. Any exception shows a
    ''' generic error, raises a monitoring event and returns False.
    ''' </summary>
    Public Overrides Function SaveConfiguration() As Boolean
        Try
            If Not ValidateConfig() Then Return False

            LoadParams()

            ' Besides checking the procedure, TestConfig fills LoadedConfig.ReturnValues from the
            ' result columns.
            If Not TestConfig() Then Return False

            ' Grava
            LoadedConfig.Title = txtDSName.Text
            LoadedConfig.Provider = MyProvider.Identifier
            LoadedConfig.RunAfterSave = chkRunAfterSave.Checked

            FormControl.SaveDataSource(LoadedConfig)
            Return True

        Catch ex As Exception
            ShowError(String.Format("{0}!", MngGlossary.GetText("E4")))
            DrataVia.Monitoring.Events.Raise(EventTypes.Error, "SelbeRa.Procedures.SaveConfiguration", ex.ToString, EventCodes.DataErr, Nothing)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Values are rebuilt from the posted controls of each grid row, not from a data source, so
    ''' user edits are captured. Names and types come from the labels filled at bind time. An empty
    ''' grid stores an empty list, not Nothing.
    ''' </summary>
    Private Sub LoadParams()
        Dim liParam As New List(Of DataSourceParameter)
        If grdParams.MasterTableView.Items.Count > 0 Then
            For Each drItem As GridDataItem In grdParams.MasterTableView.Items
                Dim oParam As New DataSourceParameter

                Dim lblParamName As Label = drItem.FindControl("lblParamName")
                oParam.ParameterName = lblParamName.Text

                Dim lblParamType As Label = drItem.FindControl("lblParamType")
                oParam.ParameterType = lblParamType.Text

                Dim fpkExecValue As FormsFieldsPicker = drItem.FindControl("fpkExecValue")
                ' IncludeAfterSave is set again from the current checkbox state before the
                ' picker's value is read.
                fpkExecValue.IncludeAfterSave = chkRunAfterSave.Checked
                oParam.ParameterValue = fpkExecValue.Value

                Dim txtTestValue As TextBox = drItem.FindControl("txtTestValue")
                oParam.TestValue = txtTestValue.Text

                Dim chkRequired As CheckBox = drItem.FindControl("chkRequired")
                oParam.IsRequired = chkRequired.Checked

                liParam.Add(oParam)
            Next
        End If

        LoadedConfig.Parameters = liParam
    End Sub

    Private Function ValidateConfig() As Boolean
        ' Validar configuração antes de gravar
        If String.IsNullOrWhiteSpace(LoadedConfig.ProcedureName) Then
            ShowError("@T72")
            Return False
        Else
            If String.IsNullOrWhiteSpace(txtDSName.Text) Then txtDSName.Text = $"{LoadedConfig.ProcedureName}"
            ' The identifier is derived from the data-source name box. A blank result stops the
            ' save.
            LoadedConfig.Identifier = GetIdentifier(txtDSName)
            Return Not String.IsNullOrWhiteSpace(LoadedConfig.Identifier)
        End If
    End Function

    Private Function TestConfig() As Boolean
        LoadParams()

        ' The parameters go in with their test values, since TestConfig exists to run a trial of
        ' the procedure.
        Dim dtResults = DataTools.ExecuteProcedure(LoadedConfig.ConnectionAlias, LoadedConfig.ProcedureName, LoadedConfig.Parameters, True)

        ' Testa
        If dtResults Is Nothing OrElse dtResults.Rows.Count = 0 Then
            ShowError("@errreturn")
            Return False
        Else
            Dim liRetorno As New List(Of DataSourceReturn)
            ' Each result column becomes one return value with the same name and access path. The
            ' type is the short .NET type name; for example, an Int32 column Id gives Name "Id",
            ' AccessPath "Id" and ValueType "Int32".
            For iColuna As Integer = 0 To dtResults.Columns.Count - 1
                liRetorno.Add(New DataSourceReturn With {
                    .Name = dtResults.Columns(iColuna).ColumnName,
                    .AccessPath = dtResults.Columns(iColuna).ColumnName,
                    .ValueType = dtResults.Columns(iColuna).DataType.Name
                })
            Next

            LoadedConfig.ReturnValues = liRetorno
            Return True
        End If
    End Function

    Private Sub LoadConfiguration()
        ' With no current data source, the control keeps an empty config for a new definition.
        If FormControl.CurrentDataSource Is Nothing Then Return

        LoadedConfig = FormControl.CurrentDataSource

        txtDSName.Text = LoadedConfig.Title
        chkRunAfterSave.Checked = LoadedConfig.RunAfterSave

        ' The saved alias is selected only if it still exists among the listed connections.
        ' Otherwise the dropdown keeps its default selection.
        If lstconnection.Items.FindByText(LoadedConfig.ConnectionAlias) IsNot Nothing Then
            lstconnection.ClearSelection()
            lstconnection.Items.FindByText(LoadedConfig.ConnectionAlias).Selected = True
        End If

        txtprocname.Text = LoadedConfig.ProcedureName

        ' This re-reads the procedure's current parameters and merges in the saved values, so the
        ' grid reflects the live procedure signature.
        LoadProcedure()
    End Sub

#End Region ' Methods

End Class
