' Implements a non-interactive workflow activity that emails a link to the anonymous form page and
' then leaves the step waiting. The engine calls ExecMethod with the current item; it reads the
' activity's e-mail configuration, sets the context for that item, fills placeholders, sends the
' message and may reassign the step to a service user. DeleteItem removes the stored configuration
' when the activity is deleted.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects.Interfaces

Public Class LorvavexAnForm
    Inherits System.Web.UI.UserControl
    Implements IWFLModule
    Implements IWFLBlindExec

#Region "[ CONSTRUCTOR ]"
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region "[ INTERFACE IMPLEMENTATIONS ]"
    ReadOnly Property IsInteractive As Boolean Implements IWFLModule.IsInteractive
        Get
            Return False
        End Get
    End Property

    ReadOnly Property ModuleGuid As String Implements IWFLModule.ModuleGuid
        Get
            Return "51E4341E-A2CC-4FFC-A0EA-8282C1E195B5"
        End Get
    End Property

    Public Event ReturnItem As IWFLModule.ReturnItemEventHandler Implements IWFLModule.ReturnItem

    Public Sub GravaConfig(importIdentifier As String, processoId As Integer, atividadeId As Integer, configuracao As String, updateValue As Boolean) Implements IWFLModule.GravaConfig
        'IMPORT/EXPORT NAO IMPLEMENTADO
    End Sub

    Public Function RecuperaConfig(atividadeId As Integer) As String Implements IWFLModule.RecuperaConfig
        'IMPORT/EXPORT NAO IMPLEMENTADO
        Return String.Empty
    End Function

    Public Function RelatedItems(atividadeId As Integer) As IEnumerable(Of RelatedItemsInfo) Implements IWFLModule.RelatedItems
        'Esta atividade não utiliza itens relacionados
        Return Nothing
    End Function

    Public Function DeleteItem(AtividadeId As Integer) As Boolean Implements IWFLModule.DeleteItem
        ' Only the first configuration found for the activity is deleted; an empty or Nothing list
        ' does nothing, and the result is True either way.
        Dim lstCfg = Lorvavex.Forms.Management.FormWorkflow.List(AtividadeId)
        If lstCfg IsNot Nothing AndAlso lstCfg.Any Then
            Lorvavex.Forms.Management.FormWorkflow.Delete(lstCfg.First())
        End If
        Return True
    End Function

    Public Function BlindExecute(AtividadeId As Integer) As Boolean Implements IWFLBlindExec.BlindExecute
        Return True
    End Function

    Public Sub Initialize(Item As ItemParametro, ParamId As Integer) Implements IWFLModule.Initialize
        'INICIALIZAÇÃO NAO APLICÁVEL AO MODULO
    End Sub

    Public Function ExecMethod(ByRef ExecParams As ExecParametros) As RetornoAtividade Implements IWFLBlindExec.ExecMethod
        Try
            Dim cfg As Lorvavex.Forms.Structs.FormWorkflowAnConfig = Lorvavex.Forms.Engine.Workflow.Configuration.LorvavexAnForm.GetAnFormConfig(DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(ExecParams.ItemInfo.AtividadeId))

            ' Sets the context for this process item first, so the ReplaceContextValues calls
            ' below resolve against it.
            DrataVia.WFWorkflow.Services.Tools.SetContextParams(ExecParams.ItemInfo.ItemProcesso.ProcessoId,
             ExecParams.ItemInfo.ItemProcesso.Item.Id, ExecParams.ItemInfo.EtapaItem.Id, ExecParams.ItemInfo.SubProcessId)

            Dim dest As String = DrataVia.Library.ContextManagement.ContextManager.ReplaceContextValues(cfg.EmailDest)
            Dim MailMsg As New System.Net.Mail.MailMessage()
            ' Recipients are a semicolon-separated list after context replacement; blank entries
            ' such as a trailing ";" are skipped, while a malformed address makes MailMessage
            ' throw and the activity ends in Erro.
            For Each s As String In dest.Split(";"c)
                If Not String.IsNullOrWhiteSpace(s) Then
                    MailMsg.To.Add(s)
                End If
            Next
            MailMsg.IsBodyHtml = True
            MailMsg.Subject = DrataVia.Library.ContextManagement.ContextManager.ReplaceContextValues(cfg.EmailTitle)

            Dim FormLink As String = DrataVia.Library.Settings.BaseAppUrl
            ' A base of "X/" or "X" both yield "X/LorvavexFormContainer.aspx", with no doubled or
            ' missing slash.
            If FormLink.EndsWith("/") Then
                FormLink = String.Format("{0}LorvavexFormContainer.aspx", FormLink)
            Else
                FormLink = String.Format("{0}/LorvavexFormContainer.aspx", FormLink)
            End If

            ' Activity and step item ids go into the query string encrypted by EncNumber, as
            ' ACTIVITYID and STEPITEMID.
            FormLink = String.Format("{0}?ACTIVITYID={1}", FormLink, DrataVia.Library.Encryption.EncNumber(ExecParams.ItemInfo.AtividadeId))
            FormLink = String.Format("{0}&STEPITEMID={1}", FormLink, DrataVia.Library.Encryption.EncNumber(ExecParams.ItemInfo.EtapaItem.Id))

            ' The link placeholder is substituted before context replacement, so the inserted link
            ' also passes through ReplaceContextValues.
            Dim msgBody As String = cfg.EmailContent.Replace("##ANONYMOUSFORMLINK##", FormLink)
            MailMsg.Body = DrataVia.Library.ContextManagement.ContextManager.ReplaceContextValues(msgBody)
            MailMsg.Priority = System.Net.Mail.MailPriority.High

            ' A failed send becomes an exception so the Catch logs it and returns Erro instead of
            ' leaving the step waiting.
            If Not DrataVia.Library.Email.SendEmail(MailMsg) Then
                Throw New Exception("E-mail not sent. SMTP error, check application log.")
            End If

            ' A ServiceUser of 0 leaves the linked user unchanged; ExecParams is ByRef, so the new
            ' UsuVinculado is visible to the caller.
            If cfg.ServiceUser <> 0 AndAlso
               cfg.ServiceUser <> ExecParams.ItemInfo.EtapaItem.UsuVinculado Then
                ExecParams.ItemInfo.EtapaItem.UsuVinculado = cfg.ServiceUser
            End If

            ' Aguardando keeps the step open after the e-mail goes out instead of completing it.
            Return RetornoAtividade.Aguardando
        Catch ex As Exception
            ' Failures anywhere above, including configuration loading and sending, are logged as
            ' a module process error and reported as Erro.
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Exception, "LorvavexAnForm ExecMethod", ex.ToString, DrataVia.Monitoring.EventCodes.ModuleProcessErr, Nothing)
            Return RetornoAtividade.Erro
        End Try
    End Function
#End Region
End Class
