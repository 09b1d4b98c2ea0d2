' Computes what percent one number is of another. ExecuteFormula reads TOTALVALUE and PARTIALVALUE
' independently, each defaulting to 0. It then guards only the total before one division and one
' multiplication.
Imports Lorvavex.Forms.Constantes
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Providers
Imports Lorvavex.Forms.Structs

Namespace Formulas
''' <summary>
''' Formula PERCENTAGE gives the percent that PARTIALVALUE is of TOTALVALUE: 25 of 200 gives 12.5.
''' </summary>
Public Class CalcPercentage
    Inherits FormulaProvider

    Public Overrides ReadOnly Property Identifier As String
        Get
            Return "PERCENTAGE"
        End Get
    End Property

    Public Overrides ReadOnly Property Title As String
        Get
            Return MngGlossary.GetText("percentage")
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
    ''' ExecuteFormula reads both values by key, so the order of this array does not affect the
    ''' result.
    ''' </summary>
    Public Overrides ReadOnly Property Parameters As Generic.IEnumerable(Of Structs.FormulaParameter)
        Get
            Return { _
                New FormulaParameter With {
                    .ParameterName = "TOTALVALUE",
                    .ParameterTooltip = "Valor Total",
                    .ParameterType = ParamType.Number,
                    .IsRequired = True
                },
                New FormulaParameter With {
                    .ParameterName = "PARTIALVALUE",
                    .ParameterTooltip = "Valor Parcial",
                    .ParameterType = ParamType.Number,
                    .IsRequired = True
                }
             }

        End Get
    End Property

    Public Overrides Function ExecuteFormula(params As Generic.Dictionary(Of String, Object)) As Object
        ' A Nothing dictionary returns Nothing, unlike a zero total, which returns 0.
        If params Is Nothing Then Return Nothing

        ' Both start at 0, which is what a missing or non-numeric input leaves in place.
        Dim totalValue As Double = 0
        Dim partialValue As Double = 0

        ' Missing or non-numeric values count as 0.
        If params.ContainsKey("TOTALVALUE") AndAlso IsNumeric(params("TOTALVALUE")) Then
            totalValue = CDbl(params("TOTALVALUE"))
        End If

        If params.ContainsKey("PARTIALVALUE") AndAlso IsNumeric(params("PARTIALVALUE")) Then
            partialValue = CDbl(params("PARTIALVALUE"))
        End If

        ' A zero or missing total returns 0 instead of dividing. This path returns an Integer,
        ' while the other path returns a Double.
        If totalValue = 0 Then Return 0
        ' Division comes before the multiplication by 100: 1 of 3 gives 0.333..., which times 100
        ' is about 33.33. Results are not clamped, so a part larger than the total gives over 100
        ' and a negative input gives a negative percent.
        Return partialValue / totalValue * 100
    End Function
End Class
End Namespace
