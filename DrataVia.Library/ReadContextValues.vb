' Resolves dotted context paths: the first segment is fetched from Context, and each later segment
' walks into that object by reflection. The provider is always enabled with Priority 500, runs no
' functions and lists no variables.
Imports DrataVia.Library.ContextManagement
Imports System.Reflection

Public Class ReadContextValues
    Inherits DrataVia.Library.ContextManagement.ContextReplacementProviderBase

    Public Overrides ReadOnly Property Identifier As String
        Get
            Return "CTXREADER"
        End Get
    End Property

    Public Overrides ReadOnly Property Enabled As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property Priority As Integer
        Get
            Return 500
        End Get
    End Property

    Public Overrides Function GetContextValue(contextValueName As String) As Object
        Dim ctxName As String = contextValueName
        Dim prefixValue As Object
        ' Only the text before the first dot names the context entry, so for "Order.Customer.Name"
        ' the lookup key is "Order".
        If contextValueName.Contains(".") Then
            ctxName = contextValueName.Split(".")(0)
        End If

        prefixValue = Context.GetContextValue(ctxName)
        If prefixValue Is Nothing Then
            Return Nothing
        Else
            If Not contextValueName.Contains(".") Then

                ' Without a dot, the stored object is returned unconverted; dotted paths always
                ' yield a string.
                Return prefixValue
            Else

                For i As Integer = 1 To UBound(contextValueName.Split("."))
                    ' A public field of that name is tried before a property, and whatever is read
                    ' becomes the object for the next segment.
                    If prefixValue?.GetType()?.GetField(contextValueName.Split(".")(i)) IsNot Nothing Then
                        prefixValue = prefixValue?.GetType()?.GetField(contextValueName.Split(".")(i))?.GetValue(prefixValue)
                    Else
                        ' A segment like "Items(key)" reads property Items, then indexes its value
                        ' late-bound with the text "key". A "(" at position 0 falls through to the
                        ' plain property case.
                        If contextValueName.Split(".")(i).IndexOf("(") > 0 Then
                            Dim s(1) As String

                            s = contextValueName.Split(".")(i).Split("(")
                            s(1) = s(1).Replace(")", String.Empty)
                            prefixValue = prefixValue?.GetType()?.InvokeMember(s(0), BindingFlags.GetProperty, Nothing, prefixValue, Nothing)
                            If prefixValue IsNot Nothing Then prefixValue = prefixValue(s(1))
                        Else
                            Try
                                prefixValue = prefixValue?.GetType()?.InvokeMember(contextValueName.Split(".")(i), BindingFlags.GetProperty, Nothing, prefixValue, Nothing)
                            Catch ex As Exception
                                ' A property that can't be read ends the walk with an empty string
                                ' instead of throwing.
                                Return String.Empty
                            End Try
                        End If
                    End If
                Next
                If prefixValue Is Nothing Then Return String.Empty
                Dim strValue As String = prefixValue.ToString()
                ' Any type whose name contains "date" is shortened: a Date at midnight becomes its
                ' short date string, and other values lose a literal "00:00:00".
                If prefixValue.GetType().ToString().ToLower().IndexOf("date") <> -1 Then
                    If TypeOf prefixValue Is Date AndAlso DirectCast(prefixValue, Date).TimeOfDay = TimeSpan.Zero Then
                        strValue = DirectCast(prefixValue, Date).ToShortDateString()
                    Else
                        strValue = Replace(strValue, "00:00:00", String.Empty).Trim()
                    End If
                End If
                Return strValue

            End If
        End If

    End Function

    Public Overrides Function ExecuteFunction(functionText As String) As Object
        ' This provider offers no functions, so callers get Nothing.
        Return Nothing
    End Function

    Public Overrides Function ListContextVariables() As IEnumerable(Of ContextVariable)
        Return Nothing
    End Function
End Class
