' Defines the members a location exposes: an integer Id, a Name and an integer TimeZone.
Imports System
<Obsolete("This interface is obsolete. Use DrataVia.Objects instead.")>
Public Interface ILocation
    Property Id() As Integer
    Property Name() As String
    Property TimeZone() As Integer
End Interface
