' Provides the form action that emails a filled form, with its selected content attached as an
' HTML file. The action's settings are an EmailActionConfig, serialized to JSON, encoded as UTF-8
' and then Base64. GetConfiguration builds that string from the editor controls, Initialize reads
' it back into them, and Execute decodes it when the action runs. Execute exports the latest
' published version of the form to an HTML file, resolves context values in the recipients,
' subject and body, and sends the message.
Imports Lorvavex.Forms.FormsModules
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Providers
Imports Lorvavex.Forms.Structs
Imports System.Text
Imports System.Linq
Imports Newtonsoft.Json
Imports System.Web.UI

Public Class SendEmail
    Inherits ActionProvider
    Implements IActionExecutionModule

#Region " Control Properties "
    ''' <summary>
    ''' Initialize matches this value against each action's ModuleIdentifier to find its saved
    ''' settings.
    ''' </summary>
    Public Overrides ReadOnly Property Identifier As String
        Get
            Return "SENDEMAIL"
        End Get
    End Property
    Public Overrides ReadOnly Property Title As String
        Get
            Return MngGlossary.GetText("sendemail")
        End Get
    End Property
    Public Overrides ReadOnly Property Enabled As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property SupportsMultipleInstance As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property ConfigControl As String
        Get
            Return "sendemail.ascx"
        End Get
    End Property
#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Initialize Control
    ''' </summary>
    ''' <param name="formCfg">ModuleConfig</param>
    Public Overrides Sub Initialize(formCfg As ContentModuleConfig)
        ' The hidden fields carry the alias and DIV selection across postbacks so that
        ' GetConfiguration can write them back into the settings.
        hidAlias.Value = formCfg.FormAlias
        hidDIVs.Value = formCfg.SelectedDIVs
        If formCfg.Actions IsNot Nothing Then
            ' Only the first action with this identifier is loaded, even though multiple instances
            ' are allowed.
            Dim cfg = formCfg.Actions.Where(Function(c) c.ModuleIdentifier.Equals(Me.Identifier)).FirstOrDefault
            If cfg IsNot Nothing Then
                ' Reverses GetConfiguration: Base64 to bytes, then UTF-8 to a JSON string, then to
                ' the config object.
                Dim modCfg As EmailActionConfig = JsonConvert.DeserializeObject(Of EmailActionConfig)(System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(cfg.Configuration)))
                txtMailDest.Text = modCfg.Destination
                txtMailTitle.Text = modCfg.Title
                mailText.Content = modCfg.Message
            End If
        End If
        'Regionalization
        TrataRegionalization()
    End Sub

    Private Sub TrataRegionalization()
        lblMailDest.Text = MngGlossary.GetText("maildest")
        lblMailTitle.Text = MngGlossary.GetText("emailtitle")
        lblMailText.Text = MngGlossary.GetText("message")
    End Sub

    ''' <summary>
    ''' getConfiguration
    ''' </summary>
    ''' <returns>string</returns>
    Public Overrides Function GetConfiguration() As String
        ' With no destination, no configuration string is produced at all.
        If (String.IsNullOrWhiteSpace(txtMailDest.Text)) Then Return String.Empty
        Dim cfg As EmailActionConfig = New EmailActionConfig With {.FormAlias = hidAlias.Value, .SelectedDIVs = hidDIVs.Value, .Destination = txtMailDest.Text, .Title = txtMailTitle.Text, .Message = mailText.Content}
        Dim confString As String = JsonConvert.SerializeObject(cfg)
        ' The value is returned by assigning it to the function name.
        GetConfiguration = Convert.ToBase64String(Encoding.GetEncoding("UTF-8").GetBytes(confString))
    End Function

    Public Sub Execute(formData As IFormsDataObject, isPartial As Boolean, configuration As String, currentPage As Page, identifier As String) Implements IActionExecutionModule.Execute
        Dim modCfg As EmailActionConfig = JsonConvert.DeserializeObject(Of EmailActionConfig)(System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(configuration)))

        Dim form As Objects.PublishedForm = PublishedForm.GetLastPublished(modCfg.FormAlias)

        'génération du fichier HTML
        Dim savePath As String = System.IO.Path.Combine(Ferramentas.Extensions.PhysicalPath(form), "FORMACTION\")
        ' The folder must exist before the export writes the file into it.
        DrataVia.Library.Folders.Create(savePath, Nothing)
        ' For example, alias "survey", version 3 and record 42 give "survey_3_42.html".
        savePath = System.IO.Path.Combine(savePath, $"{ form.Apelido}_{form.Version}_{ formData.Id}.html")
        Engine.Configuration.FormContentExport.ExportFormContenttoHTML(form.Apelido, form.Version, formData.Id, modCfg.SelectedDIVs, savePath)

        ' Context values are replaced before splitting, so one placeholder can expand into several
        ' semicolon-separated addresses.
        Dim msgDest As String = DrataVia.Library.ContextManagement.ContextManager.ReplaceContextValues(modCfg.Destination)
        Using myMail As New System.Net.Mail.MailMessage()
        'Carregando os destinatários do e-mail
        For Each dest As String In msgDest.Split(";"c)
            If Not String.IsNullOrWhiteSpace(dest) Then myMail.To.Add(dest)
        Next
        'Attach the file to the email.
        myMail.Attachments.Add(New System.Net.Mail.Attachment(savePath))
        'Montando o texto do e-mail
        myMail.IsBodyHtml = True
        ' With no title, the subject falls back to the "frmfilled" glossary text, with the form
        ' alias filling its first format slot.
        If String.IsNullOrWhiteSpace(modCfg.Title) Then
            myMail.Subject = String.Format(MngGlossary.GetText("frmfilled"), form.Apelido)
        Else
            myMail.Subject = DrataVia.Library.ContextManagement.ContextManager.ReplaceContextValues(modCfg.Title)
        End If
        If String.IsNullOrWhiteSpace(modCfg.Message) Then
            myMail.Body = String.Format(MngGlossary.GetText("frmfilled"), form.Apelido)
        Else
            myMail.Body = DrataVia.Library.ContextManagement.ContextManager.ReplaceContextValues(modCfg.Message)
        End If
        myMail.Priority = Net.Mail.MailPriority.High

        ' A failed send becomes an exception. The Using block still disposes the message, which
        ' releases the attachment.
        If Not DrataVia.Library.Email.SendEmail(myMail) Then Throw New Exception($"E-mail not send. SMTP error, check application log.")
        End Using

    End Sub

#End Region

End Class
