Option Strict On
Option Explicit On

Imports System.Web.UI

''' <summary>
''' Inheriting INamingContainer gives an implementing control its own ID namespace for child
''' controls.
''' </summary>
Public Interface IObserver
    Inherits INamingContainer

    Property Enabled As Boolean

    Overloads Sub Update(ByVal Value As Object)
    Overloads Sub Update(ByVal Value As Object, ByVal isValueFromDB As Boolean)
    Overloads Sub Refresh(Optional ByVal dependenciesOnly As Boolean = False)

    Function GetControlValue() As Object

End Interface
