' Hosts a child form user control whose path arrives encrypted in the query string, after checking
' that a cache entry keyed by the parent GUID and the current user exists. On every request it
' loads the control and passes it the record id and GUID. Unless workflow parameters are already
' present in the request context, it builds them from encrypted ids in the request and places them
' in HttpContext.Items. Save events are hooked so that the parent GUID kept in view state is
' written onto the saved object, and a label is shown afterward. When a FormsContainer value is
' present, DisableAll walks the control tree to make it read-only, both at load and again before
' rendering.
Imports DrataVia.ValdaRex
Imports DrataVia.WebControls
Imports DrataVia.ValdaRex.Management
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.SelbeRa.Toolbox
Imports DrataVia.SelbeRa.Toolbox.Web.UI
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.WFWorkflow

Namespace DrataVia.SelbeRa.UI
Public Class FormsChildContainer
    Inherits System.Web.UI.Page

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim objControl As DrataVia.SelbeRa.Toolbox.Web.UI.IFormsModel
        Dim itemProcesso As WFWorkflow.Objects.Interfaces.IWItemProcesso = Nothing
        Dim processo As WFWorkflow.Objects.Processo = Nothing
        Dim etapaItem As EtapaItem = Nothing
        Dim etapaProcesso As EtapaProcesso = Nothing
        Dim intIPRID As Integer = 0
        Dim intETIID As Integer = 0
        Dim intSPID As Integer = 0
        Dim intISPID As Integer = 0

        If Not IsPostBack Then
            ' Captured only on the first request; ViewState carries it across postbacks for
            ' BeforeSave to read.
            ViewState("ParentGUID") = Request.QueryString("ParentGUID")
        End If

        ' Trecho inserido para garantir que o usuário não tenha acesso direto a formulários ao colocar o 
        ' link direto na barra de endereços do navegador
        Dim strToken As String = String.Format("ParentValidation.{0}.{1}", Request.QueryString("ParentGUID"), Structs.Tools.GetCurrentUserID())
        ' Checked on every request, postbacks included; Response.Redirect ends the response, so
        ' nothing below runs when the entry is missing.
        If Library.CacheManagement.GetFromCache(strToken) Is Nothing Then
            Response.Redirect(ValdaRex.Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm")
        End If

        If Not String.IsNullOrWhiteSpace(Request.QueryString("RecordID")) Then
            ' The key embeds the decoded form id: a FormID decoding to 12 gives the key
            ' lngFormID_12, holding the decoded record id for other code in the same request.
            Context.Items("lngFormID_" & CStr(System.Convert.ToInt32(Library.Encryption.DecNumber(Request.QueryString("FormID"))))) = System.Convert.ToInt32(Library.Encryption.DecQueryStr(Request.QueryString("RecordID")))
        End If

        ' The control is created again on every request, postbacks included, so its events and
        ' posted values are wired each time; DirectCast throws if the loaded control does not
        ' implement IFormsModel.
        objControl = DirectCast(LoadControl(Library.Encryption.DecQueryStr(Request.QueryString("Child"))), DrataVia.SelbeRa.Toolbox.Web.UI.IFormsModel)
        ' A fixed ID keeps the control's naming path the same across postbacks, so its view state
        ' and posted data map back to it.
        DirectCast(objControl, UserControl).ID = "objControlChild"
        objControl.IsFormsContext = True
        If Not String.IsNullOrWhiteSpace(Request.QueryString("RecordGUID")) Then
            objControl.GUID = Request.QueryString("RecordGUID")
        End If

        ' Skipped when something earlier in this request has already supplied workflow parameters.
        If HttpContext.Current.Items("WFLParams") Is Nothing Then

            If Not String.IsNullOrWhiteSpace(Request("IPRID")) Then
                ' TryParse leaves the id at 0 when the decoded text is not a number, and each
                ' lookup below runs only for ids greater than 0.
                Int32.TryParse(Library.Encryption.DecQueryStr(Request("IPRID")), intIPRID)
            End If
            If Not String.IsNullOrWhiteSpace(Request("ETIID")) Then
                Int32.TryParse(Library.Encryption.DecQueryStr(Request("ETIID")), intETIID)
            End If
            If Not String.IsNullOrWhiteSpace(Request("ETAID")) Then
                ' ETAID is read into intSPID, which is then used to look up the step
                ' configuration.
                Int32.TryParse(Library.Encryption.DecQueryStr(Request("ETAID")), intSPID)
            End If
            If Not String.IsNullOrWhiteSpace(Request("ISPID")) Then
                Int32.TryParse(Library.Encryption.DecQueryStr(Request("ISPID")), intISPID)
            End If

            If intIPRID > 0 Then itemProcesso = DrataVia.WFWorkflow.Services.ItemProcesso.GetInfo(intIPRID)

            ' The process is looked up only when the item was found.
            If itemProcesso IsNot Nothing Then processo = DrataVia.WFWorkflow.Services.Processo.GetInfo(itemProcesso.ProcessoId)

            If intETIID > 0 Then etapaItem = DrataVia.WFWorkflow.Services.ItemProcesso.EtapaItem.GetInfo(intETIID, Nothing)

            If intSPID > 0 Then etapaProcesso = DrataVia.WFWorkflow.Services.Processo.Configuration.Etapa.GetInfo(intSPID)

            Dim objItemParametro As New WFWorkflow.Objects.Execucao.ItemParametro(itemProcesso, etapaItem, processo, etapaProcesso)

            If intISPID > 0 Then objItemParametro.SubProcessInfo = DrataVia.WFWorkflow.Services.ItemProcesso.SubProcess.GetInfo(intISPID)

            ' Stored only when an item was resolved; otherwise WFLParams stays absent from the
            ' context.
            If objItemParametro.ItemProcesso IsNot Nothing Then HttpContext.Current.Items.Add("WFLParams", objItemParametro)

        End If

        AddHandler objControl.OnAfterSave, AddressOf AfterSave
        AddHandler objControl.OnBeforeSave, AddressOf BeforeSave
        ' Clearing first leaves the placeholder holding only this freshly loaded control.
        pchForm.Controls.Clear()
        pchForm.Controls.Add(objControl)
        If Not String.IsNullOrEmpty(Request("FormsContainer")) Then
            'bloqueia todos campos
            DisableAll(pchForm.Controls)
            ' Refresh is called on the control after it has been added and its fields disabled.
            objControl.Refresh()
        End If
    End Sub

    Sub BeforeSave(ByVal sender As Object, ByVal e As Toolbox.Web.UI.SubjectVOEventArgs)
        ' Copies the GUID saved on the first load onto the value object before it is saved.
        e.ValueObject.SetProperty("ParentGUID", Me.ViewState("ParentGUID"))
    End Sub

    Private Sub AfterSave(ByVal sender As Object, ByVal e As Toolbox.Web.UI.SubjectVOEventArgs)
        lblPostBack.Visible = True
    End Sub

    Private Sub DisableAll(ByVal ControlList As ControlCollection)
        For x As Integer = 0 To ControlList.Count - 1
            ' Matches the exact type or any subclass, so derived text boxes, lists and labels are
            ' also disabled and forced visible.
            If IsTyped(ControlList(x), GetType(System.Web.UI.WebControls.TextBox)) OrElse IsTyped(ControlList(x), GetType(System.Web.UI.WebControls.DropDownList)) OrElse IsTyped(ControlList(x), GetType(System.Web.UI.WebControls.RadioButtonList)) OrElse IsTyped(ControlList(x), GetType(System.Web.UI.WebControls.Label)) OrElse IsTyped(ControlList(x), GetType(FormsFileUpload)) OrElse IsTyped(ControlList(x), GetType(FormsChild)) OrElse IsTyped(ControlList(x), GetType(System.Web.UI.WebControls.CheckBoxList)) Then
                CObj(ControlList(x)).Enabled = False
                CObj(ControlList(x)).Visible = True
            ElseIf ControlList(x).GetType().FullName.ToUpper().Equals("ASP.WFCONTROLS_SELBERA_HTMLCONTROL_ASCX") Then
                DirectCast(ControlList(x), HTMLControl).Enabled = False
            ElseIf ControlList(x).GetType().FullName.ToUpper().Equals("ASP.WFCONTROLS_SELBERA_FORMSACCESSLIST_ASCX") Then
                DirectCast(ControlList(x), FormsAccessList).Enabled = False
            ElseIf IsTyped(ControlList(x), GetType(System.Web.UI.WebControls.Button)) Then
                ' Buttons stay enabled, but their CommandName is replaced with NAVIGATE.
                DirectCast(ControlList(x), System.Web.UI.WebControls.Button).CommandName = "NAVIGATE"
            End If

            ' Recurses so that controls nested at any depth are covered.
            If ControlList(x).Controls.Count > 0 Then
                DisableAll(ControlList(x).Controls)
            End If
        Next
    End Sub

    Private Function IsTyped(ByVal Instance As Object, ByVal InstanceType As Type) As Boolean
        ' IsSubclassOf follows only base classes, so a type that merely implements InstanceType as
        ' an interface returns False.
        If Instance.GetType Is InstanceType Then
            Return True
        ElseIf Instance.GetType.IsSubclassOf(InstanceType) Then
            Return True
        End If
        Return False
    End Function

    Private Sub FormsChildContainer_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        ' Walks the tree again at the end of the lifecycle. Page_Load tests Request, which also
        ' looks at form and cookie values, while this test reads only the query string.
        If Not String.IsNullOrWhiteSpace(Request.QueryString("FormsContainer")) Then
            DisableAll(pchForm.Controls)
        End If
    End Sub

End Class
End Namespace
