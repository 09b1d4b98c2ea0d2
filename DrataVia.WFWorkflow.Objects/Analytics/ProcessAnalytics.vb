' Two persisted analytics records sharing ProcessAnalyticsBase. They differ in the table named by
' DMPTableClass and in the third argument of the Id attribute. Each overrides Id with its own
' backing field and compares equality by it.
Imports System
Imports DrataVia.Objects
Imports DrataVia.DataMapper.DMPAttributes


Namespace Analytics

    <Serializable> _
    <DMPTableClass("WFWorkflow", "ZAANP_ANALYTICS_PROCESS")> _
    Public Class ProcessAnalytics
        Inherits ProcessAnalyticsBase

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Each subclass owns its Id storage rather than sharing one from the base.
        ''' </summary>
        Private _Id As Integer
        <DMPIdProperty("ANP_N_ID", 0, False)> _
        Public Overrides Property Id() As Integer
            Get
                Return _Id
            End Get
            Set(ByVal value As Integer)
                _Id = value
            End Set
        End Property

        ''' <summary>
        ''' TryCast to this exact class, so a ProcessAnalytics and a ProcessAnalyticsClosed with the
        ''' same Id are never equal.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim typedObj As ProcessAnalytics = TryCast(obj, ProcessAnalytics)
            Return typedObj IsNot Nothing AndAlso typedObj.Id = Me.Id
        End Function

    End Class

    <Serializable> _
    <DMPTableClass("WFWorkflow", "ZAANP_ANALYTICS_PROCESS_CLOSED")> _
    Public Class ProcessAnalyticsClosed
        Inherits ProcessAnalyticsBase

        Public Sub New()
        End Sub

        Private _Id As Integer
        <DMPIdProperty("ANP_N_ID", 0, True)> _
        Public Overrides Property Id() As Integer
            Get
                Return _Id
            End Get
            Set(ByVal value As Integer)
                _Id = value
            End Set
        End Property

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim typedObj As ProcessAnalyticsClosed = TryCast(obj, ProcessAnalyticsClosed)
            Return typedObj IsNot Nothing AndAlso typedObj.Id = Me.Id
        End Function

    End Class

End Namespace
