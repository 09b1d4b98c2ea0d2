' Holds serializable settings for a SOAP call, adding method, XML, user-agent and WSDL text
' properties to the shared service configuration base.
Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization
Imports DrataVia.Library.Core


Namespace Services

    <Serializable()>
    Public Class SOAPConfiguration
        Inherits ServiceConfigurationBase


        ''' <summary>
        ''' Starts with no authentication and ReturnAsXML off; the string properties stay Nothing
        ''' until set.
        ''' </summary>
        Public Sub New()
            Me.AuthenticationType = ServiceAuthenticationType.None
            Me.ReturnAsXML = False

        End Sub


        Property MethodName As String

        Property XMLLevel As String

        Property UserAgent As String

        Property ReturnAsXML As Boolean


        Property WSDLContent As String

    End Class

End Namespace
