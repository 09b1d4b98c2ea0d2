' Wraps a rich-text editor as a form field that can also act as a message board. It finds its
' enclosing IFormModule and reads the configuration for its ID. On SetupControl it prepares the
' editor and decides whether a history panel shows above or below it. Incoming values that differ
' from the configured default become history, rendered through a container template. The value
' read back joins that history with the editor text wrapped in the message template, and the
' template texts and last history are cached in ViewState.
Imports System.Web.UI
Imports Telerik.Web.UI
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Toolbox.ControlDefinitions.ZHTMLControl
Imports System.Text.RegularExpressions
Imports Lorvavex.Forms.Toolbox.ServerControls

Public Class ZFHTMLControl
    Inherits UserControl
    Implements IFormControl

#Region "Properties and Variables"

    Private _FormControl As IFormModule = Nothing
    Private _ControlConfig As Configuration = Nothing
    Private Property MsgBoardContent As String
        Get
            Return Me.ViewState("MsgBoardContent")
        End Get
        Set(value As String)
            Me.ViewState.Add("MsgBoardContent", value)
        End Set
    End Property
    ''' <summary>
    ''' Loaded once and cached in ViewState. An empty string is stored first, so a missing, blank or
    ''' unreadable template file is not retried on later reads and simply turns the message board
    ''' off.
    ''' </summary>
    Private ReadOnly Property MsgBoardTemplate As String
        Get
            If (Me.ViewState("MsgBoardTemplate") Is Nothing) Then
                Try
                    Me.ViewState.Add("MsgBoardTemplate", String.Empty)
                    If (Not String.IsNullOrWhiteSpace(ControlConfig.TemplateMsgBoard)) Then
                        Dim Path As String = IO.Path.Combine(Server.MapPath("\WFResources\Templates\FormsWeb\MessageBoard\"), ControlConfig.TemplateMsgBoard)
                        If (IO.File.Exists(Path)) Then
                            Dim strTemplate = IO.File.ReadAllText(Path)
                            If (Not String.IsNullOrWhiteSpace(strTemplate)) Then
                                Me.ViewState.Add("MsgBoardTemplate", strTemplate)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Erro, "ZFHTMLControl.MsgBoardTemplate", ex.ToString)
                End Try
            End If
            Return Me.ViewState("MsgBoardTemplate")
        End Get
    End Property
    ''' <summary>
    ''' Uses the same caching scheme as MsgBoardTemplate, reading from the MessageBoardContainer
    ''' template folder.
    ''' </summary>
    Private ReadOnly Property MsgBoardContainerTemplate As String
        Get
            If (Me.ViewState("MsgBoardContainerTemplate") Is Nothing) Then
                Try
                    Me.ViewState.Add("MsgBoardContainerTemplate", String.Empty)
                    If (Not String.IsNullOrWhiteSpace(ControlConfig.TemplateMsgBoardCont)) Then
                        Dim Path As String = IO.Path.Combine(Server.MapPath("\WFResources\Templates\FormsWeb\MessageBoardContainer\"), ControlConfig.TemplateMsgBoardCont)
                        If (IO.File.Exists(Path)) Then
                            Dim strTemplate = IO.File.ReadAllText(Path)
                            If (Not String.IsNullOrWhiteSpace(strTemplate)) Then
                                Me.ViewState.Add("MsgBoardContainerTemplate", strTemplate)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Erro, "ZFHTMLControl.MsgBoardContainerTemplate", ex.ToString)
                End Try
            End If
            Return Me.ViewState("MsgBoardContainerTemplate")
        End Get
    End Property
    Private ReadOnly Property FormControl As IFormModule
        Get
            If (_FormControl Is Nothing) Then
                Dim parentControl = Me.Parent
                ' Walks up the parent chain until an IFormModule is found; if none exists the
                ' result is Nothing and ControlConfig has nothing to query.
                Do Until parentControl Is Nothing OrElse TypeOf parentControl Is IFormModule : parentControl = parentControl.Parent : Loop
                _FormControl = parentControl
            End If
            Return _FormControl
        End Get
    End Property

    Private ReadOnly Property ControlConfig As Configuration
        Get
            If _ControlConfig Is Nothing Then
                ' Looked up by this control's ID and cached only for the current request, since
                ' the field is not kept in ViewState.
                _ControlConfig = FormControl.GetControlConfig(Me.ID)
            End If
            Return _ControlConfig
        End Get
    End Property

    Public Property ControlValue As Object Implements IFormControl.ControlValue
        Get
            Return GetControlValue()
        End Get
        Set(value As Object)
            SetControlValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Always returns Nothing and ignores assignments; content is exposed only through
    ''' ControlValue.
    ''' </summary>
    Public Property ControlText As String Implements IFormControl.ControlText
        Get
            Return Nothing
        End Get
        Set(value As String)
            ' Nothing to do at this stage
        End Set
    End Property

    Private ReadOnly Property IsEnabled() As Boolean Implements IFormControl.IsEnabled
        Get
            Return Me.pnlControl.Enabled
        End Get
    End Property

#End Region

#Region "IControlBase Implementation"

    Public Sub SetControlClass(cssClass As String) Implements IFormControl.SetControlClass
        pnlControl.SetControlCSS(cssClass)
    End Sub

    Public Sub SetAutoPostback(enabled As Boolean) Implements IFormControl.SetAutoPostback
        ' Does Nothing
    End Sub

    Public Sub SetControlAttribute(attributeName As String, attributeValue As String) Implements IFormControl.SetControlAttribute
        pnlControl.SetControlAtt(attributeName, attributeValue)
    End Sub

    Public Sub ToggleEnabled(isEnabled As Boolean) Implements IFormControl.ToggleEnabled
        ' In read-only mode the editor is hidden and its current content is shown as label text
        ' instead.
        pnlControl.Enabled = isEnabled
        edtControl.Enabled = isEnabled
        edtControl.Visible = isEnabled
        pnlCttView.Visible = Not isEnabled
        If (pnlCttView.Visible) Then
            lblTextView.Text = edtControl.Content
        End If
    End Sub

    ' Notify Form when a data change occurs
    Public Event ControlChanged As IFormControl.ControlChangedEventHandler Implements IFormControl.ControlChanged

#End Region

#Region "Chamge handling"
    Private Sub edtControl_TextChanged(sender As Object, e As EventArgs) Handles edtControl.TextChanged
        ' Copies the content into hiddenText before notifying the form, so both stay equal.
        Me.hiddenText.Text = edtControl.Content
        RaiseEvent ControlChanged(Me, edtControl.Content)
    End Sub
#End Region
    Public Sub SetupControl(isFormPostback As Boolean) Implements IFormControl.SetupControl

        pnlControl.SetTooltip(ControlConfig.ToolTip)
        pnlControl.CheckDefaultVisibility(ControlConfig.DefaultVisibility)

        ' SetupMessageBoardMode sets the panel visibility that SetControlValue and GetControlValue
        ' branch on, so this setup must run before values are assigned or read.
        SetupEditor()
        SetupMessageBoardMode()

    End Sub

    Public Sub UpdateDataSourceValues(dsName As String) Implements IFormControl.UpdateDataSourceValues
        ' The dsName argument is not used. The value always comes from the data source expression
        ' in DefaultValue, and nothing changes when that is blank.
        If (Not String.IsNullOrWhiteSpace(ControlConfig.DefaultValue)) Then
            SetControlValue(FormControl.GetDataSourceValue(ControlConfig.DefaultValue))
        End If
    End Sub

    Private Sub SetupEditor()
        ' Iterates backwards so RemoveAt does not shift snippets that have not been checked yet.
        For i = edtControl.Snippets.Count - 1 To 0 Step -1
            If (edtControl.Snippets(i).Name.Equals("Imagem 1", StringComparison.InvariantCultureIgnoreCase) OrElse
                edtControl.Snippets(i).Name.Equals("Imagem 2", StringComparison.InvariantCultureIgnoreCase) OrElse
                edtControl.Snippets(i).Name.Equals("breadcrumbs", StringComparison.InvariantCultureIgnoreCase)) Then
                edtControl.Snippets.RemoveAt(i)
            End If
        Next

        With edtControl
            .Language = DrataVia.ValdaRex.Management.Settings.Request.CurrentCulture
            .NewLineMode = EditorNewLineModes.BR
            .EditModes = EditModes.Design
        End With

    End Sub


#Region "Message Board"

    Private Sub SetupMessageBoardMode()
        ' The board is off when the mode is Off or either template is blank. Messages_On_Top shows
        ' the top panel, and any other mode shows the bottom one.
        If (ControlConfig.MsgBoardMode = Configuration.MSGBoardModes.Off OrElse
            String.IsNullOrWhiteSpace(MsgBoardTemplate) OrElse
            String.IsNullOrWhiteSpace(MsgBoardContainerTemplate)) Then
            pnlMsgBoardTop.Visible = False
            pnlMsgBoardBottom.Visible = False
        ElseIf (ControlConfig.MsgBoardMode = Configuration.MSGBoardModes.Messages_On_Top) Then
            pnlMsgBoardTop.Visible = True
            pnlMsgBoardBottom.Visible = False
        Else
            pnlMsgBoardTop.Visible = False
            pnlMsgBoardBottom.Visible = True
        End If
    End Sub

    Private Sub SetControlValue(newValue As String)
        ' Example: with DefaultValue resolving to "Hi", setting "Hi" goes to the editor, while
        ' "Older text" becomes formatted history in the visible board panel. When neither panel is
        ' visible, history values also fall through to the editor.
        If (IsHistoryValue(newValue)) Then
            If (pnlMsgBoardTop.Visible = True) Then
                lblContentTop.Text = GetFormattedHistory(newValue)
                Return
            ElseIf (pnlMsgBoardBottom.Visible = True) Then
                lblContentBottom.Text = GetFormattedHistory(newValue)
                Return
            End If
        End If
        edtControl.Content = newValue
        lblTextView.Text = edtControl.Content
        hiddenText.Text = edtControl.Content

    End Sub

    Private Function IsHistoryValue(message As String) As Boolean
        If (Not String.IsNullOrWhiteSpace(ControlConfig.DefaultValue)) Then
            ' Compares hash codes of the resolved default and the message, with Nothing treated as
            ' empty; with no DefaultValue every value counts as history.
            Return Convert.ToString(FormControl.GetDataSourceValue(ControlConfig.DefaultValue)).GetHashCode <> If(message, String.Empty).GetHashCode
        End If
        Return True
    End Function

    Private Function GetFormattedHistory(content As String) As String
        ' Stores the raw history in ViewState before formatting.
        MsgBoardContent = content

        Dim reg As Regex = New Regex("/%%message%%", RegexOptions.IgnoreCase)
        ' Each match of the pattern in the container template is replaced with the content, and
        ' the result is passed to ReplaceContextValues.
        Return DrataVia.Library.ContextManagement.ContextManager.ReplaceContextValues(reg.Replace(MsgBoardContainerTemplate, Function(m As Match) content))
    End Function

    Private Function GetFormattedMessage(content As String) As String
        MsgBoardContent = content

        Dim reg As Regex = New Regex("/%%message%%", RegexOptions.IgnoreCase)
        ' Performs the same substitution as GetFormattedHistory, but on the single-message
        ' template.
        Return DrataVia.Library.ContextManagement.ContextManager.ReplaceContextValues(reg.Replace(MsgBoardTemplate, Function(m As Match) content))
    End Function

    Private Function GetControlValue() As String
        If (pnlMsgBoardTop.Visible = True) Then
            ' Top mode puts the existing history first and the new formatted message after it, and
            ' bottom mode reverses that. For example, history "A" and editor text "B" give "A" +
            ' formatted "B" in top mode and formatted "B" + "A" in bottom mode.
            Return lblContentTop.Text & GetFormattedMessage(edtControl.Content)
        Else
            If (pnlMsgBoardBottom.Visible = True) Then
                Return GetFormattedMessage(edtControl.Content) & lblContentBottom.Text
            Else
                Return edtControl.Content
            End If
        End If
    End Function

#End Region
    Private Sub ZFHTMLControl_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        ' Added at PreRender so the panel's final client ID is written to the hidden field's
        ' vlControlName attribute.
        Me.hiddenText.Attributes.Add("vlControlName", pnlControl.ClientID)

    End Sub

End Class
