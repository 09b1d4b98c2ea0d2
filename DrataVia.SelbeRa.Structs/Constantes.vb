Imports System.Configuration
Imports System.Web
Imports System.Web.Configuration
Imports System.Xml.Linq
Imports System.IO

Public Class Constantes
    ''' <summary>
    ''' This returns the same alias as GetFormsAdmPath.
    ''' </summary>
    Public Shared Function GetConnectionAlias() As String
        Return ("SelbeRa")
    End Function

    ''' <summary>
    ''' Alias usado para as chamadas de storedProcedures
    ''' </summary>
    ''' <returns>Base de dados</returns>
    ''' <remarks></remarks>
    Public Shared Function GetFormsAdmPath() As String
        Return "SelbeRa"
    End Function

    Private Shared Property _radUploadFileMaxSize

    ''' <summary>
    ''' Tamanho máximo permitido para upload qualquer tipo de arquivo no Docuway
    ''' </summary>
    ''' <remarks>
    ''' 08/04/2014 - Inicializa a propriedade RadAsyncUpload com um valor padrão, caso não esteja definido 
    ''' no web.config.
    ''' 02/01/2014 - criada para definição do valor máximo de arquivo upload.
    ''' </remarks>
    Public Shared ReadOnly Property RadUploadFileMaxSize As Integer
        Get
            ' Zero means "not read yet". The result is cached in a shared field for the whole
            ' application, so web.config is normally read only on the first call. A configured
            ' limit of 0 is not cached and is read again on every call.
            If _radUploadFileMaxSize = 0 Then
                ' This default applies when neither setting can be read. It is 4096000 bytes.
                ' The field is set only once the final value is known.
                Dim fileMaxSize As Integer = 4096000

                Dim maxAllowedContentLength As Long
                Dim isNumeric As Boolean = False

                'web.config alteracao outubro 
                'maxRequestLength: define o tamanho máximo, em Kbytes, permitido para qualquer upload,  incluindo todos arquivos e campos de formulário.
                'Dessa maneira, responsabilidade de verificação do tamanho de cada arquivo que o usuário queira fazer upload passará a ser de cada aplicação (DW/MyProcess) 

                ' retrieve maxAllowedContentLength from system.webServer or, if the value was not found,  
                ' system.web httpRuntime maxRequestLength 
                ' value is expected to be in bytes, so value from maxRequestLength is multiplied by 1024 to return the number of bytes instead of Kbytes 

                Dim configuration = WebConfigurationManager.OpenWebConfiguration(HttpContext.Current.Request.ApplicationPath)
                If Not configuration Is Nothing Then

                    Dim systemWebServerSection = configuration.GetSection("system.webServer")
                    If Not systemWebServerSection Is Nothing Then

                        ' The section is parsed from its raw XML. Only
                        ' system.webServer/security/requestFiltering/requestLimits/@maxAllowedContentLength
                        ' is used. If any element or the attribute is missing, the default
                        ' stays in place and the httpRuntime fallback below runs.
                        Dim systemWebServerDocument = XDocument.Load(New StringReader(systemWebServerSection.SectionInformation.GetRawXml()))
                        If Not systemWebServerDocument Is Nothing Then

                            Dim systemWebServerElement = systemWebServerDocument.Element("system.webServer")
                            If Not systemWebServerElement Is Nothing Then

                                Dim securityElement = systemWebServerElement.Element("security")
                                If Not securityElement Is Nothing Then

                                    Dim requestFilteringElement = securityElement.Element("requestFiltering")
                                    If Not requestFilteringElement Is Nothing Then

                                        Dim requestLimitsElement = requestFilteringElement.Element("requestLimits")
                                        If Not requestLimitsElement Is Nothing Then

                                            Dim maxAllowedContentLengthAttribute = requestLimitsElement.Attribute("maxAllowedContentLength")
                                            If Not maxAllowedContentLengthAttribute Is Nothing Then

                                                If Not String.IsNullOrWhiteSpace(maxAllowedContentLengthAttribute.Value) Then

                                                    ' maxAllowedContentLength is already in bytes and is
                                                    ' used unchanged. isNumeric is set only here, when
                                                    ' the value fits in Int32, and that is what skips
                                                    ' the httpRuntime fallback.
                                                    If Int32.TryParse(maxAllowedContentLengthAttribute.Value, fileMaxSize) Then

                                                        ' tenta converter valor para inteiro
                                                        isNumeric = True

                                                    Else

                                                        ' A value that is too large for Int32 but valid as
                                                        ' Long is capped at Int32.MaxValue. For example,
                                                        ' "3000000000" becomes 2147483647.
                                                        If Long.TryParse(maxAllowedContentLengthAttribute.Value, maxAllowedContentLength) Then

                                                            ' tenta converter valor para inteiro longo
                                                            ' verifica extrapolação de limite de inteiro

                                                            fileMaxSize = Int32.MaxValue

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

                End If

                ' The fallback runs whenever no value was parsed into Int32 from
                ' requestLimits, including when the attribute is blank or not a number.
                If Not isNumeric Then

                    Dim section = System.Configuration.ConfigurationManager.GetSection("system.web/httpRuntime")
                    If Not section Is Nothing Then

                        ' maxRequestLength is in kilobytes. For example, 4096 becomes 4194304
                        ' bytes and 10240 becomes 10485760 bytes.
                        maxAllowedContentLength = DirectCast(section, HttpRuntimeSection).MaxRequestLength * 1024

                        If Not Int32.TryParse(maxAllowedContentLength, fileMaxSize) Then

                            fileMaxSize = Int32.MaxValue

                        End If

                    End If

                End If

                _radUploadFileMaxSize = fileMaxSize
            End If

            Return _radUploadFileMaxSize
        End Get
    End Property
