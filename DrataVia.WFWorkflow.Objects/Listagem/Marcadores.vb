' Declares four marker list types that differ only in the table their DMPTableClass attribute
' names and, for the two Count variants, an overridden MarkerCount. Each type hands out a fresh
' instance of itself through GetNewItem. GroupedMarkers is a separate serializable holder for one
' named, valued group with a sort key.
Imports System.ComponentModel.Composition
Imports Newtonsoft.Json
Imports DrataVia.DataMapper.DMPAttributes

Namespace Listagem
<Serializable>
<DMPTableClass("WFWorkflow", "LorvavexMarkersList_F")>
Public Class FinishedMarkers
    Inherits BaseMarkers

    Sub New()

    End Sub

    ''' <summary>
    ''' Returns a new object of this same type, so the item keeps the same table mapping as its
    ''' creator.
    ''' </summary>
    Protected Overrides Function GetNewItem() As Interfaces.IWMarker
        Return New FinishedMarkers
    End Function


End Class

<Serializable>
<DMPTableClass("WFWorkflow", "LorvavexMarkersList_FC")>
Public Class FinishedMarkersCount
    Inherits BaseMarkers
    Implements Interfaces.IWMarker

    Sub New()

    End Sub

    ''' <summary>
    ''' Redeclared as an auto-property with its own backing field; only the Count variants do this.
    ''' </summary>
    Public Overrides Property MarkerCount As Integer

    Protected Overrides Function GetNewItem() As Interfaces.IWMarker
        Return New FinishedMarkersCount
    End Function


End Class

<Serializable>
<DMPTableClass("WFWorkflow", "LorvavexMarkersList_FL")>
Public Class FinishedMarkersLast
    Inherits BaseMarkers

    Sub New()

    End Sub

    Protected Overrides Function GetNewItem() As Interfaces.IWMarker
        Return New FinishedMarkersLast
    End Function


End Class

<Serializable>
<DMPTableClass("WFWorkflow", "LorvavexMarkersList_FLC")>
Public Class FinishedMarkersLastCount
    Inherits BaseMarkers
    Implements Interfaces.IWMarker

    Sub New()

    End Sub

    Public Overrides Property MarkerCount As Integer

    Protected Overrides Function GetNewItem() As Interfaces.IWMarker
        Return New FinishedMarkersLastCount
    End Function

End Class

<Serializable>
Public Class GroupedMarkers

    Public GroupItemName As String
    Public GroupItemValue As Double
    Public GroupItemTitle As String
    Public GroupItemToolTip As String
    Public GroupSortValue As Object
    Public CacheCreationDate As DateTimeOffset
    Public GroupItemFormat As String

    Public Sub New(name As String, value As Double, sortValue As Object)
        GroupItemName = name
        GroupItemValue = value
        ' Title and tooltip start as empty strings rather than Nothing. CacheCreationDate records
        ' the local time and offset at construction.
        GroupItemTitle = String.Empty
        GroupItemToolTip = String.Empty
        GroupSortValue = sortValue
        CacheCreationDate = DateTimeOffset.Now
    End Sub

End Class


End Namespace
