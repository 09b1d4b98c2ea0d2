' Hosts a form user control that is loaded at run time, so that one form record can be viewed or
' edited; the form and record are identified by encrypted request values. On the first request,
' Inicializar looks up the form and stores the control's file name, full path, alias and record
' code in ViewState. On every request, LoadAscx reloads the control from those values, passes it
' the form and record ids, hooks its save events and adds it to the placeholder. When the Edit
' parameter is missing or "undefined", the page disables its inputs and the save is cancelled, so
' the after-save handler emits the cancel script rather than the rebind script.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.SeldaNia

Public Class FormsEdit
    Inherits Page

#Region "Properties"

    ''' <summary>
    ''' Decodes the encrypted FormID request value. When the parameter is absent, the getter reaches
    ''' End Get without a Return and yields the Integer default 0, which the rest of the page treats
    ''' as "no form". AreaID and PortalID follow the same pattern.
    ''' </summary>
    Public ReadOnly Property FormID() As Integer
        Get
            If Not Request("FormID") Is Nothing Then
                Return Library.Encryption.DecNumber(Request("FormID"))
            End If
        End Get
    End Property

    Public ReadOnly Property AreaID() As Integer
        Get
            If Not Request("AreaID") Is Nothing Then
                Return Library.Encryption.DecNumber(Request("AreaID"))
            End If
        End Get
    End Property


    Public ReadOnly Property PortalID() As Integer
        Get
            If Not Request("PortalID") Is Nothing Then
                Return Library.Encryption.DecNumber(Request("PortalID"))
            End If
        End Get
    End Property

    ''' <summary>
    ''' These ViewState-backed values are written only by Inicializar on the first request and read
    ''' back on postbacks. They return Nothing until they have been set.
    ''' </summary>
    Private Property FullPathModuleLoad() As String
        Get
            If Not Me.ViewState("FullPathModuleLoad") Is Nothing Then
                Return (Convert.ToString(Me.ViewState("FullPathModuleLoad")))
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As String)
            Me.ViewState.Add("FullPathModuleLoad", value.ToString)
        End Set
    End Property


    Private Property FileNameModule() As String
        Get
            If Not Me.ViewState("FileNameModule") Is Nothing Then
                Return Convert.ToString(Me.ViewState("FileNameModule"))
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As String)
            Me.ViewState.Add("FileNameModule", value.ToString)
        End Set
    End Property

    ''' <summary>
    ''' Holds the form alias without the ".ascx" suffix, for the report GUID lookup in LoadAscx.
    ''' </summary>
    Private Property Apelido() As String
        Get
            If Not Me.ViewState("FormApelido") Is Nothing Then
                Return Me.ViewState("FormApelido").ToString()
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As String)
            Me.ViewState.Add("FormApelido", value)
        End Set
    End Property

#End Region

