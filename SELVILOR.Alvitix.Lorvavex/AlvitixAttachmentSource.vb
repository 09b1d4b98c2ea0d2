' Builds the list of data attachments for a workflow item, limited to attachments that come from
' the process activities returned by MobileFormsActivities. List first gets those activity ids. It
' then loads the item's attachments and keeps the data-type ones from those activities. Each kept
' attachment becomes an ExternalAttachment that links to a viewer page, passing an encoded
' attachment id and an open or closed state. SubProcessName supplies the subprocess label for each
' mapped attachment.
Imports System.Collections.Generic
Imports System.Linq
Imports DrataVia.WFWorkflow.Services.Extensions
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports SELVILOR.Alvitix.Lorvavex.Management
Imports DrataVia.WFWorkflow.Services.Processo
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Listagem
Imports System.Web
Imports DrataVia.WFWorkflow.Services
Imports ItemProcesso = DrataVia.WFWorkflow.Services.ItemProcesso
Imports DrataVia.Library

Friend Class AlvitixAttachmentSource
    Inherits ItemWorkflowAttachmentSource

    ''' <summary>
    ''' Returns Nothing, not an empty sequence, when the process has no matching activities, so
    ''' callers must check for Nothing. The returned query is lazy: filtering, user-name lookups and
    ''' subprocess lookups run only when the caller enumerates it, once for each kept attachment.
    ''' </summary>
    Public Overrides Function List(itemWorkflowId As Integer, finalizado As Boolean, userId As Integer, processoId As Integer, ativos As Boolean) As IEnumerable(Of ExternalAttachment)

		' get all activities of the selected process that are type mobilibase
		Dim mobileFormIds As IEnumerable(Of Integer) = MobileFormsActivities(processoId)

		If mobileFormIds IsNot Nothing AndAlso mobileFormIds.Any Then
			Dim allAttachments As IEnumerable(Of IWAnexo) = DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.List(itemWorkflowId, -1, ativos, True)
			Dim settings = String.Empty
			' STATE in the viewer link follows finalizado: True gives CLOSED and False gives
			' ACTIVE.
			If finalizado Then
				settings = "CLOSED"
			Else
				settings = "ACTIVE"
			End If
			' Keeps an attachment only when it is of the data type and its AtividadeId is among
			' the ids from MobileFormsActivities. For example, with ids {4, 9}, a data attachment
			' from activity 9 is kept and one from activity 5 is dropped.
			Return allAttachments.Where(Function(a) a.TipoAnexo = DrataVia.WFWorkflow.Objects.Constantes.TipoAnexo.Dados AndAlso mobileFormIds.Contains(a.AtividadeId)).Select(Function(a)
																																' The attachment id goes into the URL through
																																' Encryption.EncNumber rather than as the raw
																																' number. Inclusao.Value requires each kept
																																' attachment to have an inclusion date. The type
																																' label comes from this project's Management
																																' glossary.
																																Dim item As New ExternalAttachment(a.Descricao, Tools.GetUserName(a.UserId), String.Format("/WFContent/Modules/WFWorkflow/Modules/AlvitixViewer.aspx?ATT={0}&STATE={1}", Encryption.EncNumber(a.Id), settings), a.Inclusao.Value) With {.Tipo = Management.MngGlossary.GetText("mobileform")}
																																 ' Copies the subprocess, activity, active flag and
																																 ' name of the source attachment onto the result.
																																 CType(item, Anexo).SubProcessId = a.SubProcessId
																																 CType(item, Anexo).SubprocessTitle = SubProcessName(a.SubProcessId)
																																 CType(item, Anexo).AtividadeId = a.AtividadeId
																																 CType(item, Anexo).Ativo = a.Ativo
																																 CType(item, Anexo).Nome = a.Nome
																																 Return item
																															 End Function)
		End If
		Return Nothing
	End Function

    ''' <summary>
    ''' Falls back in order: subprocess Title, then Identifier, then the main-process glossary text.
    ''' An id of zero or below, or an unknown id, gives that glossary text. So id 0 yields the
    ''' main-process label, and an id whose Title is blank but whose Identifier is set yields the
    ''' Identifier.
    ''' </summary>
    Private Function SubProcessName(id As Integer) As String
        ' Uses the workflow services glossary, not this project's Management.MngGlossary.
        Dim name = DrataVia.WFWorkflow.Services.MngGlossary.GetText("mainprocess")
        If (id > 0) Then
            Dim subp = ItemProcesso.SubProcess.GetInfo(id)
            If subp IsNot Nothing Then
                If Not String.IsNullOrWhiteSpace(subp.Title) Then
                    name = subp.Title
                ElseIf Not String.IsNullOrWhiteSpace(subp.Identifier) Then
                    name = subp.Identifier
                End If
            End If
        End If
        Return name
    End Function

	''' <summary>
	''' Returns an empty array rather than Nothing when the listing yields nothing, so the Any check
	''' in List decides on its own.
	''' </summary>
	Private Function MobileFormsActivities(process As Integer) As IEnumerable(Of Integer)
		Dim act = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.List(process, "", "1b34d0fa-d951-425a-97f7-7f1c6652794d", Nothing)
        If act IsNot Nothing AndAlso act.Any Then
			Return act.Select(Function(a) a.Id)
		Else
			Return {}
		End If
	End Function

End Class