End Class

''' <summary>
''' Classe de Campos do Form
''' </summary>
''' <remarks></remarks>
<Serializable()>
Public Class ConfCampos

    Private intId As Integer
    Private strNome As String
    Private intTamanho As Integer
    Private intObrigatorio As Int16
    Private strTipo As String
    Private strTipoConfig As String
    Private strControle As String

    ''' <summary>
    ''' Id referente ao Campo do Form
    ''' </summary>
    ''' <value>Codigo do Campo</value>
    ''' <returns>Codigo do Campo</returns>
    ''' <remarks>Campo do tipo "Int"</remarks>
    Public Property Id() As Integer
        Get
            Return intId
        End Get
        Set(ByVal value As Integer)
            intId = value
        End Set
    End Property

    ''' <summary>
    ''' Nome referente ao Campo
    ''' </summary>
    ''' <value>Nome do Campo</value>
    ''' <returns>Nome do Campo</returns>
    ''' <remarks>Campo do tipo "nvarchar(255)"</remarks>
    Public Property Nome() As String
        Get
            Return strNome
        End Get
        Set(ByVal value As String)
            strNome = value
        End Set
    End Property

    ''' <summary>
    ''' Tamanho referente ao Campo
    ''' </summary>
    ''' <value>Tamanho do Campo</value>
    ''' <returns>Tamanho do Campo</returns>
    ''' <remarks>Campo do tipo "Int"</remarks>
    Public Property Tamanho() As Integer
        Get
            Return intTamanho
        End Get
        Set(ByVal value As Integer)
            intTamanho = value
        End Set
    End Property

    ''' <summary>
    ''' Obrigatoriedade referente ao Campo
    ''' </summary>
    ''' <value>Obrigatoriedade do Campo</value>
    ''' <returns>Obrigatoriedade do Campo</returns>
    ''' <remarks>Campo do tipo "smallint"</remarks>
    Public Property Obrigatorio() As Boolean
        Get
            ' CBool turns any non-zero smallint into True, so both 1 and -1 read as required.
            Return CBool(intObrigatorio)
        End Get
        Set(ByVal value As Boolean)
            ' CShort(True) is -1 in Visual Basic, so a required field is stored as -1, not 1.
            ' False is stored as 0.
            intObrigatorio = CShort(value)
        End Set
    End Property

    ''' <summary>
    ''' Tipo referente ao Campo
    ''' </summary>
    ''' <value>Tipo do Campo</value>
    ''' <returns>Tipo do Campo</returns>
    ''' <remarks>Campo do tipo "nvarchar(255)", podendo conter {Texto, Integer, Decimal, Boolean, Data, Hora, Email, Documento, Site, Endereco, Telefone, Celular, Controle} </remarks>
    Public Property Tipo() As String
        Get
            Return strTipo
        End Get
        Set(ByVal value As String)
            strTipo = value
        End Set
    End Property

    ''' <summary>
    ''' TipoConfig referente ao Campo
    ''' </summary>
    ''' <value>TipoConfig do Campo</value>
    ''' <returns>TipoConfig do Campo</returns>
    ''' <remarks>Campo do tipo "nvarchar(255)", podendo conter informação do controle, por exemplo {RadTextBox, RadDropDownList, RadDateInput, RadTimeInput, RadEditor, DocuWayControlTheme...}  </remarks>
    Public Property TipoConfig() As String
        Get
            Return strTipoConfig
        End Get
        Set(ByVal value As String)
            strTipoConfig = value
        End Set
    End Property

    ''' <summary>
    ''' Controle referente ao Campo
    ''' </summary>
    ''' <value>Controle do Campo</value>
    ''' <returns>Controle do Campo</returns>
    ''' <remarks>Campo do tipo "nvarchar(255)", podendo conter {URL, Exemplo...} </remarks>
    Public Property Controle() As String
        Get
            Return strControle
        End Get
        Set(ByVal value As String)
            strControle = value
        End Set
    End Property
