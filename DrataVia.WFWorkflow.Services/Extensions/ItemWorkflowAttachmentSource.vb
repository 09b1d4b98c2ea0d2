' Lets plug-ins add external attachments to an item workflow's attachment list.
' ListExternalAttachments discovers every ItemWorkflowAttachmentSource subclass through MEF, calls
' List on each with the same arguments, and merges the results into one list. ExternalAttachment
' is the entry type those providers return. It derives from Anexo, defaults to the file attachment
' type, keeps Geracao in step with Inclusao, and fills a blank Tipo with a glossary text chosen by
' TipoAnexo.
Imports System.ComponentModel.Composition
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Listagem
Imports DrataVia.WFWorkflow.Services.Listagens

Namespace Extensions

    ''' <summary>
    ''' Item workflow attachment source.
    ''' Inherit and implement this abstract class to deliver external attachment to any item workflow.
    ''' </summary>
    <InheritedExport()>
    Public MustInherit Class ItemWorkflowAttachmentSource

        ''' <summary>
        ''' Implementations may return Nothing or an empty sequence; ListExternalAttachments skips
        ''' both.
        ''' </summary>
        Public MustOverride Function List(itemWorkflowId As Integer, finalizado As Boolean, userId As Integer, processoId As Integer, ativos As Boolean) As IEnumerable(Of ExternalAttachment)

        ''' <summary>
        ''' Internal method to list external providers' attachments.
        ''' </summary>
        Friend Shared Function ListExternalAttachments(itemWorkflowId As Integer, finalizado As Boolean, userId As Integer, processoId As Integer, ativos As Boolean) As IEnumerable(Of ExternalAttachment)
            Dim SourceProviders As IEnumerable(Of ItemWorkflowAttachmentSource) = DrataVia.Library.MEFHelper.List(Of ItemWorkflowAttachmentSource)(True)
            ' When no providers are found this returns Nothing, not an empty list, so callers must
            ' check for Nothing. When providers exist but none yields attachments, an empty list
            ' is returned.
            If (SourceProviders IsNot Nothing AndAlso SourceProviders.Any()) Then
                Dim externalList As New List(Of ExternalAttachment)
                For Each provider As ItemWorkflowAttachmentSource In SourceProviders
                    ' Each provider is isolated: its exception is raised as a monitoring error
                    ' event and the loop continues, so one failing source cannot hide the other
                    ' sources' attachments.
                    Try
                        Dim externals As IEnumerable(Of ExternalAttachment) = provider.List(itemWorkflowId, finalizado, userId, processoId, ativos)
                        If (externals IsNot Nothing AndAlso externals.Any()) Then
                            externalList.AddRange(externals)
                        End If
                    Catch ex As Exception
                        Monitoring.Events.Raise(Monitoring.EventTypes.Error, "ListExternalAttachments", String.Format("Ocorreu um erro tentando listar anexos externos: {0}", ex.ToString()), Monitoring.EventCodes.WFWorkflow, Nothing)
                    End Try
                Next
                Return externalList
            Else
                Return Nothing
            End If
        End Function

    End Class

    <Serializable()>
    Public Class ExternalAttachment
        Inherits DrataVia.WFWorkflow.Objects.Listagem.Anexo

        ''' <summary>
        ''' Override the default Inclusao to Format the Geracao value
        ''' </summary>
        Public Overrides Property Inclusao As Date
            Set(value As Date)
                MyBase.Inclusao = value
                ' Geracao is rebuilt on every assignment. For example, an Inclusao at 14:30 on
                ' some day gives the short date, a space, then the short time, both formatted by
                ' the current culture.
                Geracao = String.Concat(Inclusao.ToShortDateString(), " ", Inclusao.ToShortTimeString())
            End Set
            Get
                Return MyBase.Inclusao
            End Get
        End Property

        Public Sub New()
            ' Every constructor chains here, so external attachments are file-type unless
            ' TipoAnexo is changed later.
            TipoAnexo = Constantes.TipoAnexo.Arquivo
        End Sub

        ''' <summary>
        ''' Creates a new external attachment object.
        ''' </summary>
        ''' <param name="description">The attachment description.</param>
        ''' <param name="author">The author.</param>
        ''' <param name="url">The Url</param>
        Public Sub New(description As String, author As String, url As String)
            Me.New()
            Descricao = description
            Gerador = author
            FileName = url
        End Sub

        ''' <summary>
        ''' Creates a new external attachment object.
        ''' </summary>
        ''' <param name="description">The attachment description.</param>
        ''' <param name="author">The author.</param>
        ''' <param name="url">The Url</param>
        ''' <param name="inclusion">The creation date.</param>
        Public Sub New(description As String, author As String, url As String, inclusion As Date)
            Me.New(description, author, url)
            ' Assigned through the overridden property so that Geracao is filled too; the
            ' three-argument constructor leaves both unset.
            Me.Inclusao = inclusion
        End Sub

        Private Function GetTypeName(current As String, t As Constantes.TipoAnexo) As String
            Dim value As String = current
            ' A non-blank Tipo is returned unchanged; only a blank value gets a glossary default.
            If String.IsNullOrWhiteSpace(current) Then
                Select Case t
                    Case Constantes.TipoAnexo.Arquivo
                        ' The zfiles text is formatted with an empty argument and then trimmed, so
                        ' the inserted empty value leaves no stray spaces.
                        value = String.Format(MngGlossary.GetText("zfiles"), String.Empty).Trim()
                    Case Constantes.TipoAnexo.Comentario
                        value = MngGlossary.GetText("comment")
                    Case Constantes.TipoAnexo.DadosEtapa
                        value = MngGlossary.GetText("wfdata")
                    Case Constantes.TipoAnexo.Formulario
                        value = MngGlossary.GetText("zforms")
                    Case Else
                        value = String.Format(MngGlossary.GetText("zfiles"), String.Empty).Trim()
                End Select
            End If
            Return value
        End Function

        Public Overrides Property Tipo As String
            Get
                ' Computed on each read, so changing TipoAnexo later also changes the default name
                ' returned for a blank Tipo.
                Return GetTypeName(MyBase.Tipo, TipoAnexo)
            End Get
            Set(value As String)
                MyBase.Tipo = value
            End Set
        End Property

    End Class

End Namespace
