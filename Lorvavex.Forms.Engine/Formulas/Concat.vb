' Builds one string from up to six text inputs, appended in key order VALUE1 to VALUE6 into a
' single StringBuilder. ExecuteFormula owns the builder and passes it to TryAppendParam once per
' key. The helper decides whether a value is appended and applies the optional SEARCH and REPLACE
' substitution first. SEARCH and REPLACE are read again on each call, so they act the same way on
' all six values and never appear in the output themselves.
Imports Lorvavex.Forms.Constantes
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Providers
Imports Lorvavex.Forms.Structs

Namespace Formulas
''' <summary>
''' Formula CONCAT joins VALUE1 to VALUE6 in order with no separator. It can optionally replace
''' SEARCH with REPLACE inside each value.
''' </summary>
Public Class Concat
    Inherits FormulaProvider

    Public Overrides ReadOnly Property Identifier As String
        Get
            Return "CONCAT"
        End Get
    End Property

    Public Overrides ReadOnly Property Title As String
        Get
            Return MngGlossary.GetText("concat")
        End Get
    End Property

    Public Overrides ReadOnly Property Enabled As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property Category As String
        Get
            Return "INTERNAL|TEXT"
        End Get
    End Property

    ''' <summary>
    ''' All eight entries are Text. Only VALUE1 and VALUE2 are flagged required, but the helper
    ''' skips any key that is absent.
    ''' </summary>
    Public Overrides ReadOnly Property Parameters As Generic.IEnumerable(Of Structs.FormulaParameter)
        Get
            Return { _
                New FormulaParameter With {
                    .ParameterName = "VALUE1",
                    .ParameterTooltip = "Valor 1",
                    .ParameterType = ParamType.Text,
                    .IsRequired = True
                },
                New FormulaParameter With {
                    .ParameterName = "VALUE2",
                    .ParameterTooltip = "Valor 2",
                    .ParameterType = ParamType.Text,
                    .IsRequired = True
                },
                New FormulaParameter With {
                    .ParameterName = "VALUE3",
                    .ParameterTooltip = "Valor 3",
                    .ParameterType = ParamType.Text,
                    .IsRequired = False
                },
                New FormulaParameter With {
                    .ParameterName = "VALUE4",
                    .ParameterTooltip = "Valor 4",
                    .ParameterType = ParamType.Text,
                    .IsRequired = False
                },
                New FormulaParameter With {
                    .ParameterName = "VALUE5",
                    .ParameterTooltip = "Valor 5",
                    .ParameterType = ParamType.Text,
                    .IsRequired = False
                },
                New FormulaParameter With {
                    .ParameterName = "VALUE6",
                    .ParameterTooltip = "Valor 6",
                    .ParameterType = ParamType.Text,
                    .IsRequired = False
                },
                New FormulaParameter With {
                    .ParameterName = "SEARCH",
                    .ParameterTooltip = "Buscar texto",
                    .ParameterType = ParamType.Text,
                    .IsRequired = False
                },
                New FormulaParameter With {
                    .ParameterName = "REPLACE",
                    .ParameterTooltip = "Trocar por",
                    .ParameterType = ParamType.Text,
                    .IsRequired = False
                }
             }

        End Get
    End Property

    Public Overrides Function ExecuteFormula(params As Generic.Dictionary(Of String, Object)) As Object
        ' A Nothing dictionary returns Nothing, while an empty one returns an empty string.
        If params Is Nothing Then Return Nothing

        Dim msg As New System.Text.StringBuilder
        ' The calls must stay in this order because each one appends: "ab", a blank value and "cd"
        ' yield "abcd".
        TryAppendParam(msg, params, "VALUE1")
        TryAppendParam(msg, params, "VALUE2")
        TryAppendParam(msg, params, "VALUE3")
        TryAppendParam(msg, params, "VALUE4")
        TryAppendParam(msg, params, "VALUE5")
        TryAppendParam(msg, params, "VALUE6")

        ' The builder is read only once, after every key has been tried.
        Return msg.ToString()
    End Function

    ''' <summary>
    ''' Values that are missing, Nothing or only whitespace are skipped entirely, so spaces on their
    ''' own are never appended. The replacement runs on each value separately, so a match split
    ''' across two values stays: VALUE1 "a-", VALUE2 "b" and SEARCH "-b" give "a-b". It runs only
    ''' when both SEARCH and REPLACE are non-blank, so text cannot be replaced with an empty string.
    ''' </summary>
    Private Sub TryAppendParam(ByRef msg As Text.StringBuilder, params As Generic.Dictionary(Of String, Object), pName As String)
        ' CStr converts non-string values with Visual Basic rules, so the number 12 becomes "12".
        ' A value it cannot convert throws InvalidCastException.
        Dim s As String = If(params.ContainsKey(pName), CStr(params(pName)), String.Empty)
        If Not String.IsNullOrWhiteSpace(s) Then
            Dim search As String = If(params.ContainsKey("SEARCH"), CStr(params("SEARCH")), String.Empty)
            Dim replace As String = If(params.ContainsKey("REPLACE"), CStr(params("REPLACE")), String.Empty)
            ' A SEARCH made only of spaces counts as blank, so whitespace cannot be replaced.
            ' String.Replace matches case-sensitively and replaces every non-overlapping
            ' occurrence: "aXbX" with SEARCH "X" and REPLACE "-" gives "a-b-".
            If Not String.IsNullOrWhiteSpace(search) AndAlso Not String.IsNullOrWhiteSpace(replace) Then
                s = s.Replace(search, replace)
            End If
            ' Spaces around a non-blank value are kept, so " a " is appended as it is.
            msg.Append(s)
        End If
    End Sub

End Class
End Namespace
