' Reads the database-level Version and VersionDate extended properties over the WFWorkflow
' connection and joins them into one display string. One command object is reused, so its
' CommandText is set before each ExecuteScalar call.
Imports DrataVia.Library
Imports DrataVia.DataAccess
Imports DrataVia.DataAccess.Controls

Public Module License
    Public Function GetDbVersion() As String
        Try
            ' class = 0 limits both queries to properties set on the database itself, not on its
            ' tables or columns.
            Dim sqlVersion As String = "select cast(value as varchar(50)) name from sys.extended_properties where class = 0 and name = 'Version'"
            Dim sqlDate As String = "select cast(value as datetimeoffset) name from sys.extended_properties where class = 0 and name = 'VersionDate'"

            Dim cmd As New DACommand
            cmd.CommandText = sqlVersion
            Dim dbVersion As String = DAContext.ExecuteScalar("WFWorkflow", cmd, "")
            cmd.CommandText = sqlDate
            Dim strDate As String = DAContext.ExecuteScalar("WFWorkflow", cmd, "").ToString

            Return $"Version:{dbVersion} Updated:{strDate}"
        Catch ex As Exception
            ' Any exception from either query, such as a failed connection or cast, gives "N/A"
            ' and the error itself is discarded.
            Return "N/A"
        End Try
    End Function
End Module
