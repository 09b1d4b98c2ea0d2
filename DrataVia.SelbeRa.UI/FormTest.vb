' Shows one configured form as a user control in a test page and, when the user saves, writes the
' saved record as XML and opens a time-limited download of it in a popup. On the first request
' GetProperties and Inicializar read the encrypted FormID from the query string, look up the
' form's portal, area and alias, and keep these in ViewState. Every request, postbacks included,
' LoadAscx re-creates the control from that stored path and hooks its OnAfterSave to
' CallOnAfterSave. Before rendering, EnableAll turns every input and label back on.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Newtonsoft.Json
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.Monitoring.EventRaiser
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.SelbeRa.Toolbox
Imports DrataVia.SelbeRa.Toolbox.Tools
Imports DrataVia.SelbeRa.Toolbox.File
Imports DrataVia.SelbeRa.Toolbox.Web.UI
Imports DrataVia.SelbeRa.Management
Imports DrataVia.SelbeRa.Management.Ferramentas
Imports DrataVia.ValdaRex
Imports DrataVia.ValdaRex.PortalCore

Namespace DrataVia.SelbeRa.UI
Public Class FormTest
    Inherits BasePage

    Protected WithEvents breaklineinputhidden As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents PlhForms As Global.System.Web.UI.WebControls.PlaceHolder

#Region "Attributes"
    ''' <summary>
    ''' Get or sets the Form identifier
    ''' </summary>
    Public Property FormId() As Integer
        Get
            ' A missing entry means the page has not been initialized, and zero is the value every
            ' caller treats as "no form".
            If ViewState("FormId") Is Nothing Then
                Return 0
            Else
                Return ViewState("FormId")
            End If
        End Get
        Set(ByVal value As Integer)
            ViewState.Add("FormId", value)
        End Set
    End Property

    Private Property PortalID() As Integer
        Get
            If ViewState("PortalID") Is Nothing Then
                Return 0
            Else
                Return ViewState("PortalID")
            End If
        End Get
        Set(ByVal value As Integer)
            ViewState.Add("PortalID", value)
        End Set
    End Property

    Private Property AreaID() As Integer
        Get
            If ViewState("AreaID") Is Nothing Then
                Return 0
            Else
                Return ViewState("AreaID")
            End If
        End Get
        Set(ByVal value As Integer)
            ViewState.Add("AreaID", value)
        End Set
    End Property

    Private Property FullPathModuleLoad() As String
        Get
            If ViewState("FullPathModuleLoad") Is Nothing Then Return ""
            Return ViewState("FullPathModuleLoad")
        End Get
        Set(ByVal value As String)
            ViewState.Add("FullPathModuleLoad", value)
        End Set
    End Property

    Private Property FileNameModule() As String
        Get
            If ViewState("FileNameModule") Is Nothing Then Return ""
            Return ViewState("FileNameModule")
        End Get
        Set(ByVal value As String)
            ViewState.Add("FileNameModule", value)
        End Set
    End Property

#End Region

#Region "Events"
    ''' <summary>
    ''' Form Load method
    ''' </summary>
    ''' <param name="sender">Form</param>
    ''' <param name="e">EventArgs</param>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The lookups run only on the first request because their results survive postbacks in
        ' ViewState.
        If (Not (Page.IsPostBack)) Then
            GetProperties()
            Inicializar()
            breaklineinputhidden.Text = Settings.GetSetting("SelbeRa.BreakLines", False)
        End If

        ' Setting expiry one minute in the past, together with private and no-store caching, keeps
        ' the browser from showing a stale copy of the test form.
        Response.Cache.SetExpires(System.DateTime.Now.AddMinutes(-1))
        Response.Cache.SetCacheability(HttpCacheability.Private)
        Response.Cache.SetValidUntilExpires(False)
        Response.Cache.SetNoStore()
        ' Called on postbacks too, because a dynamically loaded control must be added again on
        ' each request for its events and posted values to work.
        LoadAscx()

    End Sub

    Private Sub GetProperties()
        ' The query value is encrypted, so it is decrypted here before the database lookup.
        FormId = Encryption.DecNumber(Request.QueryString("FormID"))

        Dim dao As New DLFormulario
        Dim info As New confFormulario

        info = dao.GetInfo_FormID(FormId, DataTools.CurrentUserId)

        'Fast bloating solution
        PortalID = info.PortalID
        AreaID = info.AreaID

    End Sub

    ''' <summary>
    ''' Insert the Form Control into the Page's PlaceHolder
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadAscx()
        Try
            ' With no form id, FullPathModuleLoad is empty and nothing is loaded.
            If ((Not (FormId.Equals(0)))) Then
                Dim ctrl As FormsBase = Me.LoadControl(FullPathModuleLoad)
                ' Control IDs cannot contain dots, so an alias such as "Cadastro.ascx" becomes
                ' "Cadastro_ascx"; CallOnAfterSave finds the control by this same ID.
                ctrl.ID = FileNameModule.Replace(".", "_")
                If Not Me.ViewState("CodigoAut") Is Nothing Then
                    ' The key of the last saved record is placed in Context.Items under
                    ' "lngFormID_" plus the form id, where code running in the same request can
                    ' read it.
                    Me.Context.Items("lngFormID_" & FormId) = Me.ViewState("CodigoAut")
                End If
                AddHandler CType(ctrl, IFormsModel).OnAfterSave, New IFormsModel.OnAfterSaveEventHandler(AddressOf CallOnAfterSave)
                ctrl.IsFormsContext = True
                PlhForms.Controls.Add(ctrl)
            End If
        Catch ex As Exception
            ' If loading fails, the error is raised as a monitoring event and the page renders
            ' without the form.
            DrataVia.Monitoring.Events.Raise(EventTypes.Error, "SelbeRa.UI.FormTest.LoadAscx", ex.ToString)
        End Try


    End Sub


    ''' <summary>
    ''' Runs after the loaded control saves a record; sender is used late-bound as that control.
    ''' </summary>
    Private Sub CallOnAfterSave(ByVal sender As Object, ByVal e As SubjectVOEventArgs)
        Dim c As FormsBase = PlhForms.FindControl(FileNameModule.Replace(".", "_"))
        ' A cancelled save only shows a translated alert, writes no XML and leaves the control in
        ' forms context.
        If e.Cancel Then
            DrataVia.SelbeRa.Toolbox.Web.UI.Tools.RegisterStartupScript(Page, c, String.Format("alert('{0}')", MngGlossary.GetText("formSaveCancelled")))
            Return
        End If
        sender.IsFormsContext = False

        Dim CampoChave As String = Settings.GetSetting("SelbeRa.CampoChave", "CodigoAutomatico")
        ' The key field name comes from settings (default "CodigoAutomatico"), and its value is
        ' kept so LoadAscx passes it on at the next postback.
        Me.ViewState("CodigoAut") = e.ValueObject.GetProperty(CampoChave)
        ' For "Cadastro.ascx" the arguments are "CADASTRO", "Cadastro" and the record's key value.
        Dim xmlresult As String = sender.GetToXml(FileNameModule.Replace(".ascx", "").ToUpper, FileNameModule.Replace(".ascx", ""), e.ValueObject.GetProperty(CampoChave))

        'Guardar XML temporário
        Dim sPathxml As String = Diretorios.GetPathName(PortalID, AreaID, FormId, DataTools.CurrentUserId(), True) & "XMLResult.xml"
        Dim sPathxml_url As String = Diretorios.GetPathName(PortalID, AreaID, FormId, DataTools.CurrentUserId(), False) & "XMLResult.xml"

        File.Write(sPathxml, xmlresult, DataTools.CurrentUserId())

        ' The download link expires 15 minutes from now, and the popup is given the fixed name
        ' DOWNLOADTEST.
        Dim strScrpt As String = String.Format("window.open(""{0}"", ""DOWNLOADTEST"", ""status=no , scrollbars=no ,width=800, height=600 , top=0 , left=0"");", ValdaRex.PortalCore.Handlers.DownloadHandler.GetLink(sPathxml_url, DateAndTime.Now.AddMinutes(15), ""))
        DrataVia.SelbeRa.Toolbox.Web.UI.Tools.RegisterStartupScript(Page, c, strScrpt)
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Initializes the page
    ''' </summary>
    Private Sub Inicializar()
        Dim dao As New DLFormulario
        Dim dados As New confFormulario
        Dim pathdir As String = ""

        If Not (FormId.Equals(0)) Then
            dados = dao.GetInfo_FormID(FormId, DataTools.CurrentUserId)

            ViewState.Remove("CodigoAut")

            ' The directory depends on portal, area, form and current user, and the alias plus
            ' ".ascx" names the control file in it.
            pathdir = Diretorios.GetPathName(dados.PortalID, dados.AreaID, dados.Id, DataTools.CurrentUserId(), False)
            FileNameModule = dados.Apelido & ".ascx"

            FullPathModuleLoad = pathdir & FileNameModule
        End If
    End Sub


