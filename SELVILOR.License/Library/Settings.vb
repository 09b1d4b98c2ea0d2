Imports System.Configuration
Imports System.Globalization

Namespace Library

    Public Class Settings

        ''' <summary>
        ''' Typed read of an appSettings key. A missing key or a value that does not convert gives
        ''' defaultValue.
        ''' </summary>
        Public Shared Function GetSetting(Of T)(ByVal key As String, Optional ByVal defaultValue As T = Nothing) As T
            Try
                Dim configValue As String = ConfigurationManager.AppSettings(key)
                If configValue Is Nothing Then Return defaultValue
                Return DirectCast(Convert.ChangeType(configValue, GetType(T), CultureInfo.InvariantCulture), T)
            Catch ex As Exception
                Return defaultValue
            End Try
        End Function

    End Class

End Namespace
