Imports System.ComponentModel
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports DrataVia.WFWorkflow.Services

<System.Web.Services.WebService(Namespace:="http://tempuri.org/")>
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
<ToolboxItem(False)>
Public Class TestService
    Inherits System.Web.Services.WebService

    <WebMethod()>
    Public Function ExecService() As String
        ' Only the workflow's administrators run the scheduled actions on demand; anyone else is
        ' sent to the access-denied page, as the workflow's admin screens do.
        Domain.Tools.Acesso.CheckAdminAccess()
        Try
            Manager.ExecutaAcoesAgendadas()
            Return "EXECOK"
        Catch ex As Exception
            ' The message only, without the stack trace.
            Return ex.Message
        End Try
    End Function
End Class
