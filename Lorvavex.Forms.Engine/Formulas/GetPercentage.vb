' Applies a percentage to a total. ExecuteFormula reads TOTALVALUE and PERCENTAGE independently
' with IsNumeric and CDbl, each defaulting to 0, and returns a single Double built from them.
' Unlike CalcPercentage, every non-Nothing path returns the same type.
Imports Lorvavex.Forms.Constantes
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Providers
Imports Lorvavex.Forms.Structs

Namespace Formulas
''' <summary>
''' Formula GETPERCENTAGE returns the given percent of TOTALVALUE: 15 percent of 200 gives 30.
''' </summary>
Public Class GetPercentage
    Inherits FormulaProvider

    Public Overrides ReadOnly Property Identifier As String
        Get
            Return "GETPERCENTAGE"
        End Get
    End Property

    Public Overrides ReadOnly Property Title As String
        Get
            Return MngGlossary.GetText("getpercentage")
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

    Public Overrides ReadOnly Property Parameters As Generic.IEnumerable(Of Structs.FormulaParameter)
        Get
            ' The two entries are read by key, so swapping their order here does not change the
            ' result.
            Return { _
                New FormulaParameter With {
                    .ParameterName = "TOTALVALUE",
                    .ParameterTooltip = "Valor Total",
                    .ParameterType = ParamType.Number,
                    .IsRequired = True
                },
                New FormulaParameter With {
                    .ParameterName = "PERCENTAGE",
                    .ParameterTooltip = "Percentual",
                    .ParameterType = ParamType.Number,
                    .IsRequired = True
                }
             }

        End Get
    End Property

    Public Overrides Function ExecuteFormula(params As Generic.Dictionary(Of String, Object)) As Object
        ' A Nothing dictionary returns Nothing, while an empty one returns 0.0.
        If params Is Nothing Then Return Nothing

        ' The total is divided by 100 before the multiplication: 200 / 100 = 2, and 2 times 15
        ' gives 30.
        Dim totalValue As Double = 0
        Dim percentage As Double = 0

        ' Missing or non-numeric values count as 0, which makes the result 0.
        If params.ContainsKey("TOTALVALUE") AndAlso IsNumeric(params("TOTALVALUE")) Then
            totalValue = CDbl(params("TOTALVALUE"))
        End If

        ' The percentage is not clamped: 150 percent of 200 gives 300, and a negative percent
        ' gives a negative result.
        If params.ContainsKey("PERCENTAGE") AndAlso IsNumeric(params("PERCENTAGE")) Then
            percentage = CDbl(params("PERCENTAGE"))
        End If

        ' The only divisor is the constant 100, so no zero check is needed.
        Return totalValue / 100.0 * percentage
    End Function

End Class
End Namespace
