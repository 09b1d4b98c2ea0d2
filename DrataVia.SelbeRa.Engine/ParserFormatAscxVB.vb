' Maps control kind strings to web control types and passes protected names through unchanged;
' neither member keeps state.
Imports System
Imports DrataVia.SelbeRa.Toolbox.Web.UI

Public Class ParserFormatAscxVB
    Implements IParserFormatAscxVB

    Public Function FormatProtectedName(ProtectedName As String, ProtectedType As Type) As String Implements IParserFormatAscxVB.FormatProtectedName
        ' The type argument is ignored, so a given name comes back the same whatever its control
        ' type.
        Return ProtectedName
    End Function

    ''' <summary>
    ''' Control kinds are matched in lower case. Unmatched kinds return Nothing.
    ''' </summary>
    Public Function GetTypeProtectedName(ProtectedType As String) As Type Implements IParserFormatAscxVB.GetTypeProtectedName
        Select Case ProtectedType.ToLower
            Case "textbox", "textarea"
                Return GetType(System.Web.UI.WebControls.TextBox)
            Case "combo"
                Return GetType(DropDownList)
            ' These kinds have empty branches, so they fall through to the final Return Nothing,
            ' as unknown kinds do.
            Case "listbox"
            Case "radio"
            Case "checkbox"
            Case "Tipo"
                Return System.Reflection.AssemblyName.GetAssemblyName(ProtectedType).GetType
        End Select
        Return Nothing
    End Function

End Class
