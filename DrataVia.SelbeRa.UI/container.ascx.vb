' Hosts one dynamically loaded form user control inside a licensed portal module, then handles
' what happens after that form is saved. On the first request, Inicializar turns the configured
' form id into the path of that form's .ascx file and keeps it in ViewState. On every request,
' LoadAscx reloads the control from that path, wires its after-save event and adds it to the
' placeholder. After a save, FormsModel_AfterSave can send an email whose fields may contain
' %%alias%% tokens, filled from the loaded form's controls. RedirectForm then either redirects or
' replaces the form with a return control.
Imports DrataVia.ValdaRex.Controls
Imports DrataVia.ValdaRex.ValueObjects.Modules
Imports DrataVia.SelbeRa.Management
Imports DrataVia.SelbeRa.Toolbox.Web.UI
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Monitoring.Events
Imports DrataVia.Monitoring
Imports DrataVia.Library
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports SELVILOR.License

Namespace DrataVia.SelbeRa.UI
''' <summary>
''' Module entry point; the state it needs across postbacks lives in ViewState-backed properties
''' rather than fields.
''' </summary>
Public Class FormContainer
    Inherits ModulesFactory
    Implements ILicensedModule

    ''' <summary>
    ''' Set by LoadAscx on each request; token substitution searches inside it, so it stays Nothing
    ''' when FormID is 0 or loading failed.
    ''' </summary>
    Private wucFormulario As IFormsModel

#Region "Module properties"

    Public Overrides ReadOnly Property Interactive() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property ModuleGUID() As String
        Get
            Return "31A9282E-0F44-4c94-AD38-3AC5280BC275"
        End Get
    End Property
    Public Overrides ReadOnly Property ModuleName() As String
        Get
            Return "selbera"
        End Get
    End Property
    Public Overrides ReadOnly Property Category() As String
        Get
            Return "SelbeRa"
        End Get
    End Property
    Public Overrides ReadOnly Property ModuleOwner() As String
        Get
            Return "F45E434C-7D25-4b32-99FC-78B03B05D8CF"
        End Get
    End Property
    Public Overrides ReadOnly Property ConfigPage() As String
        Get
            Return "formcontainer.aspx"
        End Get
    End Property
    Public Overrides ReadOnly Property HideMetadataEditor As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Declares five editable settings with their defaults; FormID and the email handler read them
    ''' back through GetMetaValue.
    ''' </summary>
    Public Overrides ReadOnly Property MetadataCollection As System.Collections.Generic.List(Of DrataVia.ValdaRex.ValueObjects.Modules.Metadata)
        Get
            Dim mdList As New System.Collections.Generic.List(Of DrataVia.ValdaRex.ValueObjects.Modules.Metadata)
            AddMetaData(mdList, Metadata.InputTypes.CheckBox, "sendemail", "sendemail", False)
            AddMetaData(mdList, Metadata.InputTypes.ShortText, "emaildest", "emaildest", "")
            AddMetaData(mdList, Metadata.InputTypes.ShortText, "emailtitle", "emailtitle", "")
            AddMetaData(mdList, Metadata.InputTypes.ShortText, "emailfield", "emailfield", "")
            AddMetaData(mdList, Metadata.InputTypes.SmallNumber, "formid", "formid", 0)

            Return mdList
        End Get
    End Property

    Public Overrides Function GetText(ByVal NameKey As String) As String
        ' Falls back to the key itself when the glossary has no text, so GetText("x") with no
        ' entry returns "x". IIf evaluates both branches, so the lookup runs twice.
        Return IIf(Not String.IsNullOrEmpty(DrataVia.SelbeRa.Management.MngGlossary.GetText(NameKey)), DrataVia.SelbeRa.Management.MngGlossary.GetText(NameKey), NameKey)
    End Function

#End Region

