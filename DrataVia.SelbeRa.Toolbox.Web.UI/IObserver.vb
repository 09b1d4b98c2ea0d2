Option Strict On
Option Explicit On

Imports System.Web.UI

''' <summary>
''' Inheriting INamingContainer gives an implementing control its own ID namespace for child
''' controls. Refresh comes from ILinkable.
''' </summary>
Public Interface IObserver
    Inherits INamingContainer, ILinkable

    Property Enabled As Boolean
    Property DataSourceProperty As String
    Property IsLinkableRefresh As Boolean

    Overloads Sub Update(ByVal Value As Object)
    Overloads Sub Update(ByVal Value As Object, ByVal isValueFromDB As Boolean)

    Function GetControlValue() As Object

End Interface
