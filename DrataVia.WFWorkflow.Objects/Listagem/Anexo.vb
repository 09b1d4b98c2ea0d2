' Serializable attachment record holding content, file names and flags, its links to an activity,
' process, workflow item and subprocess, and a list of earlier Anexo entries. Equals and
' GetHashCode both reduce identity to Id alone, so hash sets and dictionaries keep one entry per
' Id.
Namespace Listagem
<Serializable()> Public Class Anexo


    ''' <summary>
    ''' Defaults to 0, so two instances that were never given an Id compare equal and land in the
    ''' same hash bucket.
    ''' </summary>
    Public Overridable Property Id As Integer
    Public Overridable Property Nome As String
    Public Overridable Property Descricao As String
    Public Overridable Property Tipo As String
    Public Overridable Property TipoAnexo As Constantes.TipoAnexo
    Public Overridable Property FileName As String
    Public Overridable Property FileNameClean As String
    Public Overridable Property Gerador As String
    Public Overridable Property Geracao As String
    Public Overridable Property Conteudo As String
    Public Overridable Property HasHistory As Boolean
    Public Overridable Property Ativo As Boolean
    Public Overridable Property AtividadeId As Integer
    Public Overridable Property ActivityIdentifier As String
    Public Overridable Property ProcessoId As Integer
    Public Overridable Property ItemWorkflowId As Integer
    Public Overridable Property Inclusao As Date
    Public Overridable Property SubProcessId As Integer
    Public Overridable Property SubprocessTitle As String
    Public Overridable Property HistoryIndex As Integer
    Public Overridable Property ViewerIdentifier As String
    Public Overridable Property Oculto As Boolean
    Public Overridable Property IdAgrupamento As String


    ''' <summary>
    ''' Holds further Anexo objects of this same type. The class never initializes it, so it stays
    ''' Nothing until a caller assigns a list.
    ''' </summary>
    Public Overridable Property Anteriores As List(Of Anexo)

    ''' <summary>
    ''' Only Id is compared, so any two instances sharing an Id count as equal whatever their other
    ''' fields hold. Returns False when obj is not an Anexo.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim outro As Anexo = TryCast(obj, Anexo)
        If outro IsNot Nothing AndAlso Me.Id = outro.Id Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns Id unchanged so that it agrees with Equals; for example, an Id of 42 hashes to 42.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return Me.Id
    End Function

End Class
End Namespace
