' Declares the code-behind fields of a web page class derived from ModuleFactory: references to
' the search-area controls, an UpdatePanel region and private per-instance state. WithEvents lets
' other code attach handlers with Handles clauses. Some fields start empty or Nothing from their
' declarations, and the constructor adds no work.
#Region " namespaces "

Imports System.Collections.Generic
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Web.Mvc
Imports Newtonsoft.Json

Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.ValdaRex.UI
Imports DrataVia.WFWorkflow.Objects.Extensoes.Modelos
Imports Telerik.Web.UI
Imports DrataVia.WFWorkflow.Objects.Modelos.Items
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Extensoes
Imports Lorvavex.APIs
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex
Imports DrataVia.WFWorkflow.Objects.Infraestrutura
Imports DrataVia.WFWorkflow.Objects.Parser
Imports DrataVia.WFWorkflow.Objects.Modelos.Processos
Imports DrataVia.WFWorkflow.Services.UI
Imports DrataVia.ValdaRex.Services
Imports DrataVia.ValdaRex.UI.WebControls
Imports Telerik.Web.UI.Calendar
Imports DrataVia.ServerControls
Imports System.Web.Script.Serialization
Imports DrataVia.WFWorkflow.Objects.Listagem
Imports DrataVia.WFWorkflow.UI.My2.Framework
Imports DrataVia.WFWorkflow.UI.My2.Framework.Elements
Imports DrataVia.WFWorkflow.Objects.Modelos
Imports DrataVia.WFWorkflow.Services.Extensions

#End Region

Partial Public Class WFAreaTrabalho
    Inherits ModuleFactory

#Region " Propriedades "

#Region "Metodos de Busca Simples"

    ''' <summary>
    ''' Panels, a textbox, a button, a checkbox and links, all bound by ID to controls declared in
    ''' the page markup.
    ''' </summary>
    Protected WithEvents pnlBusca As System.Web.UI.WebControls.Panel
    Protected WithEvents pnlBuscaSimples As System.Web.UI.WebControls.Panel
    Protected WithEvents txtBusca As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnBusca As System.Web.UI.WebControls.Button
    Protected WithEvents lnkAvancada As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents lblLinkAvancada As System.Web.UI.WebControls.Literal
    Protected WithEvents finished1 As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents chkfinished As System.Web.UI.WebControls.CheckBox
    Protected WithEvents lnkCustomizar As System.Web.UI.WebControls.HyperLink
    Protected WithEvents lnkRefresh As System.Web.UI.WebControls.LinkButton
    Protected WithEvents pnlBuscaAvancada As System.Web.UI.WebControls.Panel
    Protected WithEvents lblAvancada As System.Web.UI.WebControls.Label

#End Region

#Region "Metodos de Busca Avançada"

    ''' <summary>
    ''' An UpdatePanel refreshes only its own region through asynchronous postbacks, so controls
    ''' inside it re-render without a full page reload.
    ''' </summary>
    Protected WithEvents pnlProcessos As System.Web.UI.UpdatePanel
    Protected WithEvents flProcesso As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblprocesso As System.Web.UI.WebControls.Label

#End Region

#Region "UpdatePanel Área de trabalho"

#End Region

#Region "Controles das *my*"

#End Region

#Region "Resumo"

#End Region

#Region "DataGrids"

#End Region
#Region "MyToolTipManager"

#End Region


#Region "RAD WINDOW MANAGER"
#End Region

#Region "Diretiva RadWindow"
#End Region


    ''' <summary>
    ''' Starts False; nothing shown here sets it.
    ''' </summary>
    Private _Inicializado As Boolean
#End Region


    ''' <summary>
    ''' A page instance is created for each request, so these fields reset every time unless code
    ''' restores them.
    ''' </summary>
    Private _ItemConfig As Objects.AreadeTrabalho.Configuracao
    Private _CurrentItemType As String
    Private _CurrentProcessId As Integer
    Private _CurrentParentSelected As Integer
    Private _SortField As String
    Private _LastAction As String

    ''' <summary>
    ''' Const, so the value 180 is fixed at compile time; no unit is shown.
    ''' </summary>
    Const PersistTimespan As Integer = 180

    Private listBound As Boolean = False

    ''' <summary>
    ''' A list of pairs rather than a dictionary, so duplicate keys are kept. It starts empty, so
    ''' adding needs no Nothing check.
    ''' </summary>
    Private _targets As New List(Of KeyValuePair(Of String, String))
    ''' <summary>
    ''' Stays Nothing until assigned, so any reader must test for Nothing before enumerating it.
    ''' </summary>
    Private parentIds As IEnumerable(Of Integer) = Nothing

    Private _titulosDados As New List(Of String)

    ''' <summary>
    ''' Dim at class level is Private in VB, and this field stays Nothing until assigned.
    ''' </summary>
    Dim ColumnProviders As IEnumerable(Of WorkspaceListColumnProvider)

    ''' <summary>
    ''' Field initializers run before this empty body, so the lists above already exist once
    ''' construction ends.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
