' Describes a text box control to a host form system: fixed metadata, the markup used to place the
' control on a page, which editor panels to show, a typed settings snapshot, and the validators
' and server-side check it needs. GetFieldConfig passes through to GetConfiguration, which copies
' typed members and string-keyed properties, each with a default, into a Configuration object.
' GetValidators starts from the shared required-field list and adds range, regex or custom entries
' chosen by DBType and then ValidationType, using GetDateValue to clean date bounds. Validate runs
' only the "cpf" and "cnpj" checks, and GetValidators registers the custom entries for those
' modes.
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Providers
Imports Lorvavex.Forms.Structs
Imports System.Web.UI

Namespace ControlDefinitions

  Public Class ZTextbox
    Inherits ControlProviderBase

    ''' <summary>
    ''' Identifier returns this constant unchanged, so every instance reports the same
    ''' GUID-formatted key.
    ''' </summary>
    Public Const MODULEID As String = "67076D67-CE44-49F4-ADFA-8D36C5C0B779"

    Public Overrides ReadOnly Property Identifier As String
      Get
        Return MODULEID
      End Get
    End Property

    Public Overrides ReadOnly Property Titulo As String
      Get
        ' The title is looked up by the glossary key "textbox" on every read, so it follows
        ' whatever text the glossary returns at that moment.
        Return Lorvavex.Forms.Management.MngGlossary.GetText("textbox")
      End Get
    End Property

    Public Overrides ReadOnly Property NomeControle As String
      Get
        Return "TextBox"
      End Get
    End Property

    Public Overrides ReadOnly Property Icone As String
      Get
        Return "textbox.gif"
      End Get
    End Property

    Public Overrides ReadOnly Property ImagemControle As String
      Get
        Return "textbox.png"
      End Get
    End Property

    Public Overrides ReadOnly Property Category As String
      Get
        Return "01-Text"
      End Get
    End Property

    Public Overrides ReadOnly Property ItemOrder As Integer
      Get
        Return 1
      End Get
    End Property

    Public Overrides ReadOnly Property ControlDeclarations As System.Collections.Generic.IEnumerable(Of String)
      Get
        ' This directive maps the "twu" prefix to the ServerControls namespace, so the prefix must
        ' match the one used in ControlTag.
        Return {"<%@ Register TagPrefix=""twu"" Namespace=""Lorvavex.Forms.Toolbox.ServerControls"" Assembly=""Lorvavex.Forms.Toolbox"" %>"}
      End Get
    End Property

    Public Overrides ReadOnly Property ControlTag As String
      Get
        ' {0} is a composite-format slot for the control id, and doubled quotes are VB escapes for
        ' literal quotes in the markup.
        Return "<twu:ZFTextbox id=""{0}"" runat=""server"" />"
      End Get
    End Property

    ''' <summary>
    ''' Only sets panels to visible, never hides any, and checks each key first so a dictionary
    ''' without a given panel is skipped rather than raising KeyNotFoundException.
    ''' </summary>
    Public Overrides Sub SetupConfiguration(ctrls As System.Collections.Generic.Dictionary(Of String, Web.UI.Control))
      If ctrls.ContainsKey("pnltooltip") Then ctrls("pnltooltip").Visible = True
      If ctrls.ContainsKey("pnlsensibledata") Then ctrls("pnlsensibledata").Visible = True
      If ctrls.ContainsKey("phcontentcontrols") Then ctrls("phcontentcontrols").Visible = True
      If ctrls.ContainsKey("pnlacessar") Then ctrls("pnlacessar").Visible = True
      If ctrls.ContainsKey("pnldefaultvisibility") Then ctrls("pnldefaultvisibility").Visible = True
      If ctrls.ContainsKey("pnldefaultvalue") Then ctrls("pnldefaultvalue").Visible = True
      If ctrls.ContainsKey("phtextbox") Then ctrls("phtextbox").Visible = True
      If ctrls.ContainsKey("pnleditar") Then ctrls("pnleditar").Visible = True
      If ctrls.ContainsKey("pnlselectautocomplete") Then ctrls("pnlselectautocomplete").Visible = True

    End Sub

    Public Overrides ReadOnly Property ContextMode As ControlContextUsage
      Get
        Return ControlContextUsage.ModuleHandled
      End Get
    End Property

    ''' <summary>
    ''' A flat, serializable snapshot of one field's settings, filled only by GetConfiguration; the
    ''' property name DBMaxLenght is kept as spelled.
    ''' </summary>
    <Serializable>
    Public Class Configuration
      Public Property Identifier As String
      Public Property ModuleIdentifier As String
      Public Property Apelido As String
      Public Property Titulo As String
      Public Property Sensivel As Boolean
      Public Property DefaultValue As String
      Public Property DBType As String
      Public Property DBMaxLenght As Integer
      Public Property Obrigatorio As Boolean
      Public Property Enabled As Boolean
      Public Property ParentIdentifier As String
      Public Property ToolTip As String
      Public Property Mask As String
      Public Property PlaceHolder As String
      Public Property TextMode As String
      Public Property Rows As Integer
      Public Property DefaultVisibility As Boolean
      Public Property DisableAfterEdit As Boolean
      Public Property ObrigatorioMsg As String
      Public Property ValidacaoMsg As String
      Public Property DateStart As String
      Public Property DateEnd As String
      Public Property ValidationType As String
      Public Property RegexValidation As String
      Public Property Precisao As Integer
      Public Property ViewAccessList As String
      Public Property EditAccessList As String
      Public Property MinValue As String
      Public Property MaxValue As String

    End Class

    ''' <summary>
    ''' Typed members come straight from IControlConfig, and the rest come from the property bag
    ''' with defaults: DefaultVisibility True, Precisao 2, TextMode "SingleLine", Rows 1,
    ''' ValidationType "NONE", and access lists under the keys "AC_EDIT" and "AC_VIEW". Each call
    ''' builds a new instance.
    ''' </summary>
    Public Shared Function GetConfiguration(configuration As IControlConfig) As Configuration
      Dim config As Configuration = New Configuration _
        With {
          .EditAccessList = configuration.GetPropertyValue(Of String)("AC_EDIT", String.Empty),
          .ViewAccessList = configuration.GetPropertyValue(Of String)("AC_VIEW", String.Empty),
          .Apelido = configuration.Apelido,
          .DateEnd = configuration.GetPropertyValue(Of String)("DateEnd", String.Empty),
          .DateStart = configuration.GetPropertyValue(Of String)("DateStart", String.Empty),
          .DBMaxLenght = configuration.DBMaxLenght,
          .DBType = configuration.DBType,
          .DefaultValue = configuration.DefaultValue,
          .DefaultVisibility = configuration.GetPropertyValue(Of Boolean)("DefaultVisibility", True),
          .DisableAfterEdit = configuration.GetPropertyValue(Of Boolean)("DisableAfterEdit", False),
          .Enabled = configuration.Enabled,
          .Identifier = configuration.Identifier,
          .Mask = configuration.GetPropertyValue(Of String)("Mask", String.Empty),
          .ModuleIdentifier = configuration.ModuleIdentifier,
          .Obrigatorio = configuration.Obrigatorio,
          .ObrigatorioMsg = configuration.GetPropertyValue(Of String)("ObrigatorioMsg", String.Empty),
          .ParentIdentifier = configuration.ParentIdentifier,
          .PlaceHolder = configuration.GetPropertyValue(Of String)("PlaceHolder", String.Empty),
          .Precisao = configuration.GetPropertyValue(Of Integer)("Precisao", 2),
          .RegexValidation = configuration.GetPropertyValue(Of String)("RegexValidation", String.Empty),
          .Sensivel = configuration.Sensivel,
          .TextMode = configuration.GetPropertyValue(Of String)("TextMode", "SingleLine"),
          .Titulo = configuration.Titulo,
          .ToolTip = configuration.GetPropertyValue(Of String)("ToolTip", String.Empty),
          .ValidacaoMsg = configuration.GetPropertyValue(Of String)("ValidacaoMsg", String.Empty),
          .Rows = configuration.GetPropertyValue(Of Integer)("Rows", 1),
          .ValidationType = configuration.GetPropertyValue(Of String)("ValidationType", "NONE"),
          .MinValue = configuration.GetPropertyValue(Of String)("MinValue", String.Empty),
          .MaxValue = configuration.GetPropertyValue(Of String)("MaxValue", String.Empty)
        }
      Return config
    End Function

    Public Overrides Function GetFieldConfig(configuration As IControlConfig) As Object
      Return GetConfiguration(configuration)
    End Function

    Public Overrides Function GetValidators(configuration As IControlConfig) As IEnumerable(Of ValidationConfig)
      ' The required-field validators from Tools seed the list, and every branch below only
      ' appends to it.
      Dim lstValidators As List(Of ValidationConfig) = Tools.GetRequiredValidator(configuration, Nothing)
      Dim ValidationMsg As String = configuration.GetPropertyValue(Of String)("ValidacaoMsg", String.Empty)
      ' With no custom message, the glossary "errvalue" text is formatted with the lower-cased
      ' field title; a title "Birth Date" is inserted as "birth date".
      If String.IsNullOrWhiteSpace(ValidationMsg) Then
        ValidationMsg = String.Format(Lorvavex.Forms.Management.MngGlossary.GetText("errvalue"), Tools.GetFieldTitle(configuration).ToLower)
      End If
      ' DBType is lower-cased, so "DateTime" and "datetime" take the same branch.
      Select Case configuration.DBType.ToLower
        Case "datetime", "datetimefull"
          'Checks only for date range
          Dim Mindate As String = GetDateValue(configuration.GetPropertyValue(Of String)("DateStart", String.Empty), New Date(1500, 1, 1).ToShortDateString)
          Dim Maxdate As String = GetDateValue(configuration.GetPropertyValue(Of String)("DateEnd", String.Empty), Date.MaxValue.ToShortDateString)
          ' Both sentinels are short-date strings in the current culture. If neither bound
          ' survives GetDateValue, no date validator is added, and the string comparison also
          ' treats a configured bound equal to a sentinel's text as unset.
          If Mindate = New Date(1500, 1, 1).ToShortDateString AndAlso Maxdate = Date.MaxValue.ToShortDateString Then
            'Does nothing, nothing to validate.
          Else
            ' Bounds go in as the strings GetDateValue returned, which may include "%"-prefixed
            ' values that were not checked as dates.
            lstValidators.Add(New ValidationConfig With
            {
              .ValidationType = ValidationTypes.Range,
              .DataType = "Date",
              .ErrorMessage = ValidationMsg,
              .ValidationControlId = configuration.Identifier,
              .RangeMinimum = Mindate, .RangeMaximum = Maxdate
            })
          End If
        Case "int"
          'Checks only for range
          'Returns a large integer if empty.
          Dim MinValue As Integer = Integer.MinValue
          ' The value is first read as text to see whether it is blank, and only then read as an
          ' integer. Blank keeps Integer.MinValue, so unlike the date branch an int field always
          ' gets a range validator, spanning the full Int32 range when both bounds are unset.
          If Not String.IsNullOrWhiteSpace(configuration.GetPropertyValue(Of String)("MinValue", "")) Then
            MinValue = configuration.GetPropertyValue(Of Integer)("MinValue", MinValue)
          End If
          Dim MaxValue As Integer = Integer.MaxValue
          If Not String.IsNullOrWhiteSpace(configuration.GetPropertyValue(Of String)("MaxValue", "")) Then
            MaxValue = configuration.GetPropertyValue(Of Integer)("MaxValue", MaxValue)
          End If
          lstValidators.Add(New ValidationConfig With
          {
            .ValidationType = ValidationTypes.Range,
            .DataType = "Integer",
            .ErrorMessage = ValidationMsg,
            .ValidationControlId = configuration.Identifier,
            .RangeMinimum = MinValue.ToString,
            .RangeMaximum = MaxValue.ToString
          })
        ' The precision below is read with a default of 0, not the 2 that GetConfiguration uses,
        ' so a field without Precisao still gets the range validator.
        Case "decimal"
          'Checks only for range
          'If mask precision would be greater than 2, the compare validator cannot be used, it checks only local brazilian numbers.
          '...so cannot check and give error positive, so allow any for now.
          'Maybe a regex expression validator could be a solution and testing numbers until 50 places in regex. 
          'Performance would increase, so, leave.
          If configuration.GetPropertyValue(Of Integer)("Precisao", 0) > 2 Then
          Else
            'Equals or smaller, safe to compare.
            'Returns a large integer if empty.
            Dim MinValue As Double = Double.MinValue
            If Not String.IsNullOrWhiteSpace(configuration.GetPropertyValue(Of String)("MinValue", "")) Then
              MinValue = configuration.GetPropertyValue(Of Double)("MinValue", MinValue)
            End If
            Dim MaxValue As Double = Double.MaxValue
            If Not String.IsNullOrWhiteSpace(configuration.GetPropertyValue(Of String)("MaxValue", "")) Then
              MaxValue = configuration.GetPropertyValue(Of Double)("MaxValue", MaxValue)
            End If
            ' An unset bound would be written by Double.ToString as exponent notation
            ' ("1.79769313486232E+308"), so it is swapped for a finite value with plain digits.
            ' ToString also follows the current culture's decimal separator.
            If MinValue = Double.MinValue Then
              MinValue = -179769313486540 '-179769313486540
            End If
            If MaxValue = Double.MaxValue Then
              MaxValue = 179769313486540 '179769313486540
            End If
            ' DataType "Currency" is used for decimals rather than "Double".
            lstValidators.Add(New ValidationConfig With
                              {
                                .ValidationType = ValidationTypes.Range,
                                .DataType = "Currency",
                                .ErrorMessage = ValidationMsg,
                                .ValidationControlId = configuration.Identifier,
                                .RangeMinimum = MinValue.ToString,
                               .RangeMaximum = MaxValue.ToString})
          End If
        Case Else
          'All others are string values, and the VALIDATION MODE interferes.
          Select Case configuration.GetPropertyValue(Of String)("ValidationType", "NONE").ToLower
            ' A blank pattern adds nothing, so choosing "regexexpression" without a pattern means
            ' no format check.
            Case "regexexpression"
              'REGEX expression are great for testing local data, languages and other if RegularEx validator does not
              'provide good tests.
              Dim Validator As String = configuration.GetPropertyValue(Of String)("RegexValidation", String.Empty)
              If String.IsNullOrWhiteSpace(Validator) Then
              Else
                lstValidators.Add(New ValidationConfig With
                {
                 .ValidationType = ValidationTypes.RegularExpression,
                 .ErrorMessage = ValidationMsg,
                 .ValidationControlId = configuration.Identifier,
                 .ValidationExpression = Validator
                })
              End If
            ' This entry carries no expression. The actual check for these modes happens in
            ' Validate.
            Case "cpf", "cnpj"
              lstValidators.Add(New ValidationConfig With
            {
              .ValidationType = ValidationTypes.Custom,
              .ErrorMessage = ValidationMsg,
              .ValidationControlId = configuration.Identifier
            })
            ' Any other mode, including the default "NONE", adds no validator for string fields.
            Case Else
              'No validation required.
          End Select
      End Select
      Return lstValidators
    End Function

    ''' <summary>
    ''' Returns the default when the value is blank, starts with "$$", or neither starts with "%"
    ''' nor parses with IsDate. "%"-prefixed text is passed through unparsed; for example "abc"
    ''' gives the default and "%x" is returned as is.
    ''' </summary>
    Private Function GetDateValue(testValue As String, defaultvalue As String) As String
      If String.IsNullOrWhiteSpace(testValue) OrElse testValue.StartsWith("$$") OrElse ((Not testValue.StartsWith("%")) AndAlso (Not IsDate(testValue))) Then
        Return defaultvalue
      Else
        'May still not be a date when it starts with %.
        Return testValue
      End If
    End Function

    ''' <summary>
    ''' Looks only at ValidationType, lower-cased, and ignores DBType. Every mode other than "cpf"
    ''' and "cnpj" accepts any value, including empty text.
    ''' </summary>
    Public Overrides Function Validate(configuration As IControlConfig, value As String) As Boolean
      Select Case configuration.GetPropertyValue(Of String)("ValidationType", "NONE").ToLower
        Case "cpf"
          Return DrataVia.Library.Validation.ValidateCPF(value)
        Case "cnpj"
          Return DrataVia.Library.Validation.ValidateCNPJ(value)
        Case Else
          Return True
      End Select
    End Function

  End Class
End Namespace
