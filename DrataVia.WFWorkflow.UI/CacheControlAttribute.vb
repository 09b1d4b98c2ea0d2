' Action filter that, once a controller action has run, sets the response's HTTP cacheability to
' the value given in the constructor. It may appear once on a class or method and is inherited by
' subclasses.
Imports System.Web.Mvc
Imports System.Web

<AttributeUsage(AttributeTargets.Class Or AttributeTargets.Method, Inherited:=True, AllowMultiple:=False)>
Public NotInheritable Class CacheControlAttribute
    Inherits ActionFilterAttribute

    Private _cacheability As HttpCacheability

    Public Sub New(cacheability As HttpCacheability)
        Me._cacheability = cacheability
    End Sub

    Public ReadOnly Property Cacheability As HttpCacheability
        Get
            Return Me._cacheability
        End Get
    End Property

    Public Overrides Sub OnActionExecuted(filterContext As ActionExecutedContext)
        ' ActionExecutedContext derives from ControllerContext, so the cast only exposes
        ' HttpContext. The policy is set after the action has run but before its result is
        ' executed.
        CType(filterContext, ControllerContext).HttpContext.Response.Cache.SetCacheability(Me._cacheability)
    End Sub
End Class
