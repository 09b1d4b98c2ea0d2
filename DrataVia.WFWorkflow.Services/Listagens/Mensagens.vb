' Forwards message operations to the domain layer, choosing the data set by item state. Overloads
' that take isItemFinished use the finished-item classes (MensagensFinalizadas,
' MensagemLeitoresFinalizado) when it is True and the active-item classes otherwise. Overloads
' without the flag always use the active-item classes. Reader operations sit in the nested
' Leitores class, and Usuarios lists the users linked to an item process for choosing recipients.
Imports DrataVia.WFWorkflow.Domain
Imports DrataVia.WFWorkflow.Objects


Namespace Listagens
    Public Module Mensagens
        ''' <summary>
        ''' Lista todas as mensagens principais que possuem mensagens filhas
        ''' </summary>
        ''' <param name="userId"></param>
        ''' <param name="itemProcessId"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function List(userId As Int32, itemProcessId As Int32, Optional ByVal takeAllMessages As Boolean = False, Optional ByVal mainMessageId As Int32 = 0) As IEnumerable(Of Objects.Mensagens)

            ' Always queries the active-item messages. It gives the same result as calling the
            ' overload below with isItemFinished False.
            Return Domain.Mensagens.List(userId, itemProcessId, takeAllMessages, mainMessageId)
        End Function


        Public Function GetInfo(messageId As Int32) As Objects.Mensagens
            Return Domain.Mensagens.GetInfo(messageId)
        End Function


        Public Function Save(itemMessage As Objects.Mensagens) As Int32
            Return Domain.Mensagens.Save(itemMessage)
        End Function


        ''' <summary>
        ''' A finished item's messages are read from MensagensFinalizadas, an open item's from
        ''' Mensagens. The default takeAllMessages False and mainMessageId 0 are passed through
        ''' unchanged in both cases.
        ''' </summary>
        Public Function List(isItemFinished As Boolean, userId As Integer, itemProcessId As Integer, Optional ByVal takeAllMessages As Boolean = False, Optional ByVal mainMessageId As Integer = 0) As IEnumerable(Of Objects.Mensagens)
            If isItemFinished Then
                Return Domain.MensagensFinalizadas.List(userId, itemProcessId, takeAllMessages, mainMessageId)
            Else
                Return Domain.Mensagens.List(userId, itemProcessId, takeAllMessages, mainMessageId)
            End If
        End Function

        ''' <summary>
        ''' Uses the same selection as List, so a message id must be looked up in the store that
        ''' matches the item's state.
        ''' </summary>
        Public Function GetInfo(isItemFinished As Boolean, messageId As Integer) As Objects.Mensagens
            If isItemFinished Then
                Return Domain.MensagensFinalizadas.GetInfo(messageId)
            Else
                Return Domain.Mensagens.GetInfo(messageId)
            End If
        End Function


        ''' <summary>
        ''' Whether the current user may remove the message (its author, or a manager of the page).
        ''' </summary>
        Public Function UserCanDelete(messageId As Integer, Optional pageId As Integer = 0) As Boolean
            ' Checked only against the active-item messages. A pageId of 0 is passed to the domain
            ' as given.
            Return Domain.Mensagens.UserCanDelete(messageId, pageId)
        End Function

        Public Sub Delete(messageId As Integer, Optional pageId As Integer = 0)
            ' There is no finished-item variant, so deletion always goes through the active-item
            ' domain class.
            Domain.Mensagens.Delete(messageId, pageId)
        End Sub

        ''' <summary>
        ''' Saves a reader's marks on a message (read, liked, flagged).
        ''' </summary>
        Public Sub UpdateReaders(ParamArray readers() As Objects.MensagemLeitores)
            ' ParamArray accepts one reader, several readers or an array. It does the same update
            ' as Leitores.Update.
            Domain.MensagemLeitores.Update(readers)
        End Sub

        ''' <summary>
        ''' Classe interna que gerencia a lista de destinadários de uma mensagem
        ''' </summary>
        ''' <remarks></remarks>
        Public Class Leitores

            ''' <summary>
            ''' Active-item readers only. Use the overload taking isItemFinished for finished items.
            ''' </summary>
            Public Shared Function List(userId As Int32, messageId As Int32) As IEnumerable(Of Objects.MensagemLeitores)
                Return Domain.MensagemLeitores.List(userId, messageId)
            End Function

            Public Shared Function GetInfo(itemId As Int32) As Objects.MensagemLeitores
                Return Domain.MensagemLeitores.GetInfo(itemId)
            End Function


            Public Shared Sub Update(ParamArray itemMessagemLeitores As Objects.MensagemLeitores())
                Domain.MensagemLeitores.Update(itemMessagemLeitores)
            End Sub


            ''' <summary>
            ''' Like Update, this acts only on the active-item reader store.
            ''' </summary>
            Public Shared Sub Delete(ParamArray itemMenssagemLeitores As Objects.MensagemLeitores())
                Domain.MensagemLeitores.Delete(itemMenssagemLeitores)
            End Sub

            ''' <summary>
            ''' Same routing rule as Mensagens.List: True reads MensagemLeitoresFinalizado, False
            ''' reads MensagemLeitores.
            ''' </summary>
            Public Shared Function List(isItemFinished As Boolean, ByVal userId As Integer, ByVal messageId As Integer) As IEnumerable(Of Objects.MensagemLeitores)
                If isItemFinished Then
                    Return Domain.MensagemLeitoresFinalizado.List(userId, messageId)
                Else
                    Return Domain.MensagemLeitores.List(userId, messageId)

                End If

            End Function

            Public Shared Function GetInfo(isItemFinished As Boolean, ByVal itemId As Integer) As Objects.MensagemLeitores
                If isItemFinished Then
                    Return Domain.MensagemLeitoresFinalizado.GetInfo(itemId)
                Else
                    Return Domain.MensagemLeitores.GetInfo(itemId)

                End If
            End Function
        End Class

        Public Class Usuarios

            Public Shared Function List(itemProcessId As Int32, prefixText As String, ParamArray addedItems() As String) As IEnumerable(Of Objects.Listagem.UsuariosItemProcesso)
                ' When the caller gives no extra arguments, addedItems arrives as an empty array,
                ' not Nothing, and is passed on with prefixText.
                Return Domain.Listagens.UsuariosItemProcesso.List(itemProcessId, prefixText, addedItems)
            End Function


            Public Shared Function GetUser(UserId As Int32) As Objects.Listagem.UsuariosItemProcesso
                Return Domain.Listagens.UsuariosItemProcesso.GetUser(UserId)
            End Function
        End Class

    End Module
End Namespace
