' Formula provider that adds a whole number of hours to a start date, exposed as ADDHOURS in the
' internal time category with two required parameters. ExecuteFormula takes STARTDATE and NUMHOURS
' from the parameter dictionary by exact key and returns the resulting DateTime, or Nothing when
' the date is absent or MinValue.
Imports Lorvavex.Forms.Constantes
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Providers
Imports Lorvavex.Forms.Structs

Namespace Formulas
Public Class AddHours
    Inherits FormulaProvider

    Public Overrides ReadOnly Property Identifier As String
        Get
            Return "ADDHOURS"
        End Get
    End Property

    Public Overrides ReadOnly Property Title As String
        Get
            Return MngGlossary.GetText("addhours")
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
                    .ParameterName = "NUMHOURS",
                    .ParameterTooltip = "Número de horas",
                    .ParameterType = ParamType.Integer,
                    .IsRequired = True
                }
             }

        End Get
    End Property

    Public Overrides Function ExecuteFormula(params As Generic.Dictionary(Of String, Object)) As Object
        If params Is Nothing Then Return Nothing

        ' With no STARTDATE the value falls back to MinValue, which the next line turns into a
        ' Nothing result; CDate throws if the stored object is not convertible to a date.
        Dim startDate As DateTime = If(params.ContainsKey("STARTDATE"), CDate(params("STARTDATE")), DateTime.MinValue)
        If startDate = DateTime.MinValue Then Return Nothing

        ' A missing NUMHOURS means zero hours; the sum rolls over midnight, so 22:00 plus 5 gives
        ' 03:00 on the following day.
        Dim numHours As Integer = If(params.ContainsKey("NUMHOURS"), CInt(params("NUMHOURS")), 0)
        Return startDate.AddHours(numHours)
    End Function
End Class
End Namespace
