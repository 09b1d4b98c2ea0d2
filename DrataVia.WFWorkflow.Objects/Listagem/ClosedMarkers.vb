Imports DrataVia.WFWorkflow.Objects.Interfaces

Namespace Listagem

    <Serializable()> _
    <DrataVia.DataMapper.DMPAttributes.DMPTableClass("WFWorkflow", "LorvavexMarkersListClosed")> _
    Public Class ClosedMarkers

        Inherits BaseMarkers

        Public Sub New()
            MyBase.New()
        End Sub

        '// Esse codigo pode ir para um dll sobre o WFWorkflow, para ser reaproveitado
        Protected Overrides Function GetNewItem() As IWMarker
            ' Returns a ClosedMarkers so that items created through the base class keep this type
            ' and its closed-markers table mapping.
            Return New ClosedMarkers
        End Function

    End Class

End Namespace