#Region "Module parameters"

    Public Function LicenseOK() As Boolean Implements ILicensedModule.LicenseOK
        ' When the legacy setting is True, the license is reported as not OK regardless of the
        ' feature license; otherwise the feature check decides.
        Dim bOldVersion As Boolean = Library.Settings.GetSetting(Of Boolean)("Lorvavex.Forms.UseLorvavexForms", False)

        LicenseOK = If(bOldVersion = True, False, Manager.IsFeatureLicensed("502B4428-8C02-4fcf-AC19-A0CC2505BD96"))
    End Function

    Public Property FormID() As Integer
        Get
            ' Copies the "formid" metadata into ViewState on the first read. If the metadata is
            ' missing, it returns 0 without caching, so later reads try again.
            If ViewState("FormID") Is Nothing Then
                Const strName As String = "formid"
                Dim objValue As Object = GetMetaValue(strName)
                If objValue IsNot Nothing Then
                    ViewState.Add("FormID", objValue)
                Else
                    Return 0
                End If
            End If

            Return If(ViewState("FormID") Is Nothing, 0, CType(ViewState("FormID"), Integer))
        End Get
        Set(ByVal value As Integer)
            ViewState.Add("FormID", value)
        End Set
    End Property

    Public Property FormRegID() As Integer
        Get
            Return If(ViewState("FormRegID") Is Nothing, 0, CType(ViewState("FormRegID"), Integer))
        End Get
        Set(ByVal value As Integer)
            ViewState.Add("FormRegID", value)
        End Set
    End Property

    Public Property OutputType() As Integer
        Get
            Return If(ViewState("OutputType") Is Nothing, 0, CType(ViewState("OutputType"), Integer))
        End Get
        Set(ByVal value As Integer)
            ViewState.Add("OutputType", value)
        End Set
    End Property

    Public Property LoadReturnASCX() As String
        Get
            Return If(ViewState("LoadReturnASCX") Is Nothing, "", CType(ViewState("LoadReturnASCX"), String))
        End Get
        Set(ByVal value As String)
            ViewState.Add("LoadReturnASCX", value)
        End Set
    End Property

    Public Property FlagRedirect() As Boolean
        Get
            Return If(ViewState("FlagRedirect") Is Nothing, False, CType(ViewState("FlagRedirect"), Boolean))
        End Get
        Set(ByVal value As Boolean)
            ViewState.Add("FlagRedirect", value)
        End Set
    End Property
    ''' <summary>
    ''' Written only by Inicializar on the first request; ViewState carries it so that LoadAscx can
    ''' reload the same control on postbacks.
    ''' </summary>
    Private Property FullPathModuleLoad() As String
        Get
            Return If(ViewState("FullPathModuleLoad") Is Nothing, "", CType(ViewState("FullPathModuleLoad"), String))
        End Get
        Set(ByVal value As String)
            ViewState.Add("FullPathModuleLoad", value)
        End Set
    End Property
    Private Property FileNameModule() As String
        Get
            Return If(ViewState("FileNameModule") Is Nothing, "", CType(ViewState("FileNameModule"), String))
        End Get
        Set(ByVal value As String)
            ViewState.Add("FileNameModule", value)
        End Set
    End Property

#End Region