#End Region

#Region "Page PreRender"
    Private Sub Page_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        ' Runs after the event handlers, so it undoes any disabling or hiding done earlier in the
        ' request.
        EnableAll(Controls)
    End Sub

    ''' <summary>
    ''' Walks the whole control tree depth-first, enabling and showing every TextBox, DropDownList,
    ''' RadioButtonList, Label and CheckBoxList, subclasses included.
    ''' </summary>
    Private Sub EnableAll(ByVal ControlList As ControlCollection)
        For i As Integer = 0 To ControlList.Count - 1
            If IsTyped(ControlList.Item(i), GetType(System.Web.UI.WebControls.TextBox)) OrElse IsTyped(ControlList.Item(i), GetType(System.Web.UI.WebControls.DropDownList)) OrElse IsTyped(ControlList.Item(i), GetType(System.Web.UI.WebControls.RadioButtonList)) OrElse IsTyped(ControlList.Item(i), GetType(System.Web.UI.WebControls.Label)) OrElse IsTyped(ControlList.Item(i), GetType(System.Web.UI.WebControls.CheckBoxList)) Then
                CObj(ControlList.Item(i)).Enabled = True
                CObj(ControlList.Item(i)).Visible = True
            End If

            If ControlList(i).Controls.Count > 0 Then
                EnableAll(ControlList(i).Controls)
            End If
        Next
    End Sub

    Private Function IsTyped(ByVal Instance As Object, ByVal InstanceType As Type) As Boolean
        ' True for the exact type or any derived type, so a control that extends TextBox also
        ' counts.
        Return Instance.GetType() Is InstanceType OrElse Instance.GetType().IsSubclassOf(InstanceType)
    End Function

#End Region

End Class
End Namespace
