' Declares the row shapes for three stored procedures behind a social feed: a process picker,
' message counters and a paged message list. Each class carries no logic of its own; its
' attributes name the procedure, the semicolon-separated parameters it takes and the result column
' each property maps to. The counter and list procedures share their first parameters, so callers
' can pass matching values to both.
Imports DrataVia.DataMapper.DMPAttributes

''' <summary>
''' Types nested in a module can be used without the Social prefix wherever this namespace is
''' imported.
''' </summary>
Public Module Social

#Region " Configuração "


#Region " Processos Integrados "
    <Serializable, DMPProcedureClass("WFWorkflow", "wpr_ListSocialProcsFilter", "@USER")>
    Public Class ProcessFilter
        <DMPIdProperty("PRO_N_CODIGO", 0, True)> Public Overridable Property Id As Integer
        <DMPProperty("PRO_C_NOME", 0, Nothing, False, False)> Public Overridable Property Nome As String
    End Class
#End Region

#End Region

#Region " Casos Relevantes "

#End Region

#Region " Feed "

#Region " Contadores "
    ''' <summary>
    ''' Its five parameters are the same ones, in the same order, that open the parameter list of
    ''' wpr_ListSocialMessages.
    ''' </summary>
    <Serializable, DMPProcedureClass("WFWorkflow", "wpr_CountSocialMessages", "@USER;@START;@UNREAD;@FLAGGED;@PROCESS")>
    Public Class MessageCounters
        ''' <summary>
        ''' Private, so the mapped user column is not exposed to callers of this class.
        ''' </summary>
        <DMPIdProperty("USER_ID", 0, True)> Private Property UserId As Integer

        <DMPProperty("NEW_MESSAGES", 0, Nothing, False, False)> Public Overridable Property NewMessages As Integer

        <DMPProperty("TOTAL_MESSAGES", 0, Nothing, False, False)> Public Overridable Property Total As Integer
        ''' <summary>
        ''' Unread holds the UNREAD_COMMENTS column, a comment count, not an unread-message count;
        ''' NewMessages is the separate NEW_MESSAGES column.
        ''' </summary>
        <DMPProperty("UNREAD_COMMENTS", 0, Nothing, False, False)> Public Overridable Property Unread As Integer
        <DMPProperty("FLAGGED_MESSAGES", 0, Nothing, False, False)> Public Overridable Property Flagged As Integer
    End Class

#End Region

#Region " Atualizações "
    <Serializable, DMPProcedureClass("WFWorkflow", "wpr_ListSocialMessages", "@USER;@START;@UNREAD;@UNREAD_COMMENTS;@FLAGGED;@PROCESS;@PAGE;@PARENT")>
    Public Class Message
        <DMPIdProperty("ID", 0, False)> Public Overridable Property Id As Integer
        <DMPProperty("CREATED", 0, Nothing, False, False)> Public Overridable Property Created As Date
        <DMPProperty("PROCESS", 0, Nothing, False, False)> Public Overridable Property ProcessId As Integer
        <DMPProperty("ITEM", 0, Nothing, False, False)> Public Overridable Property ProcessItemId As Integer
        <DMPProperty("TITLE", 0, Nothing, False, False)> Public Overridable Property Title As String
        <DMPProperty("SUBJECT", 0, Nothing, False, False)> Public Overridable Property Subject As String
        <DMPProperty("MESSAGE", 0, Nothing, False, False)> Public Overridable Property Message As String
        <DMPProperty("AUTHOR", 0, Nothing, False, False)> Public Overridable Property AuthorId As Integer
        ''' <summary>
        ''' Liked, Read and Flagged are single Booleans, while LIKE_COUNT, READ_COUNT and FLAG_COUNT
        ''' carry the matching totals as separate columns.
        ''' </summary>
        <DMPProperty("LIKED", 0, Nothing, False, False)> Public Overridable Property Liked As Boolean
        <DMPProperty("LIKE_COUNT", 0, Nothing, False, False)> Public Overridable Property LikeCount As Integer
        <DMPProperty("READ", 0, Nothing, False, False)> Public Overridable Property Read As Boolean
        <DMPProperty("READ_COUNT", 0, Nothing, False, False)> Public Overridable Property ReadCount As Integer
        <DMPProperty("FLAGGED", 0, Nothing, False, False)> Public Overridable Property Flagged As Boolean
        <DMPProperty("FLAG_COUNT", 0, Nothing, False, False)> Public Overridable Property FlagCount As Integer
        <DMPProperty("COMMENT_COUNT", 0, Nothing, False, False)> Public Overridable Property CommentCount As Integer
        <DMPProperty("UNREAD_COMMENTS", 0, Nothing, False, False)> Public Overridable Property UnreadComments As Integer
        <DMPProperty("RECIPIENT", 0, Nothing, False, False)> Public Overridable Property IsRecipient As Boolean

        ''' <summary>
        ''' Returns only the Id, so a message with Id 42 prints as "42".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Me.Id.ToString
        End Function

    End Class
#End Region

#Region " Acoes "

#End Region

#End Region

End Module