#Region "Basic operations"

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Checked on every request; without the feature license a warning is raised and nothing is
        ' loaded, so the placeholder stays empty.
        If Not Manager.IsFeatureLicensed("502B4428-8C02-4fcf-AC19-A0CC2505BD96") Then
            Raise(EventTypes.Warning, "SelbeRa Container", "Client license not found for SelbeRa module", EventCodes.SelbeRaInvalidLicense)
            Exit Sub
        End If
        ' The path is resolved only once, but the control must be recreated on every request
        ' because dynamically added controls do not survive postbacks on their own.
        If Not Page.IsPostBack Then
            Inicializar()
        End If
        LoadAscx()
    End Sub

    ''' <summary>
    ''' Does nothing when FormID is 0. UserId stays 0 when no user is logged in.
    ''' </summary>
    Public Sub Inicializar()
        Dim dlFormulario As New DLFormulario
        Dim formulario As New confFormulario
        Dim strDirGeralFormulario As String = ""
        Dim UserId As Integer = 0

        If FormID <> 0 Then

            If ValdaRex.Management.Settings.CurrentUser IsNot Nothing Then
                UserId = DataTools.CurrentUserId()
            End If
            formulario = dlFormulario.GetInfo_FormID(FormID, UserId)
            ' Clears any CodigoAut held in ViewState, so LoadAscx will not hand a stale value to
            ' the control.
            ViewState.Remove("CodigoAut")

            strDirGeralFormulario = Ferramentas.Diretorios.GetPathName(formulario.PortalID, formulario.AreaID, formulario.Id, UserId, False)
            ' The file name comes from the form's Apelido; for example, Apelido "contato" gives
            ' the path directory plus "contato.ascx".
            FileNameModule = formulario.Apelido & ".ascx"
            FullPathModuleLoad = strDirGeralFormulario & FileNameModule
        End If
    End Sub
    Private Sub LoadAscx()

        Try
            If FormID <> 0 Then
                ' An empty or invalid path makes LoadControl throw; the catch logs it, and the
                ' page shows no form.
                wucFormulario = LoadControl(Me.FullPathModuleLoad)
                AddHandler wucFormulario.OnAfterSave, AddressOf FormsModel_AfterSave

                If ViewState("CodigoAut") IsNot Nothing Then
                    ' The value is handed to the control through Context.Items under a key built
                    ' from the form id; for example, FormID 7 uses "lngFormID_7".
                    Context.Items("lngFormID_" & FormID) = ViewState("CodigoAut")
                End If
                wucFormulario.IsFormsContext = True
                plhForms.Controls.Add(wucFormulario)

            End If
        Catch ex As Exception
            Raise(EventTypes.Error, "SelbeRa.UI.FormContainer.LoadAscx", ex.ToString)
        End Try
    End Sub

#End Region

#Region "Métodos E-mail"

    ''' <summary>
    ''' Container is typed Object, so IsReadOnly, Refresh and RenderControl are bound late at run
    ''' time.
    ''' </summary>
    Private Sub FormsModel_AfterSave(ByVal Container As Object, ByVal e As SubjectVOEventArgs)
        Try
            ' A missing "sendemail" value converts from Nothing to False, which disables the
            ' email.
            Dim emailLink As Boolean = CType(GetMetaValue("sendemail"), Boolean)

            If emailLink Then
                Dim emailTo As String = SubstituiConteudoForm(CType(GetMetaValue("emaildest"), String))
                Dim emailTitle As String = SubstituiConteudoForm(CType(GetMetaValue("emailtitle"), String))
                Dim emailField As String = SubstituiConteudoForm(CType(GetMetaValue("emailfield"), String))

                ' When no body text is configured, the saved form is rendered read-only and its
                ' HTML becomes the email body.
                If String.IsNullOrEmpty(emailField) Then

                    Container.IsReadOnly = True
                    Container.Refresh()

                    Dim strBuilder As New System.Text.StringBuilder
                    Dim strWrite As New System.IO.StringWriter(strBuilder)
                    Dim htmlWrite As New System.Web.UI.HtmlTextWriter(strWrite)
                    Container.RenderControl(htmlWrite)

                    emailField = strBuilder.ToString()


                End If

                Email.SendEmail(emailTitle, emailTo, emailField)

            End If
            ' Runs whether or not an email was sent. An exception while building or sending the
            ' email jumps to the catch and skips it.
            RedirectForm()
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Raise(EventTypes.Error, "SelbeRa.UI.FormContainer.SendEmailAfterSave", ex.ToString)
        End Try
    End Sub

#End Region

#Region "Métodos RedirectForm"

    Private Sub RedirectForm()
        Dim ObjFormulario As New DLFormulario
        Dim objRegistry As New confFormulario
        ' Reloads the form record, then replaces its UrlRedirect with the "urlredirectfield"
        ' metadata value.
        objRegistry = ObjFormulario.GetInfo_FormID(FormID, DataTools.CurrentUserId)
        objRegistry.UrlRedirect = GetMetaValue("urlredirectfield")

        If objRegistry.UrlRedirect <> "" Then
            ' When the query string has "Child", no redirect happens and the form is left in
            ' place.
            If Request.QueryString("Child") Is Nothing Then


                ' Contains tests the Hashtable keys. A URL carrying PortalId= is treated as
                ' relative and prefixed with the application root; for example,
                ' "default.aspx?PortalId=3&TabId=5" becomes Root plus that text. Any other URL is
                ' used as is.
                If GetParameter(objRegistry.UrlRedirect).Contains("PortalId") Then
                    Response.Redirect(ValdaRex.Management.Settings.AppSettings.Paths.Root + objRegistry.UrlRedirect, True)
                Else
                    Response.Redirect(objRegistry.UrlRedirect, True)
                End If
            End If
        Else
            ' With no redirect URL, the form is removed and a return control showing the
            ' "endingtextfield" text takes its place.
            plhForms.Controls.Clear()

            Dim wFormsReturn As FormsReturn = DirectCast(LoadControl(ValdaRex.Management.Settings.AppSettings.Paths.Root & "WFControls/SelbeRa/FormsReturn.ascx"), FormsReturn)
            objRegistry.TextoFechamento = GetMetaValue("endingtextfield")
            wFormsReturn.Formulario = objRegistry
            plhForms.Controls.Add(wFormsReturn)
        End If
    End Sub
    ''' <summary>
    ''' Only the five listed names are captured, case-sensitively, and each value runs up to the
    ''' next "&amp;". A name that appears twice, as in "PortalId=1&amp;PortalId=2", makes
    ''' Hashtable.Add throw.
    ''' </summary>
    Private Function GetParameter(ByVal QueryString As String) As Hashtable
        Dim ht As New Hashtable
        Dim strRexPattern As String = "(?<ID>PortalId|TabId|MenuId|pagId|AreaId)=(?<Value>[^&]+)"

        Dim rex As New Regex(strRexPattern)
        Dim mc As MatchCollection = rex.Matches(QueryString)

        For i As Integer = 0 To mc.Count - 1
            ht.Add(mc(i).Groups("ID").Value, mc(i).Groups("Value").Value)
        Next
        Return ht
    End Function

#End Region

