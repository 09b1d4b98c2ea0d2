' Declares a Web API controller with no members, so it has only what ApiController provides.
Imports System.Web.Http

Public Class KinguSetupController : Inherits ApiController
End Class
