' Provides the configuration screen for an expression data source, where a formula that combines
' form field aliases, numbers and operators is entered, checked and saved. On the first request
' the page fills its labels from the glossary, binds the list of usable field aliases and, when a
' data source is already being edited, shows its title and formula. Saving requires a name and a
' formula, then runs ValidateExpression, which splits the formula into tokens, resolves each name
' against the same alias list shown on screen, and rewrites the names in their listed casing. The
' resulting ExpressionConfig carries the rewritten formula, with the resolved aliases as its field
' parameters.
Imports System.Text.RegularExpressions
Imports Lorvavex.Forms.Engine.DataSources.Expressions
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Providers
Imports Lorvavex.Forms.Structs
Imports DrataVia.Monitoring

Public Class Expressions
    Inherits DataSourceControl

    Protected WithEvents litTitle As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents lblDSName As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtDSName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents vlAlias As Global.System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents txtFormula As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblValidation As Global.System.Web.UI.WebControls.Label
    Protected WithEvents litDesc1 As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents litDesc2 As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents litDesc3 As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents litFields As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents lblgrp As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblstart As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblend As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblmath As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lbladd As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblsub As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblmult As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lbldiv As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblmod As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblcomp As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblless As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblgt As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lbllesseq As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblgteq As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lbleq As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lbldiff As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lbllogic As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lbland As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblor As Global.System.Web.UI.WebControls.Label
    Protected WithEvents rptFields As Global.System.Web.UI.WebControls.Repeater

#Region "Enums"

    ''' <summary>
    ''' Result of ValidateExpression; Expression and Dependencies are filled in only when IsValid is
    ''' True, so callers must check IsValid first.
    ''' </summary>
    Private Structure ValidationReturn
        Public IsValid As Boolean
        Public Expression As String
        Public Dependencies As IEnumerable(Of String)
    End Structure

#End Region

