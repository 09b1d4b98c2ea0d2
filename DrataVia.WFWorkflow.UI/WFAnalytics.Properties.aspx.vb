' Holds the WFAnalytics class's state as auto-implemented properties: private ones for this class
' only, protected ones also visible to derived classes.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Newtonsoft.Json
Imports Telerik.Web.UI
Imports DrataVia.Library
Imports DrataVia.WFWorkflow.Objects.Analytics
Imports DrataVia.WFWorkflow.Objects.Listagem
Imports DrataVia.WFWorkflow.Services

Partial Public Class WFAnalytics
    Inherits ModuleFactory

    ''' <summary>
    ''' Like every Boolean auto-property this starts False; the Integer ones start at 0, the rest at
    ''' Nothing.
    ''' </summary>
    Private Property Inicializado As Boolean
    Private Property ItemConfig As Configuracao
    Private Property CurrentItemType As String
    Private Property CurrentBindDetails As BindDetails
    Private Property CurrentSortDetails As SortDetails
    Private Property CurrentProcessId As Integer
    Private Property CurrentParentSelected As Integer
    Private Property SortField As String
    Private Property LastAction As String
    Protected Property MostrarResumo As Boolean
    ''' <summary>
    ''' Stays Nothing until assigned; its string keys compare case-sensitively by default.
    ''' </summary>
    Protected Property ListFilters As Dictionary(Of String, String)
    Private Property TilesNames As IList(Of ItemAgrupador)
End Class
