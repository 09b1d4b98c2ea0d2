' Runs a portal feedback module with two views. In edit mode it lists the subject records stored
' for this content, with edit and delete links. Otherwise it shows a form where a visitor picks a
' subject, enters name, email, message and up to two optional free fields, and the text is mailed
' to that subject's address. Page_Load builds an edit URL once and keeps it in ViewState, then
' calls TrataRegionalization before choosing LoadSubjects or LoadForm. The per-content metadata
' declared in MetadataCollection, and read through GetMetaValue, controls user prefill, the free
' fields and whether a sent message is also stored.
#Region " Namespaces "

#Region " Imports "

Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.Globalization
Imports DrataVia.ValdaRex.Management

#End Region

#End Region

#Region " Portal Base Modules "

#Region " Module Class Definition "
''' <summary>
''' Me.ID serves as the content ID throughout: subject records are listed, duplicated and deleted by
''' it, and it also makes each instance's validation group unique.
''' </summary>
Public Class Feedback
    Inherits BaseModulesFactory

#Region " Constructors "


#End Region

#Region " Constants, Variables and Properties "

#Region " Module Properties "
    ''' <summary>
    ''' Page_Load passes this value to Modules.GetByGuid to find the module's component path, which
    ''' becomes the folder of the edit URL.
    ''' </summary>
    Public Overrides ReadOnly Property ModuleGUID() As String
        Get
            Return "56C0EF18-CE76-4a8d-A17D-88D88C85F7EB"
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleName() As String
        Get
            Return "feedback"
        End Get
    End Property

    Public Overrides ReadOnly Property Interactive() As Boolean
        Get

            Return True

        End Get
    End Property

    ''' <summary>
    ''' Page_Load writes this same page name into the edit URL.
    ''' </summary>
    Public Overrides ReadOnly Property ConfigPage() As String
        Get
            Return "Feedback.aspx"
        End Get
    End Property

    Public Overrides ReadOnly Property EditText() As String
        Get
            Return "insert"
        End Get
    End Property
#End Region

#End Region

#Region " Properties "

    ''' <summary>
    ''' A fresh list is built on each read, giving every setting its type and default. binduser is
    ''' read by TrataRegionalization; showfreeN, freeNtitle and reqfreeN are read by LoadForm and
    ''' btnsend_Click; savedata decides whether btnsend_Click calls SalvarMensagem after a
    ''' successful send.
    ''' </summary>
    Public Overrides ReadOnly Property MetadataCollection() As System.Collections.Generic.List(Of ValdaRex.ValueObjects.Modules.Metadata)
        Get
            Dim _MetadataCollection As New List(Of ValdaRex.ValueObjects.Modules.Metadata)

            'Add Metadata here

            AddMetaData(_MetadataCollection, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.BooleanType, "binduser", False)
            AddMetaData(_MetadataCollection, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.BooleanType, "showfree1", False)
            ' This title is both the label over free field 1 and the text put into the email's
            ' $free1title$ slot.
            AddMetaData(_MetadataCollection, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.StringType, "free1title", "")
            AddMetaData(_MetadataCollection, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.BooleanType, "reqfree1", False)
            AddMetaData(_MetadataCollection, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.BooleanType, "showfree2", False)
            AddMetaData(_MetadataCollection, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.BooleanType, "reqfree2", False)
            AddMetaData(_MetadataCollection, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.BooleanType, "savedata", False)
            AddMetaData(_MetadataCollection, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.StringType, "free2title", "")


            Return _MetadataCollection
        End Get
    End Property
#End Region

#Region " Management Methods "

#Region " Delete Content "
    ''' <summary>
    ''' Delete Module Content
    ''' </summary>
    ''' <param name="ContentId">The ID Of the Content to be deleted.</param>
    ''' <returns>A boolean value indicating if the content was deleted successfully.</returns>
    ''' <remarks>DeleteContent() is used to delete the Custom Content for this module. The method should be implemented in derived Module classes.</remarks>
    Public Overrides Function DeleteContent(ByVal ContentId As Integer) As Boolean
        ' All subject records of the content go at once. The result is True whatever happens, so a
        ' failed delete shows only as an exception from DeleteAll.
        Management.Feedback.DeleteAll(ContentId)
        Return True
    End Function

#End Region

#Region " Duplicate Content "
    ''' <summary>
    ''' Duplicate the Module Content
    ''' </summary>
    ''' <param name="BaseContentId">The Current Content ID.</param>
    ''' <param name="NewContentId">The Duplicated Content ID.</param>
    ''' <returns>A boolean value indicating if the content was duplicated successfully.</returns>
    ''' <remarks>DuplicateContent() is used to copy the Custom Content for this module. The duplicated	 content can be optionally linked the source content.</remarks>
    Public Overrides Function DuplicateContent(ByVal BaseContentId As Integer, ByVal NewContentId As Integer) As Boolean
        Try
            ' Every subject record of the source content is copied onto the new content. Any
            ' exception, including one thrown while listing, turns into False.
            Dim colReturns As List(Of ValueObjects.Feedback) = Management.Feedback.List(BaseContentId)
            Dim objReturn As ValueObjects.Feedback

            For i As Integer = 0 To colReturns.Count - 1
                objReturn = New ValueObjects.Feedback
                ' The clone must come before the two assignments below, or it would copy the
                ' source's Id and ContentId back over them.
                Library.Objects.Clone(objReturn, colReturns(i))
                ' Id is reset to 0 so Create adds a new record instead of targeting the source's.
                objReturn.Id = 0
                objReturn.ContentId = NewContentId
                ' Create returning 0 counts as failure. The loop stops there, and copies made
                ' earlier in the loop stay in place.
                If Management.Feedback.Create(objReturn) = 0 Then
                    Return False
                End If
            Next

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