#Region "Formulário com substituição"

    ''' <summary>
    ''' A null template is treated as empty. Each %%alias%% token is replaced lazily and separately;
    ''' for example, "Oi %%nome%% (%%email%%)" resolves nome and email on their own. Without
    ''' Singleline, a token that spans a line break is not matched.
    ''' </summary>
    Private Function SubstituiConteudoForm(ByVal original As String) As String
        Dim newString As String = original
        If original Is Nothing Then
            newString = String.Empty
        End If

        Dim regexTemplate As String = "%%(.*?)%%"
        Dim regex As Regex
        regex = New Regex(regexTemplate)

        Return regex.Replace(newString, New MatchEvaluator(AddressOf RetornaConteudoApelido))
    End Function

    'Método auxiliar usado pela rotina SubstituiConteudoForm para executar a substituição no template
    Private Function RetornaConteudoApelido(ByVal match As Match) As String
        Dim conteudo As String = String.Empty
        If Not (match Is Nothing) AndAlso match.Success AndAlso Not (String.IsNullOrEmpty(match.Value)) Then
            ' Group 1 is the text between the markers. Passing a String selects the overload that
            ' reads the control's value.
            conteudo = RetornaConteudoApelido(match.Groups(1).Value.Replace("%%", String.Empty))
        End If
        Return conteudo
    End Function
    ''' <summary>
    ''' Looks up the control by alias and returns its value by type: text for a TextBox, the
    ''' selected value for radio and drop-down lists, and a ";"-joined list for a CheckBoxList, such
    ''' as "a;c". Any other control type, a control that is not found, or an exception yields the
    ''' token "%%alias%%" unchanged.
    ''' </summary>
    Private Function RetornaConteudoApelido(ByVal strApelido As String) As String
        Try
            ' When no control was loaded, this is Nothing, FindControlByName returns Nothing, and
            ' the token comes back unchanged.
            Dim parentControl As UserControl = wucFormulario
            Dim findControl As Control = FindControlByName(strApelido, parentControl)

            If TypeOf findControl Is System.Web.UI.WebControls.TextBox Then
                Return CType(findControl, System.Web.UI.WebControls.TextBox).Text
            ElseIf TypeOf findControl Is System.Web.UI.WebControls.RadioButtonList Then
                Return CType(findControl, System.Web.UI.WebControls.RadioButtonList).SelectedValue
            ElseIf TypeOf findControl Is System.Web.UI.WebControls.DropDownList Then
                Return CType(findControl, System.Web.UI.WebControls.DropDownList).SelectedValue
            ElseIf TypeOf findControl Is System.Web.UI.WebControls.CheckBoxList Then
                Dim strVlrCheckBoxList As String = String.Empty
                For idxItem As Integer = 0 To CType(findControl, System.Web.UI.WebControls.CheckBoxList).Items.Count - 1
                    If CType(findControl, System.Web.UI.WebControls.CheckBoxList).Items(idxItem).Selected Then
                        If Not String.IsNullOrEmpty(strVlrCheckBoxList) Then
                            strVlrCheckBoxList &= ";"
                        End If
                        strVlrCheckBoxList &= CType(findControl, System.Web.UI.WebControls.CheckBoxList).Items(idxItem).Value
                    End If
                Next
                Return strVlrCheckBoxList
            End If
        Catch ex As Exception
            'NOTE: pode acontecer de "Apelido2=valor2" estar aninhada dentro de "Apelido1=sub(Apelido2)" => sub(Apelido1) pode falhar e suprimimos uma possível exceção
            Raise(EventTypes.Warning, "SelbeRa.UI.FormContainer.RetornaConteudoApelido", String.Format("RetornaConteudoApelido(""{0}"") : {1}", If(strApelido, "{NOTHING}"), ex.ToString))
        End Try
        Return String.Format("%%{0}%%", strApelido)
    End Function

    ''' <summary>
    ''' Depth-first search: FindControl looks in the control's naming container, then each child is
    ''' searched in order. The first hit is returned, and an empty name or a null control returns
    ''' Nothing.
    ''' </summary>
    Private Function FindControlByName(ByVal strName As String, ByVal objControl As Control) As Control
        Dim ctlRetorno As Control = Nothing
        If Not String.IsNullOrEmpty(strName) AndAlso Not (objControl Is Nothing) Then
            ctlRetorno = objControl.FindControl(strName)
            If ctlRetorno Is Nothing AndAlso objControl.HasControls Then
                For Each ctlItem As Control In objControl.Controls
                    ctlRetorno = FindControlByName(strName, ctlItem)
                    If Not ctlRetorno Is Nothing Then
                        Exit For
                    End If
                Next
            End If
        End If
        Return ctlRetorno
    End Function
#End Region

End Class
End Namespace
