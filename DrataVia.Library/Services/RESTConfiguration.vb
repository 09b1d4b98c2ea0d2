' Holds the settings for a REST service call, adding the request method, body and headers to the
' inherited service configuration and defaulting authentication to none.
Option Compare Binary
Option Explicit On
Option Strict On

Imports System.Web.Configuration

Namespace Services

    <Serializable()>
    Public Class RESTConfiguration
        Inherits ServiceConfigurationBase

        Public Property Method As String
        Public Property ContentType As String
        Public Property Content As String

        ' Indicates the format wanted, like "application/JSON" or "application/XML"
        Public Property AcceptedReturnFormat As String
        Public Property Headers As IEnumerable(Of ServiceParameter)

        Sub New()
            MyBase.New()
            ' Runs after the base constructor, so it overrides any authentication type set there.
            AuthenticationType = ServiceAuthenticationType.None
        End Sub

    End Class

End Namespace
