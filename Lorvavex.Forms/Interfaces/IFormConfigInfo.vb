Namespace Interfaces
    ''' <summary>
    ''' What the engine reads of a form definition, draft (FormularioConfig) or published (PublishedForm).
    ''' </summary>
    Public Interface IFormConfigInfo
        Property Id As Integer
        Property Apelido As String
        Property IsWorkflowForm As Boolean
        Property FormLayout As String
        Property DataSources As String
        Property Configuration As String
        Property ExecConfig As String
    End Interface

    ''' <summary>
    ''' Header of a form (FFOR_FORMULARIO).
    ''' </summary>
    Public Interface IFormulario
        Property Id As Integer
        Property PortalId As Integer
        Property AreaId As Integer
        Property Titulo As String
        Property Apelido As String
        Property SystemForm As Boolean
        Property DataPublicacao As Nullable(Of DateTime)
        Property Publicador As Nullable(Of Integer)
        Property Editor As Nullable(Of Integer)
        Property DataEdicao As Nullable(Of DateTime)
        Property IsWorkflowForm As Boolean
    End Interface

    ''' <summary>
    ''' Header of a form with its layout, data sources, fields and execution settings.
    ''' </summary>
    Public Interface IFormularioConfig
        Inherits IFormConfigInfo
        Property PortalId As Integer
        Property AreaId As Integer
        Property Titulo As String
        Property SystemForm As Boolean
        Property DataPublicacao As Nullable(Of DateTime)
        Property Publicador As Nullable(Of Integer)
        Property Editor As Nullable(Of Integer)
        Property DataEdicao As Nullable(Of DateTime)
    End Interface
End Namespace
