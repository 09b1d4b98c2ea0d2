' Builds mail messages and sends them over SMTP. The string-based SendEmail forwards to
' SendEmailReply with no reply-to. SendEmailReply fills recipients through GetMailList, adds an
' optional reply-to, and can turn inline images into attachments before handing the message to
' SendEmail(MailMessage). That method runs UpdateMailTestMode, which may HTML-encode the body and
' redirect all recipients to one test address, and then SendMailSMTP, which builds the client from
' settings and sends. Failures caught in SendEmailReply or SendMailSMTP are logged through
' Monitoring.Events and reported as False rather than thrown.
Imports System.Net.Mail

Public Class Email

    Public Shared Function SendEmail(ByVal Subject As String, ByVal MailTo As String, ByVal Message As String, Optional ByVal MailCc As String = Nothing, Optional ByVal MailBcc As String = Nothing,
                                     Optional ByVal IsHTML As Boolean = True, Optional ByVal AttachImages As Boolean = False) As Boolean
        ' Empty reply-to values mean no Reply-To entry is added, because SendEmailReply skips
        ' blank addresses.
        Return SendEmailReply(Subject, MailTo, Message, System.String.Empty, System.String.Empty, MailCc, MailBcc, IsHTML, AttachImages)
    End Function

    Public Shared Function SendEmailReply(ByVal Subject As String, ByVal MailTo As String, ByVal Message As String, ByVal ReplyToAddr As String, ByVal ReplyToName As String, Optional ByVal MailCc As String = Nothing, Optional ByVal MailBcc As String = Nothing,
                                           Optional ByVal IsHTML As Boolean = True, Optional ByVal AttachImages As Boolean = False) As Boolean
        Try
            Dim myMail As MailMessage = New MailMessage With {.IsBodyHtml = IsHTML, .Subject = Subject, .Body = Message}

            ' A malformed address makes Add throw. The catch below logs it and returns False, so
            ' nothing is sent.
            For Each Recipient In GetMailList(MailTo)
                myMail.To.Add(Recipient)
            Next

            For Each Recipient In GetMailList(MailCc)
                myMail.CC.Add(Recipient)
            Next

            For Each Recipient In GetMailList(MailBcc)
                myMail.Bcc.Add(Recipient)
            Next

            ' A display name is used only when both address and name are non-blank. A name without
            ' an address is ignored.
            If (Not String.IsNullOrWhiteSpace(ReplyToAddr) AndAlso Not String.IsNullOrWhiteSpace(ReplyToName)) Then
                myMail.ReplyToList.Add(New MailAddress(ReplyToAddr.Trim, ReplyToName.Trim))
            ElseIf (Not String.IsNullOrWhiteSpace(ReplyToAddr)) Then
                myMail.ReplyToList.Add(New MailAddress(ReplyToAddr.Trim))
            End If

            ' This must run after Body is set, because it rewrites message.Body in place.
            If AttachImages Then
                Email.AttachImages(myMail)
            End If

            Return SendEmail(myMail)

        Catch ex As Exception
            'Log error.
            Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Errors, "Send Email", ex.ToString(), DrataVia.Monitoring.EventCodes.DefaultFrameworkCategory, Nothing)
            Return False
        End Try

    End Function

    Private Shared Function GetMailList(destinationStr As String) As IEnumerable(Of String)
        Dim resultList = New List(Of String)

        If (String.IsNullOrWhiteSpace(destinationStr)) Then
            Return resultList
        End If

        If (Not destinationStr.Contains(";")) Then
            resultList.Add(destinationStr)
            Return resultList
        End If

        Dim recipients = destinationStr.Split(";"c)

        For Each recipient In recipients
            If (Not String.IsNullOrWhiteSpace(recipient) AndAlso recipient.Contains("@")) Then
                resultList.Add(recipient)
            End If
        Next

        Return resultList
    End Function

    ''' <summary>
    ''' Walks each "&lt;img" tag and rewrites local sources into "cid:" references to attachments,
    ''' leaving sources that start with "cid" or "http" unchanged. Base64 data URIs become in-memory
    ''' attachments. Any other path is mapped to a server file through HttpContext.Current. Content
    ''' ids run ITEM_1, ITEM_2 and so on, in the order attachments are added.
    ''' </summary>
    Private Shared Sub AttachImages(ByRef message As MailMessage)

        Dim body = message.Body
        Dim index = 0
        Dim imageCount = 1
        While (body.ToLower().IndexOf("<img", index) <> -1)
            index = body.ToLower().IndexOf("<img", index)
            ' Adding 5 skips "src=" and the opening quote. For <img src="a.png">, the path runs
            ' from after the quote to the next double quote, giving a.png.
            index = body.ToLower().IndexOf("src=", index) + 5
            Dim filePath = body.Substring(index, body.IndexOf("""", index) - index)
            If (Not filePath.StartsWith("cid", StringComparison.InvariantCultureIgnoreCase) AndAlso Not filePath.StartsWith("http", StringComparison.InvariantCultureIgnoreCase)) Then
                Dim attach As Attachment = Nothing
                If (filePath.StartsWith("data", StringComparison.InvariantCultureIgnoreCase)) Then
                    Dim matchInfo = System.Text.RegularExpressions.Regex.Match(filePath, "data:(?<ct>\s*\w+/\w+\s*);(?<base>\s*\w+\s*),(?<img>\s*[\w\W]*\s*)")
                    If (matchInfo.Success) Then
                        Dim contentType = matchInfo.Groups("ct")?.Value?.Trim
                        Dim codificationBase = matchInfo.Groups("base")?.Value?.Trim
                        Dim imageBase64 = matchInfo.Groups("img")?.Value?.Trim
                        If (Not String.IsNullOrWhiteSpace(contentType) AndAlso Not String.IsNullOrWhiteSpace(codificationBase) AndAlso Not String.IsNullOrWhiteSpace(imageBase64)) Then
                            If (codificationBase.Equals("base64", StringComparison.InvariantCultureIgnoreCase)) Then
                                Dim imageContentType = New System.Net.Mime.ContentType(contentType)
                                ' For example, content type "image/png" with imageCount 2 gives
                                ' the name "IMG_2.png".
                                imageContentType.Name = $"IMG_{imageCount.ToString}.{imageContentType.MediaType.Substring(imageContentType.MediaType.IndexOf("/"c) + 1)}"
                                Dim imageStream As IO.Stream = New IO.MemoryStream(Convert.FromBase64String(imageBase64))
                                attach = New Attachment(imageStream, imageContentType)
                                attach.ContentDisposition.Inline = True
                            End If
                        End If
                    End If
                Else
                    attach = New Attachment(System.Web.HttpContext.Current().Server.MapPath(filePath))
                End If
                ' A data URI that does not match, or is not base64, leaves attach as Nothing, so
                ' its src stays unchanged and the counter does not advance.
                If (attach IsNot Nothing) Then
                    attach.ContentId = "ITEM_" & imageCount
                    message.Attachments.Add(attach)
                    imageCount += 1
                    ' Every occurrence of the same path is replaced. A repeated image therefore
                    ' shares one attachment, and its later tags are skipped because they now start
                    ' with "cid".
                    body = body.Replace(filePath, "cid:" & attach.ContentId)
                End If
            End If
        End While
        message.Body = body
    End Sub

    Public Shared Function SendEmail(ByVal Message As MailMessage) As Boolean
        Return SendMailMessage(Message)
    End Function

    Private Shared Function SendMailMessage(ByVal message As MailMessage) As Boolean
        UpdateMailTestMode(message)
        Return SendMailSMTP(message)
    End Function

    Private Shared Sub UpdateMailTestMode(ByRef message As MailMessage)
        ' Encoding applies only to HTML bodies when the setting is on. It runs before the
        ' test-mode banner is appended, so the banner markup is not encoded.
        If (message.IsBodyHtml AndAlso Settings.GetSetting("WFFramework.Email.EncodeChars", False)) Then
            message.Body = Text.HTMLEncodeChars(message.Body)
        End If

        ' When a test address is set, the original To, CC and Bcc addresses are listed at the end
        ' of the body and the message goes only to the test address. The body is forced to HTML so
        ' the br tags render.
        Dim testMode = Settings.GetSetting("WFFramework.EmailTestMode", String.Empty)

        If (Not System.String.IsNullOrWhiteSpace(testMode)) Then
            Dim stringBuilder As New System.Text.StringBuilder(message.Body)
            stringBuilder.AppendLine("<br />===================================================================================<br />")
            stringBuilder.AppendLine("== TO                                                                            ==<br />")
            For index = 0 To message.To.Count - 1
                stringBuilder.AppendFormat("{0}; ", message.To.Item(index).Address)
            Next
            stringBuilder.AppendLine("<br />")
            ' The original recipients are written out before the collection is cleared. The test
            ' address goes through the same parser, so an invalid setting throws here.
            message.To.Clear()
            message.To.Add(testMode)
            If (message.CC.Count > 0) Then
                stringBuilder.AppendLine("== CC                                                                            ==<br />")
                For index = 0 To message.CC.Count - 1
                    stringBuilder.AppendFormat("{0}; ", message.CC.Item(index).Address)
                Next
                stringBuilder.AppendLine("<br />")
                message.CC.Clear()
            End If
            If (message.Bcc.Count > 0) Then
                stringBuilder.AppendLine("== BCC                                                                           ==<br />")
                For index = 0 To message.Bcc.Count - 1
                    stringBuilder.AppendFormat("{0}; ", message.Bcc.Item(index).Address)
                Next
                stringBuilder.AppendLine("<br />")
                message.Bcc.Clear()
            End If
            stringBuilder.AppendLine("===================================================================================")
            message.IsBodyHtml = True
            message.Body = stringBuilder.ToString
        End If
    End Sub

    ''' <summary>
    ''' Starts with a default SmtpClient, which takes its host and credentials from the
    ''' application's mail configuration. If the encrypted setting yields non-blank host, uid and
    ''' pwd, that client is replaced by one for that host with those credentials. Otherwise the
    ''' default client is used.
    ''' </summary>
    Private Shared Function SendMailSMTP(ByVal message As MailMessage) As Boolean
        Dim SmtpMail As System.Net.Mail.SmtpClient = Nothing
        Try
            SmtpMail = New SmtpClient

            'encrypted format: host:{0};uid:{1};pwd:{2}
            If Not String.IsNullOrWhiteSpace(Settings.GetSetting("Lorvavex.EncriptedMailSetting", "")) Then
                Dim connectionProperties = Encryption.DecConnection(Settings.GetSetting("Lorvavex.EncriptedMailSetting", "")).Split(";"c)

                ' Entries are matched by prefix and the first match wins. A missing entry gives
                ' Nothing, which fails the blank check below.
                Dim mailHost = (From p In connectionProperties
                    Where p.StartsWith("host:")
                    Select p.Substring(5)).FirstOrDefault
                Dim mailuser = (From p In connectionProperties
                    Where p.StartsWith("uid:")
                    Select p.Substring(4)).FirstOrDefault
                Dim mailPwd = (From p In connectionProperties
                    Where p.StartsWith("pwd:")
                    Select p.Substring(4)).FirstOrDefault

                If (Not String.IsNullOrWhiteSpace(mailHost) _
                   AndAlso Not String.IsNullOrWhiteSpace(mailuser) _
                   AndAlso Not String.IsNullOrWhiteSpace(mailPwd)
                   ) Then

                    ' The default client is disposed here because Finally disposes only the client
                    ' that replaces it.
                    SmtpMail.Dispose()
                    SmtpMail = New SmtpClient(mailHost)
                    If mailuser.Contains("\") Then
                        Dim domain = mailuser.Split("\"c)(0)
                        mailuser = mailuser.Split("\"c)(1)
                        SmtpMail.Credentials = New System.Net.NetworkCredential(mailuser, mailPwd, domain)
                    Else
                        SmtpMail.Credentials = New System.Net.NetworkCredential(mailuser, mailPwd)
                    End If
                End If
            End If

            ' SSL is set for whichever client was chosen and defaults to False.
            SmtpMail.EnableSsl = Settings.GetSetting("WFFramework.EmailSSL", False)
            SmtpMail.Send(message)
            Return True
        Catch ex As Exception
            Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Errors, "Send Email", ex.ToString(), DrataVia.Monitoring.EventCodes.DefaultFrameworkCategory, Nothing)
            Return False
        Finally
            ' Runs after both success and failure. Only the client is disposed, not the message.
            If SmtpMail IsNot Nothing Then SmtpMail.Dispose()
        End Try
    End Function
End Class