End Class

''' <summary>
''' Classe de Conf do Form com os modulos
''' </summary>
''' <remarks></remarks>
<Serializable()>
Public Class confFormModuloInfo

    Private intModuloInfoId As Integer
    Private intFormId As Integer

    ''' <summary>
    ''' Id referente ao Modulo
    ''' </summary>
    ''' <value>Codigo do Modulo</value>
    ''' <returns>Codigo do Modulo</returns>
    ''' <remarks>Campo do tipo "Int"</remarks>
    Public Property ModuloInfoId() As Integer
        Get
            Return intModuloInfoId
        End Get
        Set(ByVal value As Integer)
            intModuloInfoId = value
        End Set
    End Property

    ''' <summary>
    ''' Id referente ao Form
    ''' </summary>
    ''' <value>Codigo do Form</value>
    ''' <returns>Codigo do Form</returns>
    ''' <remarks>Campo do tipo "Int"</remarks>
    Public Property FormId() As Integer
        Get
            Return intFormId
        End Get
        Set(ByVal value As Integer)
            intFormId = value
        End Set
    End Property
End Class

''' <summary>
''' Classe do Form com as DIVs
''' </summary>
''' <remarks></remarks>
<Serializable()>
Public Class confFormulario

    Private _Id As Integer
    Private _PortalID As Integer
    Private _AreaID As Integer
    Private _Titulo As String
    Private _Apelido As String
    Private _UrlRedirect As String
    Private _TextoFechamento As String
    Private _ProcSave As String
    Private _ProcDel As String
    Private _ProcList As String
    Private _ProcGet As String
    Private _ProcGetByParent As String

    ''' <summary>
    ''' Id referente ao Form
    ''' </summary>
    ''' <value>Codigo do Form</value>
    ''' <returns>Codigo do Form</returns>
    ''' <remarks>Campo do tipo "Int"</remarks>
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

    ''' <summary>
    ''' Id referente ao Portal
    ''' </summary>
    ''' <value>Codigo do Portal</value>
    ''' <returns>Codigo do Portal</returns>
    ''' <remarks>Campo do tipo "Int"</remarks>
    Public Property PortalID() As Integer
        Get
            Return _PortalID
        End Get
        Set(ByVal value As Integer)
            _PortalID = value
        End Set
    End Property

    ''' <summary>
    ''' Id referente a Area
    ''' </summary>
    ''' <value>Codigo da Area</value>
    ''' <returns>Codigo da Area</returns>
    ''' <remarks>Campo do tipo "Int"</remarks>
    Public Property AreaID() As Integer
        Get
            Return _AreaID
        End Get
        Set(ByVal value As Integer)
            _AreaID = value
        End Set
    End Property

    ''' <summary>
    ''' Titulo referente ao Form
    ''' </summary>
    ''' <value>Titulo do Form</value>
    ''' <returns>Titulo do Form</returns>
    ''' <remarks>Campo do tipo "nvarchar(255)"</remarks>
    Public Property Titulo() As String
        Get
            Return _Titulo
        End Get
        Set(ByVal value As String)
            _Titulo = value
        End Set
    End Property

    ''' <summary>
    ''' Apelido referente ao Form
    ''' </summary>
    ''' <value>Apelido do Form</value>
    ''' <returns>Apelido do Form</returns>
    ''' <remarks>Campo do tipo "nvarchar(255)"</remarks>
    Public Property Apelido() As String
        Get
            Return _Apelido
        End Get
        Set(ByVal value As String)
            _Apelido = value
        End Set
    End Property

    ''' <summary>
    ''' Url de Redirecionamento referente ao Form
    ''' </summary>
    ''' <value>Url de Redirecionamento do Form</value>
    ''' <returns>Url de Redirecionamento do Form</returns>
    ''' <remarks>Campo do tipo "nvarchar(255)"</remarks>
    Public Property UrlRedirect() As String
        Get
            Return _UrlRedirect
        End Get
        Set(ByVal value As String)
            _UrlRedirect = value
        End Set
    End Property

    ''' <summary>
    ''' Texto do Fechamento referente ao Form
    ''' </summary>
    ''' <value>Texto do Fechamento do Form</value>
    ''' <returns>Texto do Fechamento do Form</returns>
    ''' <remarks>Campo do tipo "nvarchar(255)"</remarks>
    Public Property TextoFechamento() As String
        Get
            Return _TextoFechamento
        End Get
        Set(ByVal value As String)
            _TextoFechamento = value
        End Set
    End Property

    ''' <summary>
    ''' Nome da rotina após Save referente ao Form
    ''' </summary>
    ''' <value>Nome da rotina de gravação do Form</value>
    ''' <returns>Nome da rotina de gravação do Form</returns>
    ''' <remarks>Campo do tipo "nvarchar(255)"</remarks>
    Public Property ProcSave() As String
        Get
            Return _ProcSave
        End Get
        Set(ByVal value As String)
            _ProcSave = value
        End Set
    End Property

    ''' <summary>
    ''' Nome da rotina após Delete referente ao Form
    ''' </summary>
    ''' <value>Nome da rotina de apagamento do Form</value>
    ''' <returns>Nome da rotina de apagamento do Form</returns>
    ''' <remarks>Campo do tipo "nvarchar(255)"</remarks>
    Public Property ProcDel() As String
        Get
            Return _ProcDel
        End Get
        Set(ByVal value As String)
            _ProcDel = value
        End Set
    End Property

    ''' <summary>
    ''' Nome da rotina de Visualizar referente ao Form
    ''' </summary>
    ''' <value>Nome da rotina de listar do Form</value>
    ''' <returns>Nome da rotina de listar do Form</returns>
    ''' <remarks>Campo do tipo "nvarchar(255)"</remarks>
    Public Property ProcList() As String
        Get
            Return _ProcList
        End Get
        Set(ByVal value As String)
            _ProcList = value
        End Set
    End Property

    ''' <summary>
    ''' Nome da rotina de Busca referente ao Form
    ''' </summary>
    ''' <value>Nome da rotina de busca no Form</value>
    ''' <returns>Nome da rotina de busca no Form</returns>
    ''' <remarks>Campo do tipo "nvarchar(255)"</remarks>
    Public Property ProcGet() As String
        Get
            Return _ProcGet
        End Get
        Set(ByVal value As String)
            _ProcGet = value
        End Set
    End Property

    ''' <summary>
    ''' Nome da rotina de Busca referente ao Form Pai
    ''' </summary>
    ''' <value>Nome da rotina de busca no Form</value>
    ''' <returns>Nome da rotina de busca no Form</returns>
    ''' <remarks>Campo do tipo "nvarchar(255)"</remarks>
    Public Property ProcGetByParent() As String
        Get
            Return _ProcGetByParent
        End Get
        Set(ByVal value As String)
            _ProcGetByParent = value
        End Set
    End Property

