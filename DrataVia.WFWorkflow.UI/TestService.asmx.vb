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
        Try
            Manager.ExecutaAcoesAgendadas()
            Return "EXECOK"
        Catch ex As Exception
            Return ex.ToString()
        End Try
    End Function
End Class
