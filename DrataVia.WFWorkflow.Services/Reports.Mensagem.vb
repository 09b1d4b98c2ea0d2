' Service facade for messages. Each member forwards its arguments unchanged to the domain
' Mensagens or MensagemLeitores layer, so the rules for saving, deleting, permission checks and
' reader updates live there.
Imports wf = DrataVia.WFWorkflow.Objects
Imports wfv = DrataVia.WFWorkflow.Objects
Imports DrataVia.Library.Setting.SettingsFactory
Imports wfd = DrataVia.WFWorkflow.Domain
Public Module Mensagens
    Public Function Save(ByVal itemMensagem As Objects.Mensagens) As Integer
        Return wfd.Mensagens.Save(itemMensagem)
    End Function

    Friend Function UserCanDelete(ByVal message As Integer, Optional ByVal pageid As Integer = 0) As Boolean
        Return wfd.Mensagens.UserCanDelete(message, pageid)
    End Function

    ''' <summary>
    ''' ParamArray lets callers pass one reader record or several, and all of them go to the domain
    ''' in a single Update call.
    ''' </summary>
    Public Sub UpdateReaders(ParamArray itemMensagemLeitores() As Objects.MensagemLeitores)
        wfd.MensagemLeitores.Update(itemMensagemLeitores)
    End Sub
    Public Sub Delete(ByVal id As Integer, Optional ByVal pageid As Integer = 0)
        wfd.Mensagens.Delete(id, pageid)
    End Sub

End Module
