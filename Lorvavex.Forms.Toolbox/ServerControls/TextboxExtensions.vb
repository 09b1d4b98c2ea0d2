' These TextBox extensions prepare a text box from a ZTextbox.Configuration. SetupConfig applies
' the settings: it sets the length limit, picks the HTML input mode and the client keypress or
' focus script from DBType, then applies visibility, tooltip, the required CSS class and the
' placeholder. For the two date types it calls SetDateTimeConfig, which adds min/max bounds, a
' SetDateRange focus script and a lang attribute. FixStringFormat rewrites the current Text into
' the shape each input mode expects: ISO-style strings for date inputs and grouped numbers for
' decimals.
Imports System.Web.UI.WebControls
Imports DrataVia.Library.ContextManagement
Imports Lorvavex.Forms.Toolbox.ControlDefinitions

Namespace ServerControls

Public Module TextboxExtensions

    <Runtime.CompilerServices.Extension()>
    Public Sub FixStringFormat(baseControl As TextBox, cfg As ZTextbox.Configuration)
        ' DBType is compared in lower case; any type other than these three leaves Text unchanged.
        Select Case cfg.DBType.ToLower
            Case "datetime"
                Dim dvalue As Date
                ' A parsed value equal to Date's default (Nothing) is treated like unparsable text
                ' and clears the box.
                If Date.TryParse(baseControl.Text, dvalue) AndAlso dvalue <> Nothing Then
                    ' HTML date inputs only accept a value in year-month-day form.
                    baseControl.Text = dvalue.ToString("yyyy-MM-dd")
                Else
                    baseControl.Text = String.Empty
                End If
            Case "datetimefull"
                Dim dvalue As Date
                If Date.TryParse(baseControl.Text, dvalue) AndAlso dvalue <> Nothing Then
                    ' "T" is not a custom format specifier, so it is copied literally, giving the
                    ' value form that datetime-local inputs use.
                    baseControl.Text = dvalue.ToString("yyyy-MM-ddTHH:mm")
                Else
                    baseControl.Text = String.Empty
                End If
            Case "decimal"
                ' Non-numeric text is left as typed instead of being cleared, unlike the date
                ' cases.
                If Not IsNumeric(baseControl.Text) Then Exit Sub
                ' "#,#" groups thousands and drops decimals, so 1234.56 becomes "1,235" under an
                ' English culture and 0 becomes an empty string. With Precisao 2, "N2" gives
                ' "1,234.56".
                Dim format As String = "#,#"
                If cfg.Precisao > 0 Then format = String.Format("N{0}", cfg.Precisao)
                ' CDbl and ToString both use the current culture for separators.
                baseControl.Text = CDbl(baseControl.Text).ToString(format)
        End Select
    End Sub

    <Runtime.CompilerServices.Extension()>
    Public Sub SetupConfig(baseControl As TextBox, cfg As ZTextbox.Configuration, dateDependencies As String)
        'Aplica configurações relevantes ao componente
        baseControl.MaxLength = cfg.DBMaxLenght
        Select Case cfg.DBType.ToLower
            Case "int"
                baseControl.TextMode = TextBoxMode.Number
                baseControl.Attributes.Add("onKeyPress", "return MaskNumber(this, GetKeyCode(event));")
            Case "decimal"
                ' Both currency masks receive Precisao as their decimal-places argument; only the
                ' culture setting decides which script name is used.
                If DrataVia.Library.Settings.CurrentCulture.ToLower.StartsWith("en") Then
                    baseControl.Attributes.Add("onKeyPress", String.Format("return MaskCurrencyEN(this, event,{0});", cfg.Precisao))
                Else
                    baseControl.Attributes.Add("onKeyPress", String.Format("return MaskCurrency(this, event,{0});", cfg.Precisao))
                End If
            Case "datetime"
                baseControl.TextMode = TextBoxMode.Date
                ' This upper bound limits the date picker; SetDateTimeConfig may add max again
                ' from DateEnd.
                baseControl.Attributes.Add("max", "2999-12-31")
                SetDateTimeConfig(baseControl, cfg, dateDependencies)
            Case "datetimefull"
                baseControl.TextMode = TextBoxMode.DateTimeLocal
                baseControl.Attributes.Add("max", "2999-12-31T23:59:59")
                SetDateTimeConfig(baseControl, cfg, dateDependencies)
            ' In the ElseIf chain, the focus mask is attached only when the mode is neither
            ' multiline nor password. The CPF/CNPJ keypress masks below are added regardless of
            ' text mode.
            Case Else
                If cfg.TextMode.ToLower = "multiline" Then
                    baseControl.TextMode = TextBoxMode.MultiLine
                    baseControl.Rows = cfg.Rows
                    baseControl.Attributes.Add("onkeyup", String.Format("CharacterLimit(this,{0});", cfg.DBMaxLenght))
                ElseIf cfg.TextMode.ToLower = "password" Then
                    baseControl.TextMode = TextBoxMode.Password
                ElseIf Not String.IsNullOrWhiteSpace(cfg.Mask) Then
                    baseControl.Attributes.Add("onFocus", String.Format("SetMask('{0}', '{1}');", cfg.Apelido, cfg.Mask))
                End If
                Select Case cfg.ValidationType.ToLower
                    Case "cpf"
                        baseControl.Attributes.Add("onKeyPress", "return MaskCPF(this, GetKeyCode(event));")
                    Case "cnpj"
                        baseControl.Attributes.Add("onKeyPress", "return MaskCNPJ(this, GetKeyCode(event));")
                End Select
        End Select
        'Seta Defaullt Visibility
        baseControl.CheckDefaultVisibility(cfg.DefaultVisibility)
        'Aplica ToolTip
        If Not String.IsNullOrWhiteSpace(cfg.ToolTip) Then baseControl.ToolTip = cfg.ToolTip
        'Aplica campo obrigatório e PlaceHolder
        If cfg.Obrigatorio AndAlso Not baseControl.CssClass.ToLower.Contains("wfrequiredtxt") Then
            ' The class is prepended only when no case-insensitive "wfrequiredtxt" is present, so
            ' repeated calls do not stack it.
            baseControl.CssClass = "wfRequiredTxt " & baseControl.CssClass
        End If
        If Not String.IsNullOrWhiteSpace(cfg.PlaceHolder) Then
            baseControl.Attributes.Add("placeholder", cfg.PlaceHolder)
        End If
    End Sub

    ''' <summary>
    ''' Bounds and the range script are added only for enabled boxes; lang is set in every case.
    ''' </summary>
    Private Sub SetDateTimeConfig(baseControl As TextBox, cfg As ZTextbox.Configuration, dateDependencies As String)
        If baseControl.Enabled Then
            Dim dtStart = "1800-01-01"
            Dim dtEnd = "2999-12-31"
            If Not String.IsNullOrWhiteSpace(cfg.DateStart) Then
                Dim dtValue = cfg.DateStart
                ' A value containing % is resolved through ContextManager.ReplaceContextValues. If
                ' the result is blank or not a date, no min is added.
                If dtValue.Contains("%") Then
                    Dim dtStartFill As String = ContextManager.ReplaceContextValues(dtValue)
                    ' min uses the same pattern as the input's own value, minute precision for
                    ' DateTimeLocal and day precision otherwise.
                    If Not String.IsNullOrWhiteSpace(dtStartFill) AndAlso IsDate(dtStartFill) Then baseControl.Attributes.Add("min", CDate(dtStartFill).ToString(If(baseControl.TextMode = TextBoxMode.DateTimeLocal, "yyyy-MM-ddTHH:mm", "yyyy-MM-dd")))
                ElseIf IsDate(dtValue) Then
                    baseControl.Attributes.Add("min", CDate(dtValue).ToString(If(baseControl.TextMode = TextBoxMode.DateTimeLocal, "yyyy-MM-ddTHH:mm", "yyyy-MM-dd")))
                ElseIf Not String.IsNullOrWhiteSpace(dateDependencies) Then
                    Dim startValue = dateDependencies.Split("|"c)(0)
                    If Not String.IsNullOrWhiteSpace(startValue) Then dtStart = startValue
                End If
            End If
            If Not String.IsNullOrWhiteSpace(cfg.DateEnd) Then
                Dim dtValue = cfg.DateEnd
                If dtValue.Contains("%") Then
                    Dim dtEndFill As String = ContextManager.ReplaceContextValues(dtValue)
                    If Not String.IsNullOrWhiteSpace(dtEndFill) AndAlso IsDate(dtEndFill) Then baseControl.Attributes.Add("max", CDate(dtEndFill).ToString(If(baseControl.TextMode = TextBoxMode.DateTimeLocal, "yyyy-MM-ddTHH:mm", "yyyy-MM-dd")))
                ElseIf IsDate(dtValue) Then
                    baseControl.Attributes.Add("max", CDate(dtValue).ToString(If(baseControl.TextMode = TextBoxMode.DateTimeLocal, "yyyy-MM-ddTHH:mm", "yyyy-MM-dd")))
                ElseIf Not String.IsNullOrWhiteSpace(dateDependencies) Then
                    ' This reads the part after the first "|", so dateDependencies needs a pipe
                    ' for this branch.
                    Dim endValue = dateDependencies.Split("|"c)(1)
                    If Not String.IsNullOrWhiteSpace(endValue) Then dtEnd = endValue
                End If
            End If
            ' dtStart and dtEnd start non-blank and are replaced only by non-blank values, so this
            ' condition always holds and every enabled date box gets the SetDateRange focus
            ' script.
            If Not String.IsNullOrWhiteSpace(dtStart) OrElse Not String.IsNullOrWhiteSpace(dtEnd) Then baseControl.Attributes.Add("onfocus", String.Format("SetDateRange(this,'{0}','{1}');", dtStart, dtEnd))
        End If
        ' lang is the two-letter code of the current UI culture, for example "pt" for a Portuguese
        ' culture.
        baseControl.Attributes.Add("lang", System.Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName)
    End Sub

End Module

End Namespace
