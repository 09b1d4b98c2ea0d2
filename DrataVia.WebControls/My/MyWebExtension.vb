' Supplies the My.Computer, My.User, My.Log, My.Request and My.Response shortcuts for a web
' project. Computer, User and Log come from ThreadSafeObjectProvider fields, which create one
' instance per thread on first use. Request and Response are read from HttpContext.Current on
' every access.
Option Strict On
Option Explicit On

Imports System.CodeDom.Compiler
Imports System.ComponentModel.Design
Imports System.Diagnostics
Imports System.Web

Namespace My

    ''' <summary>
    ''' HideModuleName lets callers write My.Computer without naming the module.
    ''' </summary>
    <HideModuleNameAttribute()>  _
    Friend Module MyWebExtension

        ''' <summary>
        ''' Each provider is shared module state. GetInstance creates its object the first time a
        ''' thread asks and returns that same object to the thread afterwards.
        ''' </summary>
        Private s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.ServerComputer)
        Private s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.WebUser)
        Private s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.AspLog)

        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.ServerComputer
            Get
                Return s_Computer.GetInstance
            End Get
        End Property

        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.WebUser
            Get
                Return s_User.GetInstance
            End Get
        End Property

        <HelpKeyword("My.Request")>  _
        Friend ReadOnly Property Request() As Global.System.Web.HttpRequest
            <DebuggerHidden()>  _
            Get
                ' Outside an HTTP request, such as on a background thread, HttpContext.Current is
                ' Nothing and this returns Nothing, so callers must check the result.
                Dim CurrentContext As Global.System.Web.HttpContext = Global.System.Web.HttpContext.Current
                If (CurrentContext IsNot Nothing) Then
                    Return CurrentContext.Request
                End If
                Return Nothing
            End Get
        End Property

        <HelpKeyword("My.Response")>  _
        Friend ReadOnly Property Response() As Global.System.Web.HttpResponse
            <DebuggerHidden()>  _
            Get
                ' Follows the same rule as Request: the result is Nothing when no request context
                ' exists.
                Dim CurrentContext As Global.System.Web.HttpContext = Global.System.Web.HttpContext.Current
                If (CurrentContext IsNot Nothing) Then
                    Return CurrentContext.Response
                End If
                Return Nothing
            End Get
        End Property

        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.AspLog
            Get
                Return s_Log.GetInstance
            End Get
        End Property
    End Module
End Namespace
