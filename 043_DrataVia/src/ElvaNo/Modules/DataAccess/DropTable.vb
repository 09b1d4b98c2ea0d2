Imports System.Data.SqlClient
Imports DrataVia.DataAccess
Imports DrataVia.ElvaNo.Modules.Objects.UserCodeConfig

Namespace ElvaNo.Modules.DataAccess
    Partial Public Class DropTable

    End Class
End Namespace
