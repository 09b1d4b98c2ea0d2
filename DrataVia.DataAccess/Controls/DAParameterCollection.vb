' Keeps a command's parameters in insertion order in an ArrayList and finds them by name with a
' culture-sensitive comparison that ignores case, kana type and width. The string indexer,
' Contains and RemoveAt all go through IndexOf, a linear scan that returns the first match or -1.
' Every Add overload funnels into Add(DAParameter), which rejects a parameter whose name is
' Nothing. Duplicates are not checked, so a repeated name is stored twice and only the first copy
' is reachable by name.
Imports System.Data
Imports System.Globalization
Imports System.Runtime.CompilerServices

Namespace Controls
    <Serializable()>
    Public Class DAParameterCollection
        Implements IEnumerable(Of DAParameter)

        Private parameters As New ArrayList

        Default Public Property Item(ByVal parameterName As String) As DAParameter
            Get
                ' An unknown name makes IndexOf return -1, which ArrayList rejects with
                ' ArgumentOutOfRangeException; the setter below fails the same way.
                Return CType(parameters(IndexOf(parameterName)), DAParameter)
            End Get
            Set(ByVal value As DAParameter)
                parameters(IndexOf(parameterName)) = value
            End Set
        End Property

        Default Public Property Item(ByVal index As Integer) As DAParameter
            Get
                Return CType(parameters(index), DAParameter)
            End Get
            Set(ByVal value As DAParameter)
                parameters(index) = value
            End Set
        End Property

        ''' <summary>Does the collection contain this parameter</summary>
        Public Function Contains(ByVal parameterName As String) As Boolean
            Return -1 <> IndexOf(parameterName)
        End Function

        ''' <summary>Index of parameter</summary>
        Public Function IndexOf(ByVal parameterName As String) As Integer
            Dim index = 0

            For Each item As DAParameter In parameters
                ' Example: with "@Id" at 0 and "@Name" at 1, IndexOf("@NAME") matches
                ' case-insensitively and returns 1.
                If _cultureAwareCompare(CType(parameters(index), DAParameter).ParameterName, parameterName) = 0 Then
                    Return index
                End If
                index += 1
            Next
            Return -1
        End Function

        ''' <summary>Remove Parameter At Index</summary>
        Public Sub RemoveAt(ByVal parameterName As String)
            ' Only the first matching parameter is removed; an unknown name gives -1, and
            ' ArrayList.RemoveAt throws ArgumentOutOfRangeException.
            parameters.RemoveAt(IndexOf(parameterName))
        End Sub

        ''' <summary>Add A Parameter</summary>
        Public Function Add(ByVal value As Object) As Integer
            ' CType throws InvalidCastException for anything that is not a DAParameter, so only
            ' parameters reach the typed overload.
            Return Add(CType(value, DAParameter))
        End Function

        ''' <summary>Add A Parameter</summary>
        Public Function Add(ByVal value As DAParameter) As Integer
            ' Only a name of Nothing is refused; any other name is accepted. The returned value is
            ' the new item's index from ArrayList.Add.
            If Not value.ParameterName Is Nothing Then
                Return parameters.Add(value)
            Else
                Throw New ArgumentException("Parameter must be named")
            End If
        End Function

        ''' <summary>Add A Parameter With Value</summary>
        Public Function Add(ByVal parameterName As String, ByVal value As Object) As Integer
            Return Add(New DAParameter(parameterName, value))
        End Function

        ''' <summary>Add A Parameter With DbType</summary>
        Public Function Add(ByVal parameterName As String, ByVal dbType As DATypes) As Integer
            Return Add(New DAParameter(parameterName, dbType))
        End Function

        ''' <summary>Add Parameter With DbType and Size</summary>
        Public Function Add(ByVal parameterName As String, ByVal dbType As DATypes, ByVal size As Integer) As Integer
            Return Add(New DAParameter(parameterName, dbType, size))
        End Function

        ''' <summary>Add Parameter With DbType and Size</summary>
        Public Function Add(ByVal parameterName As String, ByVal dbType As DATypes, ByVal size As Integer, ByVal sourceColumn As String) As Integer
            Return Add(New DAParameter(parameterName, dbType, size, sourceColumn))
        End Function

        Private Function _cultureAwareCompare(ByVal strA As String, ByVal strB As String) As Integer
            ' Example: "@ID" and "@id" compare equal, as do full-width and half-width forms.
            ' Results follow the thread's current culture, so a lookup can differ between
            ' cultures.
            Return Globalization.CultureInfo.CurrentCulture.CompareInfo.Compare(strA, strB, CompareOptions.IgnoreCase Or CompareOptions.IgnoreKanaType Or CompareOptions.IgnoreWidth)
        End Function

        ''' <summary>Clear Collection</summary>
        Public Sub Clear()
            parameters.Clear()
        End Sub

        ''' <summary>Count of Parameters</summary>
        Public ReadOnly Property Count() As Integer
            Get
                Return parameters.Count
            End Get
        End Property

        ''' <summary>Enumerator</summary>
        Public Function GetEnumerator() As IEnumerator(Of DAParameter) Implements IEnumerable(Of DAParameter).GetEnumerator
            ' Cast wraps the list lazily; changing the collection while enumerating makes the
            ' underlying ArrayList enumerator throw InvalidOperationException.
            Return parameters.Cast(Of DAParameter).GetEnumerator
        End Function

        ''' <summary>Enumerator</summary>
        Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return parameters.GetEnumerator
        End Function
    End Class
End Namespace
