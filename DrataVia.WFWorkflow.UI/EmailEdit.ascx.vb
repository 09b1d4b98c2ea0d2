' Provides a user control for editing a notification email tied to a PrazoId, holding the
' recipients, subject and either HTML or plain-text body. The PrazoId and ProcessoId values live
' in ViewState so they survive postbacks. Setting PrazoId immediately reloads the form through
' LoadConfig, which rebuilds the recipient lists from the current ProcessoId, so ProcessoId should
' be set first. The edited values go back out through UpdateEmail for an existing record,
' CreateEmail for a new one, or GetEmailObject to hand back an unsaved Email. All three run
' ValidateEmail first. Recipient lists are stored as semicolon-joined strings and split on ";"
' when loaded.
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Objects
Imports System.Linq
Imports System.Web.UI.WebControls
Imports DrataVia.Monitoring
Imports DrataVia.Globalization
Imports DrataVia.ServerControls

Public Class EmailEdit
    Inherits System.Web.UI.UserControl

    Public Property PrazoId() As Integer
        Get
            ' An unset entry reads as 0, which the rest of the control treats as "no record".
            If ViewState("PrazoId") Is Nothing Then
                Return 0
            Else
                Return CInt(ViewState("PrazoId"))
            End If
        End Get
        Set(ByVal value As Integer)
            ViewState.Add("PrazoId", value)
            ' Assigning PrazoId has a side effect: the whole form is reset or reloaded
            ' immediately.
            LoadConfig()
        End Set
    End Property

    Public Property ProcessoId() As Integer
        Get
            If ViewState("ProcessoId") Is Nothing Then
                Return 0
            Else
                Return CInt(ViewState("ProcessoId"))
            End If
        End Get
        Set(ByVal value As Integer)
            ViewState.Add("ProcessoId", value)
        End Set
    End Property

    Public Property UsePlainText() As Boolean
        Get
            Return Me.chkUsePlainText.Checked
        End Get
        Set(ByVal value As Boolean)
            Me.chkUsePlainText.Checked = value
            Me.txtPlainText.Visible = value
            ' This reads back the checkbox set just above, so it equals Not value; the plain-text
            ' box and the HTML editor are never both visible.
            Me.HTMLContent.Visible = Not UsePlainText
        End Set
    End Property

    Public Property EtapaId() As Integer
        Get
            Return HTMLContent.EtapaId
        End Get
        Set(value As Integer)
            HTMLContent.EtapaId = value
        End Set
    End Property

    ''' <summary>
    ''' Call this after ProcessoId is set, because both the HTML editor and the recipient lists read
    ''' it.
    ''' </summary>
    Public Sub Inicializa()
        Me.HTMLContent.ProcessoId = ProcessoId
        TrataRegionalization()
        LoadCombos()
    End Sub

    Private Sub TrataRegionalization()
        Me.lbldestinatarios.Text = MngGlossary.GetText("mailto")
        Me.lblDestinatariosCopy.Text = MngGlossary.GetText("mailtocc")
        Me.lblDestinatariosHiddenCopy.Text = MngGlossary.GetText("mailtobcc")
        Me.lbltitulo.Text = MngGlossary.GetText("mailtitle")
        Me.lbltexto.Text = MngGlossary.GetText("mailtext")
        Me.chkUsePlainText.Text = MngGlossary.GetText("plaintext")
    End Sub

    ''' <summary>
    ''' Builds the recipient choices: three process-wide agent entries, then three entries per step
    ''' of the process, skipping the initial step. Each step entry's value is an agent constant
    ''' followed by the step id and "%%". Every call replaces the ListItems of all three selectors,
    ''' so any addresses added earlier are dropped until LoadEmail appends them again.
    ''' </summary>
    Private Sub LoadCombos()
        Dim lst As New List(Of ListItem)
        lst.Add(New ListItem(MngGlossary.GetText("itemcreator"), Constantes.AgentesProcesso.GeradorItem))
        lst.Add(New ListItem(MngGlossary.GetText("processmanager"), Constantes.AgentesProcesso.GestorProcesso))
        lst.Add(New ListItem(MngGlossary.GetText("itemobservers"), Constantes.AgentesProcesso.ObservadoresdoItem))
        Dim processoInfo As Objects.Processo = Services.Processo.GetInfo(ProcessoId)

        For Each etapa As EtapaProcesso In Services.Processo.Configuration.Etapa.List(ProcessoId)
            ' The initial step gets no step-manager, executor or assigned entries.
            If etapa.Id <> processoInfo.EtaInicial Then
                lst.Add(New ListItem(String.Format(MngGlossary.GetText("stepmanager"), etapa.Nome), Constantes.AgentesProcesso.GestorEtapa & etapa.Id & "%%"))
                lst.Add(New ListItem(String.Format(MngGlossary.GetText("stepexecutor"), etapa.Nome), Constantes.AgentesProcesso.ExecutordaEtapa & etapa.Id & "%%"))
                lst.Add(New ListItem(String.Format(MngGlossary.GetText("stepassigned"), etapa.Nome), Constantes.AgentesProcesso.ResponsaveisEtapa & etapa.Id & "%%"))
            End If
        Next
        selDestinatarios.ListItems = lst
        selDestCopy.ListItems = lst
        selHidCopy.ListItems = lst
    End Sub

    Private Sub LoadConfig()
        ' With no PrazoId, the form is cleared to an empty new email. Otherwise the stored email
        ' is loaded, but only if the service returns one whose own PrazoId is nonzero; in any
        ' other case the current field values stay as they are.
        If PrazoId = 0 Then
            txtemail.Text = String.Empty
            LoadCombos()
            txttitulo.Text = String.Empty
            HTMLContent.Content = String.Empty
            txtPlainText.Text = String.Empty
        Else
            Dim mailOut As Email = Services.Tools.GetEmailInfo(PrazoId)
            If Not mailOut Is Nothing AndAlso mailOut.PrazoId <> 0 Then
                LoadEmail(mailOut)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads a stored email into the form. The body goes to the plain-text box or the HTML editor
    ''' according to the email's PlainText flag. Stored recipients that are not among the generated
    ''' choices are appended first, so that selecting them by value can succeed.
    ''' </summary>
    Public Sub LoadEmail(Email As Email)
        LoadCombos()
        txttitulo.Text = String.Empty
        With Email
            UsePlainText = .PlainText
            If UsePlainText Then
                txtPlainText.Text = .Texto
            Else
                HTMLContent.Content = .Texto
            End If
            txttitulo.Text = .Titulo
            AppendItemsToList(selDestinatarios, .Destinatarios)
            selDestinatarios.SelectedValues = .Destinatarios.Split(";")
            AppendItemsToList(selDestCopy, .DestinatariosCopia)
            selDestCopy.SelectedValues = .DestinatariosCopia.Split(";")
            AppendItemsToList(selHidCopy, .DestinatariosCopiaOculta)
            selHidCopy.SelectedValues = .DestinatariosCopiaOculta.Split(";")
        End With

    End Sub

    Public Sub AppendItemsToList(list As SelectList, sellist As String)
        If Not String.IsNullOrWhiteSpace(sellist) Then
            Dim lst As String() = sellist.Split(";")
            Dim options As IEnumerable(Of String) = list.ListItems.Where(Function(s) Not String.IsNullOrWhiteSpace(s.Value)).Select(Function(s) s.Value.ToLower())

            For Each item As String In lst
                If Not options.Contains(item.ToLower()) Then
                    list.AddItem(item, item)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Works the same as the other overload, but the body comes from texto instead of the email's
    ''' Texto. This overload also clears the HTML editor before loading.
    ''' </summary>
    Public Sub LoadEmail(Email As Email, texto As String)
        LoadCombos()
        txttitulo.Text = String.Empty
        HTMLContent.Content = String.Empty
        With Email
            UsePlainText = .PlainText
            If UsePlainText Then
                txtPlainText.Text = texto
            Else
                HTMLContent.Content = texto
            End If
            txttitulo.Text = .Titulo
            AppendItemsToList(selDestinatarios, .Destinatarios)
            selDestinatarios.SelectedValues = .Destinatarios.Split(";")
            AppendItemsToList(selDestCopy, .DestinatariosCopia)
            selDestCopy.SelectedValues = .DestinatariosCopia.Split(";")
            AppendItemsToList(selHidCopy, .DestinatariosCopiaOculta)
            selHidCopy.SelectedValues = .DestinatariosCopiaOculta.Split(";")
        End With

    End Sub


    ''' <summary>
    ''' The checks run in a fixed order: subject, then the body of the active editor, then, unless
    ''' IgnoreDestination is set, at least one selected "to" recipient. The first failure registers
    ''' a browser alert and returns False, so only one message is shown per call. Copy and
    ''' hidden-copy lists are never required.
    ''' </summary>
    Public Function ValidateEmail(Optional IgnoreDestination As Boolean = False) As Boolean
        If txttitulo.Text.Trim() = String.Empty Then
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & String.Format(MngGlossary.GetText("errmissing"), Glossary.GetText("title", Nothing).ToLower()) & "');", True)
            Return False
        ElseIf (UsePlainText AndAlso String.IsNullOrWhiteSpace(txtPlainText.Text)) OrElse (Not UsePlainText AndAlso String.IsNullOrWhiteSpace(HTMLContent.Content)) Then
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & String.Format(MngGlossary.GetText("errmissing"), MngGlossary.GetText("mailcontent").ToLower()) & "');", True)
            Return False
        End If
        If Not IgnoreDestination Then
            Dim sel As IEnumerable(Of String) = selDestinatarios.SelectedValues
            If sel Is Nothing OrElse sel.Count = 0 Then
                Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & MngGlossary.GetText("errmissingtolist") & "');", True)
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Overwrites an existing stored email with the form contents. Each failure (invalid form,
    ''' PrazoId 0, no stored record, exception from the update) only raises a warning event and
    ''' returns, so callers get no failure signal.
    ''' </summary>
    Public Sub UpdateEmail(Optional IgnoreDestination As Boolean = False)
        If Not ValidateEmail(IgnoreDestination) Then
            Monitoring.Events.Raise(EventTypes.Warning, "WFWorkflow - Email Update", "Update cannot be done because the information on screen is not validated!", EventCodes.NotFoundAfterFound, Nothing)
            Exit Sub
        End If
        If PrazoId = 0 Then
            Monitoring.Events.Raise(EventTypes.Warning, "WFWorkflow - Email Update", "Update cannot be done because the due id is not informed!", EventCodes.NotFoundAfterFound, Nothing)
            Exit Sub
        End If
        ' criar um objeto Email a partir dos itens existentes no controle
        Dim mailOut As Email = Services.Tools.GetEmailInfo(PrazoId)
        If mailOut Is Nothing Then
            Monitoring.Events.Raise(EventTypes.Warning, "WFWorkflow - Email Update", "Update cannot be done because the due id was not found!", EventCodes.NotFoundAfterFound, Nothing)
            Exit Sub
        End If
        With mailOut
            .PlainText = UsePlainText
            .Destinatarios = GetSelectedItems(selDestinatarios)
            .DestinatariosCopia = GetSelectedItems(selDestCopy)
            .DestinatariosCopiaOculta = GetSelectedItems(selHidCopy)
            .PrazoId = PrazoId
            If UsePlainText Then
                .Texto = txtPlainText.Text
            Else
                .Texto = GetEmailHtml()
            End If
            .Titulo = txttitulo.Text
        End With
        Try
            Services.Tools.UpdateEmailInfo(mailOut)
        Catch ex As Exception
            Monitoring.Events.Raise(EventTypes.Warning, "WFWorkflow - Email Update", "Error on database update!", EventCodes.NotFoundAfterFound, Nothing)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when validation fails. Otherwise it returns a new Email with PrazoId 0,
    ''' which the caller must set before saving.
    ''' </summary>
    Public Function GetEmailObject(Optional IgnoreDestination As Boolean = False) As Email
        If Not ValidateEmail(IgnoreDestination) Then
            Return Nothing
        End If
        Dim mailOut As New Email
        With mailOut
            .PlainText = UsePlainText
            .Destinatarios = GetSelectedItems(selDestinatarios)
            .DestinatariosCopia = GetSelectedItems(selDestCopy)
            .DestinatariosCopiaOculta = GetSelectedItems(selHidCopy)
            .PrazoId = 0
            If UsePlainText Then
                .Texto = txtPlainText.Text
            Else
                .Texto = GetEmailHtml()
            End If
            .Titulo = txttitulo.Text
        End With
        Return mailOut
    End Function

    ''' <summary>
    ''' The destination is always required here, because GetEmailObject is called with its default.
    ''' A result below 1 from CreateEmailInfo counts as failure and is only logged.
    ''' </summary>
    Public Sub CreateEmail(ByVal PrazoId As Integer)
        If PrazoId = 0 Then
            Monitoring.Events.Raise(EventTypes.Warning, "WFWorkflow - Email GetEmailObject", "Creation cannot be done because the due id is not informed!", EventCodes.NotFoundAfterFound, Nothing)
            Exit Sub
        End If
        Dim mailOut As Email = GetEmailObject()
        If mailOut Is Nothing Then
            Exit Sub
        End If
        mailOut.PrazoId = PrazoId
        If Services.Tools.CreateEmailInfo(mailOut) < 1 Then
            Monitoring.Events.Raise(EventTypes.Warning, "WFWorkflow - Email Create", "Error on database creation method!", EventCodes.NotFoundAfterFound, Nothing)
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Produces the semicolon-joined form that LoadEmail and AppendItemsToList split back apart. No
    ''' selection gives an empty string.
    ''' </summary>
    Private Function GetSelectedItems(selList As SelectList) As String
        If selList.SelectedValues Is Nothing OrElse selList.SelectedValues.Count = 0 Then
            Return String.Empty
        Else
            Return String.Join(";", selList.SelectedValues)
        End If
    End Function

    Private Sub chkUsePlainText_CheckedChanged(sender As Object, e As EventArgs) Handles chkUsePlainText.CheckedChanged
        UsePlainText = Me.chkUsePlainText.Checked
    End Sub

    ''' <summary>
    ''' Moves every style block to the front of the body and joins the remaining HTML after a line
    ''' break. The end index adds 8, the length of "&lt;/style&gt;". For example,
    ''' "&lt;p&gt;a&lt;/p&gt;&lt;style&gt;x{}&lt;/style&gt;&lt;p&gt;b&lt;/p&gt;" has firstPos 8 and
    ''' secondPos 18, so it takes 18 characters and yields "&lt;style&gt;x{}&lt;/style&gt;", then a
    ''' CrLf, then "&lt;p&gt;a&lt;/p&gt;&lt;p&gt;b&lt;/p&gt;".
    ''' </summary>
    Private Function GetEmailHtml() As String
        Dim content As String = HTMLContent.Content
        Dim firstPos As Integer = content.IndexOf("<style", StringComparison.InvariantCultureIgnoreCase)
        Dim secondPos As Integer = 0
        Dim mailHTML As String = String.Empty

        While (firstPos > -1)
            ' This search starts at the beginning of the working copy. Each earlier block has
            ' already been removed, so it finds the close tag of the block at firstPos.
            secondPos = content.IndexOf("</style", StringComparison.InvariantCultureIgnoreCase)
            mailHTML += content.Substring(firstPos, secondPos + 8 - firstPos)
            ' This works on a local copy, so HTMLContent.Content keeps its style blocks.
            content = content.Remove(firstPos, secondPos + 8 - firstPos)
            firstPos = content.IndexOf("<style", StringComparison.InvariantCultureIgnoreCase)
        End While

        ' The CrLf separator is skipped when the editor's Text already begins with one.
        If Not HTMLContent.Text.StartsWith(vbCrLf) Then
            mailHTML += vbCrLf
        End If
        mailHTML += content
        Return mailHTML
    End Function

    ''' <summary>
    ''' The inline style on a copy or hidden-copy section is removed only when that list has a
    ''' selection. Otherwise the style attribute from the markup stays in place.
    ''' </summary>
    Private Sub EmailEdit_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        If CheckHasItems(Me.selDestCopy) Then
            tblSendCopy.Attributes.Remove("style")
        End If
        If CheckHasItems(Me.selHidCopy) Then
            tblSendHiddenCopy.Attributes.Remove("style")
        End If
    End Sub
    Private Function CheckHasItems(selList As SelectList) As Boolean
        If selList.SelectedValues Is Nothing OrElse selList.SelectedValues.Count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' A String argument selects the private address check, not the form validation overload. A
    ''' typed address is added already selected in the "to" list.
    ''' </summary>
    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        If ValidateEmail(txtemail.Text) Then
            selDestinatarios.AddSelectedItem(txtemail.Text, txtemail.Text)
        End If
    End Sub

    Private Sub btnAddCopy_Click(sender As Object, e As EventArgs) Handles btnAddCopy.Click
        If ValidateEmail(Me.txtEmailCopy.Text) Then
            selDestCopy.AddSelectedItem(Me.txtEmailCopy.Text, Me.txtEmailCopy.Text)
        End If
    End Sub

    Private Sub btnAddHidden_Click(sender As Object, e As EventArgs) Handles btnAddHidden.Click
        If ValidateEmail(Me.txtEmailHiddenCopy.Text) Then
            selHidCopy.AddSelectedItem(Me.txtEmailHiddenCopy.Text, Me.txtEmailHiddenCopy.Text)
        End If
    End Sub

    Private Function ValidateEmail(emailText As String) As Boolean
        Dim retorno As Boolean
        If (emailText.IndexOf("@") >= 2 AndAlso emailText.LastIndexOf(".") > emailText.IndexOf("@") + 1) OrElse (emailText.StartsWith("%%") AndAlso emailText.EndsWith("%%")) Then
            retorno = True
        Else
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", String.Format("alert('{0}');", "O e-mail informado não é válido!"), True)
            retorno = False
        End If
        Return retorno


    End Function

End Class
