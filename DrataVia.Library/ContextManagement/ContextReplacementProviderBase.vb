' Defines the contract that every context provider implements, and the variable descriptor that
' providers list. InheritedExport makes each concrete subclass a MEF export of the base type, so
' ContextProviders imports it without further attributes. Enabled decides whether a provider is
' kept, and Priority decides its place in the order.
Namespace ContextManagement
    <Serializable(), System.ComponentModel.Composition.InheritedExport()>
    Public MustInherit Class ContextReplacementProviderBase
        ''' <summary>
        ''' These delimiter strings are public for users of providers; nothing in these classes
        ''' reads them.
        ''' </summary>
        Public Const ContextDelimeter As String = "%%"
        Public Const ContextFunctionStartDelimeter As String = "%#"
        Public Const ContextFunctionEndDelimeter As String = "#%"


        Public MustOverride ReadOnly Property Identifier As String
        Public MustOverride ReadOnly Property Enabled As Boolean
        Public MustOverride ReadOnly Property Priority As Integer

        Public MustOverride Function GetContextValue(contextValueName As String) As Object
        Public MustOverride Function ExecuteFunction(functionText As String) As Object
        Public MustOverride Function ListContextVariables() As IEnumerable(Of ContextVariable)
    End Class

    ''' <summary>
    ''' Two variables whose Path differs only in letter case are equal and hash alike, whatever
    ''' their other properties, so a set or Distinct keeps only one of them.
    ''' </summary>
    Public Class ContextVariable

        Public Property Category As String
        Public Property Name As String
        Public Property Path As String
        Public Property Icon As String
        Public Property IsBase64Icon As Boolean
        Public Property Description As String
        Public Property ContextIdentifier As String

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other = TryCast(obj, ContextVariable)
            If other IsNot Nothing Then
                ' Equality depends only on Path, compared case-insensitively. A Nothing Path on
                ' either object is treated as an empty string.
                Return String.Equals(If(other.Path, String.Empty), If(Path, String.Empty), StringComparison.OrdinalIgnoreCase)
            End If
            Return False
        End Function

        Public Overloads Overrides Function GetHashCode() As Integer
            Return StringComparer.OrdinalIgnoreCase.GetHashCode(If(Path, String.Empty))
        End Function
    End Class
End Namespace
