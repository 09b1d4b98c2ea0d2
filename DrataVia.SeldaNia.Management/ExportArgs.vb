' Bundles an export type with the DataSet holding its result.
Imports DrataVia.Data
Imports DrataVia.Monitoring
Imports DrataVia.SeldaNia

Public Class ExportArgs

    Public Property Type As ExportType

    Public Property DSResult As DataSet

End Class
