' Evaluates an arithmetic or logical expression with NCalc and returns the result as a one-row
' table. RunDataSource first substitutes context values, then replaces each listed field parameter
' with a numeric literal taken from the form, then turns bracketed terms into literals, and only
' then evaluates. ExpressionConfig holds the formula and field list and reports those fields as
' dependencies. Text values on both sides become hash codes of their lowercased, trimmed form, so
' a field can be compared with a bracketed literal.
Imports System.Text.RegularExpressions
Imports DrataVia.Library.ContextManagement
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Providers
Imports Lorvavex.Forms.Structs

Namespace DataSources
  Public Class Expressions
    Inherits DataSourceProvider

    Public Overrides ReadOnly Property Identifier As String
      Get
        Return "EXPRESSIONS"
      End Get
    End Property

    Public Overrides ReadOnly Property Title As String
      Get
        Return MngGlossary.GetText("expressions")
      End Get
    End Property

    Public Overrides ReadOnly Property IsFormsFormulaProvider As Boolean
      Get
        Return True
      End Get
    End Property

    Public Overrides ReadOnly Property ConfigControlName As String
      Get
        Return "Expressions.ascx"
      End Get
    End Property

    Public Overrides ReadOnly Property Icon As String
      Get
        Return "data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAAD0AAAA3CAYAAAC/+UKPAAAACXBIWXMAAAsTAAALEwEAmpwYAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAPlSURBVHgB5ZvfcdNAEMa/PYkZ3ggVxKmAUAEGkhneCB0cFRAqIKkA0gAWFSS8McSZmAoIFSA6EG/MxL5lT0ayZCmOdbLHuvCbYZCis+PPu7d/7i6EddPXWwihFeMRE3r2RwyMMIyOsSEI62JP9+XN3xGoX/fYED/GeXSFDRBi1YhlKcRAxB4sGJUgkH8bYrWi+7pHAV2KhXtzTxJifGbimAjxBLjClyjGhlide2eCqSBYBCrm1+NhNEKHUFgRFcGME3PNj7sm2LIa997T78ouTcfm4uMROkp797aBK6DvmZXlDb9NhoM+Okx791Y4KLr1JGSNjtNatAjOU5O18iaj8rKsQDQ9ya4ZfAYPaCfalpjAVuHNNlJhNaWd6BC7xdvxGDE8oJ1onlk5ZdT9+WxpJVqVqy8vXNvS1tK97FJq69/whFYVmfTHj7LqhpmbWXpf71amR0axdJUW1XmMjTE1U65lGUqzD00NWsVn+lAxva99xogNsJNev9A9NaZLpzGWEInp6x0RXvpsrdxbrJxHb1LLz2kVlKP+GtkKFCp9vbvoaY7OIbO5RYGmuIuu5uj/IHpXc/Tdt7Tk6JmlPcrRFndLk5852uKcspix7ZqjJd18CMFR3TPJAonJbv4gUSE/dRmTMTZVL7x95WSuk8pQIY3kv+30xvCxMYjmhiRdneeLRT/XB4roFI4Y8FupnD6gYyx0b2UTO8MZu7shL6+K3tOH8m2/vOFlCQ+jV+nVdOPg1HFMikzDE1xEpcWNhaLt3JMo/aTYWDQgkTXvaFLzII38XL/dY0vM/Hu+jy0a14xbZkz2u5g/zX+GxYFM9pryGrdAsK81Mw3+3SZmOHgIj3BKWczlXQx4hlueLuRo+QJ+wTNcLb2dXRNzDM9wKk4kKu8UbmI0pPvFSQ1q73UePBX4aRc36RbR3L37utxSkj99dEZz9w7nStJrh+jd5eKkDoXS4oFTfb3p4sQleueWFmv9gIc0Fi3uklvawL/5bGluacKD2WXDte6O0Fi05OjynPaQZqJ93JoNq4ZpGr17xRvXHG0CHAVj1K7ICHHxJj3d4DZGgjyNJl8HlYMCzSqyZ1orlbeUkJZyfccs10gj966cL/GU5UXbE4FEsyqK6hsGH1hatD0RWLhNJgFG8JTlRNsTgVQ6EXjiw9Gpm1gciGyKuof3spesC6+IzflgBx5Tn7Kmp/HfSCFySMWNOis4uLlh94Wppff1ruJ0jXt7+icHtEvzOTQT7LFbZ9C0H6WfhBvOf1jsMeYJH/m0HbuIcNqP1gu2uViaiqPxhV/LQbeRurddvIeZNuL5nxxc4+yuWHaevz0TdfqNYAl8AAAAAElFTkSuQmCC"
      End Get
    End Property

    Public Overrides ReadOnly Property Enabled As Boolean
      Get
        Return True
      End Get
    End Property


    Public Overrides Function GetConfigObjectType() As Type
      Return GetType(ExpressionConfig)
    End Function

    Public Overrides Function LoadConfigFromFile(configNode As Xml.XmlNode) As DataSourceConfig
      'Não existe suporte neste provider para exportação via arquivo XML
      Return Nothing
    End Function

    Public Overrides Function UpdateConfigParams(baseconfig As DataSourceConfig, controlConfigs As IEnumerable(Of ControlConfig), controlMappings As Dictionary(Of String, String)) As DataSourceConfig
      Return baseconfig
    End Function

    Public Overrides Function ExportFileConfig(dsConfig As DataSourceConfig, formConfig As Objects.FormularioConfig) As Xml.Linq.XElement
      Return Nothing
    End Function

    Public Overrides Function RunDataSource(dsConfig As DataSourceConfig, formValues As IFormsDataObject, loadedTexts As Dictionary(Of String, String), overridenFiles As Dictionary(Of String, String)) As DataSet
      Dim Config As ExpressionConfig = dsConfig
      Dim workExpression As String = ContextManager.ReplaceContextValues(Config.ExpressionFormula)

      If (Config.FieldParams?.Any) Then
        For Each workingParam In Config.FieldParams
          'Os parametros devem preceder de $$ e sucedidos por $$
          Dim workingParamValue As String = GetParamValue(String.Format("$${0}$$", workingParam), formValues, loadedTexts)
          Dim numericValue As Double = 0
          ' A Nothing value leaves 0. Other non-numeric text, including an empty string, is
          ' hashed, so within one run equal texts get equal numbers regardless of case or outer
          ' spaces.
          If workingParamValue IsNot Nothing Then
            If IsNumeric(workingParamValue) Then
              numericValue = workingParamValue
            Else
              numericValue = workingParamValue.ToString.ToLower.Trim.GetHashCode
            End If
          End If

          ' The expression is padded with spaces so a name at either end still has a neighbour.
          ' The lookarounds require an operator, parenthesis or space on both sides, so replacing
          ' "a" with 2 in "a+ab" gives " 2+ab ". The English culture keeps "." as the decimal
          ' separator, so 2.5 is written "2.5" for NCalc.
          workExpression = Regex.Replace(String.Format(" {0} ", workExpression), String.Format("(?<=[() +\-*\/%<>=])({0})(?=[() +\-*\/%<>=])", Regex.Escape(workingParam)), numericValue.ToString(Globalization.CultureInfo.GetCultureInfo("en")), RegexOptions.IgnoreCase)

        Next

      End If

      'Procura por termos entre colchetes na expressão e os substitui 1 por 1
      Dim loopControl As Integer = 0
      ' Each pass rewrites one bracketed term, which NCalc would otherwise read as a parameter
      ' name. A number loses its brackets, and text becomes the hash of its lowercased, trimmed
      ' form, matching how field texts were hashed, so "Status = [Approved]" compares two hash
      ' values. The loop stops after 500 passes even if brackets remain.
      While workExpression.Contains("[") AndAlso workExpression.Contains("]") And loopControl < 500
        Dim workingTerm As String = DrataVia.Library.Text.GetEnclosedContent(workExpression, "[", "]", 0, False)
        If IsNumeric(workingTerm) Then
          workExpression = workExpression.Replace(String.Format("[{0}]", workingTerm), workingTerm)
        Else
          workExpression = workExpression.Replace(String.Format("[{0}]", workingTerm), workingTerm.ToLower.Trim.GetHashCode.ToString)
        End If
        loopControl += 1
      End While

      Dim expressionObject As New NCalc.Expression(workExpression.Trim)
      Dim expressionValue As Object = expressionObject.Evaluate
      Dim newReturnTable As New DataSet
      Dim newDataTable As New DataTable(dsConfig.Identifier)
      ' The column takes the result's runtime type, so a comparison yields a Boolean column and
      ' arithmetic yields a numeric one.
      newDataTable.Columns.Add("RETURNVALUE", expressionValue.GetType)
      Dim newRow As DataRow = newDataTable.NewRow
      newRow("RETURNVALUE") = expressionValue
      newDataTable.Rows.Add(newRow)
      AppendTable(newReturnTable, newDataTable)

      Return newReturnTable

    End Function

    <Serializable()>
    Public Class ExpressionConfig
      Inherits DataSourceConfig
      Public Property ExpressionFormula As String
      ''' <summary>
      ''' Each entry is a form property name, used both for substitution and as a dependency.
      ''' </summary>
      Public FieldParams As IEnumerable(Of String)
      ''' <summary>
      ''' Every listed field is reported with True. Names must be distinct because Dictionary.Add
      ''' throws on a repeat, and an empty or null list yields Nothing rather than an empty
      ''' dictionary.
      ''' </summary>
      Public Overrides ReadOnly Property FieldDependencies As Dictionary(Of String, Boolean)
        Get
          'retorna as dependências de campos de acordo com as propriedades do objeto
          If FieldParams IsNot Nothing AndAlso FieldParams.Any Then
            Dim FieldDefinitions As New Dictionary(Of String, Boolean)
            For Each workingParam In FieldParams
              FieldDefinitions.Add(workingParam, True)
            Next

            Return FieldDefinitions
          Else
            Return Nothing
          End If

        End Get
      End Property
    End Class

  End Class

End Namespace
