' Publishes an attachment viewer under the fixed identifier "ZURIFORMS" and passes each URL
' request, with its attachment info and history flag, straight to
' WorkflowAttViewer.GetAttachmentURL; AttachmentProvider reports the same identifier while its
' compatibility setting is left at the default.
Imports System.Web
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Listagem
Imports Lorvavex.Forms.Engine.Workflow.Configuration

Namespace Workflow.Providers
    Public Class AttViewerProvider
        Inherits ModuleAttachmentViewer

#Region " Properties "

#Region " Abstract "

        Public Overrides ReadOnly Property Identifier As String
            Get
                Return "ZURIFORMS"
            End Get
        End Property

        Default Public Overrides ReadOnly Property GetViewerURL(attInfo As Anexo, isHistoryMode As Boolean) As String
            Get
                Return WorkflowAttViewer.GetAttachmentURL(attInfo, isHistoryMode)
            End Get
        End Property

#End Region

#End Region

    End Class
End Namespace
