' Declares the unfiltered counterparts of the Active types: eight list types mapped to
' LorvavexMarkersList views whose suffixes are spelled as words (Count, Steps, Last, Min) instead
' of letters. As with the Active set, each type overrides GetNewItem to yield its own type. Each
' overrides ItemSteps and MarkerCount only where its name holds Count or Steps. The one break from
' that naming rule is AllMarkers itself, which maps the bare view yet overrides both properties.
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.WFWorkflow.Objects.Interfaces

Namespace Listagem

    <Serializable>
    <DMPTableClass("WFWorkflow", "LorvavexMarkersList")>
    Public Class AllMarkers
        Inherits BaseMarkers
        Implements IWMarker

#Region "Constructor"


#End Region

        ''' <summary>
        ''' Both properties are overridden here even though the view name has no Count or Steps
        ''' suffix, so this full-view type carries the same properties as AllMarkersLastCountSteps.
        ''' </summary>
        Public Overrides Property ItemSteps As String
        Public Overrides Property MarkerCount As Integer

#Region "Overriden Abstract Methods"

        Protected Overrides Function GetNewItem() As IWMarker
            Return New AllMarkers()
        End Function

#End Region
    End Class

    ''' <summary>
    ''' Overrides neither ItemSteps nor MarkerCount, so both come unchanged from BaseMarkers, the
    ''' same as AllMarkersLast.
    ''' </summary>
    <Serializable>
    <DMPTableClass("WFWorkflow", "LorvavexMarkersListMin")>
    Public Class AllMarkersMinimal
        Inherits BaseMarkers


#Region "Constructor"


#End Region

#Region "Overriden Abstract Methods"

        ''' <summary>
        ''' Each GetNewItem in this file must name its own class; returning a sibling type would
        ''' bind new objects to that sibling's view instead.
        ''' </summary>
        Protected Overrides Function GetNewItem() As IWMarker
            Return New AllMarkersMinimal()
        End Function

#End Region

    End Class

    <Serializable>
    <DMPTableClass("WFWorkflow", "LorvavexMarkersListCount")>
    Public Class AllMarkersCount
        Inherits BaseMarkers
        Implements IWMarker

#Region "Constructor"


#End Region

        Public Overrides Property MarkerCount As Integer

#Region "Overriden Abstract Methods"

        Protected Overrides Function GetNewItem() As IWMarker
            Return New AllMarkersCount()
        End Function

#End Region

    End Class

    <Serializable>
    <DMPTableClass("WFWorkflow", "LorvavexMarkersListSteps")>
    Public Class AllMarkersSteps
        Inherits BaseMarkers
        Implements IWMarker


#Region "Constructor"


#End Region

        Public Overrides Property ItemSteps As String

#Region "Overriden Abstract Methods"

        Protected Overrides Function GetNewItem() As IWMarker
            Return New AllMarkersSteps()
        End Function

#End Region

    End Class

    <Serializable>
    <DMPTableClass("WFWorkflow", "LorvavexMarkersListLast")>
    Public Class AllMarkersLast
        Inherits BaseMarkers

#Region "Constructor"


#End Region

#Region "Overriden Abstract Methods"

        Protected Overrides Function GetNewItem() As IWMarker
            Return New AllMarkersLast()
        End Function

#End Region

    End Class

    <Serializable>
    <DMPTableClass("WFWorkflow", "LorvavexMarkersListLastCount")>
    Public Class AllMarkersLastCount
        Inherits BaseMarkers
        Implements IWMarker


#Region "Constructor"


#End Region

        ''' <summary>
        ''' This auto-property override holds 0 until the mapper or a caller assigns it.
        ''' </summary>
        Public Overrides Property MarkerCount As Integer

#Region "Overriden Abstract Methods"

        Protected Overrides Function GetNewItem() As IWMarker
            Return New AllMarkersLastCount()
        End Function

#End Region
    End Class

    <Serializable>
    <DMPTableClass("WFWorkflow", "LorvavexMarkersListLastSteps")>
    Public Class AllMarkersLastSteps
        Inherits BaseMarkers
        Implements IWMarker


#Region "Constructor"


#End Region

        Public Overrides Property ItemSteps As String

#Region "Overriden Abstract Methods"

        Protected Overrides Function GetNewItem() As IWMarker
            Return New AllMarkersLastSteps()
        End Function

#End Region

    End Class

    <Serializable>
    <DMPTableClass("WFWorkflow", "LorvavexMarkersListLastCountSteps")>
    Public Class AllMarkersLastCountSteps
        Inherits BaseMarkers
        Implements IWMarker


#Region "Constructor"


#End Region

        Public Overrides Property ItemSteps As String
        Public Overrides Property MarkerCount As Integer

#Region "Overriden Abstract Methods"

        Protected Overrides Function GetNewItem() As IWMarker
            Return New AllMarkersLastCountSteps()
        End Function

#End Region

    End Class

End Namespace
