Imports DrataVia.WFWorkflow.Domain.NodeLink

Namespace ApiViewModels
    ''' <summary>
    ''' Conexão de portas de um nodo para outro nodo
    ''' </summary>
    Public Structure LorvavexLink
        ''' <summary>
        ''' Codigo identificador para ocorrencia. String à ser tratada da forma opaca pelo Lorvavex.
        ''' </summary>
        Public Property Id As String
        ''' <summary>
        ''' Identificador à ser tratado opacamente
        ''' </summary>
        Public Property Identifier As String
        ''' <summary>
        ''' Titulo da conexão
        ''' </summary>
        Public Property Title As String
        ''' <summary>
        ''' Id da porta de saída (link.outport)
        ''' </summary>
        Public Property OriginId As Integer
        ''' <summary>
        ''' Id da porta de entrada (link.inport)
        ''' </summary>
        Public Property DestinationId As Integer

        ''' <summary>
        ''' Only the link Id is encrypted. The port ids go out as plain integers, matching the port
        ''' Id values.
        ''' </summary>
        Public Shared Narrowing Operator CType(l As Objects.NodeLink) As LorvavexLink
            Return New LorvavexLink() With {.Id = Library.Encryption.EncNumber(l.Id),
                                        .Identifier = l.Identifier,
                                        .OriginId = l.OriginPortId,
                                        .DestinationId = l.DestinationPortId,
                                        .Title = l.Title
                                        }
        End Operator

        ''' <summary>
        ''' Cria uma instancia de objeto de linh à ser salvo no repositório
        ''' </summary>
        ''' <param name="l">Objeto a ser utilizado para criar a instancia</param>
        Public Shared Widening Operator CType(l As LorvavexLink) As Objects.NodeLink
            ' When the decoded Id matches a stored link, only its Title is taken from the client.
            ' Identifier and the port ids sent back are ignored for existing links.
            Dim modelOut As Objects.NodeLink = GetInfo(LorvavexProcessController.TryDecodeId(l.Id))
            If modelOut IsNot Nothing Then
                ' An empty title is stored as Nothing, not as an empty string.
                modelOut.Title = If(String.IsNullOrEmpty(l.Title), Nothing, l.Title)
            Else
                ' A new link is built when the Id does not decode or matches no stored link.
                modelOut = New Objects.NodeLink() With {
                                .Identifier = l.Identifier,
                                .OriginPortId = l.OriginId,
                                .DestinationPortId = l.DestinationId,
                                .Title = If(String.IsNullOrEmpty(l.Title), Nothing, l.Title)
                                 }
            End If
            Return modelOut
        End Operator

    End Structure

End Namespace
