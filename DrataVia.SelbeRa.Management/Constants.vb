''' <summary>
''' Holds shared constants used around procedure calls: the separator for parameter parts and a
''' prefix string chosen from the provider type of a connection.
''' </summary>
Public Class Constants

    ''' <summary>
    ''' Joins the parts of one procedure parameter (name, type, length, value) that DataTools.Execute splits.
    ''' </summary>
    Public Const Separador As String = "þ"

    Public Shared ReadOnly Property QRYPref(Optional ByVal ConnectionAlias As String = "") As String
        Get
            ' An empty alias means the default alias from Structs.Constantes; Oracle providers
            ' then give @, DB2 and SQL Server give CF_, and any other provider throws.
            If ConnectionAlias = "" Then
                ConnectionAlias = Structs.Constantes.GetConnectionAlias
            End If
            Dim con As New ConnectionString.Connection(ConnectionAlias)
            Select Case con.ProviderType
                Case Providers.ConnectionStringProvider.ProviderTypes.Oracle, Providers.ConnectionStringProvider.ProviderTypes.OracleOLEDB
                    Return "@"
                Case Providers.ConnectionStringProvider.ProviderTypes.DB2, Providers.ConnectionStringProvider.ProviderTypes.SQLServer
                    Return "CF_"
                Case Else
                    Throw New System.Exception("Not implemented")


            End Select
        End Get
    End Property

End Class
