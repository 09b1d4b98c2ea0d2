' Edits the stored user code of one workflow activity. On first load it fills the form from
' Domain.UserCode, then builds a read-only method header and footer around the editable source and
' compiles it. Changes to language, return mode or parameters rebuild that frame and compile
' again, while the test button runs the code without compiling first. Read gathers the form into
' one UserCodeConfig, which compile, test and save all use. Attachments and the hash of the last
' successfully tested source are kept in control state, and a save is marked tested only while the
' current source still hashes to that value.
Imports System.Text.RegularExpressions
Imports System.Web.UI.WebControls
Imports DrataVia.WFWorkflow.Modules.Domain
Imports DrataVia.WFWorkflow.Modules.Objects

Namespace WFWorkflow.Modules.UI
Public Class UserCodeConfig
    Inherits Services.UI.ComponentEditorFactory

#Region " Page State "
    Protected Overrides Function SaveControlState() As Object
        ' Wraps the base state together with the two values no child control keeps;
        ' LoadControlState unpacks this same shape.
        Return New UserCodeConfigState With {.BaseState = MyBase.SaveControlState(), .Attachments = Me.Attachments, .TestedCodedHash = Me.TestedCodedHash}
    End Function
    Protected Overrides Sub LoadControlState(savedState As Object)
        Dim baseState As Object = savedState
        ' Any other saved object goes to the base unchanged, and Attachments and the hash are left
        ' as they are.
        If TypeOf savedState Is UserCodeConfigState Then
            Dim st = DirectCast(savedState, UserCodeConfigState)
            baseState = st.BaseState
            Me.Attachments = st.Attachments
            Me.TestedCodedHash = st.TestedCodedHash
        End If
        MyBase.LoadControlState(baseState)
    End Sub

    Public Overrides ReadOnly Property ModuloGuid() As String
        Get
            Return "9E900659-89D6-4134-9C0A-2DBB53166824"
        End Get
    End Property

    Protected Overrides Sub OnInit(e As System.EventArgs)
        ' Without this registration the page never calls SaveControlState or LoadControlState, so
        ' the hash and attachments would be lost on every postback.
        Me.Page.RegisterRequiresControlState(Me)
        MyBase.OnInit(e)
    End Sub
#End Region

