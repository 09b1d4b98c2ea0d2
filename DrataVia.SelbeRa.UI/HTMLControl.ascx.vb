Imports DrataVia.ValdaRex
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.SelbeRa.Toolbox.Web.UI
Imports Telerik.Web.UI
Imports DrataVia.Library.Context
Imports DrataVia.WFWorkflow.Services
Imports System.ComponentModel
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Library

Namespace DrataVia.SelbeRa.UI
Public Class HTMLControl
    Inherits System.Web.UI.UserControl
    Implements DrataVia.SelbeRa.Toolbox.Web.UI.IObserver

#Region "Properties"
    Private strValidator As String
#End Region

#Region "Getters/Setters"

    Public Property Validator() As String
        Get
            Return Me.strValidator
        End Get
        Set(ByVal value As String)
            Me.strValidator = value
        End Set
    End Property
    Private Property OriginalText As String
        Get
            ' Kept in ViewState under a key suffixed with ClientID, so several instances on one
            ' page keep separate values; an unset value reads as an empty string. In ASC and DESC
            ' modes it holds the earlier board text.
            Return IIf(Me.ViewState("HTMLOriginalText." + Me.ClientID) Is Nothing, "", Me.ViewState("HTMLOriginalText." + Me.ClientID))
        End Get
        Set(ByVal value As String)
            Me.ViewState("HTMLOriginalText." + Me.ClientID) = value
        End Set
    End Property

    Public Property Enabled() As Boolean Implements DrataVia.SelbeRa.Toolbox.Web.UI.IObserver.Enabled
        Get
            Return Me.HTMLContent.Enabled
        End Get
        Set(ByVal Value As Boolean)
            Me.HTMLContent.Enabled = Value
        End Set
    End Property

    Public Property Width() As System.Web.UI.WebControls.Unit
        Get
            Return Me.HTMLContent.Width
        End Get
        Set
            ' A zero-valued unit is ignored, so an unset width leaves the editor's own width in
            ' place.
            If Value.Value = 0 Then Exit Property
            Me.HTMLContent.Width = Value
        End Set
    End Property

    Public Property Height() As System.Web.UI.WebControls.Unit
        Get
            Return Me.HTMLContent.Height
        End Get
        Set
            Me.HTMLContent.Height = Value
        End Set
    End Property

    Public Property Text() As String
        Get
            Return Me.HTMLContent.Content
        End Get
        Set
            Me.HTMLContent.Content = Value
        End Set
    End Property

    Public Property ToolTip() As String
        Get
            Return Me.HTMLContent.ToolTip
        End Get
        Set
            Me.HTMLContent.ToolTip = Value
        End Set
    End Property

    ''' <summary>
    ''' Valor no banco de dados.
    ''' </summary>
    Public Property DBValue() As String
        Get
            Dim objDBValue As Object = Me.ViewState(("dbvalue." & Me.ClientID))
            If (objDBValue Is Nothing) Then
                objDBValue = String.Empty
            End If
            Return CType(objDBValue, String)
        End Get
        Set
            Me.ViewState(("dbvalue." & Me.ClientID)) = Value
        End Set
    End Property

    Public Property DetailsTemplate() As String
        Get
            ' Template text that ConcatValues places between the earlier text and the new entry in
            ' ASC and DESC modes; an unset value reads as empty.
            Dim objDetailsTemplate As Object = Me.ViewState(("detailstemplate." & Me.ClientID))
            If (objDetailsTemplate Is Nothing) Then
                objDetailsTemplate = String.Empty
            End If
            Return CType(objDetailsTemplate, String)
        End Get

        Set
            Me.ViewState(("detailstemplate." & Me.ClientID)) = Value
        End Set
    End Property

    Public Property DetailsTemplateContainer() As String
        Get
            ' Wrapper for the earlier text shown in lblTextBefore or lblTextAfter; its
            ' "%%MESSAGE%%" token is replaced by that text, and without the token the text is
            ' shown bare.
            Dim objDetailsTemplate As Object = Me.ViewState(("detailstemplatecontainer." & Me.ClientID))
            If (objDetailsTemplate Is Nothing) Then
                objDetailsTemplate = String.Empty
            End If
            Return CType(objDetailsTemplate, String)
        End Get

        Set
            Me.ViewState(("detailstemplatecontainer." & Me.ClientID)) = Value
        End Set
    End Property

    Public Property MsgBoardMode() As String
        Get
            ' Reads as "NORMAL" until CheckMsgBoardMode or a caller stores "ASC" or "DESC".
            Dim objMsgBoardMode As Object = Me.ViewState(("msgmode." & Me.ClientID))
            If (objMsgBoardMode Is Nothing) Then
                objMsgBoardMode = "NORMAL"
            End If
            Return CType(objMsgBoardMode, String)
        End Get
        Set
            Me.ViewState(("msgmode." & Me.ClientID)) = Value
        End Set
    End Property

    ''' <summary>
    ''' Retorna/define se houve postback anterior no controle.
    ''' </summary>
    Public Property IsControlPostBack() As Boolean
        Get
            Dim objIsPostBack As Object = Me.ViewState(("iscontrolpostback." & Me.ClientID))
            ' Reads False when unset, which makes the first-load block in Page_Load run once; that
            ' block then stores True.
            If (objIsPostBack Is Nothing) Then
                Return False
            End If
            Return CType(objIsPostBack, Boolean)
        End Get
        Set
            Me.ViewState(("iscontrolpostback." & Me.ClientID)) = Value
        End Set
    End Property

    Private _xmlConfig As System.Xml.XmlDocument

    ''' <summary>
    ''' Loaded lazily and cached in _xmlConfig for the life of this instance, not in ViewState. If
    ''' the enclosing form has no FormsControl1, the document stays empty, so every SelectSingleNode
    ''' lookup returns Nothing and the config-driven features are skipped.
    ''' </summary>
    Private ReadOnly Property objXmlConfig() As System.Xml.XmlDocument
        Get
            If Me._xmlConfig IsNot Nothing Then Return Me._xmlConfig
            Me._xmlConfig = New System.Xml.XmlDocument
            Dim objForm As FormsControl = Library.Objects.FindChildObject(Of FormsControl)(Library.Objects.FindParentObject(Of System.Web.UI.HtmlControls.HtmlForm)(Me, String.Empty), "FormsControl1")
            If Not objForm Is Nothing Then
                Me._xmlConfig.LoadXml(objForm.XmlConfig)
            End If
            Return Me._xmlConfig
        End Get
    End Property
    ''' <summary>
    ''' Obtém ou define se o controle está sendo atualizado por alguma dependência.
    ''' </summary>
    Private Property IsRefreshing() As Boolean
        Get
            ' True only while Refresh runs, so ConcatValues returns the bare editor content
            ' instead of joining it with the earlier text.
            Return Me._IsRefreshing
        End Get
        Set(ByVal value As Boolean)
            Me._IsRefreshing = value
        End Set
    End Property
