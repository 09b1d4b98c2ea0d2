' Edits the configuration of a Python user-code activity: a script chosen from the .py files in
' the application's Python\source folder, plus a name, result mode, alias and parameters. On the
' first request it fills the labels, the script list and the saved configuration. Test runs the
' chosen script with the parameters' test values and, on success, stores one attachment definition
' and a hash of the script name, script text and return type. Save builds the configuration from
' the controls, which counts as tested only while the current hash still equals that stored hash.
' Attachments and the hash are kept in control state, so they survive postbacks.
#Region " Imports "
Imports DrataVia.WFWorkflow.Modules.Objects.UserCodeConfig
Imports DrataVia.WFWorkflow.Modules.Domain
Imports DrataVia.WFWorkflow.Modules.Domain.UserCodePython
Imports DrataVia.WFWorkflow.Services.Processo.Configuration

Imports DrataVia.WFWorkflow.Modules.Objects.UserCodePythonConfig
Imports DrataVia.WFWorkflow.Modules.Objects.UserCodePythonConfig.UserCodePythonResultMode
#End Region

Namespace WFWorkflow.Modules.UI
Partial Public Class UserCodePythonConfig
    Inherits DrataVia.WFWorkflow.Services.UI.ComponentEditorFactory


#Region " Control State for FileUploads "
    ''' <summary>
    ''' Holds the base control state together with the two page-held values, so one object
    ''' round-trips through control state.
    ''' </summary>
    <Serializable()>
    Private Class UserCodePythonConfigState
        Property BaseState As Object
        Property Attachments As IEnumerable(Of Objects.UserCodePythonConfig.AttachmentDefinition)
        Property TestedCodedHash As String
    End Class


    Protected Overrides Function SaveControlState() As Object
        Return New UserCodePythonConfigState With {
            .BaseState = MyBase.SaveControlState(),
            .Attachments = Attachments,
            .TestedCodedHash = TestedCodedHash
      }
    End Function

    ''' <summary>
    ''' If the saved object is not this state type, all of it goes to the base class, and
    ''' Attachments and TestedCodedHash keep their current values.
    ''' </summary>
    Protected Overrides Sub LoadControlState(savedState As Object)
        Dim userState = savedState
        Dim asMyStype = TryCast(savedState, UserCodePythonConfigState)

        If asMyStype IsNot Nothing Then
            userState = asMyStype.BaseState
            Attachments = asMyStype.Attachments
            TestedCodedHash = asMyStype.TestedCodedHash
        End If

        MyBase.LoadControlState(userState)
    End Sub
