Imports System.Data.SqlClient
Imports DrataVia.DataAccess
Imports DrataVia.WFWorkflow.Modules.Objects.UserCodeConfig

Namespace WFWorkflow.Modules.DataAccess
    Partial Public Class UpdateTable

    End Class
End Namespace
