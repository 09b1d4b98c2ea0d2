' Holds one row of WANX_ANEXO_ITEM, an attachment added while the workflow runs, linked to a
' process, an activity and a workflow item. It implements IWAnexo alongside AnexoFinalizado but
' adds behaviour: Content strips arrow characters on write and returns an empty string when unset,
' and AliasAtiv likewise returns an empty string. The workflow item is a many-to-one Item
' reference whose Id feeds the read-only ItemWorkflowId. Equality is by Id only.
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.WFWorkflow.Constantes

''' <summary>
''' Representa os anexos inseridos durante o workflow. Os anexos fincam relacionados a um item e a uma atividade
''' </summary>
<Serializable()> _
<DMPTableClass("WFWorkflow", "WANX_ANEXO_ITEM")> _
Public Class AnexoItem
    Implements Interfaces.IWAnexo

    ''' <summary>
    ''' These backing fields let Content and AliasAtiv replace Nothing with an empty string on read;
    ''' they stay Nothing until set or loaded.
    ''' </summary>
    Private _Content As String
    Private _AliasAtiv As String

    <DMPIdProperty("ANX_N_CODIGO")> _
    Public Property Id As Integer Implements Interfaces.IWAnexo.Id

    <DMPProperty("ANX_N_PRO_N_CODIGO")> _
    Public Property ProcessoId As Integer Implements Interfaces.IWAnexo.ProcessoId

    <DMPProperty("ANX_N_ATV_N_CODIGO")> _
    Public Property AtividadeId As Integer Implements Interfaces.IWAnexo.AtividadeId

    <DMPProperty("ANX_C_NOME", 250)> _
    Public Property Nome As String Implements Interfaces.IWAnexo.Nome

    <DMPProperty("ANX_ISP_N_ID")> _
    Public Property SubProcessId As Integer Implements Interfaces.IWAnexo.SubProcessId

    <DMPProperty("ANX_C_DESCRICAO")> _
    Public Property Descricao As String Implements Interfaces.IWAnexo.Descricao

    <DMPProperty("ANX_C_NOMEARQ", 250)> _
    Public Property NomeArquivo As String Implements Interfaces.IWAnexo.NomeArquivo

    <DMPProperty("ANX_USU_N_CODIGO")> _
    Public Property UserId As Integer Implements Interfaces.IWAnexo.UserId

    <DMPProperty("ANX_C_LISTAACESSO", 100)> _
    Public Property ListaAcesso As String Implements Interfaces.IWAnexo.ListaAcesso

    <DMPProperty("ANX_D_INCLUSAO")> _
    Public Property Inclusao As Date? Implements Interfaces.IWAnexo.Inclusao

    <DMPProperty("ANX_C_CONTENT")> _
    Public Property Content As String Implements Interfaces.IWAnexo.Content
        Get
            Return If(_Content, String.Empty)
        End Get
        Set(value As String)
            ' For a Nothing value, value?.Contains yields Nothing, which If treats as False, so
            ' Nothing is stored as is and later read back as an empty string. Example: "a→b" is
            ' stored as "ab".
            If value?.Contains("→") Then
                value = value?.Replace("→", "")
            End If
            _Content = value
        End Set
    End Property

    <DMPProperty("ANX_N_ATIVO")> _
    Public Property Ativo As Boolean Implements Interfaces.IWAnexo.Ativo

    <DMPProperty("ANX_C_ATVALIASANEXO")> _
    Public Property AliasAtiv As String Implements Interfaces.IWAnexo.AliasAtiv
        Get
            Return If(_AliasAtiv, String.Empty)
        End Get
        Set(value As String)
            _AliasAtiv = value
        End Set
    End Property
    <DMPProperty("ANX_C_MODULO")> _
    Public Property Modulo As String Implements Interfaces.IWAnexo.Modulo

    <DMPProperty("ANX_B_OCULTO")> _
    Public Property Oculto As Boolean Implements Interfaces.IWAnexo.Oculto

    <DMPProperty("ANX_ETA_N_ID")> _
    Public Property EtapaId As Integer Implements Interfaces.IWAnexo.EtapaId

    <DMPProperty("ANX_N_TIPO")> _
    Public Property TipoAnexoInt As Integer Implements Interfaces.IWAnexo.TipoAnexoInt

    Public Property TipoAnexo As Constantes.TipoAnexo Implements Interfaces.IWAnexo.TipoAnexo
        Get
            Return TipoAnexoInt
        End Get
        Set(value As Constantes.TipoAnexo)
            TipoAnexoInt = value
        End Set
    End Property

    ''' <summary>
    ''' Derived from Item.Id; the workflow item column ANX_N_IWF_N_CODIGO is mapped through Item
    ''' rather than on this property.
    ''' </summary>
    Public Property ItemWorkflowId As Integer Implements Interfaces.IWAnexo.ItemWorkflowId
        Get
            Return Item.Id
        End Get
        Set(value As Integer)
            ' Any write throws, including one made through the IWAnexo interface; to change the
            ' workflow item, assign Item instead.
            Throw New Exception("ItemWorkflowId is read only for this type of object")
        End Set
    End Property
    ''' <summary>
    ''' Many-to-one link whose key column identifies the workflow item; ItemWorkflowId reads this
    ''' object's Id.
    ''' </summary>
    <DMPManyToOne(GetType(ItemWorkflow), "ANX_N_IWF_N_CODIGO")>
    Public Property Item As ItemWorkflow

#Region "Overrides"
    ''' <summary>
    ''' Id-only equality. A Nothing argument or an object that is not an AnexoItem, such as an
    ''' AnexoFinalizado, returns False.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other As AnexoItem = TryCast(obj, AnexoItem)
        If other IsNot Nothing AndAlso Me.Id = other.Id Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Id
    End Function

#End Region

End Class
