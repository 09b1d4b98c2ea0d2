' Supplies a control provider that reports itself as not enabled and exposes no usable metadata:
' empty strings for its descriptive properties, Nothing for its declarations and tag, and zero for
' its context mode. Its configuration hooks are no-ops, so it carries only a fixed identifier and
' category.
Imports Lorvavex.Forms.Providers
Imports System.Web.UI
Imports System.Collections.Generic
Imports Lorvavex.Forms.Interfaces

Namespace Controls
    Public Class DisabledControl : Inherits ControlProviderBase
        Public Overrides ReadOnly Property Identifier As String
            Get
                ' Returns a constant, so every instance of this provider shares one identity.
                Return "1548359F-1C51-4113-AF63-46A37FA8C28E"
            End Get
        End Property
        Public Overrides ReadOnly Property Titulo() As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property NomeControle() As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property Icone() As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property ImagemControle() As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property Category As String
            Get
                Return "00"
            End Get
        End Property

        ''' <summary>
        ''' Always False, whatever the state of the instance; no field feeds it.
        ''' </summary>
        Public Overrides ReadOnly Property Enabled As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing rather than an empty sequence, so any caller that enumerates the
        ''' declarations must check for null first.
        ''' </summary>
        Public Overrides ReadOnly Property ControlDeclarations As IEnumerable(Of String)
            Get
                Return Nothing
            End Get
        End Property

        Public Overrides ReadOnly Property ControlTag As String
            Get
                Return Nothing
            End Get
        End Property

        Public Overrides ReadOnly Property ContextMode As ControlContextUsage
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Left empty: the control collection passed in is neither read nor changed.
        ''' </summary>
        Public Overrides Sub SetupConfiguration(controlsCollection As Dictionary(Of String, Control))
        End Sub

        Public Overrides Function GetFieldConfig(configuration As IControlConfig) As Object
            ' Hands the configuration straight back, so the result is the very object the caller
            ' supplied, Nothing included.
            Return configuration
        End Function
    End Class
End Namespace