End Class

''' <summary>
''' Classe do Form WorkFlow
''' </summary>
''' <remarks></remarks>
<Serializable()>
Public Class confFormularioWorkFlow
    Private intAtividadeId As Integer
    Private strApelido As String
    Private intMultiplo As Int16
    Private strAcessoAnexo As String
    Private strDados As String
    Private strDIV As String
    Private strDIVEdit As String

    ''' <summary>
    ''' Id referente a Atividade
    ''' </summary>
    ''' <value>Codigo da Atividade</value>
    ''' <returns>Codigo da Atividade</returns>
    ''' <remarks>Campo do tipo "Int"</remarks>
    Public Property AtividadeId() As Integer
        Get
            Return intAtividadeId
        End Get
        Set(ByVal value As Integer)
            intAtividadeId = value
        End Set
    End Property

    ''' <summary>
    ''' Nome da DIV referente ao Form
    ''' </summary>
    ''' <value>DIV do Form</value>
    ''' <returns>DIV do Form</returns>
    ''' <remarks>Campo do tipo "nvarchar(255)"</remarks>
    Public Property DIV() As String
        Get
            Return strDIV
        End Get
        Set(ByVal value As String)
            strDIV = value
        End Set
    End Property

    ''' <summary>
    ''' Nome da DIV de Edição referente ao Form
    ''' </summary>
    ''' <value>DIV de Edição do Form</value>
    ''' <returns>DIV de Edição do Form</returns>
    ''' <remarks>Campo do tipo "nvarchar(255)"</remarks>
    Public Property DIVEdit() As String
        Get
            Return strDIVEdit
        End Get
        Set(ByVal value As String)
            strDIVEdit = value
        End Set
    End Property

    ''' <summary>
    ''' Apelido referente ao Form
    ''' </summary>
    ''' <value>Apelido do Form</value>
    ''' <returns>Apelido do Form</returns>
    ''' <remarks>Campo do tipo "nvarchar(255)"</remarks>
    Public Property Apelido() As String
        Get
            Return strApelido
        End Get
        Set(ByVal value As String)
            strApelido = value
        End Set
    End Property

    ''' <summary>
    ''' Multiplo referente ao Form
    ''' </summary>
    ''' <value>Multiplo do Form</value>
    ''' <returns>Multiplo do Form</returns>
    ''' <remarks>Campo do tipo "Int16"</remarks>
    Public Property Multiplo() As Integer
        Get
            Return intMultiplo
        End Get
        Set(ByVal value As Integer)
            ' The conversion to Int16 throws OverflowException outside -32768 to 32767. The
            ' property takes an Integer but only accepts that range.
            intMultiplo = CType(value, Int16)
        End Set
    End Property

    ''' <summary>
    ''' ListaAcessoAnexo referente ao Form
    ''' </summary>
    ''' <value>ListaAcessoAnexo do Form</value>
    ''' <returns>ListaAcessoAnexo do Form</returns>
    ''' <remarks>Campo do tipo "nvarchar(255)"</remarks>
    Public Property ListaAcessoAnexo() As String
        Get
            Return strAcessoAnexo
        End Get
        Set(ByVal value As String)
            strAcessoAnexo = value
        End Set
    End Property

    ''' <summary>
    ''' Dados referente ao Form
    ''' </summary>
    ''' <value>Dados do Form</value>
    ''' <returns>Dados do Form</returns>
    ''' <remarks>Campo do tipo "nvarchar(255)"</remarks>
    Public Property Dados() As String
        Get
            Return strDados
        End Get
        Set(ByVal value As String)
            strDados = value
        End Set
    End Property