#Region "Propriedades"

    ''' <summary>
    ''' Copied into the Provider of the ExpressionConfig built in SaveConfiguration.
    ''' </summary>
    Public Overrides ReadOnly Property ProviderIdentifier As String
        Get
            Return "EXPRESSIONS"
        End Get
    End Property

#End Region

#Region "Load"

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Controls are filled only on the first request, so the user's edits in txtFormula and
        ' txtDSName survive postbacks instead of being overwritten by the stored configuration.
        If Not Page.IsPostBack Then
            TrataRegionalization()
            LoadConfiguration()
        End If

    End Sub

    Private Sub TrataRegionalization()

        litTitle.Text = MngGlossary.GetText("expconfigs")
        Page.Title = litTitle.Text
        lblDSName.Text = MngGlossary.GetText("dsname")
        litDesc1.Text = MngGlossary.GetText("exprDesc1")
        litDesc2.Text = MngGlossary.GetText("exprDesc2")
        litDesc3.Text = MngGlossary.GetText("exprDesc3")
        litFields.Text = MngGlossary.GetText("exprDescFields")

        lblmath.Text = MngGlossary.GetText("mathops")
        lbladd.Text = "+"
        lbladd.ToolTip = MngGlossary.GetText("mathAdd")
        lblsub.Text = "-"
        lblsub.ToolTip = MngGlossary.GetText("mathSub")
        lblmult.Text = "*"
        lblmult.ToolTip = MngGlossary.GetText("mathMult")
        lbldiv.Text = "/"
        lbldiv.ToolTip = MngGlossary.GetText("mathDiv")
        lblmod.Text = "%"
        lblmod.ToolTip = MngGlossary.GetText("mathMod")

        lblcomp.Text = MngGlossary.GetText("compops")
        lblless.Text = "<"
        lblless.ToolTip = MngGlossary.GetText("mathlt")
        lblgt.Text = ">"
        lblgt.ToolTip = MngGlossary.GetText("mathgt")
        lbllesseq.Text = "<="
        lbllesseq.ToolTip = MngGlossary.GetText("mathle")
        lblgteq.Text = ">="
        lblgteq.ToolTip = MngGlossary.GetText("mathge")
        lbleq.Text = "="
        lbleq.ToolTip = MngGlossary.GetText("matheq")
        lbldiff.Text = "<>"
        lbldiff.ToolTip = MngGlossary.GetText("mathdiff")

        lblgrp.Text = MngGlossary.GetText("mathGrp")
        lblstart.Text = "("
        lblend.Text = ")"

        lbllogic.Text = MngGlossary.GetText("exprlog")
        lbland.Text = "and"
        lbland.ToolTip = MngGlossary.GetText("exprand")
        lblor.Text = "or"
        lblor.ToolTip = MngGlossary.GetText("expror")

        ' Shows the same aliases that ValidateExpression accepts, so the list on screen matches
        ' what a formula may reference.
        rptFields.DataSource = ListFieldNames()
        rptFields.DataBind()

        vlAlias.ErrorMessage = MngGlossary.GetText("aliasfmt")

    End Sub

    ''' <summary>
    ''' Builds the aliases a formula may use from the form's control configurations. A module whose
    ''' context mode is Value contributes "alias|TXT", Controle contributes the bare alias,
    ''' ValueAndControle contributes both, and any other mode contributes nothing. For an alias
    ''' Price in a ValueAndControle module, the list gets "Price" and "Price|TXT". A missing or
    ''' empty configuration yields an empty list, which makes every non-numeric, non-bracketed token
    ''' invalid.
    ''' </summary>
    Private Function ListFieldNames() As IEnumerable(Of String)

        If Not FormControl.FormControlsConfig Is Nothing AndAlso FormControl.FormControlsConfig.Any Then

            Dim ctls = New List(Of String)

            For Each cfg As ControlConfig In FormControl.FormControlsConfig
                Select Case FormModule.GetModule(cfg.ModuleIdentifier).ContextMode
                    Case ControlProviderBase.ControlContextUsage.Value
                        ctls.Add(String.Format("{0}|TXT", cfg.Apelido))
                    Case ControlProviderBase.ControlContextUsage.Controle
                        ctls.Add(String.Format("{0}", cfg.Apelido))
                    Case ControlProviderBase.ControlContextUsage.ValueAndControle
                        ctls.Add(String.Format("{0}", cfg.Apelido))
                        ctls.Add(String.Format("{0}|TXT", cfg.Apelido))
                End Select
            Next

            Return ctls

        End If

        Return New List(Of String)

    End Function

    Private Sub LoadConfiguration()

        If Not FormControl.CurrentDataSource Is Nothing Then
            ' DirectCast requires the current data source to be an ExpressionConfig; any other
            ' type raises InvalidCastException here.
            With DirectCast(FormControl.CurrentDataSource, ExpressionConfig)
                txtFormula.Text = .ExpressionFormula
                txtDSName.Text = .Title
            End With
        End If

    End Sub

#End Region

#Region "Salvar"

    ''' <summary>
    ''' Returns True only after a data source has been saved. A blank name or formula shows an error
    ''' and returns False. A failed validation returns False with the reason left in lblValidation
    ''' by ValidateExpression. A blank identifier from GetIdentifier falls through to False without
    ''' a message.
    ''' </summary>
    Public Overrides Function SaveConfiguration() As Boolean

        Try

            If String.IsNullOrWhiteSpace(txtDSName.Text) Then
                ShowError("@errname")
                Return False
            End If

            If String.IsNullOrWhiteSpace(txtFormula.Text) Then
                ShowError("@errformula")
                Return False
            End If

            Dim retVal = ValidateExpression()
            If Not retVal.IsValid Then
                Return False
            End If

            Dim identifier As String = GetIdentifier(txtDSName)
            If Not String.IsNullOrWhiteSpace(identifier) Then
                ' The config exposes a single String return value, named by the localized result
                ' text, with access path "."; the stored formula is the case-normalized one from
                ' validation, not the raw textbox text.
                Dim config As New ExpressionConfig With {.Identifier = identifier,
                                                         .Provider = Me.ProviderIdentifier,
                                                         .ReturnValues = New List(Of DataSourceReturn) _
                                                         From {New DataSourceReturn With {.Name = MngGlossary.GetText("result"),
                                                                                          .AccessPath = ".",
                                                                                          .ValueType = GetType(String).Name}},
                                                         .Title = txtDSName.Text,
                                                         .ExpressionFormula = retVal.Expression,
                                                         .FieldParams = retVal.Dependencies}

                FormControl.SaveDataSource(config)

                Return True
            End If
        Catch ex As Exception
            ShowError(String.Format("{0}!", MngGlossary.GetText("E4")))
            DrataVia.Monitoring.Events.Raise(EventTypes.Exception, "SelbeRa.GridFormulas.SaveConfiguration", ex.ToString, CType(111000, EventCodes), Nothing)
        End Try

        Return False

    End Function

#End Region

#Region "Validação"

    ''' <summary>
    ''' Any exception inside, including the one thrown for an unknown field, is caught and its
    ''' message written to lblValidation, leaving IsValid False.
    ''' </summary>
    Private Function ValidateExpression() As ValidationReturn

        Dim retVal As New ValidationReturn
        retVal.IsValid = False

        Try

            Dim fieldNames = ListFieldNames()
            Dim dependencies As New List(Of String)

            ' Splits on parentheses, space, the arithmetic and comparison characters, and the
            ' whole words and/or. The word match is case-sensitive, and "|" is not a separator, so
            ' an alias like Price|TXT stays one token.
            Const REGEX_SPLIT As String = "[() +\-*\/%<>=]|\band\b|\bor\b"

            Dim psExpression() As String = Regex.Split(txtFormula.Text, REGEX_SPLIT)

            ' Example: "Price|TXT * 2 >= [x]" yields the tokens Price|TXT, 2 and [x] once the
            ' blank pieces between adjacent separators are dropped.
            For Each Exp As String In psExpression.Where(Function(p) Not String.IsNullOrWhiteSpace(p)).Select(Function(p) p.Trim)

                ' A token wrapped in brackets with at least one character inside is accepted
                ' without lookup, as is any token IsNumeric accepts; every other token must equal
                ' a listed alias, ignoring case.
                If Not Exp.StartsWith("[") OrElse Not Exp.EndsWith("]") OrElse Not Exp.Length > 2 Then
                    If Not IsNumeric(Exp) Then
                        ' The alias is stored as written in the field list, so later steps use its
                        ' listed casing, and each alias is added once however often it appears.
                        Dim dependency = fieldNames.Where(Function(f) f.Equals(Exp, StringComparison.OrdinalIgnoreCase)).Select(Function(f) f).FirstOrDefault
                        If dependency Is Nothing Then Throw New Exception(String.Format("Campo inválido:{0}", Exp))
                        If Not dependencies.Contains(dependency) Then dependencies.Add(dependency)
                    End If
                End If

            Next

            Dim replacedExpression = txtFormula.Text

            ' Rewrites every standalone occurrence of each dependency into its listed casing. Each
            ' pass pads the expression with a space on both sides, because the lookbehind and
            ' lookahead need an operator, parenthesis or space next to the name and would
            ' otherwise miss a name at the start or end. Regex.Escape makes characters such as the
            ' pipe literal. Example: "price|txt*2" with alias Price|TXT becomes " Price|TXT*2 ".
            For Each fieldName In dependencies
                replacedExpression = Regex.Replace(String.Format(" {0} ", replacedExpression),
                                                   String.Format("(?<=[() +\-*\/%<>=])({0})(?=[() +\-*\/%<>=])", Regex.Escape(fieldName)),
                                                   fieldName,
                                                   RegexOptions.IgnoreCase)
            Next

            ' Trim removes the padding added by every pass of the loop above.
            retVal.Expression = replacedExpression.Trim
            retVal.Dependencies = dependencies
            retVal.IsValid = True

        Catch ex As Exception
            lblValidation.Text = ex.Message
        End Try

        Return retVal

    End Function

#End Region

End Class