#End Region

    Public Overrides ReadOnly Property ModuloGuid() As String
        Get
            Return "9AED8EDD-742F-4058-ADF7-55EB68FA3905"
        End Get
    End Property

    Protected Overrides Sub OnInit(e As EventArgs)
        ' Without this registration in OnInit, the control-state overrides are never called and
        ' the attachments and tested hash are lost on every postback.
        MyBase.Page.RegisterRequiresControlState(Me)
        MyBase.OnInit(e)
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Only the first request loads the data; later postbacks rely on the controls' own state.
        If Not Page.IsPostBack Then
            Regionalization()
            LoadFiles()
            LoadConfiguration()
            ddlValue.ProcessId = ProcessId
        End If
    End Sub

    Private Sub LoadFiles()
        ' Directory.GetFiles throws if this folder does not exist.
        Dim FolderPath As String = $"{AppDomain.CurrentDomain.BaseDirectory}\Python\source"
        Dim oTypes As List(Of String) = New List(Of String)()

        For Each file As String In IO.Directory.GetFiles(FolderPath, "*.py")
          ' Only bare file names are bound, so the selected value is joined to this same folder
          ' again by GetHash and by the upload.
          oTypes.Add(New IO.FileInfo(file).Name)
        Next

        ddlSource.DataSource = oTypes
        ddlSource.DataBind()

    End Sub

    Private Sub Regionalization()
        test.Text = MngGlossary.GetText("codeTest")
        save.Text = MngGlossary.GetText("codeSaveClose")

        lblName.Text = MngGlossary.GetText("name")
        lblReturnType.Text = MngGlossary.GetText("codeReturn")
        lblAlias.Text = MngGlossary.GetText("attalias")

        lblHeaderParam.Text = MngGlossary.GetText("param")
        lblTabParams.Text = MngGlossary.GetText("parameters")
        lblTabConfig.Text = MngGlossary.GetText("configurations")
        lblHeaderConfig.Text = MngGlossary.GetText("configurations")
    End Sub

    Private Sub LoadConfiguration()
        LoadConfiguration(Domain.UserCodePython.ReadConfig(AtividadeId))
    End Sub

    Private Sub LoadConfiguration(config As Global.DrataVia.WFWorkflow.Modules.Objects.UserCodePythonConfig)
        txtName.Text = config.Name
        CodeResult = config.ResultMode

        txtAlias.Text = config.ResultAlias
        ddlSource.SelectedValue = config.Code

        codeParameters.Items = config.Parameters

        Attachments = config.Attachments

        ' The hash is taken after the script and return type are set, so a tested saved
        ' configuration still matches until one of them changes.
        If config.IsTested Then
            TestedCodedHash = GetHash()
        End If
    End Sub

    Private Function Read() As Global.DrataVia.WFWorkflow.Modules.Objects.UserCodePythonConfig
        ' For example, changing the return type after a test changes the third hash part, so
        ' IsTested becomes false.
        Dim codeHash As String = GetHash()
        Dim parameters = codeParameters.Items
        codeParameters.Items = parameters

        Return New Global.DrataVia.WFWorkflow.Modules.Objects.UserCodePythonConfig With {
            .Name = txtName.Text,
            .ResultMode = CodeResult,
            .ResultAlias = txtAlias.Text,
            .Attachments = Attachments,
            .Code = ddlSource.SelectedValue,
            .Id = AtividadeId,
            .Parameters = parameters,
            .IsTested = (Not String.IsNullOrWhiteSpace(codeHash) AndAlso codeHash.Equals(TestedCodedHash))
      }

    End Function

    Private Sub test_Click(sender As Object, e As EventArgs) Handles test.Click
        Dim parameters As New Dictionary(Of String, String)

        For Each param In codeParameters.Items
            ' Dictionary.Add throws if two parameters share a name.
            parameters.Add(param.Name, param.TestValue)
        Next

        Dim results = Domain.UserCodePython.Run(ddlSource.SelectedValue, parameters)
        ' Item1 is the success flag; Item2 is shown as output in both cases.
        If results.Item1 Then
            'Set the attachment
            Dim activityInfo = Atividade.GetInfo(AtividadeId)

            Dim att = New Objects.UserCodePythonConfig.AttachmentDefinition With {
            .Alias = txtAlias.Text,
            .Name = txtName.Text,
        .Format = IIf(CodeResult <> UserCodePythonResultMode.none, ProcessSourcePath(txtAlias.Text, results.Item2, CodeResult), String.Empty).ToString
         }

            ' Each successful test replaces any earlier attachments with this single definition.
            Attachments = New List(Of Objects.UserCodePythonConfig.AttachmentDefinition) From {att}

            ' A failed run leaves the earlier hash, so the last successful test still counts.
            TestedCodedHash = GetHash()

        End If
        txtOutput.Text = results.Item2
    End Sub

    Private Function GetHash() As String
        Dim sourcePath As String = $"{AppDomain.CurrentDomain.BaseDirectory}\Python\source\{ddlSource.SelectedValue}"
        Dim sourceCode As String = If(IO.File.Exists(sourcePath), IO.File.ReadAllText(sourcePath), String.Empty)
        ' The three hashes are concatenated, so a change to the file name, the file text or the
        ' return type each alter the result.
        Return _ModulesHelper.ComputeHash(ddlSource.SelectedValue) & _ModulesHelper.ComputeHash(sourceCode) & _ModulesHelper.ComputeHash(ddlReturnType.SelectedValue)
    End Function

    Private Property CodeResult As UserCodePythonResultMode
        Get
            ' Enum.Parse throws if the dropdown value is not a member name of the enum.
            Return DirectCast([Enum].Parse(GetType(UserCodePythonResultMode), ddlReturnType.SelectedValue), UserCodePythonResultMode)
        End Get
        Set(value As UserCodePythonResultMode)
            ddlReturnType.SelectedValue = value.ToString
        End Set
    End Property



    Private Property TestedCodedHash As String
    Private Property Attachments As IEnumerable(Of Objects.UserCodePythonConfig.AttachmentDefinition)

    Protected Sub save_Click(sender As Object, e As EventArgs)
        'Read info
        Dim config = Read()
        ' The configuration is saved even when untested; only a tested one closes the editor.
        SaveConfig(config)

        If config.IsTested Then
            CloseAndRefreshAfterNodeChange()
        Else
            txtOutput.Text = "Process is not tested yet!"
        End If

    End Sub

    Protected Overrides Sub OnPreRender(e As EventArgs)
        ' The name is editable, and the return settings are visible, only when PrazoId is zero or
        ' less.
        txtName.Enabled = If(PrazoId <= 0, True, False)
        phReturnConfig.Visible = txtName.Enabled
        MyBase.OnPreRender(e)
    End Sub



    Protected Sub btnUpload_Click(sender As Object, e As EventArgs) Handles btnUpload.Click

        ' EndsWith is case-sensitive here, so a name ending in ".PY" is rejected.
        If fupSource.FileName.EndsWith(".py") Then

            ' GetFileName drops any directory part sent with the upload.
            Dim fileName As String = System.IO.Path.GetFileName(fupSource.FileName)

            fupSource.SaveAs($"{AppDomain.CurrentDomain.BaseDirectory}\Python\source\{fileName}")
            ' The list is rebound so the new file exists as an item before it is selected.
            LoadFiles()

            ddlSource.SelectedValue = fileName

        Else
            txtOutput.Text = "Invalid Python File!"
        End If


    End Sub
End Class
End Namespace
