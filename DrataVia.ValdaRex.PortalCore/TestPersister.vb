' Declares TestPersister as a class with no members.
Imports System.Data.Common
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports DrataVia.Objects
Imports DrataVia.AccessManagement
Imports DrataVia.BaseProviders
Imports DrataVia.Library
Imports DrataVia.Monitoring

Public Class TestPersister

End Class