End Class

''' <summary>
''' Classe de Conf do Controle
''' </summary>
''' <remarks></remarks>
<Serializable()>
Public Class confModulo

    Private intId As Integer
    Private strOwnerid As String
    Private strItemid As String
    Private strTitulo As String
    Private strNomeControle As String
    Private strTipoControle As String
    Private strIcone As String
    Private strImagemControle As String
    Private strCategoria As String

    ''' <summary>
    ''' Id referente ao Modulo
    ''' </summary>
    ''' <value>Codigo do Modulo</value>
    ''' <returns>Codigo do Modulo</returns>
    ''' <remarks>Campo do tipo "Int"</remarks>
    Public Property ID() As Integer
        Get
            Return intId
        End Get
        Set(ByVal value As Integer)
            intId = value
        End Set
    End Property

    ''' <summary>
    ''' OwnerID referente ao Modulo
    ''' </summary>
    ''' <value>OwnerID do Modulo</value>
    ''' <returns>OwnerID do Modulo</returns>
    ''' <remarks>Campo do tipo "nvarchar(255)"</remarks>
    Public Property OwnerID() As String
        Get
            Return strOwnerid
        End Get
        Set(ByVal value As String)
            strOwnerid = value
        End Set
    End Property

    ''' <summary>
    ''' ItemID referente ao Modulo
    ''' </summary>
    ''' <value>ItemID do Modulo</value>
    ''' <returns>ItemID do Modulo</returns>
    ''' <remarks>Campo do tipo "nvarchar(255)"</remarks>
    Public Property ItemID() As String
        Get
            Return strItemid
        End Get
        Set(ByVal value As String)
            strItemid = value
        End Set
    End Property

    ''' <summary>
    ''' Titulo referente ao Modulo
    ''' </summary>
    ''' <value>Titulo do Modulo</value>
    ''' <returns>Titulo do Modulo</returns>
    ''' <remarks>Campo do tipo "nvarchar(255)"</remarks>
    Public Property Titulo() As String
        Get
            Return strTitulo
        End Get
        Set(ByVal value As String)
            strTitulo = value
        End Set
    End Property

    ''' <summary>
    ''' NomeControle referente ao Modulo
    ''' </summary>
    ''' <value>NomeControle do Modulo</value>
    ''' <returns>NomeControle do Modulo</returns>
    ''' <remarks>Campo do tipo "nvarchar(255)"</remarks>
    Public Property NomeControle() As String
        Get
            Return strNomeControle
        End Get
        Set(ByVal value As String)
            strNomeControle = value
        End Set
    End Property

    ''' <summary>
    ''' TipoControle referente ao Modulo
    ''' </summary>
    ''' <value>TipoControle do Modulo</value>
    ''' <returns>TipoControle do Modulo</returns>
    ''' <remarks>Campo do tipo "nvarchar(255)"</remarks>
    Public Property TipoControle() As String
        Get
            Return strTipoControle
        End Get
        Set(ByVal value As String)
            strTipoControle = value
        End Set
    End Property

    ''' <summary>
    ''' Icone referente ao Modulo
    ''' </summary>
    ''' <value>Icone do Modulo</value>
    ''' <returns>Icone do Modulo</returns>
    ''' <remarks>Campo do tipo "nvarchar(255)"</remarks>
    Public Property Icone() As String
        Get
            Return strIcone
        End Get
        Set(ByVal value As String)
            strIcone = value
        End Set
    End Property

    ''' <summary>
    ''' ImagemControle referente ao Modulo
    ''' </summary>
    ''' <value>ImagemControle do Modulo</value>
    ''' <returns>ImagemControle do Modulo</returns>
    ''' <remarks>Campo do tipo "nvarchar(255)"</remarks>
    Public Property ImagemControle() As String
        Get
            Return strImagemControle
        End Get
        Set(ByVal value As String)
            strImagemControle = value
        End Set
    End Property

    ''' <summary>
    ''' Categoria referente ao Modulo
    ''' </summary>
    ''' <value>Categoria do Modulo</value>
    ''' <returns>Categoria do Modulo</returns>
    ''' <remarks>Campo do tipo "nvarchar(255)"</remarks>
    Public Property Categoria() As String
        Get
            Return strCategoria
        End Get
        Set(ByVal value As String)
            strCategoria = value
        End Set
    End Property
