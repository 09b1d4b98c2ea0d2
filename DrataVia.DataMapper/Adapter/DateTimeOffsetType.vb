Imports System.Data.Common
Imports NHibernate.Engine

Namespace Adapter

    ''' <summary>
    ''' NHibernate's DateTimeOffset type for databases without a column type that keeps the offset
    ''' (MySQL/MariaDB): such a value is written as its UTC time (MySqlConnector) and read back as a
    ''' plain DateTime, which is taken as UTC. A DateTimeOffset read from the database (SQL Server)
    ''' passes as it is.
    ''' </summary>
    <Serializable>
    Public Class DateTimeOffsetType
        Inherits NHibernate.Type.DateTimeOffsetType

        Public Overrides Function [Get](rs As DbDataReader, index As Integer, session As ISessionImplementor) As Object
            Dim value As Object = rs(index)
            If TypeOf value Is DateTime Then Return New DateTimeOffset(DateTime.SpecifyKind(CDate(value), DateTimeKind.Utc))
            Return MyBase.Get(rs, index, session)
        End Function

    End Class

End Namespace
