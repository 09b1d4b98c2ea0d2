' Divides one numeric input by another. ExecuteFormula parses DIVIDEND and DIVIDER independently
' with IsNumeric and CDbl, which read text using the current culture. It guards the divisor before
' its single division.
Imports Lorvavex.Forms.Constantes
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Providers
Imports Lorvavex.Forms.Structs

Namespace Formulas
''' <summary>
''' Formula DIVIDE returns DIVIDEND divided by DIVIDER: 7 and 2 give 3.5.
''' </summary>
Public Class Divide
    Inherits FormulaProvider

    Public Overrides ReadOnly Property Identifier As String
        Get
            Return "DIVIDE"
        End Get
    End Property

    Public Overrides ReadOnly Property Title As String
        Get
            Return MngGlossary.GetText("divide")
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
            Return { _
                New FormulaParameter With {
                    .ParameterName = "DIVIDEND",
                    .ParameterTooltip = "Dividendo",
                    .ParameterType = ParamType.Number,
                    .IsRequired = True
                },
                New FormulaParameter With {
                    .ParameterName = "DIVIDER",
                    .ParameterTooltip = "Divisor",
                    .ParameterType = ParamType.Number,
                    .IsRequired = True
                }
             }

        End Get
    End Property

    Public Overrides Function ExecuteFormula(params As Generic.Dictionary(Of String, Object)) As Object
        ' A Nothing dictionary returns Nothing, which differs from the 0 returned for a zero
        ' divider.
        If params Is Nothing Then Return Nothing

        ' Both start at 0, which is what a missing or non-numeric input leaves.
        Dim dividend As Double = 0
        Dim divider As Double = 0

        ' Missing or non-numeric values count as 0.
        If params.ContainsKey("DIVIDEND") AndAlso IsNumeric(params("DIVIDEND")) Then
            dividend = CDbl(params("DIVIDEND"))
        End If

        ' The divider is read even when the dividend was unusable, so both checks always run.
        If params.ContainsKey("DIVIDER") AndAlso IsNumeric(params("DIVIDER")) Then
            divider = CDbl(params("DIVIDER"))
        End If

        ' A zero or missing divider returns an Integer 0 instead of Infinity or NaN.
        If divider = 0 Then Return 0
        ' A negative divider flips the sign: 7 and -2 give -3.5. A zero dividend with a nonzero
        ' divider gives 0.0 as a Double, so the two zero results differ in type.
        Return dividend / divider
    End Function

End Class
End Namespace
