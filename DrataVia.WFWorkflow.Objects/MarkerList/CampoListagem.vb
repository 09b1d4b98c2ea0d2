' Two serializable value classes used for listings. CampoListagem carries one field's display,
' search, format and grouping settings. CampoMarcador carries a name/value pair with an image
' path. Each class defines identity by a single string key: Identificador for the first, and Nome
' compared without regard to letter case for the second. This lets both work in hashed collections
' and with List.Contains.
Imports System
Namespace MarkerList
<System.Serializable()>
Public Class CampoListagem
    Public Identificador As String
    Public NomeCampo As String
    Public TituloCampo As String
    Public Tooltip As String
    Public Mostrar As Boolean
    Public Unico As Boolean
    Public Busca As TipoBusca
    Public Formato As TipoFormato
    Public Ordem As Integer
    Public [Default] As Boolean
    Public MarcadorPrincipal As Boolean
    Public FieldName As String
    Public IsDynamic As Boolean
    Public MarkerName As String
    Public Agrupamento As TipoAgrupamento
    Public ValoresAgrupamento As String
    Public Overrides Function Equals(obj As Object) As Boolean
        ' The argument must be a CampoListagem: another type fails the DirectCast, and Nothing
        ' fails when its Identificador is read.
        If Me.Identificador = DirectCast(obj, CampoListagem).Identificador Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Overrides Function GetHashCode() As Integer
        ' Uses the same key as Equals, so Identificador must be set before the object is placed in
        ' a hashed collection.
        Return Me.Identificador.GetHashCode
    End Function
    ''' <summary>
    ''' New fields start shown and unique, not default, and with no grouping, search or format.
    ''' </summary>
    Public Sub New()
        Agrupamento = TipoAgrupamento.Nenhum
        Busca = TipoBusca.Nenhuma
        Formato = TipoFormato.Nenhum
        Mostrar = True
        Unico = True
        [Default] = False
    End Sub
End Class

<System.Serializable()> _
Public Class CampoMarcador
    Public Nome As String
    Public Valor As String
    Public ImageURL As String

    Public Sub New(nomeCampo As String, valorCampo As String, imagefile As String)
        Me.Nome = nomeCampo
        Me.Valor = valorCampo

        ' Adds the module's content folder unless the path already contains it in any letter case.
        ' For example, "x.png" becomes "/WFContent/WFWorkflow/x.png", while
        ' "/wfcontent/wfworkflow/x.png" is kept as it is. imagefile must not be Nothing.
        If Not imagefile.ToLower.Contains("wfcontent/wfworkflow/") Then
            Me.ImageURL = $"/WFContent/WFWorkflow/{imagefile}"
        Else
            Me.ImageURL = imagefile
        End If
    End Sub

    Public Overrides Function Equals(obj As Object) As Boolean
        ' Names are compared after lower-casing, which matches the lower-cased hash below.
        If Me.Nome.ToLower = DirectCast(obj, CampoMarcador).Nome.ToLower Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Overrides Function GetHashCode() As Integer
        Return Me.Nome.ToLower.GetHashCode
    End Function
End Class

End Namespace
