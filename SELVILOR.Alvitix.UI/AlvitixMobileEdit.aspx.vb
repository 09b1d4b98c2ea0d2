Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.Globalization
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports SELVILOR.Alvitix.Management
Imports SELVILOR.Alvitix.Objects

''' <summary>
''' Designer of one mobile form: its settings, its fields and its data sources. The fields and data
''' controls sit in a view of mvEditor, four levels below this page, and reach it through their
''' EditorForm property.
''' </summary>
Partial Public Class AlvitixMobileEdit
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The control types offered in the add-control list, as fieldsEditor.AddControl names them,
    ''' with the glossary key of their title.
    ''' </summary>
    Private Shared ReadOnly ControlTypes As String(,) = {{"textboxfield", "txtbox"}, {"checkboxfield", "checkbox"}, {"datetimefield", "dttime"},
        {"selectionfield", "selection"}, {"scalefield", "slider"}, {"labelfield", "label"}, {"locationfield", "location"}, {"mapfield", "map"},
        {"attachmentfield", "attachment"}, {"qrcodefield", "qrcode"}, {"actionfield", "action"}, {"groupdelimeter", "delimeter"}}

    Public Property FormId As Integer
        Get
            If ViewState("FormId") Is Nothing Then Return 0
            Return CInt(ViewState("FormId"))
        End Get
        Set(value As Integer)
            ViewState("FormId") = value
            ' The XML data source control reads the form from the session.
            Session("FormId") = value
        End Set
    End Property

    ''' <summary>
    ''' True when the form keeps the old (compatible) table format; fields are created and updated
    ''' in that format.
    ''' </summary>
    Public ReadOnly Property CompatibleMode As Boolean
        Get
            If FormId < 1 Then Return False
            Dim frm As Objects.Form = Management.Form.GetInfo(FormId)
            Return frm IsNot Nothing AndAlso frm.CompatibleFormat
        End Get
    End Property

    Protected Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        If Not IsPostBack AndAlso Not String.IsNullOrWhiteSpace(Request("FormId")) Then
            FormId = Encryption.DecNumber(Request("FormId"))
        End If
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'Para utilizar Alvitix deve ter a licença 
        If Not SELVILOR.License.Manager.IsFeatureLicensed("3E74D746-C5AA-4D97-B7F3-CECD67340A39") Then
            DrataVia.Monitoring.Events.Raise(EventTypes.CriticalError, "WFWorkflow Runtime", "License not found for Alvitix Mobile Design", EventCodes.AlvitixMobileDesigner_NotLicensed)
            Response.Redirect(DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm")
            Exit Sub
        End If
        DrataVia.ValdaRex.PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/Alvitix/AlvitixMobile.aspx")
        If Not IsPostBack Then
            lnkSettings.Text = MngGlossary.GetText("forms")
            lnkFields.Text = MngGlossary.GetText("fields")
            lnkData.Text = MngGlossary.GetText("datasources")
            btnAddControl.Text = String.Format(Glossary.GetText("add", Nothing), String.Empty).Trim
            ResetContextItems()
            ' A new form starts on its settings; fields and data need a saved form.
            ShowView(If(FormId > 0, vwFields, vwSettings))
        End If
        Page.ClientScript.RegisterClientScriptBlock(Page.GetType(), "FieldsScripts", fields.PageScripts() &
            String.Format("function ShowControlConfig(fieldId){{$get('{0}').value = fieldId;}}", hidFieldId.ClientID), True)
    End Sub

    Private Sub ShowView(view As View)
        mvEditor.SetActiveView(view)
        lnkFields.Enabled = FormId > 0
        lnkData.Enabled = FormId > 0
    End Sub

    Private Sub lnkSettings_Click(sender As Object, e As EventArgs) Handles lnkSettings.Click
        ShowView(vwSettings)
    End Sub

    Private Sub lnkFields_Click(sender As Object, e As EventArgs) Handles lnkFields.Click
        fields.LoadFields()
        ShowView(vwFields)
    End Sub

    Private Sub lnkData_Click(sender As Object, e As EventArgs) Handles lnkData.Click
        ShowView(vwData)
    End Sub

    Private Sub settings_Saved(sender As Object, e As AlvitixSettings.FormSettingsSavedArgs) Handles settings.Saved
        FormId = e.Form.Id
        fields.LoadFields()
        ShowView(vwFields)
    End Sub

    Private Sub btnAddControl_Click(sender As Object, e As EventArgs) Handles btnAddControl.Click
        Dim message As String = fields.AddControl(ddlControls.SelectedValue)
        If message IsNot Nothing Then
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "AddControlError", String.Format("alert('{0}');", HttpUtility.JavaScriptStringEncode(message)), True)
        End If
    End Sub

    ''' <summary>
    ''' Fills the add-control list again with the control types.
    ''' </summary>
    Public Sub ResetContextItems()
        ddlControls.Items.Clear()
        For index As Integer = 0 To ControlTypes.GetLength(0) - 1
            ddlControls.Items.Add(New ListItem(MngGlossary.GetText(ControlTypes(index, 1)), ControlTypes(index, 0)))
        Next
    End Sub

    ''' <summary>
    ''' Forgets the field whose configuration was shown (after the field was deleted).
    ''' </summary>
    Public Sub ClearFieldsConfig()
        hidFieldId.Value = String.Empty
    End Sub

    ''' <summary>
    ''' Designer image of a field class: "SELVILOR.Alvitix.Objects.TextBoxField" gives
    ''' ".../WFResources/FormsMobile/Images/Editor/textboxfield.png".
    ''' </summary>
    Public Function GetClassImage(ByVal controlClass As String) As String
        Dim name As String = If(controlClass, String.Empty)
        name = name.Substring(name.LastIndexOf("."c) + 1).ToLowerInvariant
        Return ResolveUrl(String.Format("~/WFResources/FormsMobile/Images/Editor/{0}.png", name))
    End Function

End Class
