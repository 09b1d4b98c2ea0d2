Imports System.Configuration.Provider

Namespace Provider
    ''' <summary>
    ''' Represents the "provider model" abstract class
    ''' which defines a contract between the application and data source.
    ''' </summary>
    Public MustInherit Class DAProvider
        Inherits ProviderBase

        ''' <summary>
        ''' Gets a connection object.
        ''' </summary>
        ''' <returns>Returns an object that implements IDBConnection</returns>
        Public MustOverride Function GetConnection(ByRef Configuration As Controls.DAConfiguration) As System.Data.IDbConnection
        ''' <summary>
        ''' Gets the data adapter.
        ''' </summary>
        ''' <returns></returns>
        Public MustOverride Function GetDataAdapter() As System.Data.IDbDataAdapter
        ''' <summary>
        ''' Translate the commond object from framework to provider native command.
        ''' </summary>
        ''' <param name="command">The command object representing provider neutral command object</param>
        ''' <returns></returns>
        Public MustOverride Function GetCommand(ByRef Command As Controls.DACommand, ByRef Configuration As Controls.DAConfiguration) As System.Data.IDbCommand
        ''' <summary>
        ''' Translates the command to provider native command object.
        ''' </summary>
        ''' <param name="command">The command.</param>
        ''' <param name="configuration">The configuration.</param>
        ''' <returns></returns>
        Public MustOverride Function GetNativeCommand(ByRef Command As Controls.DACommand, ByRef Configuration As Controls.DAConfiguration) As System.Data.IDbCommand
        ''' <summary>
        ''' Prepares the output.
        ''' </summary>
        ''' <param name="dbCommand">The db command.</param>
        ''' <param name="command">The command.</param>
        ''' <param name="configuration">The configuration.</param>
        Public MustOverride Sub PrepareOutput(ByVal DBCommand As System.Data.IDbCommand, ByVal Command As Controls.DACommand, ByRef Configuration As Controls.DAConfiguration)

        ''' <summary>
        ''' Maps a native type name to the neutral DATypes. Each provider decides which names it
        ''' accepts.
        ''' </summary>
        Public MustOverride Function GetDAType(ByVal NativeDBType As String) As Controls.DATypes
    End Class

    ''' <summary>
    ''' Holds only DAProvider instances. DAProviderManagement fills it from configuration.
    ''' </summary>
    Public Class DAProviderCollection
        Inherits System.Configuration.Provider.ProviderCollection

        ''' <summary>
        ''' Shadows the base indexer so callers get a DAProvider without casting. A name that is not
        ''' registered yields Nothing.
        ''' </summary>
        Default Public Shadows ReadOnly Property Item(ByVal name As String) As DAProvider
            Get
                Return CType(MyBase.Item(name), DAProvider)
            End Get
        End Property

        Public Overrides Sub Add(ByVal provider As System.Configuration.Provider.ProviderBase)

            If provider Is Nothing Then
                Throw New ArgumentNullException("provider")
            End If

            ' Rejecting other ProviderBase types here keeps the CType in Item from failing.
            If Not (TypeOf provider Is DAProvider) Then
                Throw New ArgumentException _
                    ("Invalid provider type ", "provider")
            End If
            MyBase.Add(provider)
        End Sub

    End Class
End Namespace
