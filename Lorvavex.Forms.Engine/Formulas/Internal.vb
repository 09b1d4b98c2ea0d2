' Implements built-in formulas as FormulaProvider subclasses: four numeric folds (product,
' maximum, sum, running subtraction) over up to six values, a text substitution, and a whole-day
' difference between two dates. Each class pairs fixed metadata (identifier, glossary-backed
' title, category, parameter list) with an ExecuteFormula that reads its inputs by parameter name
' from the dictionary it is given. The numeric classes share one pattern. A seed value goes ByRef
' through a private helper once per key, in VALUE1 to VALUE6 order, and each helper skips keys
' that are absent or fail IsNumeric. None of the classes keeps state between calls.
Imports Lorvavex.Forms.Constantes
Imports Lorvavex.Forms.Providers
Imports Lorvavex.Forms.Structs
Imports Lorvavex.Forms.Management

Namespace Formulas

    ''' <summary>
    ''' Product of the numeric inputs. It is seeded with 1, so a call whose keys are all absent or
    ''' non-numeric returns 1 rather than 0.
    ''' </summary>
    Public Class Multiply
        Inherits FormulaProvider

        Public Overrides ReadOnly Property Identifier As String
            Get
                Return "MULTIPLY"
            End Get
        End Property

        Public Overrides ReadOnly Property Title As String
            Get
                ' The display name is looked up in the glossary on every read, so it follows
                ' whatever text the glossary returns for the key at that moment.
                Return MngGlossary.GetText("multiply")
            End Get
        End Property

        Public Overrides ReadOnly Property Enabled As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property Category As String
            Get
                ' The category joins two segments with a pipe. The math formulas here share this
                ' value, while the text and time formulas use other second segments.
                Return "INTERNAL|MATH"
            End Get
        End Property

        Public Overrides ReadOnly Property Parameters As IEnumerable(Of FormulaParameter)
            Get
                ' A new array is built on each read. VALUE1 and VALUE2 are flagged required, but
                ' ExecuteFormula does not check these flags: any of the six keys may be missing
                ' and is then skipped.
                Return New FormulaParameter() {New FormulaParameter() With {.ParameterName = "VALUE1", .ParameterTooltip = "Valor 1", .ParameterType = ParamType.Numerico, .IsRequired = True},
                    New FormulaParameter() With {.ParameterName = "VALUE2", .ParameterTooltip = "Valor 2", .ParameterType = ParamType.Numerico, .IsRequired = True},
                    New FormulaParameter() With {.ParameterName = "VALUE3", .ParameterTooltip = "Valor 3", .ParameterType = ParamType.Numerico, .IsRequired = False},
                    New FormulaParameter() With {.ParameterName = "VALUE4", .ParameterTooltip = "Valor 4", .ParameterType = ParamType.Numerico, .IsRequired = False},
                    New FormulaParameter() With {.ParameterName = "VALUE5", .ParameterTooltip = "Valor 5", .ParameterType = ParamType.Numerico, .IsRequired = False},
                    New FormulaParameter() With {.ParameterName = "VALUE6", .ParameterTooltip = "Valor 6", .ParameterType = ParamType.Numerico, .IsRequired = False}}
            End Get
        End Property

        ''' <summary>
        ''' A Nothing dictionary returns Nothing instead of the seed value 1.
        ''' </summary>
        Public Overrides Function ExecuteFormula(params As Dictionary(Of String, Object)) As Object
            If params Is Nothing Then
                Return Nothing
            End If

            ' Worked example: VALUE1=4, VALUE2="2.5" and VALUE3 absent gives 1*4*2.5 = 10. String
            ' values pass when IsNumeric accepts them and are then converted by CType.
            Dim baseValue As Double = 1
            TryMultiply(baseValue, params, "VALUE1")
            TryMultiply(baseValue, params, "VALUE2")
            TryMultiply(baseValue, params, "VALUE3")
            TryMultiply(baseValue, params, "VALUE4")
            TryMultiply(baseValue, params, "VALUE5")
            TryMultiply(baseValue, params, "VALUE6")

            Return baseValue
        End Function

        ''' <summary>
        ''' Multiplies baseValue in place by the named value. A zero value is not applied, so
        ''' VALUE1=4, VALUE2=0, VALUE3=2 yields 8, not 0.
        ''' </summary>
        Private Sub TryMultiply(ByRef baseValue As Double, params As Dictionary(Of String, Object), pName As String)
            If params.ContainsKey(pName) AndAlso IsNumeric(params(pName)) Then
                Dim adSum As Double = CType(params(pName), Double)
                If adSum <> 0 Then
                    baseValue = baseValue * adSum
                End If
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Largest of the numeric inputs, with 0 returned when none is usable.
    ''' </summary>
    Public Class MaxValue
        Inherits FormulaProvider

        Public Overrides ReadOnly Property Identifier As String
            Get
                Return "MAXVALUE"
            End Get
        End Property

        Public Overrides ReadOnly Property Title As String
            Get
                Return MngGlossary.GetText("maxvalue")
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

        Public Overrides ReadOnly Property Parameters As IEnumerable(Of FormulaParameter)
            Get
                Return New FormulaParameter() {New FormulaParameter() With {.ParameterName = "VALUE1", .ParameterTooltip = "Valor 1", .ParameterType = ParamType.Numerico, .IsRequired = True},
                    New FormulaParameter() With {.ParameterName = "VALUE2", .ParameterTooltip = "Valor 2", .ParameterType = ParamType.Numerico, .IsRequired = True},
                    New FormulaParameter() With {.ParameterName = "VALUE3", .ParameterTooltip = "Valor 3", .ParameterType = ParamType.Numerico, .IsRequired = False},
                    New FormulaParameter() With {.ParameterName = "VALUE4", .ParameterTooltip = "Valor 4", .ParameterType = ParamType.Numerico, .IsRequired = False},
                    New FormulaParameter() With {.ParameterName = "VALUE5", .ParameterTooltip = "Valor 5", .ParameterType = ParamType.Numerico, .IsRequired = False},
                    New FormulaParameter() With {.ParameterName = "VALUE6", .ParameterTooltip = "Valor 6", .ParameterType = ParamType.Numerico, .IsRequired = False}}
            End Get
        End Property

        Public Overrides Function ExecuteFormula(params As Dictionary(Of String, Object)) As Object
            If params Is Nothing Then
                Return Nothing
            End If

            ' Seeding with Double.MinValue instead of 0 lets all-negative inputs win: VALUE1=-3,
            ' VALUE2=-9 returns -3.
            Dim baseValue As Double = Double.MinValue
            TryGetMax(baseValue, params, "VALUE1")
            TryGetMax(baseValue, params, "VALUE2")
            TryGetMax(baseValue, params, "VALUE3")
            TryGetMax(baseValue, params, "VALUE4")
            TryGetMax(baseValue, params, "VALUE5")
            TryGetMax(baseValue, params, "VALUE6")

            ' An unchanged seed means no key supplied a usable number, so the result becomes 0.
            ' That 0 is an Integer, while the other path returns a Double.
            If baseValue = Double.MinValue Then
                Return 0
            End If

            Return baseValue
        End Function

        ''' <summary>
        ''' baseValue is replaced only by a strictly greater value, so ties keep the earlier one and
        ''' key order does not change the result. Numeric strings are converted first, so "12" and
        ''' 12 compare the same.
        ''' </summary>
        Private Sub TryGetMax(ByRef baseValue As Double, params As Dictionary(Of String, Object), pName As String)
            If params.ContainsKey(pName) AndAlso IsNumeric(params(pName)) Then
                Dim adSum As Double = CType(params(pName), Double)

                If adSum > baseValue Then
                    baseValue = adSum
                End If
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Substring replacement inside a base text.
    ''' </summary>
    Public Class ReplaceText
        Inherits FormulaProvider

        Public Overrides ReadOnly Property Identifier As String
            Get
                Return "REPLACETEXT"
            End Get
        End Property

        Public Overrides ReadOnly Property Title As String
            Get
                Return MngGlossary.GetText("replacetext")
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

        Public Overrides ReadOnly Property Parameters As IEnumerable(Of FormulaParameter)
            Get
                ' BASETEXT and SEARCH are flagged required and REPLACE optional. Only the blank
                ' check in ExecuteFormula acts on missing input, and it returns an empty string
                ' instead of failing.
                Return New FormulaParameter() {New FormulaParameter() With {.ParameterName = "BASETEXT", .ParameterTooltip = "Texto base", .ParameterType = ParamType.Texto, .IsRequired = True},
                    New FormulaParameter() With {.ParameterName = "SEARCH", .ParameterTooltip = "Buscar texto", .ParameterType = ParamType.Texto, .IsRequired = True},
                    New FormulaParameter() With {.ParameterName = "REPLACE", .ParameterTooltip = "Trocar por", .ParameterType = ParamType.Texto, .IsRequired = False}}
            End Get
        End Property

        Public Overrides Function ExecuteFormula(params As Dictionary(Of String, Object)) As Object
            ' Each missing key becomes an empty string. A present key holding Nothing stays
            ' Nothing after CType, and the blank check below catches that case too.
            Dim baseText As String = If(params.ContainsKey("BASETEXT"), CType(params("BASETEXT"), String), String.Empty)
            Dim toSearch As String = If(params.ContainsKey("SEARCH"), CType(params("SEARCH"), String), String.Empty)
            Dim toReplace As String = If(params.ContainsKey("REPLACE"), CType(params("REPLACE"), String), String.Empty)

            ' A blank or whitespace-only base text or search term gives an empty result, not the
            ' unchanged base text. This also keeps an empty search string away from
            ' String.Replace, which rejects one.
            If String.IsNullOrWhiteSpace(baseText) OrElse String.IsNullOrWhiteSpace(toSearch) Then
                Return String.Empty
            End If

            ' String.Replace matches ordinally and case-sensitively and replaces every occurrence.
            ' With REPLACE absent the matches are removed: BASETEXT "a-b-c" with SEARCH "-" gives
            ' "abc".
            Return baseText.Replace(toSearch, toReplace)
        End Function

    End Class

    ''' <summary>
    ''' Sum of the numeric inputs, seeded with 0.
    ''' </summary>
    Public Class Sum
        Inherits FormulaProvider

        Public Overrides ReadOnly Property Identifier As String
            Get
                Return "SUM"
            End Get
        End Property

        Public Overrides ReadOnly Property Title As String
            Get
                Return MngGlossary.GetText("sum")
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

        Public Overrides ReadOnly Property Parameters As IEnumerable(Of FormulaParameter)
            Get
                Return New FormulaParameter() {New FormulaParameter() With {.ParameterName = "VALUE1", .ParameterTooltip = "Valor 1", .ParameterType = ParamType.Numerico, .IsRequired = True},
                    New FormulaParameter() With {.ParameterName = "VALUE2", .ParameterTooltip = "Valor 2", .ParameterType = ParamType.Numerico, .IsRequired = True},
                    New FormulaParameter() With {.ParameterName = "VALUE3", .ParameterTooltip = "Valor 3", .ParameterType = ParamType.Numerico, .IsRequired = False},
                    New FormulaParameter() With {.ParameterName = "VALUE4", .ParameterTooltip = "Valor 4", .ParameterType = ParamType.Numerico, .IsRequired = False},
                    New FormulaParameter() With {.ParameterName = "VALUE5", .ParameterTooltip = "Valor 5", .ParameterType = ParamType.Numerico, .IsRequired = False},
                    New FormulaParameter() With {.ParameterName = "VALUE6", .ParameterTooltip = "Valor 6", .ParameterType = ParamType.Numerico, .IsRequired = False}}
            End Get
        End Property

        Public Overrides Function ExecuteFormula(params As Dictionary(Of String, Object)) As Object
            If params Is Nothing Then
                Return Nothing
            End If

            ' With no usable key the result stays 0. Example: VALUE1=2, VALUE2="abc", VALUE3=-5
            ' gives 2 + -5 = -3, because IsNumeric rejects the text.
            Dim baseValue As Double = 0
            TrySum(baseValue, params, "VALUE1")
            TrySum(baseValue, params, "VALUE2")
            TrySum(baseValue, params, "VALUE3")
            TrySum(baseValue, params, "VALUE4")
            TrySum(baseValue, params, "VALUE5")
            TrySum(baseValue, params, "VALUE6")

            Return baseValue
        End Function

        ''' <summary>
        ''' Adds in place. Unlike Multiply, a zero value is not singled out; it simply leaves the
        ''' total unchanged.
        ''' </summary>
        Private Sub TrySum(ByRef baseValue As Double, params As Dictionary(Of String, Object), pName As String)
            If params.ContainsKey(pName) AndAlso IsNumeric(params(pName)) Then
                Dim adSum As Double = CType(params(pName), Double)
                baseValue = baseValue + adSum
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Whole days between two date inputs.
    ''' </summary>
    Public Class TotalDays
        Inherits FormulaProvider

        Public Overrides ReadOnly Property Identifier As String
            Get
                Return "TOTALDAYS"
            End Get
        End Property

        Public Overrides ReadOnly Property Title As String
            Get
                Return MngGlossary.GetText("totaldays")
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

        Public Overrides ReadOnly Property Parameters As IEnumerable(Of FormulaParameter)
            Get
                ' Both dates are flagged required. ExecuteFormula answers 0 when either is absent
                ' instead of rejecting the call.
                Return New FormulaParameter() {New FormulaParameter() With {.ParameterName = "STARTDATE", .ParameterTooltip = "Data inicial", .ParameterType = ParamType.Data, .IsRequired = True},
                    New FormulaParameter() With {.ParameterName = "ENDDATE", .ParameterTooltip = "Data final", .ParameterType = ParamType.Data, .IsRequired = True}}
            End Get
        End Property

        Public Overrides Function ExecuteFormula(params As Dictionary(Of String, Object)) As Object
            If params Is Nothing Then
                Return Nothing
            End If

            ' A missing key leaves the Date at its default value. CDate raises an exception for a
            ' value it cannot convert, and nothing here catches it.
            Dim startDate As Date = If(params.ContainsKey("STARTDATE"), CDate(params("STARTDATE")), Nothing)
            Dim endDate As Date = If(params.ContainsKey("ENDDATE"), CDate(params("ENDDATE")), Nothing)

            ' Comparing with Nothing tests for the Date default. An absent date, or one equal to
            ' that default, therefore returns 0.
            If startDate = Nothing OrElse endDate = Nothing Then
                Return 0
            End If

            Dim diffRes As TimeSpan = endDate - startDate
            ' Math.Floor rounds toward negative infinity, so partial days count down. An end 2
            ' days 23 hours after the start gives 2, and an end 12 hours before the start gives -1
            ' rather than 0. The time-of-day parts therefore affect the count.
            Return CInt(Math.Floor(diffRes.TotalDays))
        End Function

    End Class

    ''' <summary>
    ''' Subtracts VALUE2 to VALUE6 from VALUE1.
    ''' </summary>
    Public Class Subtract
        Inherits FormulaProvider

        Public Overrides ReadOnly Property Identifier As String
            Get
                Return "SUBTRACT"
            End Get
        End Property

        Public Overrides ReadOnly Property Title As String
            Get
                Return MngGlossary.GetText("subtract")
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

        Public Overrides ReadOnly Property Parameters As IEnumerable(Of FormulaParameter)
            Get
                Return New FormulaParameter() {New FormulaParameter() With {.ParameterName = "VALUE1", .ParameterTooltip = "Valor 1", .ParameterType = ParamType.Numerico, .IsRequired = True},
                    New FormulaParameter() With {.ParameterName = "VALUE2", .ParameterTooltip = "Valor 2", .ParameterType = ParamType.Numerico, .IsRequired = True},
                    New FormulaParameter() With {.ParameterName = "VALUE3", .ParameterTooltip = "Valor 3", .ParameterType = ParamType.Numerico, .IsRequired = False},
                    New FormulaParameter() With {.ParameterName = "VALUE4", .ParameterTooltip = "Valor 4", .ParameterType = ParamType.Numerico, .IsRequired = False},
                    New FormulaParameter() With {.ParameterName = "VALUE5", .ParameterTooltip = "Valor 5", .ParameterType = ParamType.Numerico, .IsRequired = False},
                    New FormulaParameter() With {.ParameterName = "VALUE6", .ParameterTooltip = "Valor 6", .ParameterType = ParamType.Numerico, .IsRequired = False}}
            End Get
        End Property

        Public Overrides Function ExecuteFormula(params As Dictionary(Of String, Object)) As Object
            If params Is Nothing Then
                Return Nothing
            End If

            ' VALUE1 is the starting value, not a subtrahend. If it is absent or non-numeric the
            ' start is 0, so VALUE2=4 alone yields -4. Example: VALUE1=10, VALUE2=3, VALUE3="2"
            ' gives 5.
            Dim baseValue As Double = 0
            If params.ContainsKey("VALUE1") AndAlso IsNumeric(params("VALUE1")) Then
                baseValue = CType(params("VALUE1"), Double)
            End If
            TrySubtract(baseValue, params, "VALUE2")
            TrySubtract(baseValue, params, "VALUE3")
            TrySubtract(baseValue, params, "VALUE4")
            TrySubtract(baseValue, params, "VALUE5")
            TrySubtract(baseValue, params, "VALUE6")

            Return baseValue
        End Function

        ''' <summary>
        ''' Subtracts the named value in place. An absent or non-numeric key leaves baseValue
        ''' unchanged.
        ''' </summary>
        Private Sub TrySubtract(ByRef baseValue As Double, params As Dictionary(Of String, Object), pName As String)
            If params.ContainsKey(pName) AndAlso IsNumeric(params(pName)) Then
                Dim adSum As Double = CType(params(pName), Double)
                baseValue = baseValue - adSum
            End If
        End Sub

    End Class

End Namespace
