' Asks the current user to retype their password before a workflow decision goes ahead. Initialize
' loads the decision named by ParamId, keeps it and the item in ViewState, and fills the prompt
' with the user's full name and the decision name. Under Windows authentication, Page_Load raises
' Continua on every load, so no password is asked for. Otherwise the OK click checks the password
' and raises Continua only on success.
Imports System.Web
Imports System.Web.Mvc
Imports DrataVia.Library.Settings
Imports DrataVia.WFWorkflow.UI.Extensions
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects.Interfaces

Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Globalization
Imports DrataVia.AccessManagement.AdvancedManagement
Imports System.Web.Security

Partial Class ConfirmaDecisao
    Inherits DrataVia.WFWorkflow.Services.UI.LorvavexComponentFactory
    Implements Interfaces.IWFLModule

#Region "Private Properties"

    ''' <summary>
    ''' Kept in ViewState so the item from Initialize survives postbacks.
    ''' </summary>
    Private Property ItemParams() As ItemParametro
        Get
            Return CType(ViewState("ItemParams"), ItemParametro)
        End Get
        Set(ByVal value As ItemParametro)
            ViewState.Add("ItemParams", value)
        End Set
    End Property

    ''' <summary>
    ''' Kept in ViewState with the item; its Nome is used in the password prompt.
    ''' </summary>
    Private Property Decisao() As Objects.Decisao
        Get
            Return CType(ViewState("Decisao"), Objects.Decisao)
        End Get
        Set(ByVal value As Objects.Decisao)
            ViewState.Add("Decisao", value)
        End Set
    End Property

#End Region

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Raised on every load, postbacks included, whenever Windows authentication is on.
        If DrataVia.Library.Settings.IsWindowsAuthentication Then
            RaiseEvent ReturnItem(RetornoAtividade.Continua, New List(Of Integer)())
        End If
    End Sub

    Private Sub TrataRegionalization()
        lblpwd.Text = String.Format(Services.MngGlossary.GetText("typepwd"), ValdaRex.Management.Settings.CurrentUser.FullName, Me.Decisao.Nome)
        btnok.Text = Glossary.GetText("ok")
    End Sub

    Private Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click

        ' Checks the typed password against the current user's login through the configured
        ' Membership provider. The list is empty because no user is being assigned.
        If Membership.ValidateUser(ValdaRex.Management.Settings.CurrentUser.Login, txtpdw.Text) Then
            RaiseEvent ReturnItem(RetornoAtividade.Continua, New List(Of Integer)())
        Else
            ' On failure no event is raised, so the step stays open for another try.
            SetModuleStartupScript("LoginNOK", "alert('" & Glossary.GetText("errlogin") & "!');")
            Exit Sub
        End If

    End Sub

#Region "INTERFACE PARAMETROS"

    Public Event ReturnItem(flag As Constantes.RetornoAtividade, userList As List(Of Integer)) Implements IWFLModule.ReturnItem

    Public Sub Initialize(Item As Execucao.ItemParametro, ParamId As Integer) Implements IWFLModule.Initialize
        Me.ItemParams = Item
        ' The decision must be loaded before TrataRegionalization reads its Nome.
        Me.Decisao = Services.Processo.Configuration.Decisao.GetInfo(ParamId)
        TrataRegionalization()
    End Sub

    Public ReadOnly Property IsInteractive As Boolean Implements IWFLModule.IsInteractive
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property ModuleGuid() As String Implements IWFLModule.ModuleGuid
        Get
            Return "B4AA1704-C8B5-46ae-8E70-CE00253EE023"
        End Get
    End Property

    Public Function DeleteItem(AtividadeId As Integer) As Boolean Implements IWFLModule.DeleteItem
        Return True
    End Function

    Public Function RecuperaConfig(AtividadeId As Integer) As String Implements IWFLModule.RecuperaConfig
        Return String.Empty
    End Function


    Public Function RelatedItems(atividadeId As Integer) As IEnumerable(Of Objects.RelatedItemsInfo) Implements IWFLModule.RelatedItems
        Return Nothing
    End Function

    Public Sub GravaConfig(ImportIdentifier As String, ProcessoId As Integer, AtividadeId As Integer, Configuracao As String, UpdateValue As Boolean) Implements IWFLModule.GravaConfig

    End Sub


#End Region


End Class
