' Serializable step-access records, open and closed, mapped to the AnalyticsStepAccess and
' AnalyticsStepAccessClosed tables. Both are built on AnalyticsStepAccessBase, which extends
' AnalyticsStepItemsBase with the access id, relationship type and related id columns. Each
' constructor fixes the Closed flag to match its table.
Imports DrataVia.DataMapper.DMPAttributes

Namespace Analytics
    <System.Serializable()>
    <DMPTableClass("WFWorkflow", "AnalyticsStepAccess")>
    Public Class AnalyticsStepAccess
        Inherits AnalyticsStepAccessBase

        Public Sub New()
            MyBase.New()
            ' Assigned after MyBase.New, so this value, not any set during base construction, is
            ' what a new open record holds.
            Closed = False
        End Sub

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim access As AnalyticsStepAccess = TryCast(obj, AnalyticsStepAccess)

            If access Is Nothing Then Return False
            ' Only AccId decides equality, and TryCast means an open and a closed record with the
            ' same AccId never compare equal.
            Return access.AccId = AccId

        End Function
    End Class

    <System.Serializable()>
    <DMPTableClass("WFWorkflow", "AnalyticsStepAccessClosed")>
    Public Class AnalyticsStepAccessClosed
        Inherits AnalyticsStepAccessBase

        Public Sub New()
            MyBase.New()
            Closed = True
        End Sub

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim access As AnalyticsStepAccessClosed = TryCast(obj, AnalyticsStepAccessClosed)

            If access Is Nothing Then Return False
            Return access.AccId = AccId

        End Function
    End Class

    <System.Serializable()>
    Public Class AnalyticsStepAccessBase
        Inherits AnalyticsStepItemsBase

        <DMPProperty("ASA_N_ID")>
        Public Property AccId As Integer
        <DMPProperty("ASA_N_RELTYPE")>
        Public Property Type As RelationshipType
        <DMPProperty("ASA_N_RELATEDID")>
        Public Property RelatedId As Integer



    End Class


End Namespace