#Region "Private subs"


    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

        ' ViewState survives postbacks, so the form lookup runs only once per page instance.
        If Not Me.IsPostBack Then
            Inicializar()
        End If
        ' Items.Add throws if the key is already present, so an existing entry is overwritten
        ' instead; either way the flag ends up True for this request.
        If Web.HttpContext.Current.Items("SkipNotify") Is Nothing Then
            Web.HttpContext.Current.Items.Add("SkipNotify", True) ' Telerik WebForm Ajax Manager - Not update this page via ajax
        Else
            Web.HttpContext.Current.Items("SkipNotify") = True
        End If

        ' Controls added at run time must be recreated on every request, postbacks included, so
        ' that their posted values and events are processed.
        LoadAscx()

        ' Read-only mode is the default: a missing Edit value, or "undefined" in any letter case
        ' (for example "Undefined"), disables the inputs after the form control has been added.
        If Request("Edit") Is Nothing OrElse Request("Edit").ToString().ToUpper() = "UNDEFINED" Then
            EnableAll(Me.Controls, False)
        End If

    End Sub


    Private Sub LoadAscx()
        Dim UC As SelbeRa.Toolbox.Web.UI.IFormsModel
        Dim WFControl As System.Web.UI.UserControl

        Try

            ' With FormID 0, nothing is loaded and the placeholder stays empty.
            If Not FormID.Equals(0) Then
                UC = CType(Me.LoadControl(Me.FullPathModuleLoad), SelbeRa.Toolbox.Web.UI.IFormsModel)
                UC.FormID = Me.FormID
                ' The same decoded record code feeds the report GUID lookup on the next line,
                ' together with the form alias.
                UC.CodigoAutomatico = Library.Encryption.DecNumber(Request("CodigoAutomatico"))
                UC.GUID = SeldaNia.Management.DLReports.GetReportFormGuid(Me.Apelido, UC.CodigoAutomatico)

                AddHandler UC.OnBeforeSave, AddressOf CallOnBeforeSave
                AddHandler UC.OnAfterSave, AddressOf CallOnAfterSave

                ' Makes the stored record code available to other code in this request, under a
                ' key such as "lngFormID_42" for form 42.
                If Not Me.ViewState("CodigoAut") Is Nothing Then
                    Context.Items("lngFormID_" & FormID) = Me.ViewState("CodigoAut")
                End If

                WFControl = CType(UC, System.Web.UI.UserControl)

                ' Gives the control a stable ID on every request, for example "Cliente.ascx"
                ' becomes "Cliente_ascx", so that its ViewState and posted values line up across
                ' postbacks.
                WFControl.ID = Me.FileNameModule.Replace(".", "_")

                Me.PlhForms.Controls.Add(WFControl)

                Dim objFormsControl As SelbeRa.Toolbox.Web.UI.FormsControl

                ' Searches the loaded control for a child FormsControl named "FormsControl1"; if
                ' none is found, no data sources or defaults are loaded.
                objFormsControl = CType(Library.Objects.FindChildObject(Of SelbeRa.Toolbox.Web.UI.FormsControl)(WFControl, "FormsControl1"), SelbeRa.Toolbox.Web.UI.FormsControl)

                If Not objFormsControl Is Nothing Then
                    'in this page view, we always fill the values.
                    objFormsControl.LoadDataSources(False)
                    objFormsControl.LoadDefaultValues()
                End If


            End If

        Catch ex As Exception
            ' Any failure while loading is reported as a monitoring event and not rethrown, so the
            ' page still renders, without the form.
            Monitoring.Events.Raise(Monitoring.EventTypes.Errors, "SeldaNia.UI.FormsEdit.LoadAscx", ex.ToString, Monitoring.EventCodes.ReportsError, Nothing)
        End Try


    End Sub

    Private Sub CallOnBeforeSave(sender As Object, e As SelbeRa.Toolbox.Web.UI.SubjectVOEventArgs)
        ' Uses the same Edit test as Page_Load, so a read-only view cannot save even if a postback
        ' reaches the save logic.
        If Request("Edit") Is Nothing OrElse Request("Edit").ToString().ToUpper() = "UNDEFINED" Then
            e.Cancel = True
        End If
    End Sub

    Private Sub CallOnAfterSave(sender As Object, e As SelbeRa.Toolbox.Web.UI.SubjectVOEventArgs)
        If e.Cancel Then
            ' Both branches inject client script that calls page functions. A cancelled save
            ' closes the editor; a completed save closes it and asks the caller to rebind.
            Me.Page.RegisterStartupScript("close", "<script>CancelEdit();</script>")
        Else
            Me.Page.RegisterStartupScript("closeandrebind", "<script>CloseAndRebind();</script>")
        End If
    End Sub

    Private Sub Inicializar()
        Dim objDLFormulario As SelbeRa.Management.DLFormulario
        Dim vo As SelbeRa.Structs.confFormulario
        Dim CaminhoFisico As String

        HttpContext.Current.Items.Remove("ReloadFormInfo")
        objDLFormulario = New SelbeRa.Management.DLFormulario
        vo = New SelbeRa.Structs.confFormulario
        CaminhoFisico = ""

        ' The alias and the physical directory both come from the stored form configuration for
        ' the current user.
        If Not Me.FormID.Equals(0) Then
            'LoadForm and Load all info
            vo = objDLFormulario.GetInfo_FormID(Me.FormID, GetUserId)

            'Guardar o nome do formulario no ViewState
            Me.ViewState.Item("Apelido") = vo.Apelido + ".ascx"
            Me.Apelido = vo.Apelido


            ' Clearing CodigoAut when no record code arrives stops an earlier record id from being
            ' copied into the context by LoadAscx.
            If Request("CodigoAutomatico") IsNot Nothing Then
                Me.ViewState.Item("CodigoAut") = Library.Encryption.DecNumber(Request("CodigoAutomatico"))
            Else
                Me.ViewState.Remove("CodigoAut")
            End If

            ' The directory returned here is joined directly to "<alias>.ascx" to form the virtual
            ' path passed to LoadControl.
            CaminhoFisico = SelbeRa.Management.Ferramentas.Diretorios.GetPathName(vo.PortalID, vo.AreaID, vo.Id, GetUserId, False)

            Me.FileNameModule = vo.Apelido + ".ascx"
            Me.FullPathModuleLoad = CaminhoFisico + Me.FileNameModule

        End If

    End Sub

    Private Sub EnableAll(ByVal ControlList As ControlCollection, Optional ByVal blnEnable As Boolean = True)
        Dim Counter As Integer

        For Counter = 0 To ControlList.Count - 1
            ' Each matched standard or custom input is set to the requested enabled state but is
            ' always made visible, so read-only fields are still shown.
            If IsTyped(ControlList(Counter), GetType(TextBox)) OrElse IsTyped(ControlList(Counter), GetType(DropDownList)) OrElse
                IsTyped(ControlList(Counter), GetType(RadioButtonList)) OrElse IsTyped(ControlList(Counter), GetType(Label)) OrElse
                IsTyped(ControlList(Counter), GetType(DrataVia.SelbeRa.UI.FormsFileUpload)) OrElse IsTyped(ControlList(Counter), GetType(DrataVia.SelbeRa.UI.FormsChild)) OrElse
               IsTyped(ControlList(Counter), GetType(CheckBoxList)) Then
                CObj(ControlList(Counter)).Enabled = blnEnable
                CObj(ControlList(Counter)).Visible = True

            ElseIf ControlList(Counter).GetType.FullName.ToUpper.Equals("ASP.WFCONTROLS_SELBERA_HTMLCONTROL_ASCX") Then
                CType(CObj(ControlList(Counter)), SelbeRa.UI.HTMLControl).Enabled = blnEnable
                CType(CObj(ControlList(Counter)), SelbeRa.UI.HTMLControl).Visible = True

            ElseIf ControlList(Counter).GetType.FullName.ToUpper.Equals("ASP.WFCONTROLS_SELBERA_FORMSACCESSLIST_ASCX") Then
                CType(CObj(ControlList(Counter)), SelbeRa.UI.FormsAccessList).Enabled = blnEnable
                CType(CObj(ControlList(Counter)), SelbeRa.UI.FormsAccessList).Visible = True

            End If
            ' Recursion happens whether or not the parent matched, so inputs nested in containers
            ' are reached too.
            If ControlList(Counter).Controls.Count > 0 Then
                EnableAll(ControlList(Counter).Controls, blnEnable)
            End If
        Next Counter
    End Sub

    Private Function IsTyped(ByVal Instance As Object, ByVal InstanceType As Type) As Boolean
        ' Matches the exact type or any subclass; otherwise the function falls through and returns
        ' the Boolean default False.
        If Instance.GetType Is InstanceType OrElse Instance.GetType.IsSubclassOf(InstanceType) Then
            Return True
        End If
    End Function


#End Region

#Region "Helper functions"

    Private Function GetUserId() As Integer
        ' A missing user, or an id of zero or below, yields 0.
        If ValdaRex.Management.Settings.CurrentUser IsNot Nothing AndAlso ValdaRex.Management.Settings.CurrentUser.Id > 0 Then
            Return ValdaRex.Management.Settings.CurrentUser.Id
        Else
            Return 0
        End If
    End Function


#End Region

End Class
