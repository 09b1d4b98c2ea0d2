Imports System
Imports System.Collections
Imports System.Web.UI.WebControls
Imports System.Collections.Generic


''' <summary>
''' Se crea la clase para ordenar el dropdownlist
''' </summary>
Public Class OrdenaDropDownList : Implements IComparer

    Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
        ' Compares with current culture rules, case-sensitive; Nothing sorts before any text.
        Return String.Compare(x, y)

    End Function

End Class
