' Reads, checks and stores a per-column arithmetic formula kept in a form's XML configuration
' under Objetos, then the column element, then GridFormula. The fields a formula may use are the
' aliases (Apelido) of numeric columns, excluding Chave and, when one is given, the target column.
' Validate gives these aliases to a DataTable so its expression parser compiles the formula, then
' a regex limits the text to digits, operators, parentheses and those aliases. SupportsFormula and
' Save find the column with Descendants, while Load reads it directly under Objetos.
Imports System.Text.RegularExpressions

Friend Module FormGridFormula

    Public Function Load(formid As Integer, control As String) As String

        Dim formula As String = Nothing

        Dim config As XElement = FormGrid.GetXmlConfig(formid)
        If config IsNot Nothing Then

            ' The null-conditional chain turns a missing Objetos or control element into Nothing
            ' instead of an exception.
            Dim gridFormula = config.Element("Objetos")?.Element(control)?.Element("GridFormula")
            If gridFormula IsNot Nothing Then
                formula = gridFormula.Value
            End If
        End If

        ' The result is never Nothing: a missing config, column or formula gives an empty string.
        Return If(formula, String.Empty).Trim()
    End Function

    Public Function ListAvailableFields(formid As Integer, Optional control As String = Nothing) As IEnumerable(Of String)

        Return ListAvailableFields(FormGrid.GetXmlConfig(formid), control)
    End Function

    ''' <summary>
    ''' Returns Nothing, not an empty sequence, when config or Objetos is missing or nothing
    ''' qualifies. For example, Chave, an INT column with alias Qty, a Decimal column with alias
    ''' Price and a Varchar column give {"Qty", "Price"}.
    ''' </summary>
    Private Function ListAvailableFields(config As XElement, Optional control As String = Nothing) As IEnumerable(Of String)

        If config IsNot Nothing Then

            Dim fields As IEnumerable(Of String) = config.Element("Objetos")?.Elements().
                Where(Function(element)

                          ' do not include primary key
                          If "Chave".Equals(element.Name.LocalName) Then
                              Return False
                          End If

                          ' do not include columns without alias
                          If String.IsNullOrEmpty(element.Element("Apelido")?.Value) Then
                              Return False
                          End If

                          ' do not include the control itself
                          If (Not String.IsNullOrWhiteSpace(control)) AndAlso control.Equals(element.Name.LocalName) Then
                              Return False
                          End If

                          ' The type match is case-sensitive, and a missing TipoCampo excludes the
                          ' element.
                          Return {"INT", "Decimal"}.Contains(element.Element("TipoCampo")?.Value)
                      End Function).
            Select(Function(element) element.Element("Apelido").Value)

            ' When fields is Nothing, fields?.Any() yields Nothing, which If treats as False.
            If fields?.Any() Then

                ' Distinct matters because Validate adds one DataTable column per alias, and a
                ' repeated name would throw there.
                Return fields.Distinct().ToArray()
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns an empty string for a blank or accepted formula, otherwise the glossary message or
    ''' the parser's exception message.
    ''' </summary>
    Public Function Validate(formid As Integer, formula As String) As String

        ' allowed characters/operators
        If Not String.IsNullOrWhiteSpace(formula) Then

            ' No control is passed, so every qualifying alias is allowed, including the one for
            ' the column being edited.
            Dim availableFields As IEnumerable(Of String) = ListAvailableFields(formid)
            ' create temp table to parse fields
            Dim tempTable As New DataTable()

            Try

                Dim fieldsPattern As String = "(?si)^\s*(([/*%0-9().+-]"

                ' add variables to table
                If availableFields?.Any() Then

                    For Each fieldName As String In availableFields

                        ' Regex.Escape treats alias characters literally, and \b stops an alias
                        ' matching inside a longer word. With Qty and Price, "Qty * Price + 2"
                        ' matches, while "Qty * Tax" fails.
                        fieldsPattern &= String.Format("|\b{0}\b", Regex.Escape(fieldName))

                        ' The Decimal columns only give the expression parser names and types to
                        ' resolve. The table has no rows, so nothing is evaluated.
                        Dim fieldColumn As New DataColumn(fieldName, GetType(Decimal)) With {
                                .DefaultValue = 1
                                }

                        tempTable.Columns.Add(fieldColumn)
                    Next
                End If

                ' The expression column is added before the regex check, so syntax errors and
                ' unknown names throw first and reach the Catch.
                fieldsPattern &= ")\s*)*$"

                ' create temp column
                tempTable.Columns.Add("__calc__", GetType(Decimal), formula)

                ' The regex rejects text the parser would accept outside the allowed tokens, such
                ' as function calls, comparisons or string literals.
                If Not Regex.IsMatch(formula, fieldsPattern) Then
                    Return MngGlossary.GetText("frmgridFormulaInvalid")
                End If
            Catch ex As Exception
                Return ex.Message
            End Try
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' True only when the column is INT or Decimal and at least one other qualifying field exists
    ''' to reference.
    ''' </summary>
    Function SupportsFormula(formid As Integer, control As String) As Boolean

        Dim config As XElement = FormGrid.GetXmlConfig(formid)

        If config IsNot Nothing Then

            Dim columnConfig As XElement = config.Descendants(control)?.FirstOrDefault()
            If columnConfig IsNot Nothing Then

                Dim numeric As Boolean = {"INT", "Decimal"}.Contains(columnConfig.Element("TipoCampo")?.Value)

                If numeric Then

                    Dim availableFields As IEnumerable(Of String) = ListAvailableFields(config, control)
                    Return availableFields IsNot Nothing AndAlso availableFields.Any()
                End If
            End If
        End If

        Return False
    End Function

    Function Save(formid As Integer, control As String, formula As String) As Boolean

        If formid > 0 AndAlso Not String.IsNullOrWhiteSpace(control) Then

            Dim config As XElement = FormGrid.GetXmlConfig(formid)
            If config IsNot Nothing Then

                Dim columnConfig = config.Descendants(control)?.FirstOrDefault()
                If columnConfig IsNot Nothing Then

                    ' Remove current one
                    columnConfig.Element("GridFormula")?.Remove()

                    ' A blank formula leaves the column with no GridFormula, because the old one
                    ' has already been removed.
                    If Not String.IsNullOrWhiteSpace(formula) Then

                        columnConfig.Add(New XElement("GridFormula", formula))
                    End If

                    ' The column element is passed with its new formula or with none.
                    FormGrid.SaveXmlConfig(formid, columnConfig)
                    Return True
                End If
            End If
        End If

        Return False
    End Function

End Module
