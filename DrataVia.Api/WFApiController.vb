Imports System.Web.Http

''' <summary>
''' Base of the API controllers of the workflow modules. A controller or action without an
''' ApiAuthenticationFilter of its own is open only to an authenticated user.
''' </summary>
<ApiAuthenticationFilter()>
Public MustInherit Class WFApiController
    Inherits ApiController

End Class