End Class


''' <summary>
''' Classe de formularios a serem adicionados em WorkFlow
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Public Class AppendForms

    Private intAtvNCodigo As Integer

    Private strForms As String

    ''' <summary>
    ''' Código da atividade do WorkFlow Ativo
    ''' </summary>
    ''' <value>Código da atividade</value>
    ''' <returns>Código da atividade</returns>
    ''' <remarks>Campo do tipo "Int"</remarks>
    Public Property AtvNCodigo() As Integer
        Get
            Return intAtvNCodigo
        End Get
        Set(ByVal value As Integer)
            intAtvNCodigo = value
        End Set
    End Property

    ''' <summary>
    ''' Códigos dos formulários a serem adiocionados a um WorkFlow Ativo
    ''' </summary>
    ''' <value>Códigos dos formulários a serem adiocionados a um WorkFlow Ativo</value>
    ''' <returns>Códigos dos formulários a serem adiocionados a um WorkFlow Ativo</returns>
    ''' <remarks>Códigos separados por ;</remarks>
    Public Property Forms() As String
        Get
            Return strForms
        End Get
        Set(ByVal value As String)
            strForms = value
        End Set
    End Property

End Class


''' <summary>
''' This is the list of control visibility states for the current request, keyed by control
''' name. Most members report exceptions through DrataVia.Monitoring and return Nothing or False
''' instead of throwing.
''' </summary>
<Serializable()>
Public Class ControlStateList

    ''' <summary>
    ''' SaveState keeps at most one entry per control name, comparing names without regard to
    ''' case.
    ''' </summary>
    Private Property lst As List(Of ControlState)

    Public ReadOnly Property Count As Integer
        Get
            ' Count is 0 when no list was set up, for example if the constructor failed before
            ' assigning one.
            If Not lst Is Nothing Then
                Return lst.Count
            Else
                Return 0
            End If
        End Get
    End Property

    Public Function GetState(ByVal control As String) As ControlState
        Try
            If Not String.IsNullOrWhiteSpace(control) AndAlso Not lst Is Nothing Then

                ' The match uses the invariant culture and ignores case, so "Panel1" and
                ' "PANEL1" are the same control. If several entries match, the first one is
                ' returned.
                Return (From l In lst Where l.Control.Equals(control, StringComparison.InvariantCultureIgnoreCase) Select l).FirstOrDefault

            Else
                Return Nothing
            End If
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "ControlStateList.GetState()", ex.ToString, DrataVia.Monitoring.EventCodes.Exception, Nothing)
            Return Nothing
        End Try
    End Function

    Public Function GetState(ByVal index As Integer) As ControlState
        Try
            ' Valid indexes run from 0 to Count - 1. Any other index returns Nothing instead
            ' of throwing.
            If index > -1 AndAlso index <= lst.Count - 1 Then
                Return lst(index)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "ControlStateList.GetState()", ex.ToString, DrataVia.Monitoring.EventCodes.Exception, Nothing)
            Return Nothing
        End Try
    End Function

    Public Function SaveState(ByVal control As String, ByVal visible As Boolean, ByVal isPriority As Boolean) As Boolean
        Try
            ' A blank or whitespace name stores nothing and still returns True.
            If Not String.IsNullOrWhiteSpace(control) Then

                Dim current As New ControlState(control, visible, isPriority)

                Dim original = GetState(control)
                If Not original Is Nothing Then
                    ' These are the merge rules for a control that already has an entry. A
                    ' priority call that shows the control always wins. A priority call that
                    ' hides it replaces only a non-priority entry. A non-priority call that
                    ' shows it also replaces only a non-priority entry. A non-priority call
                    ' that hides it never changes an existing entry. So a priority entry can
                    ' only be replaced by another priority call that shows the control.
                    If isPriority Then
                        If visible Then
                            original = current
                        Else
                            If Not original.IsPriority Then
                                original = current
                            End If
                        End If
                    Else
                        If visible Then
                            If Not original.IsPriority Then
                                original = current
                            End If
                        End If
                    End If
                    ' Assigning to original only rebinds the local variable, so the chosen
                    ' state must be written back into the list. The match ignores case like
                    ' GetState, and only the first matching slot is replaced.
                    For i = 0 To lst.Count - 1
                        If lst(i).Control.Equals(control, StringComparison.InvariantCultureIgnoreCase) Then
                            lst(i) = original
                            Exit For
                        End If
                    Next
                Else
                    ' The first state for a control is stored exactly as given, whatever its
                    ' priority or visibility.
                    lst.Add(New ControlState(control, visible, isPriority))
                End If

                ' The list is published in HttpContext.Items so that a ControlStateList built
                ' later in the same request picks it up. The key is added when absent,
                ' overwritten when present, and removed when the list is empty. Without a
                ' current HttpContext this throws, and the method returns False, but the list
                ' change above has already been made.
                If HttpContext.Current.Items("NINKICONTROLSTATE") Is Nothing AndAlso Not lst Is Nothing AndAlso lst.Any Then
                    HttpContext.Current.Items.Add("NINKICONTROLSTATE", lst)
                ElseIf Not lst Is Nothing AndAlso lst.Any Then
                    HttpContext.Current.Items("NINKICONTROLSTATE") = lst
                ElseIf Not HttpContext.Current.Items("NINKICONTROLSTATE") Is Nothing Then
                    HttpContext.Current.Items.Remove("NINKICONTROLSTATE")
                End If

            End If
            Return True
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "ControlStateList.SaveState()", ex.ToString, DrataVia.Monitoring.EventCodes.Exception, Nothing)
            Return False
        End Try
    End Function

    Public Sub New()
        Try
            If lst Is Nothing OrElse Not lst.Any Then
                ' Every instance created during one request reuses the single List stored
                ' under this key. Changes made through one instance are therefore seen by all
                ' others in that request. Items is per request, so nothing carries over to the
                ' next request. Outside a request, or before the first SaveState, a new empty
                ' list is used.
                If Not HttpContext.Current Is Nothing AndAlso Not HttpContext.Current.Items("NINKICONTROLSTATE") Is Nothing Then
                    lst = HttpContext.Current.Items("NINKICONTROLSTATE")
                Else
                    lst = New List(Of ControlState)
                End If
            Else
                lst = New List(Of ControlState)
            End If
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "ControlStateList.New()", ex.ToString, DrataVia.Monitoring.EventCodes.Exception, Nothing)
        End Try
    End Sub

    Public Function Contains(ByVal control As String) As Boolean
        Try
            If Not String.IsNullOrWhiteSpace(control) Then
                ' This uses the same case-insensitive match as GetState. A blank name gives
                ' False.
                For i = 0 To lst.Count - 1
                    If lst(i).Control.Equals(control, StringComparison.InvariantCultureIgnoreCase) Then
                        Return True
                    End If
                Next
            End If
            Return False
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "ControlStateList.Contains()", ex.ToString, DrataVia.Monitoring.EventCodes.Exception, Nothing)
            Return False
        End Try
    End Function

End Class

''' <summary>
''' This is one control's visibility entry. IsPriority decides whether later SaveState calls may
''' overwrite it.
''' </summary>
<Serializable()>
Public Class ControlState

    Public Property Control As String
    Public Property Visible As Boolean
    Public Property IsPriority As Boolean

    ''' <summary>
    ''' This leaves Control as Nothing and both flags False.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(control As String, visible As Boolean, isPriority As Boolean)
        Me.Control = control
        Me.Visible = visible
        Me.IsPriority = isPriority
    End Sub

    ''' <summary>
    ''' This Equals shadows rather than overrides the base method. Object.Equals and collection
    ''' lookups such as List.Contains still compare references, and only calls typed as
    ''' ControlState reach this overload. Two states are equal when their names match ignoring
    ''' case and both flags agree.
    ''' </summary>
    Public Shadows Function Equals(ByVal obj As ControlState) As Boolean
        If Not obj Is Nothing AndAlso Not Me Is Nothing Then
            ' When both names are blank the result is False, even if the flags match.
            If Not String.IsNullOrWhiteSpace(obj.Control) AndAlso Not String.IsNullOrWhiteSpace(Me.Control) Then
                If Me.Control.Equals(obj.Control, StringComparison.InvariantCultureIgnoreCase) _
                    AndAlso Me.IsPriority = obj.IsPriority _
                    AndAlso Me.Visible = obj.Visible Then
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' This overload compares only the name, ignoring case. Visible and IsPriority are not
    ''' considered.
    ''' </summary>
    Public Shadows Function Equals(ByVal Control As String) As Boolean
        If Not String.IsNullOrWhiteSpace(Control) AndAlso Not String.IsNullOrWhiteSpace(Me.Control) Then
            If Me.Control.Equals(Control, StringComparison.InvariantCultureIgnoreCase) Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' This returns the base reference-based hash, which stays consistent with the reference
    ''' equality used by Object.Equals.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return MyBase.GetHashCode
    End Function

End Class
