' Configuration panel for a data source that reads another stored form. On first load it fills
' localized labels and a drop-down of forms for the edited form's AreaId, then shows any existing
' settings. Saving builds a LorvavexFormsConfig whose return values list the chosen form's fields
' and passes it to FormControl.SaveDataSource.
Option Strict On
Option Explicit On

Imports Lorvavex.Forms.Engine.DataSources.LorvavexForms
Imports Lorvavex.Forms.Objects
Imports Lorvavex.Forms.Structs

Public Class LorvavexForms
    Inherits DataSourceControl

    Public Overrides ReadOnly Property ProviderIdentifier As String
        Get
            Return "FORMULARIO"
        End Get
    End Property

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Setup runs only on first load so posted-back edits are not overwritten; the drop-down is
        ' filled before LoadConfiguration so the saved alias can be found in it.
        If Not Page.IsPostBack Then
            TrataRegionalization()
            CarregarFormularios()
            LoadConfiguration()
        End If
    End Sub

    Private Sub TrataRegionalization()
        lblTitle.Text = String.Format(Management.MngGlossary.GetText("configtitle"), MyProvider.Title)
        lblDSName.Text = Management.MngGlossary.GetText("dsname")
        lblFormName.Text = Management.MngGlossary.GetText("form")

        vlAlias.ErrorMessage = Management.MngGlossary.GetText("aliasfmt")
    End Sub

    Private Sub CarregarFormularios()
        EditorTools.UpdateFormsDropDownList(ddlForms, FormControl.FormConfigInfo.AreaId)
    End Sub

    Private Sub LoadConfiguration()
        If FormControl.CurrentDataSource Is Nothing Then Return
        ' Throws if the stored data source is not a LorvavexFormsConfig.
        Dim config = CType(FormControl.CurrentDataSource, LorvavexFormsConfig)

        txtDSName.Text = config.Title

        ' If the saved alias is no longer among the listed forms, the drop-down keeps its default
        ' selection.
        If ddlForms.Items.FindByValue(config.FormAlias) IsNot Nothing Then
            ddlForms.ClearSelection()
            ddlForms.Items.FindByValue(config.FormAlias).Selected = True
        End If

    End Sub

    Public Overrides Function SaveConfiguration() As Boolean
        Try
            If String.IsNullOrWhiteSpace(ddlForms.SelectedValue) Then
                ShowError("@selectform")
                Return False
            End If

            ' A blank name defaults to the selected form alias, so choosing "survey" with no name
            ' gives Title "survey".
            If String.IsNullOrWhiteSpace(txtDSName.Text) Then txtDSName.Text = ddlForms.SelectedValue
            Dim configIdentifier = GetIdentifier(txtDSName)
            If String.IsNullOrWhiteSpace(configIdentifier) Then Return False

            Dim config = New LorvavexFormsConfig With {
                .Identifier = configIdentifier,
                .Provider = MyProvider.Identifier,
                .Title = txtDSName.Text,
                .FormAlias = ddlForms.SelectedValue
                }

            Dim frmInfo = Management.FormConfigManager.GetByAlias(ddlForms.SelectedValue)
            If frmInfo Is Nothing Then
                ShowError("@selectform")
                Return False
            End If

            Dim returns As New Generic.List(Of DataSourceReturn)
            Dim frmConfig = Engine.Configuration.ConfigurationManager.GetFieldsConfiguration(frmInfo, True)
            ' Each field of the chosen form becomes one return value, ordered by Apelido, with
            ' Apelido as both access path and name.
            For Each ctrlConfig In (From f In frmConfig Select f Order By f.Apelido)
                returns.Add(New DataSourceReturn With {.AccessPath = ctrlConfig.Apelido, .Name = ctrlConfig.Apelido, .ValueType = ctrlConfig.DBType})
            Next

            config.ReturnValues = returns

            FormControl.SaveDataSource(config)

            Return True
        Catch ex As Exception
            ShowError($"{Management.MngGlossary.GetText("E4")}!")
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Exception_Trapped,
                                    "SelbeRa.LorvavexForms.SaveConfiguration",
                                    ex.ToString,
                                    DrataVia.Monitoring.EventCodes.ZFSaveConfigException,
                            Nothing)
        End Try

        Return False
    End Function

End Class
