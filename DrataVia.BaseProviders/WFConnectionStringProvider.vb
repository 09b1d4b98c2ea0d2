' Resolves a connection alias to a decrypted connection string and a provider type, reading the
' application configuration's connectionStrings section and keeping the result in a dictionary
' shared by all instances. GetConnectionString must run before the ConnectionString, Alias and
' ProviderType properties hold anything, because it is the only code that fills their fields,
' either from the cache or from configuration. The provider type comes from the entry's provider
' name, else from a providertype key embedded in the string, else defaults to SqlServer. The
' embedded key is stripped before the string is cached. ListConnectionStringAlias separately
' enumerates configuration entries by name.
Imports System.Configuration
Imports DrataVia.Providers
Public Class WFConnectionStringProvider
    Inherits ConnectionStringProvider
    Private _ConnectionString As String
    Private _Alias As String
    Private _ProviderType As ProviderTypes
    ''' <summary>
    ''' Cache of already loaded connection strings, ensures faster requests 
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared _ConnStrProviders As New Dictionary(Of String, String)

    Public Overrides ReadOnly Property ConnectionString() As String
        Get
            Return _ConnectionString
        End Get
    End Property

    Public Overrides ReadOnly Property [Alias]() As String
        Get
            Return _Alias
        End Get
    End Property

    Public Overrides ReadOnly Property ProviderType() As ProviderTypes
        Get
            Return _ProviderType
        End Get
    End Property

    Public Overrides Sub GetConnectionString(ByVal ConnectionAlias As String)
        ' The lock covers both the lookup and the final Add, so two threads asking for the same
        ' uncached alias cannot both reach Add, which would throw on a duplicate key.
        SyncLock _ConnStrProviders
            If _ConnStrProviders.ContainsKey(ConnectionAlias) Then
                ' Cached values are packed as the connection string, the separator character, then
                ' the numeric provider type, and split back into those two parts here. This relies
                ' on the connection string itself never containing the separator.
                _ConnectionString = _ConnStrProviders(ConnectionAlias).Split("þ"c)(0)
                _ProviderType = CShort(_ConnStrProviders(ConnectionAlias).Split("þ"c)(1))
                _Alias = ConnectionAlias
                Exit Sub
            End If
            '-- default values
            _ConnectionString = String.Empty
            ' Undefined is the "not yet determined" marker that the checks further down test for.
            _ProviderType = ProviderTypes.Undefined

            'does not load the connection string if had already done it before try to retrieve from config otherwise...
            Dim oConnectionString As ConnectionStringSettings
            ' Returns Nothing when no entry has this name, which selects the fallback branch
            ' below.
            oConnectionString = ConfigurationManager.ConnectionStrings(ConnectionAlias)

            If oConnectionString IsNot Nothing Then
                _ConnectionString = Library.Encryption.DecConnection(oConnectionString.ConnectionString)
                _Alias = ConnectionAlias
            Else
                'only try this call if the first call fails 			
                oConnectionString = ConfigurationManager.ConnectionStrings("ConnectionString")

                ' The entry named "ConnectionString" serves any alias that is not configured, and
                ' the result is still cached under the requested alias.
                If oConnectionString IsNot Nothing Then
                    _ConnectionString = Library.Encryption.DecConnection(oConnectionString.ConnectionString)
                    _Alias = "ConnectionString"
                Else
                    _ConnectionString = String.Empty
                End If
            End If

            If String.IsNullOrEmpty(_ConnectionString) Then
                ' An empty result is only reported, not thrown. The empty string is still cached,
                ' so later calls for this alias return empty without rereading configuration.
                Monitoring.Events.Raise(Monitoring.EventTypes.Critical, "ConnectionStringProvider", "ConnectionString not found for alias " & ConnectionAlias, Monitoring.EventCodes.SystemEventLog, _ConnectionString)
            End If

            ' Matching is by substring of the lowercased provider name, tested in order.
            ' "oracleodp" must come before "oracle", because any name containing the first also
            ' contains the second.
            If oConnectionString Is Nothing Then
                ' No settings entry: leave the type undetermined so the default below applies.
            ElseIf oConnectionString.ProviderName.ToLower().Contains("sqlclient") OrElse oConnectionString.ProviderName.ToLower().Contains("sqlserver") Then
                _ProviderType = ProviderTypes.SqlServer
            ElseIf oConnectionString.ProviderName.ToLower().Contains("oledb") Then
                _ProviderType = ProviderTypes.Oledb
            ElseIf oConnectionString.ProviderName.ToLower().Contains("odbc") Then
                _ProviderType = ProviderTypes.Oledb
            ElseIf oConnectionString.ProviderName.ToLower().Contains("oracleodp") Then '-- special case for ODP connector packaging
                _ProviderType = ProviderTypes.OracleODP
            ElseIf oConnectionString.ProviderName.ToLower().Contains("oracle") Then
                _ProviderType = ProviderTypes.Oracle
            ElseIf oConnectionString.ProviderName.ToLower().Contains("informix") Then
                _ProviderType = ProviderTypes.Informix
            ElseIf oConnectionString.ProviderName.ToLower().Contains("sybase") Then
                _ProviderType = ProviderTypes.Sybase
            ElseIf oConnectionString.ProviderName.ToLower().Contains("mysql") Then
                _ProviderType = ProviderTypes.MySql
            End If

            ' The embedded providertype key is consulted only when the provider name gave no
            ' match.
            If _ProviderType = ProviderTypes.Undefined Then
                If _ConnectionString.ToLower.IndexOf("providertype") <> -1 Then
                    _ProviderType = GetProviderType(_ConnectionString)
                End If
            End If
            ' The key is removed whether or not it decided the type, so consumers never receive it
            ' inside the connection string.
            If _ConnectionString.ToLower.IndexOf("providertype") <> -1 Then
                ClearConnectionString(_ConnectionString)
            End If

            If _ProviderType = ProviderTypes.Undefined Then
                _ProviderType = ProviderTypes.SqlServer
            End If
            ' Stores the cleaned string, so cache hits never see the providertype key either.
            _ConnStrProviders.Add(ConnectionAlias, _ConnectionString & "þ" & CType(_ProviderType, Short))
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns the value of the first segment that starts with providertype. For example,
    ''' "Server=a;ProviderType = 3" gives the segment "providertype = 3", the spaces around "=" are
    ''' collapsed, the prefix is removed, and 3 is parsed. A non-numeric value yields SqlServer. If
    ''' the key appears only mid-segment, the enum's zero value is returned.
    ''' </summary>
    Private Function GetProviderType(ByVal ConnectionString As String) As ProviderTypes
        Dim ConnectionParts() As String = ConnectionString.Split(";"c)
        ConnectionString = String.Empty
        Dim ReturnValue As ProviderTypes
        For i As Integer = 0 To UBound(ConnectionParts)
            If ConnectionParts(i).ToLower.StartsWith("providertype") Then
                Try
                    ReturnValue = CShort(Int32.Parse(ConnectionParts(i).ToLower.Replace(" =", "=").Replace("= ", "=").Replace("providertype=", String.Empty)))
                Catch ex As Exception
                    ReturnValue = ProviderTypes.SqlServer
                End Try
                Exit For
            End If
        Next
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Rebuilds the string from every segment that does not start with providertype, rejoined with
    ''' ";". For example, "Server=a;ProviderType=3;Database=b" becomes "Server=a;Database=b", handed
    ''' back through the ByRef argument.
    ''' </summary>
    Private Sub ClearConnectionString(ByRef ConnectionString As String)
        Dim ConnectionParts() As String = ConnectionString.Split(";"c)
        ConnectionString = String.Empty
        Dim NewConnectionString As New System.Text.StringBuilder("")
        For i As Integer = 0 To UBound(ConnectionParts)
            If Not ConnectionParts(i).ToLower.StartsWith("providertype") Then
                ' A separator is written only once something non-blank is in the builder, so
                ' dropping the first segment leaves no leading ";".
                If Not String.IsNullOrWhiteSpace(NewConnectionString.ToString) Then
                    NewConnectionString.Append(";")
                End If
                NewConnectionString.Append(ConnectionParts(i))
            End If
        Next
        ConnectionString = NewConnectionString.ToString
    End Sub

    ''' <summary>
    ''' Load names of connections to support connection tests in management console, filters sys* data connectors and parameter connectors
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ListConnectionStringAlias() As ArrayList
        Dim SalidaAlias As ArrayList = New ArrayList
        Dim ConnObj As ConnectionStringSettings
        For ConnObjCount As Integer = 0 To (ConfigurationManager.ConnectionStrings.Count - 1)
            ConnObj = ConfigurationManager.ConnectionStrings(ConnObjCount)
            ' Entries whose provider name starts with system.data, as the standard ADO.NET
            ' invariant names do, are left out; only the names of the remaining entries are
            ' returned.
            If Not ConnObj.ProviderName.ToLower.StartsWith("system.data") Then
                SalidaAlias.Add(ConnObj.Name)
            End If
        Next
        Return SalidaAlias
    End Function
End Class
