' Text input field whose value settings live in a FieldDataConfig keyed "fieldvalue", added when
' the list has none. Its display options go through ReadConfiguration and WriteConfiguration.
' DefaultValue, FieldSize and FieldType read and write the first data config. Setting FieldType to
' Integer or Decimal also fixes the size and a default validation pattern. GetMobileConfig and the
' GetUI... members, which emit code that declares, creates and reads back a
' WF.Alvitix.Engine.AlvitixText, use the same settings; Hidden mode switches both to a reduced
' hidden-value form.
Imports System.Xml.Serialization
Imports DrataVia.DataMapper.DMPAttributes
Imports System.Text
Imports System.Globalization


<Serializable()>
  Public Class TextBoxField
      Inherits FormField

      Public Enum TextType
          SingleLine
          MultiLine
          Password
          Hidden
      End Enum

      ''' <summary>
      ''' The implicit base constructor has already made DataFields an empty list. The new field
      ''' therefore starts with exactly one config, keyed "fieldvalue" and pointing back at this
      ''' field.
      ''' </summary>
      Public Sub New()
          DataFields.Add(New FieldDataConfig With {.NameKey = "fieldvalue", .Field = Me})
      End Sub

      ''' <summary>
      ''' Keeps the source's configs and adds "fieldvalue" only to an empty list. That list is
      ''' shared with objFormField, so the entry appears in the source as well.
      ''' </summary>
      Public Sub New(ByVal objFormField As FormField)
          MyBase.New(objFormField)
          If DataFields Is Nothing OrElse DataFields.Count = 0 Then
              DataFields.Add(New FieldDataConfig With {.NameKey = "fieldvalue", .Field = Me})
          End If
      End Sub

      ''' <summary>
      ''' Setting any mode other than MultiLine also writes LineCount = 1, so assign TextMode before
      ''' LineCount or the line count is lost.
      ''' </summary>
      Public Overridable Property TextMode As TextType
          Get
              Return ReadConfiguration(Of TextType)("TextMode", TextType.SingleLine)
          End Get
          Set(ByVal Value As TextType)
              WriteConfiguration("TextMode", Value)
              If Value <> TextType.MultiLine Then
                  LineCount = 1
              End If
          End Set
      End Property

      Public Overridable Property LineCount As Integer
          Get
              Return ReadConfiguration(Of Integer)("LineCount", 1)
          End Get
          Set(ByVal Value As Integer)
              WriteConfiguration("LineCount", Value)
          End Set
      End Property

      Public Overridable Property Mask As String
          Get
              Return ReadConfiguration(Of String)("Mask", "")
          End Get
          Set(ByVal Value As String)
              WriteConfiguration("Mask", Value)
          End Set
      End Property

      Public Overridable Property ValidationExpression As String
        Get
          Return ReadConfiguration(Of String)("ValidationExpression", "")
        End Get
        Set(ByVal Value As String)
          WriteConfiguration("ValidationExpression", Value)
        End Set
      End Property

      Public Overridable Property Watermark As String
          Get
              Return ReadConfiguration(Of String)("Watermark", "")
          End Get
          Set(ByVal Value As String)
              WriteConfiguration("Watermark", Value)
          End Set
      End Property

  ''' <summary>
  ''' DefaultValue, FieldSize and FieldType all read and write DataFields(0), so they need at least
  ''' one data config in the list.
  ''' </summary>
  Public Overrides Property DefaultValue As String
    Get
      Return DataFields(0).DefaultValue
    End Get
    Set(ByVal value As String)
      DataFields(0).DefaultValue = value
    End Set
  End Property

  Public Overrides Property FieldSize As Integer
    Get
      Return DataFields(0).FieldSize
    End Get
    Set(value As Integer)
      DataFields(0).FieldSize = value
    End Set
  End Property

  Public Overrides Property FieldType As Constants.FieldTypeValues
    Get
      Return DataFields(0).FieldType
    End Get
    Set(value As Constants.FieldTypeValues)
      ' Integer sets FieldSize to 10 and, only if no pattern exists yet, a pattern of optional
      ' whitespace, an optional minus sign and digits; " -42 " passes, and so does an empty
      ' string. Decimal sets the size to 32 and also allows commas and dots. Other types leave the
      ' size and the pattern alone.
      DataFields(0).FieldType = value
      Select Case value
        Case Constants.FieldTypeValues.Integer
          FieldSize = 10
          If String.IsNullOrWhiteSpace(ValidationExpression) Then
            ValidationExpression = "^\s*-{0,1}[0-9]*\s*$"
          End If
        Case Constants.FieldTypeValues.Decimal
          FieldSize = 32
          If String.IsNullOrWhiteSpace(ValidationExpression) Then
            ValidationExpression = "^\s*-{0,1}[0-9,.]*\s*$"
          End If
      End Select
    End Set
  End Property

  Public Overrides Function GetMobileConfig() As Object
          ' Hidden mode gives a fixed "hiddenvalue" entry that is read-only and not required, with
          ' no title or validation group. Every other mode gives the full text description.
          Select Case TextMode
              Case Objects.TextBoxField.TextType.Hidden
                  Return New With {.Name = Name,
                                   .Title = String.Empty,
                                   .IsRequired = False,
                                   .IsReadOnly = True,
                                   .UpdateSources = UpdateSources,
                                   .Type = "hiddenvalue",
                                   .ValidationGroup = String.Empty,
                                   .Value = DefaultValue}
              Case Else
                  ' The corrected count is written back to the configuration, so building the
                  ' mobile config can change the stored LineCount.
                  If LineCount = 0 Then
                      LineCount = 1
                  End If
          Dim ft = "text"
        ' Date, Decimal, Integer and Boolean, including their aliases, map to their own type
        ' names; NotSet, Text, FieldImage and OtherType all report "text".
        Select Case FieldType
        Case Objects.Constants.FieldTypeValues.Date
          ft = "date"
        Case Objects.Constants.FieldTypeValues.Decimal
          ft = "decimal"
        Case Objects.Constants.FieldTypeValues.Integer
          ft = "int"
        Case Objects.Constants.FieldTypeValues.Boolean : ft = "boolean"
        End Select

        Return New With {.Name = Name,
                           .Title = Title,
                           .IsRequired = IsRequired,
                           .IsReadOnly = IsReadOnly,
                           .UpdateSources = UpdateSources,
                           .Type = ft,
                           .ValidationGroup = ValidationGroup,
                           .Value = DefaultValue,
                           .MaxLength = FieldSize,
                           .LineCount = LineCount,
                           .IsPassword = (TextMode = TextType.Password),
                           .ValidationExpression = ValidationExpression,
                           .Mask = Mask,
                           .Watermark = Watermark}
          End Select
  End Function
  Friend Overrides Function GetUIInitCode() As String
    ' A hidden field is generated through SystemField from its name, group and value only.
    If TextMode = TextType.Hidden Then
          Return SystemField.GetUIInitCode(Name, GroupName, DefaultValue)
    End If

    Return GetUIInitCode(Name, GroupName, Title, DefaultValue, UpdateSources, IsRequired, IsReadOnly, FieldSize, TextMode = TextType.Password, LineCount, Watermark, FieldType, ValidationExpression, ValidationGroup)
  End Function

  ''' <summary>
  ''' Builds one statement, "n&lt;name&gt; = AddField(New WF.Alvitix.Engine.AlvitixText() With
  ''' {...}, "&lt;group&gt;")", followed by CRLF. The doubled braces in the format string are
  ''' literal braces. Booleans format as True or False, which are valid literals in the generated
  ''' code.
  ''' </summary>
  Friend Shared Overloads Function GetUIInitCode(ByVal name As String, ByVal groupName As String, ByVal title As String, ByVal text As String, ByVal updateSources As Boolean, ByVal isRequired As Boolean, ByVal isReadOnly As Boolean, Optional ByVal fieldSize As Integer = 0, Optional ByVal isPassword As Boolean = False, Optional ByVal lineCount As Integer = 1, Optional ByVal watermark As String = Nothing, Optional ByVal fieldType As Constants.FieldTypeValues = Constants.FieldTypeValues.Text, Optional ByVal validation As String = Nothing, Optional ByVal validationGroup As String = Nothing) As String
    ' Title, text, watermark and pattern pass through EscapeCodeString. Before that, the text's
    ' line breaks are flattened (LF becomes a space, CR is dropped) so the literal stays on one
    ' line. The FieldType is emitted as a member name, and every alias name resolves to the same
    ' value.
    Return String.Format(CultureInfo.InvariantCulture, "        n{1} = AddField(New WF.Alvitix.Engine.AlvitixText() With {{.ID = ""{1}"", .Title = ""{3}"", .Text = ""{4}"", .UpdateSources = {5}, .IsRequired = {6}, .IsReadOnly = {7}, .MaxLenght = {8}, .IsPassword = {9}, .Lines = {10}, .Watermark = ""{11}"", .FieldType = WF.Alvitix.Objects.Constants.FieldTypeValues.{12}, .Pattern = ""{13}"", .ValidationGroup=""{14}""}}, ""{2}""){0}", New Object() {vbCrLf, name, groupName, EscapeCodeString(title), EscapeCodeString(text.Replace(vbLf, " ").Replace(vbCr, String.Empty)), updateSources, isRequired, isReadOnly, fieldSize, isPassword, lineCount, EscapeCodeString(watermark), fieldType.ToString(), EscapeCodeString(validation), If(validationGroup, String.Empty)})
  End Function

  ''' <summary>
  ''' Declares the property with the same AlvitixText type that the init code creates.
  ''' </summary>
  Friend Overloads Shared Function GetUIDeclareCode(ByVal name As String) As String
    Return GetUIDeclareCode("AlvitixText", name)
  End Function

  Friend Overrides Function GetUIDeclareCode() As String
    Return GetUIDeclareCode(Name)
  End Function

  ''' <summary>
  ''' Uses only the first data config, whose FieldFormat applied to Name names the returnValue
  ''' member. For example, format "{0}" and Name "Age" give "    nAge.ReadField(returnValue.Age)"
  ''' and "    returnValue.UpdatedProperties.Add("Age")" followed by a blank line. No configs give
  ''' an empty string.
  ''' </summary>
  Friend Overrides Function GetUIReadFieldCode(ByVal fields As IEnumerable(Of FormField)) As String
    Dim returnValue As New System.Text.StringBuilder()
    If DataFields IsNot Nothing AndAlso DataFields.Any Then
      Dim columnMember = DataFields.FirstOrDefault()
      returnValue.AppendFormat("    n{1}.ReadField(returnValue.{2}){0}    returnValue.UpdatedProperties.Add(""{2}""){0}{0}", vbCrLf, Name, String.Format(columnMember.FieldFormat, Name))
    End If
    Return returnValue.ToString()
  End Function
End Class
