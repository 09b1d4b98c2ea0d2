' Supplies the My namespace members for a web project and is compiled only when _MyType is not
' "Empty". Computer, User and Log each come from a ThreadSafeObjectProvider, which creates its
' object lazily and keeps a separate instance per thread. Request and Response are read from the
' current request's HttpContext on each access.
#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' Módulo usado para definir as propriedades que estão disponíveis no namespace My para os projetos web (como o Meu Computador, Meu Aplicativo, etc.).
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyWebExtension
        ''' <summary>
        ''' These fields hold the providers, not the objects; the first GetInstance call on a thread
        ''' creates that thread's instance.
        ''' </summary>
        Private s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.ServerComputer)
        Private s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.WebUser)
        Private s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.AspLog)
        ''' <summary>
        ''' Retorna informações sobre o computador host.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.ServerComputer
            Get
                Return s_Computer.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Retorna informações para o Usuário Web atual.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.WebUser
            Get
                Return s_User.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Retorna o objeto Request.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        <Global.System.ComponentModel.Design.HelpKeyword("My.Request")> _
        <Global.System.Diagnostics.DebuggerHidden()> _
        Friend ReadOnly Property Request() As Global.System.Web.HttpRequest
            Get
                ' Outside a request HttpContext.Current is Nothing, so Request returns Nothing
                ' instead of throwing, and callers must check for it.
                Dim CurrentContext As Global.System.Web.HttpContext = Global.System.Web.HttpContext.Current
                If CurrentContext IsNot Nothing Then
                    Return CurrentContext.Request
                End If
                Return Nothing
            End Get
        End Property
        ''' <summary>
        ''' Retorna o objeto Response.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        <Global.System.ComponentModel.Design.HelpKeyword("My.Response")> _
        <Global.System.Diagnostics.DebuggerHidden()> _
        Friend ReadOnly Property Response() As Global.System.Web.HttpResponse
            Get
                ' Uses the same lookup as Request: Response is Nothing when no request context
                ' exists, for example on a background thread.
                Dim CurrentContext As Global.System.Web.HttpContext = Global.System.Web.HttpContext.Current
                If CurrentContext IsNot Nothing Then
                    Return CurrentContext.Response
                End If
                Return Nothing
            End Get
        End Property
        ''' <summary>
        ''' Retorna o objeto Asp Log
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.AspLog
            Get
                ' Returns the calling thread's AspLog, created the first time that thread asks for
                ' it.
                Return s_Log.GetInstance()
            End Get
        End Property
     End Module
End Namespace

#End If
