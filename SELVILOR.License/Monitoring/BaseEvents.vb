' Extends ASP.NET's WebAuditEvent with a category string and an abstract event type, and writes
' both into the event's formatted details. Subclasses supply only EventType. A caller builds an
' event and then calls Raise, which hands it to ASP.NET health monitoring. Health monitoring calls
' FormatCustomEventDetails when a provider formats the event.
Imports System.Web.Management
Imports System.Web

Namespace Global.DrataVia.Monitoring

    Public MustInherit Class BaseEvents

        Inherits WebAuditEvent

#Region " Members "

        Private _Category As String

#End Region

#Region " Public Properties "

        Public MustOverride ReadOnly Property EventType() As EventTypes

        Public ReadOnly Property Category() As String
            Get
                Return _Category
            End Get
        End Property


#End Region

#Region " Public Constructors "

        Public Sub New(ByVal Category As String, ByVal Message As String, ByVal EventCode As EventCodes, ByVal DetailCode As Integer, Optional ByVal EventSource As Object = Nothing)
            ' The message, source and codes go to WebAuditEvent unchanged. Only the category is
            ' kept in this class.
            MyBase.New(Message, EventSource, EventCode, DetailCode)
            _Category = Category
        End Sub

#End Region

#Region " Public Methods "

        Public Overloads Function GetRequestInformation() As WebRequestInformation
            Return RequestInformation
        End Function

        Public Overrides Sub Raise()
            WebBaseEvent.Raise(Me)
        End Sub

        Public Overrides Sub FormatCustomEventDetails(ByVal formatter As WebEventFormatter)

            formatter.AppendLine("")
            formatter.AppendLine("<CATEGORY>" & _Category & "</CATEGORY>")
            ' Joining the enum with & writes its numeric value, not its name. The leading vbCrLf
            ' adds an extra line break before the tag.
            formatter.AppendLine(vbCrLf & "<EVENTTYPE>" & EventType & "</EVENTTYPE>")
            formatter.AppendLine("")

        End Sub

#End Region

    End Class

End Namespace