#Region " Export Content "

    ''' <summary>
    ''' Exports the Module Content Configuration to a XML String.
    ''' </summary>
    ''' <param name="ContentId">The Current Content ID.</param>
    ''' <returns>The module content configuration as an xml string.</returns>
    ''' <remarks>ExportContent() is used to export the Custom Configuration for this module.</remarks>
    Public Overrides Function ExportContent(ByVal ContentId As Integer) As String

        Return ""

    End Function

#End Region

#Region " Import Content "

    ''' <summary>
    ''' Imports the Module Content Configuration from a XML String.
    ''' </summary>
    ''' <param name="ContentId">The Current Content ID.</param>
    ''' <param name="ContentConfig">The xml string to be imported.</param>
    ''' <returns>A boolean value indicating if the content was imported successfully.</returns>
    ''' <remarks>ImportContent() is used to import the Custom Configuration for this module. </remarks>
    Public Overrides Function ImportContent(ByVal ContentId As Integer, ByVal ContentConfig As String) As Boolean


    End Function

#End Region

#Region " Get Dependencies "

    ''' <summary>
    ''' Returns a list of dependencies found in the Html Content.
    ''' </summary>
    ''' <param name="ContentId">The Current Content ID.</param>
    ''' <returns>The ArrayList with the dependencies.</returns>
    ''' <remarks>GetDependencies()	is used to find dependencies of internal content (modules, skins, containers, actions, pagelinks), this is needed when duplicating content, moving and copying pages or making portal templates.</remarks>
    Public Overrides Function GetDependencies(ByVal ContentId As Integer) As System.Collections.ArrayList
        Return Nothing
    End Function

#End Region

#End Region

#Region " Event Handlers "

    ''' <summary>
    ''' This method handles the Load event of the Feedback control.
    ''' </summary>
    ''' <param name="sender" type="System.Object">
    '''     <para>
    '''         The source of the event.
    '''     </para>
    ''' </param>
    ''' <param name="e" type="System.EventArgs">
    '''     <para>
    '''        A EventArgs that contains the event data.
    '''     </para>
    ''' </param>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The setup runs on the first request, when no EditPath is in ViewState yet, or when the
        ' request asks for a refresh. On other postbacks the controls keep their state from
        ' ViewState and none of this runs.
        If ViewState("EditPath") Is Nothing Or Settings.Request.NeedsRefresh Then
            Dim strPath As String = Modules.GetByGuid(ModuleGUID).Component
            ' The component path is cut back to its folder, so "feedback/Feedback.ascx" becomes
            ' "feedback/". A path with no slash, or with its only slash at index 0, is kept whole.
            If strPath.LastIndexOf("/") > 0 Then
                strPath = strPath.Substring(0, strPath.LastIndexOf("/") + 1)
            End If
            ' Joining the modules root, forcing a trailing slash and collapsing doubled slashes
            ' turns "/Modules/" plus "feedback/" into "/Modules/feedback/".
            strPath = Settings.AppSettings.Paths.Modules & strPath
            If Not strPath.EndsWith("/") Then
                strPath &= "/"
            End If
            strPath = strPath.Replace("//", "/")
            ' IDs in the query string are passed through EncNumber. ITEMID is left empty on
            ' purpose: repsubjects_ItemDataBound appends each subject's encrypted Id to finish the
            ' link.
            strPath &= "Feedback.aspx" & "?ID=" & Library.Encryption.EncNumber(Me.ID) _
                    & "&PAGEID=" & Library.Encryption.EncNumber(Settings.Request.CurrentPage.Id) _
                    & "&ACTION=" & Library.Encryption.EncNumber(Settings.Request.Action) _
                    & "&ITEMID="
            ViewState.Add("EditPath", strPath)

            ' Labels, validator groups and user prefill are set before either view loads.
            TrataRegionalization()

            ' The edit view shows the subject list; the visitor view shows the form.
            If Settings.Request.IsEditMode Then
                LoadSubjects()
            Else
                LoadForm()
            End If
        End If
    End Sub

    Private Sub TrataRegionalization()

        ' On a postback while the form is showing, this whole block is skipped. Texts, prefilled
        ' values and validation groups are then kept from ViewState.
        If Not (pnlform.Visible And Page.IsPostBack) Then

            lblsubject.Text = Management.MngGlossary.GetText("subject")
            lblemail.Text = Glossary.GetText("email", Nothing)
            lblname.Text = Glossary.GetText("name", Nothing)
            lblmessage.Text = Management.MngGlossary.GetText("message")

            reqemail.ErrorMessage = Glossary.GetText("required", Nothing)
            reqname.ErrorMessage = Glossary.GetText("required", Nothing)
            reqmessage.Text = Glossary.GetText("required", Nothing)
            reqfree1.Text = Glossary.GetText("required", Nothing)
            reqfree2.Text = Glossary.GetText("required", Nothing)

            vlemail.ErrorMessage = String.Format(Glossary.GetText("errformat", Nothing), Glossary.GetText("email", Nothing))

            btnsend.Text = Management.MngGlossary.GetText("send")


            ' When binduser is on and a user is logged in, name and email come from the account
            ' and are locked. Those values are then the ones mailed and saved.
            If GetMetaValue("binduser") And Not Settings.CurrentUser Is Nothing Then
                txtname.Text = Settings.CurrentUser.FullName
                txtname.Enabled = False
                txtemail.Text = Settings.CurrentUser.Email
                txtemail.Enabled = False
            End If


            ' The group name includes the content ID ("FDB_42" for ID 42). Several feedback
            ' modules on one page therefore validate only their own fields when their send button
            ' is pressed.
            reqemail.ValidationGroup = "FDB_" & Me.ID
            vlemail.ValidationGroup = "FDB_" & Me.ID
            reqname.ValidationGroup = "FDB_" & Me.ID
            reqmessage.ValidationGroup = "FDB_" & Me.ID
            reqfree1.ValidationGroup = "FDB_" & Me.ID
            reqfree2.ValidationGroup = "FDB_" & Me.ID
            btnsend.ValidationGroup = "FDB_" & Me.ID
        End If
    End Sub

    ''' <summary>
    ''' The list is reloaded from the store on every call, so after a delete it shows the current
    ''' records.
    ''' </summary>
    Private Sub LoadSubjects()
        pnlsubjects.Visible = True
        pnlform.Visible = False

        ' The repeater items get their subject text and edit/delete controls in
        ' repsubjects_ItemDataBound.
        repsubjects.DataSource = Management.Feedback.List(Me.ID)
        repsubjects.DataBind()
    End Sub

    Private Sub LoadForm()
        ' On postbacks the dropdown items and panel visibility come from ViewState, so binding
        ' again would lose the visitor's selection.
        If IsPostBack Then Exit Sub

        pnlsubjects.Visible = False
        pnlform.Visible = True
        lstsubject.DataSource = Management.Feedback.List(Me.ID)
        lstsubject.DataTextField = "Subject"
        lstsubject.DataValueField = "Id"
        lstsubject.DataBind()

        ' With no subjects, the whole module is hidden. With more than one, a prompt item goes in
        ' at index 0; its value is its own text, not a subject Id. With exactly one, that subject
        ' is preselected and the dropdown panel is hidden.
        If lstsubject.Items.Count = 0 Then
            Me.Visible = False
            Exit Sub
        ElseIf lstsubject.Items.Count > 1 Then
            lstsubject.Items.Insert(0, New ListItem(Glossary.GetText("msgselect", Nothing)))
            pnlsubject.Visible = True
        Else
            lstsubject.SelectedIndex = 0
            pnlsubject.Visible = False
        End If

        ' Each free field appears only when its show flag is set. Its validator is enabled only
        ' when the matching req flag is also set.
        If GetMetaValue("showfree1") Then
            lblfree1.Text = GetMetaValue("free1title")
            reqfree1.Enabled = GetMetaValue("reqfree1")
            pnlfree1.Visible = True

        Else
            pnlfree1.Visible = False
        End If

        If GetMetaValue("showfree2") Then
            lblfree2.Text = GetMetaValue("free2title")
            reqfree2.Enabled = GetMetaValue("reqfree2")
            Me.pnlfree2.Visible = True

        Else
            pnlfree2.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' This method handles the OnClick event of the Update button.
    ''' </summary>
    ''' <param name="sender" type="System.Object">
    '''     <para>
    '''         The source of the event.
    '''     </para>
    ''' </param>
    ''' <param name="e" type="System.EventArgs">
    '''     <para>
    '''        A EventArgs that contains the event data.
    '''     </para>
    ''' </param>
    Protected Sub btnsend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnsend.Click

        ' With several subjects, index 0 is the prompt, so an index below 1 means no subject is
        ' chosen. The visitor gets an alert before validation runs. With a single subject, index 0
        ' is that subject and passes.
        If lstsubject.Items.Count > 1 And lstsubject.SelectedIndex < 1 Then
            ScriptManager.RegisterStartupScript(Me.pnlforms, Me.pnlforms.GetType, "Error", "alert('" & Management.MngGlossary.GetText("selectsubject") & "');", True)
            Exit Sub
        End If


        If Page.IsValid Then
            Try
                ' SelectedValue is the subject's Id, because LoadForm bound DataValueField to
                ' "Id".
                Dim objConfig As ValueObjects.Feedback = Management.Feedback.GetInfo(lstsubject.SelectedValue)
                Dim objContent As ValdaRex.ValueObjects.Content = ValdaRex.Management.Content.GetInfo(Me.ID)
                Dim objModule As ValdaRex.ValueObjects.PortalModule = ValdaRex.Management.Modules.GetInfo(objContent.ModuleId)

                Dim strTemplatesUrl As String = Settings.AppSettings.Paths.Root & "WFResources/Templates/email/"
                Dim strEmailContent As String = ""

                ' The template is chosen by the first two letters of the current culture, so
                ' "pt-BR" looks for FeedbackTemplate.pt.html. If that file is missing,
                ' FeedbackTemplate.html is used.
                If Library.Files.FileExists(Server.MapPath(strTemplatesUrl & "FeedbackTemplate." & Settings.Request.CurrentCulture.Substring(0, 2) & ".html")) Then
                    strEmailContent = Library.Files.ReadFile(Server.MapPath(strTemplatesUrl & "FeedbackTemplate." & Settings.Request.CurrentCulture.Substring(0, 2) & ".html"), Nothing, Nothing)
                Else
                    strEmailContent = Library.Files.ReadFile(Server.MapPath(strTemplatesUrl & "FeedbackTemplate.html"), Nothing, Nothing)
                End If

                ' Design tokens are filled in first; the $...$ placeholders below are replaced
                ' after that.
                strEmailContent = PortalCore.Render.ReplaceDesign(strEmailContent)


                ' Visitor input is HTML-encoded before it goes into the body. The free-field
                ' titles come from module settings and go in as they are.
                strEmailContent = strEmailContent.Replace("$msgtitle$", String.Format(Management.MngGlossary.GetText("messagesent"), Server.HtmlEncode(txtname.Text), objConfig.Subject))
                strEmailContent = strEmailContent.Replace("$sender$", Server.HtmlEncode(txtname.Text))
                strEmailContent = strEmailContent.Replace("$senderemail$", Server.HtmlEncode(txtemail.Text))
                ' A hidden free field still has its placeholders replaced, with empty strings, so
                ' no $...$ tokens reach the recipient.
                If GetMetaValue("showfree1") Then
                    strEmailContent = strEmailContent.Replace("$free1title$", GetMetaValue("free1title"))
                    strEmailContent = strEmailContent.Replace("$free1value$", Server.HtmlEncode(txtfree1.Text))
                Else
                    strEmailContent = strEmailContent.Replace("$free1title$", "")
                    strEmailContent = strEmailContent.Replace("$free1value$", "")
                End If
                If GetMetaValue("showfree2") Then
                    strEmailContent = strEmailContent.Replace("$free2title$", GetMetaValue("free2title"))
                    strEmailContent = strEmailContent.Replace("$free2value$", Server.HtmlEncode(txtfree2.Text))
                Else
                    strEmailContent = strEmailContent.Replace("$free2title$", "")
                    strEmailContent = strEmailContent.Replace("$free2value$", "")
                End If
                ' The message is encoded first and newlines are turned into <br> afterwards. Doing
                ' it the other way round would escape the tags and lose the line breaks.
                strEmailContent = strEmailContent.Replace("$message$", Server.HtmlEncode(txtmessage.Text).Replace(vbNewLine, "<br>"))
                strEmailContent = Library.Text.HTMLEncodeChars(strEmailContent)

                'with the email from whom we tyed to send a email, that go in reply to
                If Library.Email.SendEmailReply(String.Format(Management.MngGlossary.GetText("messagesent"), txtname.Text, objConfig.Subject), objConfig.Email, strEmailContent, txtemail.Text, txtname.Text, Nothing, Nothing, True, True) Then

                    ' A message is stored only after the email has gone out, and only when
                    ' savedata is on.
                    If GetMetaValue("savedata") Then
                        SalvarMensagem()
                    End If

                    ' The form is cleared for the next message. SelectedIndex 0 puts the dropdown
                    ' back on the prompt, or on the only subject.
                    txtemail.Text = String.Empty
                    txtname.Text = String.Empty
                    txtmessage.Text = String.Empty
                    txtfree1.Text = String.Empty
                    txtfree2.Text = String.Empty
                    lstsubject.SelectedIndex = 0
                    ScriptManager.RegisterStartupScript(Me.pnlforms, Me.pnlforms.GetType, "MsgOK", "alert('" + Management.MngGlossary.GetText("sentconfirm") + "');", True)

                Else
                    ScriptManager.RegisterStartupScript(Me.pnlforms, Me.pnlforms.GetType, "CloseWindow", "alert('" & Management.MngGlossary.GetText("erremail") & "');", True)
                End If

            Catch ex As Exception
                ' Any failure, whether reading the template, looking up records or sending, is
                ' logged as a module error and shown with the same alert as a failed send.
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Feedback.SendEmail", ex.ToString, Monitoring.EventCodes.ModuleError, Nothing)
                ScriptManager.RegisterStartupScript(Me.pnlforms, Me.pnlforms.GetType, "CloseWindow", "alert('" & Management.MngGlossary.GetText("erremail") & "');", True)
            End Try


        End If

    End Sub

    ''' <summary>
    ''' Messages are stored only for a logged-in user, whose login is kept with them. Anonymous
    ''' senders are never stored, even when savedata is on.
    ''' </summary>
    Private Sub SalvarMensagem()
        Dim objUserInfo As Objects.Interfaces.IUserInfo = Settings.CurrentUser

        If Not objUserInfo Is Nothing Then
            Dim objFeedBack As New ValueObjects.FeedBackInfo

            With objFeedBack
                .Name = txtname.Text
                .Email = txtemail.Text
                .Message = txtmessage.Text
                .UserLogin = objUserInfo.Login
                .FreeField1 = txtfree1.Text
                .FreeField2 = txtfree2.Text
                ' DateTime.Today stores the date only, with the time at midnight.
                .DispatchDate = DateTime.Today
            End With

            Management.FeedBackInfo.Create(objFeedBack)
        End If


    End Sub

    ''' <summary>
    ''' The DELETE argument is the subject Id set in ItemDataBound. The list is rebound after every
    ''' command, so deleted rows disappear at once.
    ''' </summary>
    Private Sub repsubjects_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles repsubjects.ItemCommand
        If e.CommandName = "DELETE" Then
            Management.Feedback.Delete(e.CommandArgument)
        End If

        LoadSubjects()
    End Sub

    Private Sub repsubjects_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles repsubjects.ItemDataBound

        ' DataItem is read before the item type is checked. It is only used inside the
        ' Item/AlternatingItem branch, because header and footer rows carry no data item.
        Dim objItem As ValueObjects.Feedback = e.Item.DataItem

        If e.Item.ItemType = ListItemType.Item OrElse e.Item.ItemType = ListItemType.AlternatingItem Then

            ' Edit and delete controls are wired only in edit mode for a user who may edit this
            ' content; everyone else gets them hidden.
            If Settings.Request.IsEditMode And PortalCore.Security.User.IsContentEditor(Me.ID) Then
                Dim LnkEdit As HyperLink = DirectCast(e.Item.FindControl("editlink"), HyperLink)
                If Not LnkEdit Is Nothing Then
                    ' The stored EditPath ends in "ITEMID=", so appending the encrypted Id
                    ' completes the URL opened by ShowNewForm.
                    LnkEdit.NavigateUrl = "javascript:ShowNewForm('" & ViewState("EditPath") & Library.Encryption.EncNumber(objItem.Id) & "');"
                    LnkEdit.ImageUrl = Settings.AppSettings.Paths.Root & "WFResources/Common/Images/Icons/edit.png"
                End If

                Dim btnDel As ImageButton = DirectCast(e.Item.FindControl("btndel"), ImageButton)
                If Not btnDel Is Nothing Then
                    ' The browser asks for confirmation before posting back; cancelling stops the
                    ' DELETE command from reaching repsubjects_ItemCommand.
                    btnDel.Attributes.Add("onclick", "return confirm('" & String.Format(Glossary.GetText("msgsurem", Nothing), Glossary.GetText("item", Nothing).ToLower) & "');")
                    btnDel.CommandName = "DELETE"
                    btnDel.CommandArgument = objItem.Id
                    btnDel.ImageUrl = Settings.AppSettings.Paths.Root & "WFResources/Common/Images/Icons/delete.png"
                End If
            Else
                Dim LnkEdit As HyperLink = DirectCast(e.Item.FindControl("editlink"), HyperLink)
                If Not LnkEdit Is Nothing Then
                    LnkEdit.Visible = False
                End If
                Dim btnDel As ImageButton = DirectCast(e.Item.FindControl("btndel"), ImageButton)
                If Not btnDel Is Nothing Then
                    btnDel.Visible = False
                End If
            End If

            ' The subject text is set for every row, whatever the user's rights.
            Dim lblDescription As Label = DirectCast(e.Item.FindControl("lblsubject"), Label)
            If Not lblDescription Is Nothing Then
                lblDescription.Text = objItem.Subject
            End If

        End If

    End Sub
#End Region

#Region "Web Form Designer Generated Code"

    ''' <summary>
    ''' These fields are bound to the page's server controls by matching ID. Renaming one means
    ''' renaming the control in the markup too.
    ''' </summary>
    Protected WithEvents pnlsubjects As System.Web.UI.WebControls.Panel
    Protected WithEvents repsubjects As System.Web.UI.WebControls.Repeater
    Protected WithEvents pnlforms As System.Web.UI.UpdatePanel
    Protected WithEvents pnlform As System.Web.UI.WebControls.Panel
    Protected WithEvents pnlsubject As DrataVia.ServerControls.ExtendedPanel
    Protected WithEvents lblsubject As System.Web.UI.WebControls.Label
    Protected WithEvents lstsubject As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblname As System.Web.UI.WebControls.Label
    Protected WithEvents txtname As System.Web.UI.WebControls.TextBox
    Protected WithEvents reqname As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents lblemail As System.Web.UI.WebControls.Label
    Protected WithEvents txtemail As System.Web.UI.WebControls.TextBox
    Protected WithEvents reqemail As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents vlemail As System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents pnlfree1 As DrataVia.ServerControls.ExtendedPanel
    Protected WithEvents lblfree1 As System.Web.UI.WebControls.Label
    Protected WithEvents txtfree1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents reqfree1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents pnlfree2 As DrataVia.ServerControls.ExtendedPanel
    Protected WithEvents lblfree2 As System.Web.UI.WebControls.Label
    Protected WithEvents txtfree2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents reqfree2 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents lblmessage As System.Web.UI.WebControls.Label
    Protected WithEvents txtmessage As System.Web.UI.WebControls.TextBox
    Protected WithEvents reqmessage As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents btnsend As System.Web.UI.WebControls.Button

#End Region


End Class

#End Region

#End Region
