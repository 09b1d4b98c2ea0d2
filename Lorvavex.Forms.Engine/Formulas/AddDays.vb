' Formula provider that adds a whole number of days to a start date, exposed as ADDDAYS in the
' internal time category with two required parameters. ExecuteFormula looks up STARTDATE and
' NUMDAYS in the parameter dictionary by exact key and returns the shifted DateTime, or Nothing
' when no usable date is given.
Imports Lorvavex.Forms.Constantes
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Providers
Imports Lorvavex.Forms.Structs

Namespace Formulas
Public Class AddDays
    Inherits FormulaProvider

    Public Overrides ReadOnly Property Identifier As String
        Get
            Return "ADDDAYS"
        End Get
    End Property

    Public Overrides ReadOnly Property Title As String
        Get
            Return MngGlossary.GetText("adddays")
        End Get
    End Property

    Public Overrides ReadOnly Property Enabled As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property Category As String
        Get
            Return "INTERNAL|TIME"
        End Get
    End Property

    Public Overrides ReadOnly Property Parameters As Generic.IEnumerable(Of Structs.FormulaParameter)

        Get
            Return { _
                New FormulaParameter With {
                    .ParameterName = "STARTDATE",
                    .ParameterTooltip = "Data inicial",
                    .ParameterType = ParamType.DateTime,
                    .IsRequired = True
                },
                New FormulaParameter With {
                    .ParameterName = "NUMDAYS",
                    .ParameterTooltip = "Número de dias",
                    .ParameterType = ParamType.Integer,
                    .IsRequired = True
                }
             }

        End Get
    End Property

    Public Overrides Function ExecuteFormula(params As Generic.Dictionary(Of String, Object)) As Object
        If params Is Nothing Then Return Nothing

        ' A missing STARTDATE becomes MinValue and so yields Nothing on the next line, and a date
        ' equal to MinValue is treated the same way; CDate throws on a value it cannot convert.
        Dim startDate As DateTime = If(params.ContainsKey("STARTDATE"), CDate(params("STARTDATE")), DateTime.MinValue)
        If startDate = DateTime.MinValue Then Return Nothing

        ' A missing NUMDAYS counts as zero, which returns the start date unchanged; negative
        ' counts move back, so 10 March with -3 gives 7 March.
        Dim numDays As Integer = If(params.ContainsKey("NUMDAYS"), CInt(params("NUMDAYS")), 0)
        Return startDate.AddDays(numDays)
    End Function
End Class
End Namespace
