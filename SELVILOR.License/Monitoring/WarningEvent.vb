' Defines the warning kind of monitoring event. It passes every constructor argument unchanged to
' BaseEvents and reports EventTypes.Warning, which BaseEvents writes into the event's formatted
' details.
Namespace Global.DrataVia.Monitoring

    Public Class WarningEvent

        Inherits BaseEvents

#Region " Public Constructors "

        Public Sub New(ByVal Category As String, ByVal Message As String, ByVal EventCode As EventCodes, ByVal DetailCode As Integer, Optional ByVal EventSource As Object = Nothing)
            MyBase.New(Category, Message, EventCode, DetailCode, EventSource)
        End Sub

#End Region

#Region " Public Properties "

        ''' <summary>
        ''' This fixed value is the only thing that sets this class apart from the other BaseEvents
        ''' subclasses.
        ''' </summary>
        Public Overrides ReadOnly Property EventType() As EventTypes
            Get
                Return EventTypes.Warning
            End Get
        End Property

#End Region

    End Class

End Namespace
