' Each page load constructs a Manager from the id 1 and interface type value 3, then fetches user
' 1 through UserInfoManager, in that order.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.Analytics
Imports DrataVia.AccessManagement.AdvancedManagement

Partial Public Class PreloadLibraries
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim m = New Manager(1, CType(3, Objects.Constantes.InterfaceType))
        ' Put user code to initialize the page here

        UserInfoManager.GetUser(1)

    End Sub

End Class
