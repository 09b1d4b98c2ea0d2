' Declares eight list types that each bind, through DMPTableClass, to one variant of the
' LorvavexMarkersList view in the WFWorkflow schema, and inherit their shared columns and
' behaviour from BaseMarkers. Each type overrides GetNewItem to produce an instance of itself.
' Each adds only the ItemSteps or MarkerCount overrides that its view supplies. In every suffix
' here, C appears exactly when MarkerCount is overridden and S exactly when ItemSteps is, so ALCS
' carries both properties and AL carries neither.
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.WFWorkflow.Objects.Interfaces

Namespace Listagem

    ''' <summary>
    ''' This maps to the LorvavexMarkersList_A view. The other Active classes differ only in their
    ''' view suffix and in which of ItemSteps and MarkerCount they override.
    ''' </summary>
    <Serializable>
    <DMPTableClass("WFWorkflow", "LorvavexMarkersList_A")>
    Public Class ActiveMarkers
        Inherits BaseMarkers

#Region "Constructor"


#End Region

#Region "Overriden Abstract Methods"

        ''' <summary>
        ''' Returns a blank object of this same class rather than the base type, so the new instance
        ''' keeps the ActiveMarkers view mapping. Each sibling repeats this with its own type, and a
        ''' copied class that kept the wrong type here would hand out objects bound to another view.
        ''' </summary>
        Protected Overrides Function GetNewItem() As IWMarker
            Return New ActiveMarkers()
        End Function

#End Region

    End Class

    <Serializable>
    <DMPTableClass("WFWorkflow", "LorvavexMarkersList_AC")>
    Public Class ActiveMarkersCount
        Inherits BaseMarkers
        Implements IWMarker

#Region "Constructor"


#End Region

        ''' <summary>
        ''' Overridden as an auto-property, which gives this type its own backing storage; it holds
        ''' 0 until a value is set.
        ''' </summary>
        Public Overrides Property MarkerCount As Integer

#Region "Overriden Abstract Methods"

        Protected Overrides Function GetNewItem() As IWMarker
            Return New ActiveMarkersCount()
        End Function

#End Region

    End Class

    <Serializable>
    <DMPTableClass("WFWorkflow", "LorvavexMarkersList_AS")>
    Public Class ActiveMarkersSteps
        Inherits BaseMarkers
        Implements IWMarker


#Region "Constructor"


#End Region

        ''' <summary>
        ''' Overridden only in the variants whose suffix contains S; it stays Nothing until a value
        ''' is assigned.
        ''' </summary>
        Public Overrides Property ItemSteps As String

#Region "Overriden Abstract Methods"

        Protected Overrides Function GetNewItem() As IWMarker
            Return New ActiveMarkersSteps()
        End Function

#End Region

    End Class

    <Serializable>
    <DMPTableClass("WFWorkflow", "LorvavexMarkersList_ASC")>
    Public Class ActiveMarkersStepsCount
        Inherits BaseMarkers
        Implements IWMarker


#Region "Constructor"


#End Region

        Public Overrides Property ItemSteps As String
        Public Overrides Property MarkerCount As Integer

#Region "Overriden Abstract Methods"

        Protected Overrides Function GetNewItem() As IWMarker
            Return New ActiveMarkersStepsCount()
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Like ActiveMarkers, this L variant overrides neither ItemSteps nor MarkerCount, so both stay
    ''' as BaseMarkers defines them.
    ''' </summary>
    <Serializable>
    <DMPTableClass("WFWorkflow", "LorvavexMarkersList_AL")>
    Public Class ActiveMarkersLast
        Inherits BaseMarkers


#Region "Constructor"


#End Region

#Region "Overriden Abstract Methods"

        Protected Overrides Function GetNewItem() As IWMarker
            Return New ActiveMarkersLast()
        End Function

#End Region

    End Class

    <Serializable>
    <DMPTableClass("WFWorkflow", "LorvavexMarkersList_ALS")>
    Public Class ActiveMarkersLastSteps
        Inherits BaseMarkers
        Implements IWMarker


#Region "Constructor"


#End Region

        Public Overrides Property ItemSteps As String

#Region "Overriden Abstract Methods"

        Protected Overrides Function GetNewItem() As IWMarker
            Return New ActiveMarkersLastSteps()
        End Function

#End Region

    End Class

    <Serializable>
    <DMPTableClass("WFWorkflow", "LorvavexMarkersList_ALC")>
    Public Class ActiveMarkersLastCount
        Inherits BaseMarkers
        Implements IWMarker


#Region "Constructor"


#End Region

        Public Overrides Property MarkerCount As Integer

#Region "Overriden Abstract Methods"

        Protected Overrides Function GetNewItem() As IWMarker
            Return New ActiveMarkersLastCount()
        End Function

#End Region

    End Class

    <Serializable>
    <DMPTableClass("WFWorkflow", "LorvavexMarkersList_ALCS")>
    Public Class ActiveMarkersLastCountSteps
        Inherits BaseMarkers
        Implements IWMarker


#Region "Constructor"


#End Region

        Public Overrides Property ItemSteps As String
        Public Overrides Property MarkerCount As Integer

#Region "Overriden Abstract Methods"

        Protected Overrides Function GetNewItem() As IWMarker
            Return New ActiveMarkersLastCountSteps()
        End Function

#End Region

    End Class

End Namespace
