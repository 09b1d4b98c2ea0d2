' Holds shared settings for the forms module and two record classes bound to database tables. The
' one computed value, the upload size limit, is worked out on first read from the running web
' application's configuration and kept in a shared field. It tries IIS request filtering's
' maxAllowedContentLength first, then httpRuntime's maxRequestLength, starting from 4096000.
' ParamType gives several names to the same numeric type codes. The classes in Compatibility carry
' attributes that tie each one to a table under the FormsADMPath alias and each property to a
' column.
Imports System.Configuration
Imports Lorvavex.Forms.Compatibility
Imports DrataVia.DataMapper.DMPAttributes
Public Class Constantes
    ''' <summary>
    ''' Both aliases hold the same text; FormsADMPath is the one passed to the DMPTableClass
    ''' attributes below.
    ''' </summary>
    Public Const FormsConnection = "SelbeRa"
    Public Const FormsADMPath = "SelbeRa"
    Public Const DTLEVELSET = "|"
    Public Const WORKFLOWITEMCONTEXT = "%%WFLParams.ItemProcesso.Item.Id%%"
    Public Const WORKFLOWITEMSPCONTEXT = "%%WFLParams.ItemProperties.SubProcessId%%"
    ''' <summary>
    ''' Shared backing store for the upload limit, one per application domain; 0 means not yet
    ''' computed.
    ''' </summary>
    Private Shared Property _radUploadFileMaxSize As Integer
    ''' <summary>
    ''' Because 0 marks the cache as empty, a computed result of 0 is never reused and the whole
    ''' lookup runs again on the next read.
    ''' </summary>
    Public Shared ReadOnly Property RadUploadFileMaxSize As Integer
        Get
            If _radUploadFileMaxSize = 0 Then
                ' Starting value. It is returned unchanged only when neither configuration source
                ' replaces it. The field is set only once the final value is known.
                Dim fileMaxSize As Integer = 4096000
                Dim value As Long
                Dim successConvertInt As Boolean = False
                ' Uses HttpContext.Current, so the first read that finds the cache empty must
                ' happen while a web request is being served.
                Dim currentWebConfig As System.Configuration.Configuration = System.Web.Configuration.WebConfigurationManager.OpenWebConfiguration(System.Web.HttpContext.Current.Request.ApplicationPath)
                If currentWebConfig IsNot Nothing Then
                    Dim webServerSection As ConfigurationSection = currentWebConfig.GetSection("system.webServer")
                    ' GetRawXml is checked before XDocument.Load so that a section with no raw XML
                    ' is skipped instead of being parsed.
                    If webServerSection IsNot Nothing AndAlso webServerSection.SectionInformation.GetRawXml() IsNot Nothing Then
                        ' The IIS section is read as raw XML and walked one element at a time. Any
                        ' missing level, the section itself included, leaves successConvertInt False
                        ' and falls through to httpRuntime.
                        Dim webServer As XDocument = XDocument.Load(New System.IO.StringReader(webServerSection.SectionInformation.GetRawXml()))
                        If webServer IsNot Nothing Then
                            Dim webServerElement As XElement = webServer.Element("system.webServer")
                            If webServerElement IsNot Nothing Then
                                Dim securityNode As XElement = webServerElement.Element("security")
                                If securityNode IsNot Nothing Then
                                    Dim requestFilteringNode As XElement = securityNode.Element("requestFiltering")
                                    If requestFilteringNode IsNot Nothing Then
                                        Dim requestLimitsNode As XElement = requestFilteringNode.Element("requestLimits")
                                        If requestLimitsNode IsNot Nothing Then
                                            Dim maxAllowedContentLengthAtribute As XAttribute = requestLimitsNode.Attribute("maxAllowedContentLength")
                                            If maxAllowedContentLengthAtribute IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(maxAllowedContentLengthAtribute.Value) Then
                                                ' maxAllowedContentLength is in bytes. If
                                                ' Integer.TryParse fails, it sets the value to 0. A
                                                ' value too large for Integer but valid as Long,
                                                ' such as 3000000000, is capped at Integer.MaxValue.
                                                ' Otherwise the value stays 0 and the httpRuntime
                                                ' fallback below runs.
                                                If Integer.TryParse(maxAllowedContentLengthAtribute.Value, fileMaxSize) Then
                                                    ' Only this branch sets successConvertInt, so only a
                                                    ' value that fits an Integer skips the httpRuntime
                                                    ' step.
                                                    successConvertInt = True
                                                Else
                                                    If Long.TryParse(maxAllowedContentLengthAtribute.Value, value) Then
                                                        ' For "3000000000", Integer.TryParse fails and
                                                        ' leaves 0, Long.TryParse succeeds, and the size
                                                        ' becomes 2147483647. successConvertInt stays False,
                                                        ' so the httpRuntime step below still runs and
                                                        ' replaces this value whenever that section is
                                                        ' found.
                                                        fileMaxSize = Integer.MaxValue
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                ' Also reached with fileMaxSize at 0 when the attribute is not numeric, such as
                ' "abc". If no httpRuntime section is found, that 0 is what gets stored.
                If Not successConvertInt Then
                    Dim httpRuntimeSection = ConfigurationManager.GetSection("system.web/httpRuntime")
                    If httpRuntimeSection IsNot Nothing Then
                        ' maxRequestLength is in kilobytes. For example, 4096 gives 4194304.
                        value = CType(httpRuntimeSection, System.Web.Configuration.HttpRuntimeSection).MaxRequestLength * 1024
                        ' Round-trips the product through text. When it does not parse as an
                        ' Integer, the limit is set to Integer.MaxValue.
                        If Not Integer.TryParse(value.ToString, fileMaxSize) Then
                            fileMaxSize = Integer.MaxValue
                        End If
                    End If
                End If
                ' Stored only at the end, so a read that throws partway leaves the cache empty and
                ' the next read starts over.
                _radUploadFileMaxSize = fileMaxSize
            End If
            Return _radUploadFileMaxSize
        End Get
    End Property
    ''' <summary>
    ''' Codes run 0, 1, 2, 4, 5, 6, and no member uses 3.
    ''' </summary>
    Public Enum ParamType As Integer
        [String] = 0
        [Integer] = 1
        [Decimal] = 2
        [Date] = 4
        FormField = 5
        TimeSpan = 6
        ' Other names the formulas use for the same types.
        Text = [String]
        Texto = [String]
        Number = [Decimal]
        Numerico = [Decimal]
        DateTime = [Date]
        Data = [Date]
    End Enum
    ''' <summary>
    ''' Fetched through GetSetting on every access, with "FT_" passed as the second argument, and
    ''' never cached here.
    ''' </summary>
    Public Shared ReadOnly Property TablesPrefix As String
        Get
            Return DrataVia.Library.Settings.GetSetting("Lorvavex.Forms.TablesPrefix", "FT_")
        End Get
    End Property
    ''' <summary>
    ''' Each read builds a new list, so a caller that casts and changes it does not affect other
    ''' callers.
    ''' </summary>
    Public Shared ReadOnly Property DependencyFieldNames As IEnumerable(Of String)
        Get
            Return New List(Of String) From {"DefaultValue", "AutoComplete", "ItemTextDataSource", "ItemValueDataSource", "AC_EDIT", "AC_VIEW", "AC_DELETE", "ConditionalShow"}
        End Get
    End Property
    Public Const LorvavexFormFillGUID = "08C0F195-D685-49D3-94BA-0FFAB06E2C1A"
    Public Const LorvavexFormSelectGUID = "0FA6FCD3-77F2-4F92-BF7C-D4748D429C24"
    Public Const LorvavexFormDataGUID = "415973B1-A7FC-4CB1-B648-22933131141B"
    Public Const LorvavexFormExportGUID = "7F8C6299-322C-45DF-ACA2-6A7DFDCB1117"
    Public Const LorvavexAnFormGUID = "51E4341E-A2CC-4FFC-A0EA-8282C1E195B5"
End Class
Namespace Compatibility
''' <summary>
''' Serializable, and bound by DMPTableClass to RREP_REPORTS under the FormsADMPath alias. Each
''' property below is tied to one column by its DMPProperty attribute.
''' </summary>
<Serializable()>
<DMPTableClass(Constantes.FormsADMPath, "RREP_REPORTS")>
Public Class Reports
    ''' <summary>
    ''' Key column of the table, marked with DMPIdProperty rather than DMPProperty; its third
    ''' argument is False.
    ''' </summary>
    <DMPIdProperty("REP_N_ID", , False)>
    Public Property Id As Integer
    <DMPProperty("REP_N_MOI_N_CODIGO", )>
    Public Property ContentId As Integer
    <DMPProperty("REP_N_FOR_N_CODIGO", )>
    Public Property FormId As Integer
    <DMPProperty("REP_C_TITULO", )>
    Public Property Title As String
    <DMPProperty("REP_N_PAGECOUNT", )>
    Public Property PageCount As Integer
    ''' <summary>
    ''' Declared as String although its column name has the same REP_N_ prefix as the Integer
    ''' columns.
    ''' </summary>
    <DMPProperty("REP_N_TIPO", )>
    Public Property Type As String
    <DMPProperty("REP_C_PARAMETROS", )>
    Public Property Params As String
    <DMPProperty("REP_C_PROCEDURE", )>
    Public Property Procedure As String
    <DMPProperty("REP_C_LISTAEDICAO", )>
    Public Property EditList As String
    <DMPProperty("REP_C_LISTAEXCLUSAO", )>
    Public Property DeleteList As String
    <DMPProperty("REP_C_CONNECTION", )>
    Public Property ConnectionAlias As String
    <DMPProperty("REP_C_TITULOGRAFICO", )>
    Public Property ChartTitle As String
    <DMPProperty("REP_N_VISUALIZACAOGRAFICO", )>
    Public Property ChartView As Integer
    <DMPProperty("REP_N_LARGURAGRAFICO", )>
    Public Property ChartWidth As Integer
    <DMPProperty("REP_N_ALTURAGRAFICO", )>
    Public Property ChartHeight As Integer
    <DMPProperty("REP_B_MOSTRARVALORESGRAFICO", )>
    Public Property ShowValues As Boolean
    <DMPProperty("REP_C_CAMPONOMEGRAFICO", )>
    Public Property ChartNameField As String
    <DMPProperty("REP_C_CAMPOVALORGRAFICO", )>
    Public Property ChartValuesField As String
    <DMPProperty("REP_C_POSICAOLEGENDAGRAFICO", )>
    Public Property ChartLegendPos As Integer
    <DMPProperty("REP_C_FUNCAOAGRUPAMENTOGRAFICO", )>
    Public Property GroupType As Integer
    <DMPProperty("REP_C_CAMPOAGRUPAMENTO", )>
    Public Property GroupField As String
    <DMPProperty("REP_B_VISUALIZAGRAFICO", )>
    Public Property ShowChart As Boolean
End Class
''' <summary>
''' Same mapping pattern as Reports, bound to FFXW_FORMULARIO_WORKFLOW, with FXW_N_ID as its
''' DMPIdProperty key.
''' </summary>
<Serializable()>
<DMPTableClass(Constantes.FormsADMPath, "FFXW_FORMULARIO_WORKFLOW")>
Public Class FormularioWorkflowConfig
    <DMPIdProperty("FXW_N_ID", , False)>
    Public Property Id As Integer
    <DMPProperty("FXW_N_NODE_ID", )>
    Public Property AtividadeId As Integer
    ''' <summary>
    ''' Holds a form alias as text, per the FOR_C_APELIDO part of its column name, rather than a
    ''' numeric form id.
    ''' </summary>
    <DMPProperty("FXW_C_FOR_C_APELIDO", )>
    Public Property Apelido As String
    <DMPProperty("FXW_N_MULTIPLO", )>
    Public Property Multiplo As Integer
    <DMPProperty("FXW_C_ACESSO_ANEXO", )>
    Public Property ListaAcessoAnexo As String
    <DMPProperty("FXW_C_DADOS", )>
    Public Property Dados As String
    <DMPProperty("FXW_C_DIV", )>
    Public Property DIV As String
    <DMPProperty("FXW_C_DIVEDIT", )>
    Public Property DIVEdit As String
End Class
End Namespace
