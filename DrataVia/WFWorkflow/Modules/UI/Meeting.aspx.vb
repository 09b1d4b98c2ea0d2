' Edits an activity that sends a meeting invite by email. On the first request, Page_Load passes
' the process, deadline and step ids to the email editor and the date and location pickers, and
' then calls Inicializa. It then localizes the labels, loads the stored data, and locks fields
' when a deadline is set. The stored email's Texto field holds a CONFIG XML with start, end,
' location and body text. Loading splits that XML into the controls, and the OK handler validates
' the input and builds the XML again. Dates are stored as UTC "yyyyMMddTHHmmssZ" strings, and any
' value containing "%" is kept as typed, with no date checks.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services.EmailNotifications
Imports DrataVia.WFWorkflow.Services.UI
Imports Glossary = DrataVia.Globalization.Glossary
Imports DM = DrataVia.WFWorkflow.Modules.Domain
Imports DataObjects = DrataVia.WFWorkflow.Modules.Objects

Namespace WFWorkflow.Modules.UI
Public Class Meeting
    Inherits ComponentEditorFactory
    Public Overrides ReadOnly Property ModuloGuid() As String
        Get
            Return "BAD3B0FA-515E-4217-8945-47D9D0E1A2E6"
        End Get
    End Property
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Setup runs only on the first request, so values the user changes survive postbacks; the
        ' ids are set before EmailInfo.Inicializa runs.
        If (Not IsPostBack) Then
            Me.EmailInfo.ProcessoId = Me.ProcessId()
            Me.EmailInfo.PrazoId = Me.PrazoId()
            Me.EmailInfo.EtapaId = Me.EtapaId()
            Me.ddlStartDate.ProcessId = Me.ProcessId()
            Me.ddlEndDate.ProcessId = Me.ProcessId()
            Me.ddlLocation.ProcessId = Me.ProcessId()
            Me.EmailInfo.Inicializa()
            Me.TrataRegionalization()
            Me.RecuperaItem()
            Me.TrataPrazos()
        End If

        ' The title is set on every request, postbacks included.
        Me.Page.Title = String.Format(Glossary.GetText("edition"), Glossary.GetText("email").ToLower)
    End Sub
    Private Sub TrataRegionalization()
        Me.lblnome.Text = Glossary.GetText("name")
        Me.btnok.Text = Glossary.GetText("ok")
        Me.btncancel.Value = Glossary.GetText("cancel")
        ' Cancel is a client-side button that only runs the CancelEdit script.
        Me.btncancel.Attributes.Add("onclick", "CancelEdit();")
        Me.obrnome.ErrorMessage = Glossary.GetText("required")
        Me.chkconteudo.Text = Me.GetText("allowcontentedit")
        Me.chkdestinatarios.Text = Me.GetText("allowappend")
        Me.lblsender.Text = Me.GetText("sender")
        Me.lblStartDate.Text = Me.GetTextMain("startdate")
        ' The hint joins the glossary date format with " hh:mm"; the end-date picker reuses the
        ' same text.
        Me.ddlStartDate.EmptyMessage = DrataVia.WFWorkflow.Services.MngGlossary.GetText("dateformat") & " hh:mm"
        Me.lblEndDate.Text = Me.GetTextMain("enddate")
        Me.ddlEndDate.EmptyMessage = Me.ddlStartDate.EmptyMessage
        Me.lblLocation.Text = Me.GetText("location")
    End Sub
    ''' <summary>
    ''' Reads from the Services glossary, while GetText below reads from the Domain glossary.
    ''' </summary>
    Private Function GetTextMain(itemKey As String) As String
        Return DrataVia.WFWorkflow.Services.MngGlossary.GetText(itemKey)
    End Function
    Private Function GetText(itemKey As String) As String
        Return DM.MngGlossary.GetText(itemKey)
    End Function
    Private Sub TrataPrazos()
        ' A positive deadline id makes the name read-only and hides both permission checkboxes,
        ' but their Checked values are still saved.
        If (Me.PrazoId > 0) Then
            Me.txtnome.Enabled = False
            Me.chkconteudo.Visible = False
            Me.chkdestinatarios.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing after registering an alert in two cases: the text is not a date, or the date
    ''' is not after now or is earlier than baseDate. A date equal to baseDate passes. A valid value
    ''' becomes UTC; on a UTC-3 server, 14:00 local becomes "…T170000Z".
    ''' </summary>
    Private Function ValidaData(valorData As String, errorMsg As String, invalidMsg As String, Optional baseDate As DateTime? = Nothing) As String
        If (valorData.Contains("%")) Then
            Return valorData
        Else
            If (Not IsDate(valorData)) Then
                Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Alert", String.Format("alert('{0}');", errorMsg), True)
                Return Nothing
            End If
            If (IsDate(valorData)) Then
                Dim startDate As Date = CType(valorData, Date)
                If (startDate <= Now OrElse (baseDate.HasValue AndAlso (baseDate.HasValue AndAlso baseDate.Value > startDate))) Then
                    Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Alert", String.Format("alert('{0}');", invalidMsg), True)
                    Return Nothing
                End If
            End If
            Return CDate(valorData).ToUniversalTime.ToString("yyyyMMddTHHmmssZ")
        End If
    End Function


    ''' <summary>
    ''' Fills the name, sender, permission checkboxes, email editor and meeting pickers from the
    ''' stored activity and email.
    ''' </summary>
    Private Sub RecuperaItem()
        Dim item = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(Me.ItemId)
        ' A missing activity, or one with an id below 1, leads to CancelWindow.
        If (item Is Nothing OrElse item.Id < 1) Then Me.CancelWindow()

        Me.txtnome.text = item.Nome

        Dim infoEmail = DM.Email.GetInfo(Me.ItemId)
        ' With no stored email, the recipient fields are set to empty strings so the editor gets
        ' strings rather than Nothing.
        If (infoEmail Is Nothing) Then
            infoEmail = New DataObjects.Email
            infoEmail.Destinatarios = String.Empty
            infoEmail.DestinatariosCopia = String.Empty
            infoEmail.DestinatariosCopiaOculta = String.Empty
        End If

        Me.txtsender.Text = infoEmail.Sender

        Dim emailData As New WFWorkflow.Objects.Email
        emailData.Destinatarios = infoEmail.Destinatarios
        emailData.DestinatariosCopia = infoEmail.DestinatariosCopia
        emailData.DestinatariosCopiaOculta = infoEmail.DestinatariosCopiaOculta
        emailData.PlainText = infoEmail.PlainText
        emailData.PrazoId = 0
        emailData.Titulo = infoEmail.Titulo

        Me.chkconteudo.Checked = infoEmail.EditarConteudo
        Me.chkdestinatarios.Checked = infoEmail.EditarDestinatarios

        Dim config As XElement = Nothing
        ' An empty Texto gets a skeleton CONFIG, so the four Element lookups below find their
        ' elements and read empty values.
        If (String.IsNullOrWhiteSpace(infoEmail.Texto)) Then
            config = <CONFIG><DTSTART></DTSTART><DTEND></DTEND><TEXT></TEXT><LOCATION></LOCATION></CONFIG>
        Else
            config = XElement.Parse(infoEmail.Texto)
        End If
        Me.EmailInfo.LoadEmail(emailData, config.Element("TEXT").Value)

        ' The stored UTC strings are turned back into local display text before being shown.
        Me.ddlStartDate.SetSelectedValue(GetDateStr(config.Element("DTSTART").Value))
        Me.ddlEndDate.SetSelectedValue(GetDateStr(config.Element("DTEND").Value))
        Me.ddlLocation.SetSelectedValue(config.Element("LOCATION").Value)

    End Sub
    ''' <summary>
    ''' Returns empty text and "%" values unchanged. AssumeUniversal without AdjustToUniversal gives
    ''' local time, so "20300310T170000Z" shows as 14:00 on a UTC-3 server. Text that does not parse
    ''' is returned as is.
    ''' </summary>
    Private Function GetDateStr(dateValue As String) As String
        If (String.IsNullOrWhiteSpace(dateValue)) Then
            Return dateValue
        ElseIf (dateValue.Contains("%")) Then
            Return dateValue
        Else
            Dim ptBR As New CultureInfo("pt-BR")
            Dim dt As DateTime = DateTime.MinValue
            If (DateTime.TryParseExact(dateValue, "yyyyMMddTHHmmssZ", ptBR, DateTimeStyles.AssumeUniversal, dt)) Then
                Return String.Format("{0} {1}", dt.ToShortDateString, dt.ToShortTimeString)
            Else
                Return dateValue
            End If
        End If
    End Function
    Protected Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        ' An empty sender is allowed.
        If (Not String.IsNullOrWhiteSpace(txtsender.Text) AndAlso Not Regex.IsMatch(txtsender.Text, "^[_a-z0-9-]+(\.[_a-z0-9-]+)*@[a-z0-9-]+(\.[a-z0-9-]+)*(\.[a-z]{2,})$", RegexOptions.IgnoreCase)) Then
            ' An invalid sender shows an alert and stops before anything is saved.
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & String.Format(DM.MngGlossary.GetText("invalidemail") & """" & DM.MngGlossary.GetText("sender")) & """');", True)
            Exit Sub
        End If

        ' The activity is read again and its name is saved before the invite fields are checked.
        ' An update failure stops here, so the email record is left unchanged.
        Dim item = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(Me.ItemId)
        If (item Is Nothing OrElse item.Id < 1) Then Me.CancelWindow()

        item.Nome = txtnome.Text

        Try
            DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.Update(item)
        Catch ex As Exception
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & String.Format(Glossary.GetText("errupdatem"), Glossary.GetText("email")) & "');", True)
            Exit Sub
        End Try

        Me.SaveInviteInfo()
    End Sub
    ''' <summary>
    ''' Validates the start, end and location, then creates or updates the email record. On success
    ''' the window closes.
    ''' </summary>
    Private Sub SaveInviteInfo()
        Try
            Dim startDate As String = Me.ValidaData(Me.ddlStartDate.GetSelectedValue, Me.GetText("errstartdate"), Me.GetText("invalidstartdate"))
            ' ValidaData has already shown its alert, so this only stops.
            If (String.IsNullOrWhiteSpace(startDate)) Then Exit Sub

            Dim baseDate? As DateTime = Nothing
            ' The end date is compared with the start only when the start is a real date and not a
            ' "%" value.
            If (Not startDate.Contains("%")) Then baseDate = CType(Me.ddlStartDate.GetSelectedValue, DateTime)
            Dim endDate As String = Me.ValidaData(Me.ddlEndDate.GetSelectedValue, Me.GetText("errenddate"), Me.GetText("invalidenddate"), baseDate)
            If (String.IsNullOrWhiteSpace(endDate)) Then Exit Sub

            Dim location As String = Me.ddlLocation.GetSelectedValue
            If (String.IsNullOrWhiteSpace(location)) Then
                Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Alert", String.Format("alert('{0}');", Me.GetText("locationmissing")), True)
                Exit Sub
            End If

            Dim cria = False
            Dim infoEmail = DrataVia.WFWorkflow.Modules.Domain.Email.GetInfo(Me.ItemId)
            ' A record with an AtividadeId below 1 counts as absent and is created rather than
            ' updated.
            If (infoEmail Is Nothing OrElse infoEmail.AtividadeId < 1) Then
                infoEmail = New DrataVia.WFWorkflow.Modules.Objects.Email
                cria = True
            End If
            Dim emailObj As WFWorkflow.Objects.Email = Me.EmailInfo.GetEmailObject(Me.chkdestinatarios.Checked)
            ' A Nothing result from the editor stops the save without a further alert.
            If (emailObj Is Nothing) Then Exit Sub

            infoEmail.Sender = Me.txtsender.Text
            ' Attachments are always cleared on save.
            infoEmail.Anexos = String.Empty
            infoEmail.AtividadeId = Me.ItemId
            infoEmail.PlainText = emailObj.PlainText
            infoEmail.Destinatarios = emailObj.Destinatarios
            infoEmail.DestinatariosCopia = emailObj.DestinatariosCopia
            infoEmail.DestinatariosCopiaOculta = emailObj.DestinatariosCopiaOculta
            infoEmail.EditarConteudo = Me.chkconteudo.Checked
            infoEmail.EditarDestinatarios = Me.chkdestinatarios.Checked
            infoEmail.Titulo = emailObj.Titulo

            ' LINQ to XML escapes the embedded values. The element order here differs from the
            ' load skeleton, but loading looks elements up by name.
            Dim config = <CONFIG/>
            config.Add(<DTSTART><%= startDate %></DTSTART>)
            config.Add(<DTEND><%= endDate %></DTEND>)
            config.Add(<LOCATION><%= location %></LOCATION>)
            config.Add(<TEXT><%= emailObj.Texto %></TEXT>)
            infoEmail.Texto = config.ToString

            If (Not cria) Then
                DrataVia.WFWorkflow.Modules.Domain.Email.Update(infoEmail)
            ElseIf (DrataVia.WFWorkflow.Modules.Domain.Email.Create(infoEmail) < 1) Then
                Throw New Exception("Error creating email record!")
            End If

            Me.CloseAndRefresh()
        Catch ex As Exception
            ' Any failure is logged as a monitoring event and shown as a generic update error, and
            ' the window stays open.
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Meeting.MontaEmailModule()", ex.ToString, Monitoring.EventCodes.Processo_Diagrama, Nothing)
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & String.Format(Glossary.GetText("errupdatem"), Glossary.GetText("email")) & "');", True)

        End Try
    End Sub
End Class
End Namespace
