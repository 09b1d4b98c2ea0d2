' Computes the mean of the usable numbers among VALUE1 to VALUE6, read from a dictionary keyed by
' the names that Parameters declares. ExecuteFormula holds a running sum and count and passes both
' by reference to TryCalcAverage once per key, in a fixed order. The helper adds a value and
' increments the count only when the value qualifies. The division happens once, after all six
' calls, so the helper never divides and the final count is the divisor.
Imports Lorvavex.Forms.Constantes
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Providers
Imports Lorvavex.Forms.Structs

Namespace Formulas
''' <summary>
''' Formula AVERAGE returns the mean of up to six numbers, VALUE1 to VALUE6.
''' </summary>
Public Class Average
    Inherits FormulaProvider

    Public Overrides ReadOnly Property Identifier As String
        Get
            Return "AVERAGE"
        End Get
    End Property

    ''' <summary>
    ''' Title is looked up through MngGlossary with a lowercase key, while Identifier stays a fixed
    ''' uppercase code.
    ''' </summary>
    Public Overrides ReadOnly Property Title As String
        Get
            Return MngGlossary.GetText("average")
        End Get
    End Property

    Public Overrides ReadOnly Property Enabled As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property Category As String
        Get
            Return "INTERNAL|MATH"
        End Get
    End Property

    ''' <summary>
    ''' A new array is built on each read. VALUE1 and VALUE2 are flagged required, but
    ''' ExecuteFormula does not consult IsRequired and treats all six keys alike.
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
        ' A Nothing dictionary returns Nothing, while an empty one goes on and returns 0.
        If params Is Nothing Then Return Nothing

        Dim baseValue As Double = 0
        Dim count As Integer = 0
        ' Trace for 10, "abc" and 5 in VALUE1 to VALUE3: the sum goes 10, 10, 15 and the count
        ' goes 1, 1, 2, giving 7.5.
        TryCalcAverage(baseValue, count, params, "VALUE1")
        TryCalcAverage(baseValue, count, params, "VALUE2")
        TryCalcAverage(baseValue, count, params, "VALUE3")
        TryCalcAverage(baseValue, count, params, "VALUE4")
        TryCalcAverage(baseValue, count, params, "VALUE5")
        TryCalcAverage(baseValue, count, params, "VALUE6")

        ' When nothing was counted (all values missing, non-numeric or zero), this returns 0
        ' instead of dividing by zero.
        If count > 0 Then baseValue = baseValue / count
        ' The result is a Double on every path past the Nothing check.
        Return baseValue
    End Function

    ''' <summary>
    ''' Zero values are skipped just like missing or non-numeric ones, so they do not add to the
    ''' divisor: 4, 0 and 2 average to 3, not 2. IsNumeric and CDbl read text using the current
    ''' culture.
    ''' </summary>
    Private Sub TryCalcAverage(ByRef baseValue As Double, ByRef count As Integer, params As Generic.Dictionary(Of String, Object), pName As String)
        ' AndAlso keeps the indexer from running for an absent key, which would throw
        ' KeyNotFoundException.
        If params.ContainsKey(pName) AndAlso IsNumeric(params(pName)) Then
            Dim val As Double = CDbl(params(pName))
            If Not val = 0 Then
                baseValue = baseValue + val
                count += 1
            End If
        End If
    End Sub

End Class
End Namespace
