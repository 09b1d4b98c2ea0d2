Imports System.Data
Imports DrataVia.DataAccess.Controls
Imports DrataVia.Providers
Namespace Controls
    ''' <summary>
    ''' The Configuration object stores configuration values for the data access
    ''' </summary>
    Public Structure DAConfiguration

        ''' <summary>
        ''' Because this is a Structure, assigning connManager, trManager or cmdOutput on a copy
        ''' does not reach the original unless it is passed ByRef.
        ''' </summary>
        Public strConnectingString As String
        Public provider As ConnectionStringProvider.ProviderTypes
        Public connManager As IDbConnection
        Public trManager As IDbTransaction
        Public cmdOutput As DACommand

    End Structure
End Namespace
