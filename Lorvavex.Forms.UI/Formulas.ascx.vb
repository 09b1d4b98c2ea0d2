' Configures a data source that runs a named formula. On the first request it localizes the
' labels, fills the formula list and restores any saved configuration. Picking a formula shows
' either one field picker, when the formula takes exactly one FormField parameter, or a grid with
' a row per parameter. SaveConfiguration validates the inputs, builds a FormulaConfig from the
' visible panel, runs the formula once with the test values and saves only if that run succeeds.
' Which panel LoadParams left visible decides which inputs the later methods read, so LoadParams
' must run before them.
Imports System.Text
Imports Telerik.Web.UI
Imports System.Web.UI.WebControls

Imports Lorvavex.Forms.Engine.ServerControls
Imports Lorvavex.Forms.Providers
Imports Lorvavex.Forms.Engine.DataSources
Imports Lorvavex.Forms.Engine.DataSources.Formulas
Imports Lorvavex.Forms.Management
Imports DrataVia.Monitoring
Imports Lorvavex.Forms.Structs
Imports Lorvavex.Forms.Constantes

Partial Class Formulas
  Inherits DataSourceControl

#Region "Properties"

  ''' <summary>
  ''' Written into each saved configuration's Provider field by SaveConfiguration.
  ''' </summary>
  Public Overrides ReadOnly Property ProviderIdentifier As String
    Get
      Return "FORMULAS"
    End Get
  End Property
#End Region

  ''' <summary>
  ''' Set by ValidateConfig from the data source name and read by SaveConfiguration, so validation
  ''' must run before the config is built.
  ''' </summary>
  Private _DSIdentifier As String

#Region "Page "

  Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
    ' Runs only on the first request, so later postbacks do not reload over the user's edits.
    ' CarregarFormulas must fill the list before LoadConfiguration selects a saved formula by
    ' value, and the picker's FormId is set before any saved value is put into it.
    If Not Page.IsPostBack Then
      TrataRegionalization()
      CarregarFormulas()
      fpkFields.FormId = FormConfigInfo.Id
      LoadConfiguration()

    End If
  End Sub

  Private Sub TrataRegionalization()
    lblTitle.Text = String.Format(MngGlossary.GetText("configtitle"), MyProvider.Title)

    lblParams.Text = MngGlossary.GetText("params")
    lblDSName.Text = MngGlossary.GetText("dsname")
    grdParams.Columns.FindByUniqueName("ParamName").HeaderText = MngGlossary.GetText("params")
    grdParams.Columns.FindByUniqueName("ParamType").HeaderText = MngGlossary.GetText("T79")
    grdParams.Columns.FindByUniqueName("ExecValue").HeaderText = MngGlossary.GetText("value")
    grdParams.Columns.FindByUniqueName("TestValue").HeaderText = MngGlossary.GetText("testvalue")
    grdParams.Columns.FindByUniqueName("ISREQUIRED").HeaderText = MngGlossary.GetText("T29")
    vlAlias.ErrorMessage = MngGlossary.GetText("aliasfmt")

    ' Both panels stay hidden until LoadParams finds a selected formula that has parameters.
    phParams.Visible = False
    phSingleField.Visible = False

  End Sub

#End Region

#Region "Methods"


  Private Sub CarregarFormulas()
    ddlMethods.DataSource = FormsFormulas.ListFormulas()
    ddlMethods.DataTextField = "Title"
    ddlMethods.DataValueField = "Identifier"
    ddlMethods.DataBind()
    ' The placeholder at index 0 has an empty value; the code treats SelectedIndex 0 as "no
    ' formula chosen".
    ddlMethods.Items.Insert(0, New System.Web.UI.WebControls.ListItem(MngGlossary.GetText("selectformula"), String.Empty))
  End Sub

  Private Sub ddlMethods_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlMethods.SelectedIndexChanged
    LoadParams()
    MainEditor.ClearResults()
    ' The formula title becomes the default name only when the user has left the name blank, and
    ' never for the placeholder.
    If String.IsNullOrWhiteSpace(txtDSName.Text) Then
      If ddlMethods.SelectedIndex > 0 Then txtDSName.Text = ddlMethods.SelectedItem.Text
    End If
  End Sub

  Private Sub LoadParams()
    phParams.Visible = False
    phSingleField.Visible = False

    If ddlMethods.SelectedIndex > 0 Then
      Dim selectedFormula As FormulaProvider = FormsFormulas.GetFormula(ddlMethods.SelectedValue)
      ' The null-conditional makes a formula with Nothing or no parameters skip both panels, so
      ' both stay hidden.
      If selectedFormula.Parameters?.Any Then
        ' For example, a single FormField parameter gives the one-picker panel, while two
        ' parameters, or one of another type, give the grid. The lone parameter's name goes into
        ' hidParamName because GetExecParams has no grid row to read it from.
        If selectedFormula.Parameters.Count = 1 AndAlso selectedFormula.Parameters(0).ParameterType = ParamType.FormField Then
          hidParamName.Value = selectedFormula.Parameters(0).ParameterName
          phSingleField.Visible = True
        Else
          grdParams.DataSource = selectedFormula.Parameters
          grdParams.DataBind()
          phParams.Visible = True
        End If
      End If
    End If

  End Sub

  Private Sub grdParams_ItemDataBound(sender As Object, e As GridItemEventArgs) Handles grdParams.ItemDataBound
    ' Header, footer and other row types are skipped; only data rows have these inner controls.
    If e.Item.ItemType = GridItemType.Item OrElse e.Item.ItemType = GridItemType.AlternatingItem Then
      Dim selectedParam As FormulaParameter = CType(e.Item.DataItem, FormulaParameter)
      Dim lblParamName As Label = CType(e.Item.FindControl("lblParamName"), Label)
      lblParamName.Text = selectedParam.ParameterName
      lblParamName.ToolTip = selectedParam.ParameterTooltip
      CType(e.Item.FindControl("lblParamType"), Label).Text = selectedParam.ParameterType.ToString
      CType(e.Item.FindControl("fpkExecValue"), FormsFieldsPicker).FormId = FormConfigInfo.Id
      ' Stored as "True" or "False"; ValidateConfig converts this text back to Boolean when
      ' deciding which rows to check.
      CType(e.Item.FindControl("hidIsRequired"), HiddenField).Value = selectedParam.IsRequired.ToString
    End If
  End Sub

  Private Sub LoadConfiguration()
    If FormControl.CurrentDataSource IsNot Nothing Then
      Dim currentConfig As FormulaConfig = CType(FormControl.CurrentDataSource, FormulaConfig)

      ' If the saved formula is no longer listed, an error is shown and logged, but loading goes
      ' on with whatever selection the list already has.
      If ddlMethods.Items.FindByValue(currentConfig.FormulaIdentifier) IsNot Nothing Then
        ddlMethods.ClearSelection()
        ddlMethods.Items.FindByValue(currentConfig.FormulaIdentifier).Selected = True
      Else
        ShowError(String.Format(MngGlossary.GetText("formulanotfound"), currentConfig.FormulaIdentifier))
        DrataVia.Monitoring.Events.Raise(EventTypes.Error, "SelbeRa.Formulas.SaveConfiguration", String.Format("The formula provider for {0} was not found!", currentConfig.FormulaIdentifier), EventCodes.Forms, Nothing)
      End If

      txtDSName.Text = currentConfig.Title

      ' The grid has to be bound for the selected formula before saved values can be matched to
      ' its rows.
      LoadParams()

      If phSingleField.Visible Then
        If currentConfig.Parameters?.Any Then
          ' The single picker takes the first saved parameter's value.
          fpkFields.Value = CStr(currentConfig.Parameters.First.ParameterValue)
        End If
      Else
        For Each paramRow As GridDataItem In grdParams.MasterTableView.Items
          Dim lblParamName As Label = CType(paramRow.FindControl("lblParamName"), Label)
          ' Saved parameters are matched to grid rows by name, ignoring case. A row with no match
          ' keeps its defaults, and a saved parameter the formula no longer has is dropped.
          Dim authParams = (From p As DataSourceParameter In currentConfig.Parameters
                            Where p.ParameterName.Equals(lblParamName.Text, StringComparison.InvariantCultureIgnoreCase)
                            Select p).FirstOrDefault
          If authParams IsNot Nothing Then
            CType(paramRow.FindControl("fpkExecValue"), FormsFieldsPicker).Value = CStr(authParams.ParameterValue)
            CType(paramRow.FindControl("txtTestValue"), TextBox).Text = CStr(authParams.TestValue)
            CType(paramRow.FindControl("chkRequired"), CheckBox).Checked = authParams.IsRequired
          End If
        Next
      End If

    End If
  End Sub

  Public Overrides Function SaveConfiguration() As Boolean
    Try

      ' ValidateConfig also fills in a default title and _DSIdentifier, so it must come first.
      ' TestConfig sets ReturnValues, so saving only happens after it passes.
      If Not ValidateConfig() Then Return False
      Dim configuration As FormulaConfig = New FormulaConfig With {.FormulaIdentifier = ddlMethods.SelectedValue}
      configuration.Identifier = _DSIdentifier
      configuration.Provider = ProviderIdentifier

      configuration.Title = txtDSName.Text

      configuration.Parameters = GetExecParams()

      If Not TestConfig(configuration) Then Return False
      FormControl.SaveDataSource(configuration)

      Return True

    Catch ex As Exception
      ' Any exception during the build, test or save is shown as a generic error and the method
      ' returns False.
      ShowError($"{MngGlossary.GetText("E4")}!")
      DrataVia.Monitoring.Events.Raise(EventTypes.Error, "SelbeRa.Formulas.SaveConfiguration", ex.ToString, EventCodes.Forms, Nothing)
    End Try
    Return False
  End Function

  Private Function ValidateConfig() As Boolean
    If ddlMethods.SelectedIndex = 0 Then
      ShowError("@errformula")
      Return False
    End If

    ' Only the single-field mode needs this check; grid rows are checked below.
    If phSingleField.Visible AndAlso String.IsNullOrWhiteSpace(fpkFields.Value) Then
      ShowError("@errfield")
      Return False
    End If

    If String.IsNullOrWhiteSpace(txtDSName.Text) Then txtDSName.Text = $"{ddlMethods.SelectedItem.Text}"

    Dim validationError As New StringBuilder

    For Each paramRow As GridDataItem In grdParams.MasterTableView.Items
      ' Only rows marked required are checked, and each needs both a run value and a test value.
      ' Every failing parameter adds its own message, so the user sees them all at once.
      If CType(paramRow.FindControl("hidIsRequired"), HiddenField).Value Then
        Dim lblParamName As Label = CType(paramRow.FindControl("lblParamName"), Label)
        Dim paramValue As FormsFieldsPicker = CType(paramRow.FindControl("fpkExecValue"), FormsFieldsPicker)
        Dim testValue As TextBox = CType(paramRow.FindControl("txtTestValue"), TextBox)
        If String.IsNullOrWhiteSpace(paramValue.Value) OrElse String.IsNullOrWhiteSpace(testValue.Text) Then
          validationError.Append(String.Format(MngGlossary.GetText("errparam"), lblParamName.Text))
          validationError.Append("\n")
        End If
      End If
    Next


    If validationError.Length > 0 Then
      ShowError(validationError.ToString)
      Return False
    End If

    _DSIdentifier = GetIdentifier(txtDSName)
    ' An empty identifier fails validation without an extra message here.
    Return Not String.IsNullOrWhiteSpace(_DSIdentifier)

  End Function

  Private Function GetExecParams() As IEnumerable(Of DataSourceParameter)
    Dim parameters As New List(Of DataSourceParameter)

    If phSingleField.Visible Then
      ' The single parameter is always required and typed "String", and gets the fixed test value
      ' "TEXT" so that TestConfig has an input to run with.
      parameters.Add(New Structs.DataSourceParameter With {.IsRequired = True, .ParameterName = hidParamName.Value, .ParameterType = "String", .ParameterValue = fpkFields.Value, .TestValue = "TEXT"})
    Else
      If grdParams.MasterTableView.Items.Count > 0 Then
        For Each paramRow As GridDataItem In grdParams.MasterTableView.Items
          Dim authParameter As New Structs.DataSourceParameter
          Dim lblParamName As Label = CType(paramRow.FindControl("lblParamName"), Label)
          authParameter.ParameterName = lblParamName.Text

          Dim lblParamType As Label = CType(paramRow.FindControl("lblParamType"), Label)
          ' The type is the ParamType enum name that ItemDataBound wrote into the label.
          authParameter.ParameterType = lblParamType.Text

          Dim execValue As FormsFieldsPicker = CType(paramRow.FindControl("fpkExecValue"), FormsFieldsPicker)
          authParameter.ParameterValue = execValue.Value

          Dim testValue As TextBox = CType(paramRow.FindControl("txtTestValue"), TextBox)
          authParameter.TestValue = testValue.Text

          Dim isMandatory As CheckBox = CType(paramRow.FindControl("chkRequired"), CheckBox)
          authParameter.IsRequired = isMandatory.Checked

          parameters.Add(authParameter)
        Next
      End If
    End If

    Return parameters
  End Function

  Private Function TestConfig(configuration As FormulaConfig) As Boolean
    Try
      Dim returnValues As New List(Of DataSourceReturn)

      Dim formulaprovider As FormulaProvider = FormsFormulas.GetFormula(configuration.FormulaIdentifier)

      ' An unknown formula fails the test without showing any message.
      If formulaprovider Is Nothing Then Return False

      Dim formulaparams As New Dictionary(Of String, Object)
      ' Parameters are keyed by name, so two with the same name make Add throw, and the catch then
      ' returns False.
      For Each param In configuration.Parameters
        formulaparams.Add(param.ParameterName, param.TestValue)
      Next
      ' Only whether the formula runs without throwing decides the result; the returned value is
      ' not checked.
      Dim formularesult = formulaprovider.ExecuteFormula(formulaparams)


      ' The data source exposes one string result whose access path is the root, ".".
      returnValues.Add(New DataSourceReturn With {.Name = MngGlossary.GetText("result"), .AccessPath = ".", .ValueType = GetType(String).Name})
      configuration.ReturnValues = returnValues
      Return True
    Catch ex As Exception
      DrataVia.Monitoring.Events.Raise(EventTypes.Error, "Formulas.Test", ex.ToString, EventCodes.Forms, Nothing)
      Return False
    End Try
  End Function


#End Region

End Class