#Region " Load "
    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        ' Only the first request fills the form from storage; on postbacks the controls already
        ' hold the user's edits, which this would overwrite.
        If Not Page.IsPostBack Then
            Me.Regionalization()
            LoadConfiguration()
            ' Runs after LoadConfiguration so the frame uses the loaded language, mode and
            ' parameters; because justLoad is False it also compiles the loaded code at once.
            LoadUserCodeHeaderFooter()
            Me.ddlValue.ProcessId = MyBase.ProcessId
        End If
    End Sub

    Private Sub Regionalization()
        Me.compile.Text = MngGlossary.GetText("codeCompile")
        Me.test.Text = MngGlossary.GetText("codeTest")
        Me.save.Text = MngGlossary.GetText("codeSaveClose")
        Me.lblName.Text = MngGlossary.GetText("name")
        Me.lblLanguage.Text = MngGlossary.GetText("codeLanguage")
        Me.lblReturnType.Text = MngGlossary.GetText("codeReturn")
        Me.lblAlias.Text = MngGlossary.GetText("attalias")
        Me.lblHeaderParam.Text = MngGlossary.GetText("param")
        Me.lblTabParams.Text = MngGlossary.GetText("parameters")
        Me.lblTabConfig.Text = MngGlossary.GetText("configurations")
        Me.lblHeaderConfig.Text = MngGlossary.GetText("configurations")
    End Sub

    Private Sub LoadConfiguration()
        LoadConfiguration(Domain.UserCode.ReadConfig(Me.AtividadeId))
    End Sub
    Private Sub LoadConfiguration(config As Objects.UserCodeConfig)
        Me.txtName.Text = config.Name
        Me.CodeLanguage = config.Language
        Me.CodeResult = config.ResultMode
        Me.txtAlias.Text = config.ResultAlias
        Me.source.Text = config.Code
        Me.codeParameters.Items = config.Parameters
        Me.Attachments = config.Attachments
        ' The stored tested flag becomes a hash of the stored code, so any later edit to the
        ' source makes Read report it untested.
        If config.IsTested Then Me.TestedCodedHash = _ModulesHelper.ComputeHash(config.Code)
    End Sub
    Private Function Read() As Objects.UserCodeConfig
        ' IsTested is true only when this hash equals the one recorded after the last successful
        ' test; a blank hash never counts.
        Dim codeHash = _ModulesHelper.ComputeHash(Me.source.Text)
        Dim params = Me.codeParameters.Items : Me.codeParameters.Items = params
        Return New Objects.UserCodeConfig With {.Name = Me.txtName.Text, .Language = CodeLanguage, .ResultMode = CodeResult, .ResultAlias = Me.txtAlias.Text, .Attachments = Me.Attachments, .Code = Me.source.Text, .Id = AtividadeId, .IsTested = Not String.IsNullOrWhiteSpace(codeHash) AndAlso codeHash.Equals(Me.TestedCodedHash), .Parameters = params}
    End Function

    Private Sub LoadUserCodeHeaderFooter(Optional justLoad As Boolean = False)
        ' The generated method text depends only on language, return mode and parameters, never on
        ' the source typed by the user.
        Dim methodDeclaration = Domain.UserCode.GetMethodStructure(New Objects.UserCodeConfig With {.Language = Me.CodeLanguage, .ResultMode = Me.CodeResult, .Parameters = Me.codeParameters.Items})
        If Not String.IsNullOrWhiteSpace(methodDeclaration) Then
            ' Needs a line holding only a comment sign (' or //) and ##USERCODE##; h takes
            ' everything before that line and f everything after. If there is no such line, the
            ' page stays unchanged and nothing is compiled.
            Dim parts = System.Text.RegularExpressions.Regex.Match(methodDeclaration, "(?s)^\s*(?<h>.*)\s*\n(?<c>\s+['/]+\s*##USERCODE##\s*\n)(?<f>.*)\s*$")
            If parts.Success Then
                ' After the namespace prefix is removed, start runs up to the last "(" that has a
                ' ")" after it, and end begins at the last ")". For example, "Function Run(a As X)
                ' As Y" gives "Function Run(", "a As X" and ") As Y".
                Dim hParts = System.Text.RegularExpressions.Regex.Match(parts.Groups("h").Value.Trim().Replace("DrataVia.WFWorkflow.Modules.Domain.UserCode.", String.Empty), "(?is)(?<start>.*\()(?<params>.*)(?<end>\).*)")
                ' The text between the parentheses is split at each comma, one piece per generated
                ' parameter.
                Me.codeParameters.ParseGeneratedParams(hParts.Groups("params")?.Value?.Trim.Split(","c))
                Me.funcHeaderStart.Text = MarkComments(hParts.Groups("start").Value.Trim())
                Me.funcHeaderEnd.Text = MarkComments(hParts.Groups("end").Value.Trim())
                Me.funcFooter.InnerHtml = MarkComments(parts.Groups("f").Value.TrimEnd())
                Me.funcHeader.Visible = True
                Me.funcFooter.Visible = True
                ' TestCode passes True, which refreshes the frame without adding compile messages
                ' ahead of the test's own messages.
                If Not justLoad Then CompileCode()
            End If
        End If
    End Sub
    Private Function MarkComments(ByVal code As String) As String
        ' HtmlEncode runs first and turns an apostrophe into &#39;, which is why the pattern also
        ' matches that form; every line from a comment sign to its end is wrapped in mark.
        If Not String.IsNullOrWhiteSpace(code) Then code = System.Text.RegularExpressions.Regex.Replace(Server.HtmlEncode(code), "(?im)^(\s*)((?://|'|&#39;).*?)\s*$", "$1<mark>$2</mark>")
        ' Null or blank input skips encoding and comes back unchanged; otherwise the result is
        ' HTML for Text or InnerHtml.
        Return code
    End Function
#End Region