#End Region
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        Try
            ' With a true noscroll query value and a visible editor, the editor is hidden and the
            ' read-only label and its container are shown; otherwise the label is removed from the
            ' control tree. A value CBool cannot convert raises an exception, and the Catch then
            ' skips the rest of this handler.
            Dim NoScroll As String = Me.Request.QueryString("noscroll")
            If Not String.IsNullOrEmpty(NoScroll) AndAlso CBool(NoScroll) AndAlso Me.HTMLContent.Visible Then

                Me.HTMLContent.Visible = False
                Me.lblview.Visible = True
                Me.noscrollview.Visible = True
            Else
                Me.noscrollview.Visible = False
                Me.HTMLContent.Visible = True
                Me.Controls.Remove(Me.lblview)
            End If
            ' Client-side required marking happens only for a visible, enabled editor and only
            ' when the setting is on; it defaults to False.
            If Me.HTMLContent.Visible AndAlso Me.HTMLContent.Enabled AndAlso Library.Settings.GetSetting(Of Boolean)("SelbeRa.EnableJavascriptControlValidation", False) Then
                ' The check for an existing "wfRequiredHtm" class keeps the prefix from being
                ' added twice when PreRender runs on later requests.
                If Me.objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/Obrigatorio") IsNot Nothing AndAlso CBool(Me.objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/Obrigatorio").InnerText) AndAlso Not If(Me.divControl.Attributes("class"), String.Empty).Contains("wfRequiredHtm") Then
                    Me.divControl.Attributes("class") = "wfRequiredHtm " & Me.divControl.Attributes("class")
                    ' The message falls back in order: ObrigatorioMsg, then ToolTip, then Apelido,
                    ' and the first non-blank one wins. For example, a blank ObrigatorioMsg with
                    ' ToolTip "Name" gives reqText "Name"; if all three are blank, reqText is
                    ' empty.
                    Dim strReqText As String = String.Empty
                    If Not (Me.objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/ObrigatorioMsg") Is Nothing) AndAlso Not String.IsNullOrWhiteSpace(Me.objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/ObrigatorioMsg").InnerText) Then
                        strReqText = Me.objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/ObrigatorioMsg").InnerText
                    End If
                    If String.IsNullOrWhiteSpace(strReqText) AndAlso Not Me.objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/ToolTip") Is Nothing AndAlso Not String.IsNullOrWhiteSpace(Me.objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/ToolTip").InnerText) Then
                        strReqText = Me.objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/ToolTip").InnerText
                    End If
                    If String.IsNullOrWhiteSpace(strReqText) AndAlso Not Me.objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/Apelido") Is Nothing AndAlso Not String.IsNullOrWhiteSpace(Me.objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/Apelido").InnerText) Then
                        strReqText = Me.objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/Apelido").InnerText
                    End If
                    Me.divControl.Attributes.Add("reqText", strReqText)
                End If
            End If

        Catch ex As Exception
        End Try
    End Sub

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The permission check runs only on an enabled editor, so it can disable the editor but
        ' never re-enable it.
        If Me.HTMLContent.Enabled Then
            Me.HTMLContent.Enabled = ControlPermission.EnableVerify(Me)
        End If

        ' $2017.7.27.2231
        Me.Visible = ControlPermission.AccessVerify(Me)

        ' 2010.08.02.1659
        If Me.HTMLContent.Content.IndexOf("%%") > -1 _
            AndAlso Me.Visible _
            AndAlso Not Me.Attributes("ListaEdicao") Is Nothing _
            AndAlso Not Me.HTMLContent.Enabled Then
            ' Content with placeholders in a read-only editor that carries a ListaEdicao attribute
            ' is cleared when the user lacks the roles in the decrypted attribute or the parent
            ' DIV is disabled.
            If Not PortalCore.Security.User.IsInRoles(Library.Encryption.DecQueryStr(Me.Attributes("ListaEdicao")), True, False) OrElse Not IsDivEnabled() Then
                Me.HTMLContent.Content = ""
            End If
        End If

        ' Placeholders are replaced by workflow fields when workflow parameters are in
        ' HttpContext.Items("WFLParams"); otherwise environment and context replacements are
        ' applied. ConcatValues repeats the same choice on the value it returns.
        If Me.Visible AndAlso Me.HTMLContent.Content.Contains("%%") Then

            Dim objFormInstanceParams As Execucao.ItemParametro
            objFormInstanceParams = TryCast(Web.HttpContext.Current.Items("WFLParams"), Execucao.ItemParametro)

            If Not objFormInstanceParams Is Nothing Then
                Me.HTMLContent.Content = DrataVia.WFWorkflow.Services.Tools.TrataCamposDinamicos(Me.HTMLContent.Content, objFormInstanceParams)
            Else
                Me.HTMLContent.Content = PortalCore.Render.ReplaceEnvironment(Me.HTMLContent.Content)
                Me.HTMLContent.Content = ReplaceContextStrs(Me.HTMLContent.Content)
            End If

        End If

        Dim objParent As Object = Me.Parent
        ' Only a parent of exactly the DIV type counts, and its state is copied only into an
        ' enabled editor, so this can only disable.
        If objParent.GetType = GetType(DIV) AndAlso Me.HTMLContent.Enabled Then
            Me.HTMLContent.Enabled = objParent.Enabled
        End If

        ' First-load setup runs once per control, because IsControlPostBack is stored in ViewState
        ' and set at the end of this block.
        If Not IsControlPostBack Then
            SetupEditor()
            ' OriginalText is taken from the content after placeholder replacement, and only if
            ' nothing was stored before, for example by an earlier database Update.
            If Me.OriginalText = "" Then
                Me.OriginalText = Me.HTMLContent.Content
            End If

            ' Both templates are reset before reading, so a configuration without the node, or a
            ' missing or blank file, leaves them empty.
            Me.DetailsTemplate = String.Empty
            Dim objnode As System.Xml.XmlNode = Me.objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/DetailsTemplate")
            If Not objnode Is Nothing Then
                GetDetailsTemplate(objnode.InnerText)
            End If

            Me.DetailsTemplateContainer = String.Empty
            objnode = Me.objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/DetailsTemplateContainer")
            If Not objnode Is Nothing Then
                GetDetailsTemplateContainer(objnode.InnerText)
            End If
            ' The label copies the content before CheckMsgBoardMode can clear the editor.
            Me.lblview.Text = HTMLContent.Content
            CheckMsgBoardMode()

            Me.IsControlPostBack = True
        End If

    End Sub

    Private Sub SetupEditor()
        ' The loop runs backwards so that RemoveAt does not shift the snippets that are still to
        ' be checked.
        For i As Integer = Me.HTMLContent.Snippets.Count - 1 To 0 Step -1
            If CType(Me.HTMLContent.Snippets(i), Telerik.Web.UI.EditorNameValueItem).Name.Equals("Imagem 1", StringComparison.InvariantCultureIgnoreCase) _
                OrElse CType(Me.HTMLContent.Snippets(i), Telerik.Web.UI.EditorNameValueItem).Name.Equals("Imagem 2", StringComparison.InvariantCultureIgnoreCase) _
                OrElse CType(Me.HTMLContent.Snippets(i), Telerik.Web.UI.EditorNameValueItem).Name.Equals("breadcrumbs", StringComparison.InvariantCultureIgnoreCase) Then
                Me.HTMLContent.Snippets.RemoveAt(i)
            End If
        Next
        With Me.HTMLContent
            .Language = DrataVia.ValdaRex.Management.Settings.Request.CurrentCulture
            .NewLineMode = EditorNewLineModes.Br
            .EditModes = Telerik.Web.UI.EditModes.Design
        End With
    End Sub

    Private Sub CheckMsgBoardMode()
        ' A missing node or "NORMAL" leaves the content untouched. ASC puts the earlier text in
        ' lblTextBefore and DESC puts it in lblTextAfter, wrapped in the container when that has
        ' the token; for example, container "<div>%%MESSAGE%%</div>" with OriginalText "Hi" gives
        ' "<div>Hi</div>".
        Dim objnode As System.Xml.XmlNode = Me.objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/MsgBoardMode")
        If objnode Is Nothing OrElse objnode.InnerText.Equals("NORMAL") Then
            Me.MsgBoardMode = "NORMAL"
            Exit Sub
        ElseIf objnode.InnerText.Equals("ASC") Then
            Me.MsgBoardMode = "ASC"
            If Not String.IsNullOrWhiteSpace(Me.OriginalText) Then
                If Me.DetailsTemplateContainer.IndexOf("%%MESSAGE%%") > -1 Then
                    Me.lblTextBefore.Text = DetailsTemplateContainer.Replace("%%MESSAGE%%", Me.OriginalText)
                Else
                    Me.lblTextBefore.Text = Me.OriginalText
                End If
            End If
        ElseIf objnode.InnerText.Equals("DESC") Then
            Me.MsgBoardMode = "DESC"
            If Not String.IsNullOrWhiteSpace(Me.OriginalText) Then
                If Me.DetailsTemplateContainer.IndexOf("%%MESSAGE%%") > -1 Then
                    Me.lblTextAfter.Text = DetailsTemplateContainer.Replace("%%MESSAGE%%", Me.OriginalText)
                Else
                    Me.lblTextAfter.Text = Me.OriginalText
                End If
            End If
        End If
        ' Clearing the editor means the user types only the new entry, while the earlier text
        ' stays in OriginalText.
        Me.HTMLContent.Content = String.Empty
    End Sub

    Private Sub GetDetailsTemplate(ByVal fileName As String)
        ' The file name from the configuration is read from a fixed MessageBoard folder under the
        ' site root. The folder is created if missing, and a missing file or blank text leaves
        ' DetailsTemplate empty.
        If Not String.IsNullOrWhiteSpace(fileName) Then
            Dim strPath As String = Me.Server.MapPath("\WFResources\Templates\FormsWeb\MessageBoard")
            If Not System.IO.Directory.Exists(strPath) Then
                System.IO.Directory.CreateDirectory(strPath)
            End If

            Dim filePath As String = System.IO.Path.Combine(strPath, fileName)
            If System.IO.File.Exists(filePath) Then
                Dim objText As String = System.IO.File.ReadAllText(filePath)
                If Not String.IsNullOrWhiteSpace(objText) Then
                    Me.DetailsTemplate = objText
                End If
            End If
        End If
    End Sub

    Private Sub GetDetailsTemplateContainer(ByVal fileName As String)
        ' Same lookup as GetDetailsTemplate, but it reads from the MessageBoardContainer folder
        ' into DetailsTemplateContainer.
        If Not String.IsNullOrWhiteSpace(fileName) Then
            Dim strPath As String = Me.Server.MapPath("\WFResources\Templates\FormsWeb\MessageBoardContainer")
            If Not System.IO.Directory.Exists(strPath) Then
                System.IO.Directory.CreateDirectory(strPath)
            End If

            Dim filePath As String = System.IO.Path.Combine(strPath, fileName)
            If System.IO.File.Exists(filePath) Then
                Dim objText As String = System.IO.File.ReadAllText(filePath)
                If Not String.IsNullOrWhiteSpace(objText) Then
                    Me.DetailsTemplateContainer = objText
                End If
            End If
        End If
    End Sub

    Private Function IsDivEnabled() As Boolean
        ' Returns the parent's Enabled value only when the parent is exactly a DIV; any other
        ' parent counts as enabled.
        Dim objParent As Object = Me.Parent
        If (objParent.GetType = GetType(SelbeRa.Toolbox.Web.UI.DIV)) Then
            Return objParent.Enabled
        End If
        Return True
    End Function

    Public Property DataSourceProperty() As String Implements DrataVia.SelbeRa.Toolbox.Web.UI.IObserver.DataSourceProperty
        Get
            ' Stored in the control's Attributes collection rather than in ViewState.
            Return Me.Attributes("DataSourceProperty")
        End Get
        Set
            Me.Attributes("DataSourceProperty") = Value
        End Set
    End Property

    Private Function FindControlByName(ByVal strName As String, ByVal objControl As System.Web.UI.Control) As System.Web.UI.Control
        ' The name is first searched directly, then the search recurses only into children whose
        ' exact type is Panel or DIV. The first match in child order wins, and Nothing is returned
        ' when no match is found.
        If objControl.FindControl(strName) Is Nothing Then
            Dim objNewControl As System.Web.UI.Control
            For Each objCurrControl As System.Web.UI.Control In objControl.Controls
                If GetType(System.Web.UI.WebControls.Panel) Is objCurrControl.GetType OrElse _
                    GetType(SelbeRa.Toolbox.Web.UI.DIV) Is objCurrControl.GetType Then

                    If objCurrControl.FindControl(strName) Is Nothing Then
                        objNewControl = FindControlByName(strName, objCurrControl)
                        If objNewControl Is Nothing Then Continue For Else Return objNewControl
                    Else
                        Return objCurrControl.FindControl(strName)
                    End If
                End If
            Next
        Else
            Return objControl.FindControl(strName)
        End If
        Return Nothing
    End Function

    Public Function GetControlValue() As Object Implements DrataVia.SelbeRa.Toolbox.Web.UI.IObserver.GetControlValue
        Return Me.ConcatValues
    End Function

    ''' <summary>
    ''' Concatena dinamicamente valores de acordo com o MsgBoardMode e Enable do controle.
    ''' </summary>
    ''' <returns></returns>
    Private Function ConcatValues() As String
        ' A hidden control returns OriginalText unchanged, with no placeholder replacement. When
        ' visible, NORMAL mode or a refresh returns the editor content; with OriginalText "A",
        ' DetailsTemplate "<hr/>" and content "B", ASC gives "A<hr/>B" and DESC gives "B<hr/>A".
        Dim strValue As String = Nothing
        If Me.Visible Then
            If Me.MsgBoardMode.Equals("NORMAL") OrElse Me.IsRefreshing Then
                strValue = Me.HTMLContent.Content
            ElseIf Me.MsgBoardMode.Equals("ASC") Then
                strValue = Me.OriginalText & Me.DetailsTemplate & Me.HTMLContent.Content
            ElseIf Me.MsgBoardMode.Equals("DESC") Then
                strValue = Me.HTMLContent.Content & Me.DetailsTemplate & Me.OriginalText
            End If

            Dim objFormInstanceParams as Execucao.ItemParametro
            objFormInstanceParams = TryCast(Web.HttpContext.Current.Items("WFLParams"), Execucao.ItemParametro)

            If Not objFormInstanceParams Is Nothing Then
                strValue = DrataVia.WFWorkflow.Services.Tools.TrataCamposDinamicos(strValue, objFormInstanceParams)
            Else
                strValue = PortalCore.Render.ReplaceEnvironment(strValue)
                strValue = ReplaceContextStrs(strValue)
            End If

        Else
            strValue = Me.OriginalText
        End If
        Return strValue
    End Function

    ''' <summary>
    ''' Obtém ou define se o controle é linkable de refresh props.
    ''' </summary>
    Public Property IsLinkableRefresh As Boolean Implements SelbeRa.Toolbox.Web.UI.IObserver.IsLinkableRefresh

    Private _IsRefreshing As Boolean
    ''' <summary>
    ''' Atualiza propriedades dinâmicas associadas ao controle.
    ''' </summary>
    ''' <param name="dependenciesOnly">Não utilizado.</param>
    Public Sub Refresh(Optional ByVal dependenciesOnly As Boolean = False) Implements DrataVia.SelbeRa.Toolbox.Web.UI.ILinkable.Refresh
        ' The flag makes GetControlValue return only the editor content after placeholder
        ' replacement, and Update writes it back. dependenciesOnly is not used.
        Me.IsRefreshing = True
        Me.Update(Me.GetControlValue)
        Me.IsRefreshing = False
    End Sub

    Public Sub Update(ByVal Value As Object) Implements DrataVia.SelbeRa.Toolbox.Web.UI.IObserver.Update
        Me.HTMLContent.Content = Value.ToString
        ' Non-blank content in an enabled editor may disable the editor, depending on
        ' ControlPermission.DisableAfterEdit; blank content leaves it as it is. The read-only
        ' label always mirrors the new content.
        If Me.HTMLContent.Content.Trim <> "" AndAlso HTMLContent.Enabled = True Then
            Me.HTMLContent.Enabled = Not ControlPermission.DisableAfterEdit(Me)
        End If
        Me.lblview.Text = Me.HTMLContent.Content
    End Sub

    Public Sub Update(ByVal Value As Object, ByVal isValueFromDB As Boolean) Implements DrataVia.SelbeRa.Toolbox.Web.UI.IObserver.Update
        ' In ASC and DESC modes the value is shown in the matching label and stored as
        ' OriginalText whether or not it came from the database, and the editor is then cleared by
        ' passing an empty string to the single-argument Update. NORMAL mode passes the value
        ' through unchanged.
        If isValueFromDB Then
            Me.OriginalText = Value
        End If
        Dim objMode As String = Me.MsgBoardMode
        Select Case objMode
            Case "NORMAL"
                Exit Select
            Case "ASC"
                If Me.DetailsTemplateContainer.IndexOf("%%MESSAGE%%") > -1 Then
                    Me.lblTextBefore.Text = Me.DetailsTemplateContainer.Replace("%%MESSAGE%%", Value)
                Else
                    Me.lblTextBefore.Text = Value
                End If
                Me.OriginalText = Value
                Value = String.Empty
                Exit Select
            Case "DESC"
                If Me.DetailsTemplateContainer.IndexOf("%%MESSAGE%%") > -1 Then
                    Me.lblTextAfter.Text = Me.DetailsTemplateContainer.Replace("%%MESSAGE%%", Value)
                Else
                    Me.lblTextAfter.Text = Value
                End If
                Me.OriginalText = Value
                Value = String.Empty
                Exit Select
        End Select
        Me.Update(Value)
    End Sub

End Class
End Namespace
