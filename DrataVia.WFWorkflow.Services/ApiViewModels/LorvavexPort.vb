Imports System.Linq

Namespace ApiViewModels
    ''' <summary>
    ''' Porta de entrada ou saída de um nodo de workflow
    ''' </summary>
    Public Structure LorvavexPort
        ''' <summary>
        '''  Id da porta
        ''' </summary>
        Public Property Id As Integer
        ''' <summary>
        ''' Identificador á ser tratado opacamente
        ''' </summary>
        Public Property Identifier As String
        ''' <summary>
        ''' Titulo da porta
        ''' </summary>
        Public Property Title As String
        ''' <summary>
        ''' Lista de links da porta
        ''' </summary>
        Public Property Links As IEnumerable(Of LorvavexLink)
        ''' <summary>
        ''' Indica porta de entrada
        ''' </summary>
        Public Property Input As Boolean
        ''' <summary>
        ''' Indica a quantidade máxima de links que a porta aceita
        ''' </summary>
        Public Property Max As Integer

        ''' <summary>
        ''' Max is copied from MaxLinks without any range check.
        ''' </summary>
        Public Shared Narrowing Operator CType(p As Objects.NodePort) As LorvavexPort
            Dim pOut As New LorvavexPort() With {
                .Id = p.Id,
                .Identifier = p.Identifier,
                .Title = p.Title,
                .Input = p.IsInputPort,
                .Max = p.MaxLinks
                }
            ' Links stays Nothing when the port has none. Otherwise it is a deferred projection
            ' that converts each link on enumeration.
            If p.Links IsNot Nothing Then pOut.Links = p.Links.Select(Function(l) CType(l, LorvavexLink))
            Return pOut
        End Operator

    End Structure
End Namespace