#Region " Events "
    Private Sub DefinitionsChanged(sender As Object, e As EventArgs) _
            Handles codeParameters.ItemsChanged, ddlReturnType.SelectedIndexChanged, ddlLanguage.SelectedIndexChanged
        LoadUserCodeHeaderFooter()
    End Sub

    Private Sub compile_Click(sender As Object, e As EventArgs) Handles compile.Click
        LoadUserCodeHeaderFooter()
    End Sub
    Private Sub CompileCode()
        '' read current config and try to compile it
        Dim compilationResults = Domain.UserCode.Compile(Read(), True)
        ShowResults(compilationResults, "Compilation")
    End Sub

    Private Sub test_Click(sender As Object, e As EventArgs) Handles test.Click
        TestCode()
    End Sub
    Private Sub TestCode()
        ' Reparses the generated parameters before Read, so the test uses the current frame.
        LoadUserCodeHeaderFooter(True)
        Dim cfg = Read()
        Dim results = Domain.UserCode.Test(cfg)
        ShowResults(results, "Test")
        ' When results is Nothing the comparison yields Nothing and the branch is skipped; only a
        ' result whose HasErrors is False records the hash and attachments.
        If Not results?.HasErrors = True Then
            Me.TestedCodedHash = _ModulesHelper.ComputeHash(cfg.Code)
            Me.Attachments = results.Attachments
        End If
    End Sub

    Private Sub ShowResults(results As Domain.UserCode.CompilationResults, prefix As String)
        If results IsNot Nothing Then
            ' An empty message list hides the repeater and clears its source, so no header counts
            ' or items from an earlier run remain.
            Me.output.Visible = results.Messages.Any
            If Me.output.Visible Then Me.output.DataSource = results.Messages Else Me.output.DataSource = Nothing
            Me.output.DataBind()
        End If
        ' A Nothing result and a result with errors both read "failed", for example "Test
        ' failed.".
        Me.status.Text = $"{prefix} {If(results?.HasErrors = False, "succeeded", "failed")}."
    End Sub
    Private Sub output_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles output.ItemDataBound
        If e.Item.ItemType = ListItemType.Item OrElse e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim msg = DirectCast(e.Item.DataItem, Domain.UserCode.CompilationMessage)
            Dim li As New System.Web.UI.HtmlControls.HtmlGenericControl("li")
            li.Attributes.Add("class", msg.Kind)
            ' Only messages with a line number get a position and a click handler; the try block
            ' in the script means a missing client function is only logged. The else branch sets
            ' InnerText, which encodes the text itself.
            If msg.Line > 0 Then
                li.InnerHtml = String.Format("<span>({0},{1})</span> {2}", msg.Line, msg.Column, Server.HtmlEncode(msg.Text))
                li.Attributes.Add("onclick", String.Format("try{{goToSourceCodePosition({0},{1});}}catch(err){{console.log(err);}}", msg.Line, msg.Column))
            Else
                li.InnerText = msg.Text
            End If
            e.Item.Controls.Add(li)
        ElseIf e.Item.ItemType = ListItemType.Header Then
            ' The header reads the same source that ShowResults set. Kinds are matched exactly, so
            ' any kind outside these three lowercase names goes uncounted, and a missing label is
            ' skipped.
            Dim msgs = TryCast(Me.output.DataSource, IEnumerable(Of Domain.UserCode.CompilationMessage))
            Dim errNum As Label = TryCast(e.Item.FindControl("errCount"), Label)
            Dim warnNum As Label = TryCast(e.Item.FindControl("warnCount"), Label)
            Dim infoNum As Label = TryCast(e.Item.FindControl("msgCount"), Label)
            If msgs?.Any = True Then
                If errNum IsNot Nothing Then errNum.Text = msgs.Count(Function(m) "error".Equals(m.Kind)).ToString
                If warnNum IsNot Nothing Then warnNum.Text = msgs.Count(Function(m) "warning".Equals(m.Kind)).ToString
                If infoNum IsNot Nothing Then infoNum.Text = msgs.Count(Function(m) "info".Equals(m.Kind)).ToString
            End If
        End If
    End Sub

    Private Property CodeLanguage As Objects.UserCodeConfig.UserCodeLanguage
        Get
            ' Enum.Parse throws if the selected value is not a member name; the setter selects by
            ' name, so the list values must be exactly the member names.
            Return [Enum].Parse(GetType(Objects.UserCodeConfig.UserCodeLanguage), Me.ddlLanguage.SelectedValue)
        End Get
        Set(value As Objects.UserCodeConfig.UserCodeLanguage)
            Me.ddlLanguage.SelectedValue = value.ToString()
        End Set
    End Property
    Private Property CodeResult As Objects.UserCodeConfig.UserCodeResultMode
        Get
            Return [Enum].Parse(GetType(Objects.UserCodeConfig.UserCodeResultMode), Me.ddlReturnType.SelectedValue)
        End Get
        Set(value As Objects.UserCodeConfig.UserCodeResultMode)
            Me.ddlReturnType.SelectedValue = value.ToString()
        End Set
    End Property
    ''' <summary>
    ''' Neither property lives in a control, so both survive postbacks only through the control
    ''' state above.
    ''' </summary>
    Private Property TestedCodedHash As String
    Private Property Attachments As IEnumerable(Of Objects.UserCodeConfig.AttachmentDefinition)

    ''' <summary>
    ''' Saves exactly what Read gathers, including the IsTested value computed there, and then
    ''' closes the editor.
    ''' </summary>
    Protected Sub save_Click(sender As Object, e As EventArgs)
        ' save
        Domain.UserCode.SaveConfig(Read())
        Me.CloseAndRefreshAfterNodeChange()
    End Sub

    Protected Overrides Sub OnPreRender(e As EventArgs)
        ' Set in PreRender so it applies after every event handler: the name is editable and
        ' return settings are shown only when PrazoId is zero or less.
        Me.txtName.Enabled = Me.PrazoId <= 0
        Me.phReturnConfig.Visible = Me.txtName.Enabled
        MyBase.OnPreRender(e)
    End Sub
#End Region

    ''' <summary>
    ''' The page serializes control state, so this class and the attachment objects it holds must be
    ''' serializable.
    ''' </summary>
    <Serializable>
    Private Class UserCodeConfigState
        Public Property BaseState As Object
        Public Property Attachments As IEnumerable(Of Objects.UserCodeConfig.AttachmentDefinition)
        Public Property TestedCodedHash As String
    End Class

End Class
End Namespace
