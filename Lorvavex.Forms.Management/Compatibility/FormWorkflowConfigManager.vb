' Looks up workflow configuration records by activity, using the "AtividadeId" column, and deletes
' them through DBContext; child control settings are read separately.
Imports DrataVia.DataMapper
Imports Lorvavex.Forms.Compatibility

Namespace Compatibility

    Public Class FormWorkflowConfigManager

        Public Shared Function GetInfo(activityId As Integer) As FormularioWorkflowConfig
            Return DBContext.FindItem(Of FormularioWorkflowConfig)("AtividadeId", activityId.ToString(), Nothing, Nothing, DrataVia.Library.CacheManagement.CacheType.Identity)
        End Function

        Public Shared Sub Del(activityId As Integer)
            ' The record removed is whatever GetInfo's "AtividadeId" lookup returns.
            DBContext.DeleteItem(GetInfo(activityId), Nothing, False)
        End Sub

        Public Shared Function GetFormChildConfig(activityId As Integer) As FormChildControl
            ' Unlike GetInfo, the activity id is passed here as the primary key to GetItem, not
            ' matched against a named column.
            Return DBContext.GetItem(Of FormChildControl)(activityId, Nothing, Nothing, DrataVia.Library.CacheManagement.CacheType.Identity)
        End Function

    End Class

End Namespace
