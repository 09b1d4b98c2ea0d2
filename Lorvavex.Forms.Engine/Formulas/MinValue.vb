' Finds the smallest usable number among VALUE1 to VALUE6. ExecuteFormula keeps a running minimum
' seeded with a sentinel and passes it by reference to TryGetMin once per key. The helper lowers
' the minimum whenever a qualifying value is smaller. After the six calls the sentinel is mapped
' to 0, so a result of 0 can mean either a real minimum of 0 or no usable input.
Imports Lorvavex.Forms.Constantes
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Providers
Imports Lorvavex.Forms.Structs

Namespace Formulas
''' <summary>
''' Formula MINVALUE returns the smallest of up to six numbers, VALUE1 to VALUE6: 5, -2 and 8 give
''' -2.
''' </summary>
Public Class MinValue
    Inherits FormulaProvider

    Public Overrides ReadOnly Property Identifier As String
        Get
            Return "MINVALUE"
        End Get
    End Property

    Public Overrides ReadOnly Property Title As String
        Get
            Return MngGlossary.GetText("minvalue")
        End Get
    End Property

    Public Overrides ReadOnly Property Enabled As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Grouped with the other math formulas under INTERNAL|MATH.
    ''' </summary>
    Public Overrides ReadOnly Property Category As String
        Get
            Return "INTERNAL|MATH"
        End Get
    End Property

    ''' <summary>
    ''' Only VALUE1 and VALUE2 are flagged required, yet ExecuteFormula skips any of the six that is
    ''' absent.
    ''' </summary>
    Public Overrides ReadOnly Property Parameters As Generic.IEnumerable(Of Structs.FormulaParameter)
        Get
            Return { _
                New FormulaParameter With {
                    .ParameterName = "VALUE1",
                    .ParameterTooltip = "Valor 1",
                    .ParameterType = ParamType.Number,
                    .IsRequired = True
                },
                New FormulaParameter With {
                    .ParameterName = "VALUE2",
                    .ParameterTooltip = "Valor 2",
                    .ParameterType = ParamType.Number,
                    .IsRequired = True
                },
                New FormulaParameter With {
                    .ParameterName = "VALUE3",
                    .ParameterTooltip = "Valor 3",
                    .ParameterType = ParamType.Number,
                    .IsRequired = False
                },
                New FormulaParameter With {
                    .ParameterName = "VALUE4",
                    .ParameterTooltip = "Valor 4",
                    .ParameterType = ParamType.Number,
                    .IsRequired = False
                },
                New FormulaParameter With {
                    .ParameterName = "VALUE5",
                    .ParameterTooltip = "Valor 5",
                    .ParameterType = ParamType.Number,
                    .IsRequired = False
                },
                New FormulaParameter With {
                    .ParameterName = "VALUE6",
                    .ParameterTooltip = "Valor 6",
                    .ParameterType = ParamType.Number,
                    .IsRequired = False
                }
             }

        End Get
    End Property

    Public Overrides Function ExecuteFormula(params As Generic.Dictionary(Of String, Object)) As Object
        ' A Nothing dictionary returns Nothing, while an empty one returns 0.
        If params Is Nothing Then Return Nothing

        ' Double.MaxValue marks that no value has been found yet.
        Dim baseValue As Double = Double.MaxValue
        ' Trace for 5, "x", -2 and 8: the minimum goes from the sentinel to 5, stays at 5, drops
        ' to -2 and stays at -2.
        TryGetMin(baseValue, params, "VALUE1")
        TryGetMin(baseValue, params, "VALUE2")
        TryGetMin(baseValue, params, "VALUE3")
        TryGetMin(baseValue, params, "VALUE4")
        TryGetMin(baseValue, params, "VALUE5")
        TryGetMin(baseValue, params, "VALUE6")

        ' With no numeric value the result is 0. A supplied value equal to Double.MaxValue also
        ' ends up here and returns 0.
        If baseValue = Double.MaxValue Then Return 0
        ' A found minimum is returned as a Double, while the no-value path returns an Integer 0.
        Return baseValue
    End Function

    ''' <summary>
    ''' Missing or non-numeric values are skipped. Unlike Average, zero takes part, so 0 and 3 give
    ''' 0. Negative values are accepted.
    ''' </summary>
    Private Sub TryGetMin(ByRef baseValue As Double, params As Generic.Dictionary(Of String, Object), pName As String)
        ' AndAlso keeps the indexer from running for an absent key, which would throw
        ' KeyNotFoundException.
        If params.ContainsKey(pName) AndAlso IsNumeric(params(pName)) Then
            Dim val As Double = CDbl(params(pName))
            ' Strict less-than means a value equal to the current minimum leaves it unchanged.
            If val < baseValue Then
                baseValue = val
            End If
        End If
    End Sub

End Class
End Namespace
