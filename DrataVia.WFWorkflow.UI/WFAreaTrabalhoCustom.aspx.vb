' Lets the current user pick which optional fields of a work area configuration to show, and
' stores that choice in the WFWorkArea profile property. On the first request it sets the labels,
' decrypts CONTENTID to load the configuration, and checks that the profile property is declared.
' It then fills the list box and preselects the identifiers already saved. The OK button writes
' the selected identifiers back and runs the client CancelEdit script to close the page. Both
' steps rely on ProfilePropertyOK, which is set during the first load and carried across postbacks
' in view state.
Imports DrataVia.Library
Imports Telerik.Web.UI
Imports System.Web.Profile
Imports System.Text
Imports System.Web.Mvc
Imports System.Configuration
Imports System.Web.UI.WebControls

Public Class WFAreaTrabalhoCustom
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Held in view state so the loaded configuration survives postbacks. It is assigned only in
    ''' InicializaConfig.
    ''' </summary>
    Private Property ItemConfig As Objects.AreadeTrabalho.Configuracao
        Get
            Return ViewState("ItemConfig")
        End Get
        Set(value As Objects.AreadeTrabalho.Configuracao)
            ViewState.Add("ItemConfig", value)
        End Set
    End Property

    ''' <summary>
    ''' Reads as False until InicializaConfig finds the property, so btnok_Click closes without
    ''' saving when the check failed or never ran.
    ''' </summary>
    Private Property ProfilePropertyOK() As Boolean
        Get
            If ViewState("ProfilePropertyOK") Is Nothing Then
                ViewState.Add("ProfilePropertyOK", False)
            End If
            Return ViewState("ProfilePropertyOK")
        End Get
        Set(ByVal value As Boolean)
            ViewState.Add("ProfilePropertyOK", value)
        End Set
    End Property

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.Title = WFWorkflow.Services.MngGlossary.GetText("workareacustom")
        ' Labels and the list are built only on the first request. On postback the list box keeps
        ' its own items and selection, which btnok_Click then reads.
        If Not Page.IsPostBack Then
            LoadLabels()
            InicializaConfig()
        End If

    End Sub

    Private Sub LoadLabels()
        lblselecione.Text = WFWorkflow.Services.MngGlossary.GetText("selcols")
        lbltitle.Text = WFWorkflow.Services.MngGlossary.GetText("list")
        btnok.Text = DrataVia.Globalization.Glossary.GetText("ok")
        btncancel.Value = DrataVia.Globalization.Glossary.GetText("cancel")
    End Sub

    Private Sub InicializaConfig()
        ' Without a CONTENTID there is nothing to configure, so the page is closed on the client
        ' before any state is set.
        If String.IsNullOrWhiteSpace(Request("CONTENTID")) Then
            Page.ClientScript.RegisterStartupScript(GetType(String), "ClosePage", "CancelEdit();", True)
            Exit Sub
        End If
        Dim itemId = Encryption.DecNumber(Request("CONTENTID"))
        ItemConfig = WFWorkflow.Services.Configuration.AreaDeTrabalho.GetInfo(itemId)

        ' Checks the declared profile properties instead of reading the value, so a missing
        ' declaration is reported here and not hit later in RecuperaCampos.
        For Each item As SettingsProperty In ProfileBase.Properties
            If item.Name = "WFWorkArea" Then
                ProfilePropertyOK = True
                Exit For
            End If
        Next
        If Not ProfilePropertyOK Then
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "WF-WorkArea", "The profile property WFWorkArea must be added to configuration. Add the tag &ltadd name=""WFWorkArea"" defaultValue="""" type=""System.String"" /&gt to web.config!", DrataVia.Monitoring.EventCodes.WFWorkArea_PropertyProfileNotFound, Nothing)
            ' In edit mode the page stays open and shows an error text in the label instead of
            ' closing.
            If Not DrataVia.ValdaRex.Management.Settings.Request.IsEditMode Then
                Page.ClientScript.RegisterStartupScript(GetType(String), "ClosePage", "CancelEdit();", True)
                Exit Sub
            Else
                lblselecione.Text = "Erro na configuração da propriedade utilizada para salvar a configuração!"
                Exit Sub
            End If
        End If

        Dim camposSelecionados As List(Of String)

        camposSelecionados = RecuperaCampos()

        lstCampos.Items.Clear()

        ' Only optional fields are offered. Each item's value is the field identifier, and its
        ' text is the title, or the field name when the title is blank.
        For Each c In (From x In ItemConfig.Campos Where x.Opcional Select x).ToArray
            If Not String.IsNullOrWhiteSpace(c.TituloCampo) Then
                lstCampos.Items.Add(New ListItem(c.TituloCampo, c.Identificador))
            Else
                lstCampos.Items.Add(New ListItem(c.NomeCampo, c.Identificador))
            End If
            ' The item just added is the last one, hence Count - 1. For example, a saved "a;c;"
            ' splits into "a", "c" and an empty string, so fields a and c are preselected.
            If camposSelecionados.Contains(c.Identificador) Then
                lstCampos.Items(lstCampos.Items.Count - 1).Selected = True
            End If
        Next

    End Sub

    ''' <summary>
    ''' Opens the current user's profile, keyed by Windows logon or by login depending on the
    ''' authentication mode. A blank stored value gives an empty list.
    ''' </summary>
    Public Function RecuperaCampos() As List(Of String)
        Dim defaultProf As ProfileBase
        If DrataVia.Library.Settings.IsWindowsAuthentication Then
            defaultProf = ProfileBase.Create(AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.WinLogon, True)
        Else
            defaultProf = ProfileBase.Create(AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.Login, True)
        End If

        Dim ret As New List(Of String)

        If Not String.IsNullOrWhiteSpace(defaultProf.GetPropertyValue("WFWorkArea")) Then
            ret.AddRange(CType(defaultProf.GetPropertyValue("WFWorkArea"), String).Split(";"c))
        End If

        Return ret
    End Function


    Private Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        If Not ProfilePropertyOK Then
            Page.ClientScript.RegisterStartupScript(GetType(String), "ClosePage", "CancelEdit();", True)
            Exit Sub
        End If
        Dim defaultProf As ProfileBase
        If DrataVia.Library.Settings.IsWindowsAuthentication Then
            defaultProf = ProfileBase.Create(AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.WinLogon, True)
        Else
            defaultProf = ProfileBase.Create(AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.Login, True)
        End If
        ' Every selected value gets a trailing semicolon, so identifiers 3 and 7 become "3;7;",
        ' the format RecuperaCampos splits. No selection saves an empty string.
        Dim Builder As New StringBuilder
        For i As Integer = 0 To lstCampos.Items.Count - 1
            If lstCampos.Items(i).Selected Then
                Builder.AppendFormat("{0};", lstCampos.Items(i).Value)
            End If
        Next
        defaultProf.SetPropertyValue("WFWorkArea", Builder.ToString)
        defaultProf.Save()
        Page.ClientScript.RegisterStartupScript(GetType(String), "ClosePage", "CancelEdit();", True)
    End Sub


End Class
