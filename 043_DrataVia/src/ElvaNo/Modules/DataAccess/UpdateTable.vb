Imports System.Data.SqlClient
Imports DrataVia.DataAccess
Imports DrataVia.ElvaNo.Modules.Objects.UserCodeConfig

Namespace ElvaNo.Modules.DataAccess
    Partial Public Class UpdateTable

    End Class
End Namespace
