' Serializable flat snapshot of an IWAnexo. The constructor copies each interface value into a
' settable property and keeps no reference to the source object, so later changes to the source
' are not seen here.
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports System
Namespace Listagens
<System.Serializable()> _
Public Class Anexos
    Public Property Id As Integer
    Public Property ProcessoId As Integer
    Public Property AtividadeId As Integer
    Public Property Nome As String
    Public Property SubProcessId As Integer
    Public Property Descricao As String
    Public Property NomeArquivo As String
    Public Property UserId As Integer
    Public Property ListaAcesso As String
    ''' <summary>
    ''' Nullable, so a source with no value keeps Nothing instead of becoming DateTime.MinValue.
    ''' </summary>
    Public Property Inclusao As Nullable(Of DateTime)
    Public Property Content As String
    Public Property Ativo As Boolean
    Public Property AliasAtiv As String
    Public Property Modulo As String
    Public Property Oculto As Boolean
    Public Property ItemWorkflowId As Integer
    ''' <summary>
    ''' A Nothing argument is accepted and gives the same all-default object as the parameterless
    ''' constructor: zero ids, Nothing strings and dates, False flags.
    ''' </summary>
    Sub New(anexoInfo As IWAnexo)
        If Not anexoInfo Is Nothing Then
            With anexoInfo
                Me.Id = .Id
                Me.ProcessoId = .ProcessoId
                Me.AtividadeId = .AtividadeId
                Me.Nome = .Nome
                Me.SubProcessId = .SubProcessId
                Me.Descricao = .Descricao
                Me.NomeArquivo = .NomeArquivo
                Me.UserId = .UserId
                Me.ListaAcesso = .ListaAcesso
                Me.Inclusao = .Inclusao
                Me.Content = .Content
                Me.Ativo = .Ativo
                Me.AliasAtiv = .AliasAtiv
                Me.Modulo = .Modulo
                Me.Oculto = .Oculto
                Me.ItemWorkflowId = .ItemWorkflowId
            End With
        End If
    End Sub

    ''' <summary>
    ''' Lets callers create an empty instance and then set the properties one by one.
    ''' </summary>
    Sub New()

    End Sub

End Class
End Namespace
