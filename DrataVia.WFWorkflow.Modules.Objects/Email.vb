Imports DrataVia.DataMapper.DMPAttributes

''' <summary>
''' E-mail enviado por uma atividade, gravado em MWEMA_EMAIL e identificado pelo id da atividade.
''' Anexos guarda a lista de anexos serializada.
''' </summary>
<Serializable()>
<DMPTableClass("WFWorkflow", "MWEMA_EMAIL")>
Public Class Email
    <DMPIdProperty("EMA_N_ATV_N_CODIGO", Nothing, True)> Public Property AtividadeId As Integer
    <DMPProperty("EMA_C_SENDER", Nothing, Nothing, False, False)> Public Property Sender As String
    <DMPProperty("EMA_C_TITULO", Nothing, Nothing, False, False)> Public Property Titulo As String
    <DMPProperty("EMA_C_DESTINATARIOS", Nothing, Nothing, False, False)> Public Property Destinatarios As String
    <DMPProperty("EMA_C_DESTINATARIOSCOPIA", Nothing, Nothing, False, False)> Public Property DestinatariosCopia As String
    <DMPProperty("EMA_C_DESTINATARIOSCOPIAOCULTA", Nothing, Nothing, False, False)> Public Property DestinatariosCopiaOculta As String
    <DMPProperty("EMA_C_TEXTO", Nothing, Nothing, False, False)> Public Property Texto As String
    <DMPProperty("EMA_N_PLAINTEXT", Nothing, Nothing, False, False)> Public Property PlainText As Boolean
    <DMPProperty("EMA_C_ANEXOS", Nothing, Nothing, False, False)> Public Property Anexos As String
    <DMPProperty("EMA_N_EDITARCONTEUDO", Nothing, Nothing, False, False)> Public Property EditarConteudo As Boolean
    <DMPProperty("EMA_N_EDITARDESTINATARIOS", Nothing, Nothing, False, False)> Public Property EditarDestinatarios As Boolean

    ''' <summary>
    ''' Equality uses the key only: the DataMapper takes an item it reads back with the same key for
    ''' the one being saved.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other As Email = TryCast(obj, Email)
        Return other IsNot Nothing AndAlso other.AtividadeId = AtividadeId
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return AtividadeId
    End Function
End Class
