' Produces JavaScript snippets for Mixpanel analytics: a loader-and-init block gated by
' configuration settings, and mixpanel.track calls whose properties describe the license and
' installed databases. Track reads license data from SELVILOR.License.Manager and user counts from
' UserLicense, then asks GetProductVersion for a version string built by querying three named
' connections for their database name and 'Version' extended property. The database and expiration
' lookups swallow exceptions, so those properties come out empty or partial when their sources
' fail.
Imports System.Text
Imports System.Collections.Generic
Imports DrataVia.Library
Imports DrataVia.DataAccess
Imports DrataVia.DataAccess.Controls

Namespace MixPanel
    Public Class Events
        Public Shared Function GetScript() As StringBuilder
            ' Tracking is on unless the setting is explicitly false; when it is off the function
            ' returns Nothing, so callers must check before using the builder.
            If (Settings.GetSetting(Of Boolean)("ValdaRex.MixPanel.Enable", True)) Then
                Dim mixPanelToken As String
                Dim activateDebugMode As Boolean

                ' Without a configured token, the init call receives the default placeholder text
                ' exactly as written here.
                mixPanelToken = Settings.GetSetting(Of String)("ValdaRex.MixPanel.Token", "YOUR_MIXPANEL_TOKEN")
                activateDebugMode = Settings.GetSetting(Of Boolean)("ValdaRex.MixPanel.DebugMode", False)

                Dim licenseInfo = SELVILOR.License.Manager.GetLicenseInfo

                Dim mpScript As New StringBuilder
                mpScript.AppendLine("")
                ' This is the standard Mixpanel loader stub: it defines a window.mixpanel object
                ' whose methods only queue their calls, then inserts an async script tag for the
                ' real library, which replays the queue once it loads.
                mpScript.AppendLine("(function(f,b){if(!b.__SV){var e,g,i,h;window.mixpanel=b;b._i=[];b.init=function(e,f,c){function g(a,d){var b=d.split(""."");2==b.length&&(a=a[b[0]],d=b[1]);a[d]=function(){a.push([d].concat(Array.prototype.slice.call(arguments,0)))}}var a=b;""undefined""!==typeof c?a=b[c]=[]:c=""mixpanel"";a.people=a.people||[];a.toString=function(a){var d=""mixpanel"";""mixpanel""!==c&&(d+="".""+c);a||(d+="" (stub)"");return d};a.people.toString=function(){return a.toString(1)+"".people (stub)""};i=""disable time_event track track_pageview track_links track_forms track_with_groups add_group set_group remove_group register register_once Alias unregister identify name_tag set_config reset opt_in_tracking opt_out_tracking has_opted_in_tracking has_opted_out_tracking clear_opt_in_out_tracking start_batch_senders people.Set people.set_once people.unset people.increment people.append people.union people.track_charge people.clear_charges people.delete_user people.remove"".split("" "");")
                mpScript.AppendLine("for(h=0;h<i.length;h++)g(a,i[h]);var j=""set set_once union unset remove delete"".split("" "");a.get_group=function(){function b(c){d[c]=function(){call2_args=arguments;call2=[c].concat(Array.prototype.slice.call(call2_args,0));a.push([e,call2])}}for(var d={},e=[""get_group""].concat(Array.prototype.slice.call(arguments,0)),c=0;c<j.length;c++)b(j[c]);return d};b._i.push([e,f,c])};b.__SV=1.2;e=f.createElement(""script"");e.type=""text/javascript"";e.async=!0;e.src=""undefined""!==typeof MIXPANEL_CUSTOM_LIB_URL?MIXPANEL_CUSTOM_LIB_URL:""file:""===f.location.protocol&&""//cdn.mxpnl.com/libs/mixpanel-2-latest.min.js"".match(/^\/\//)?""https://cdn.mxpnl.com/libs/mixpanel-2-latest.min.js"":""//cdn.mxpnl.com/libs/mixpanel-2-latest.min.js"";g=f.getElementsByTagName(""script"")[0];g.parentNode.insertBefore(e,g)}})(document,window.mixpanel||[]);")
                mpScript.AppendLine("")
                mpScript.AppendLine("// Enabling the debug mode flag is useful during implementation,")
                mpScript.AppendLine("// but it's recommended you remove it for production")
                ' Boolean.ToString yields "True" or "False", so it is lowercased to form a valid
                ' JavaScript literal; the token is placed between single quotes.
                mpScript.AppendLine("mixpanel.init('" & mixPanelToken & "', {debug: " & activateDebugMode.ToString.ToLower & "}); ")
                Return mpScript
            End If

            Return Nothing
        End Function
        ''' <summary>
        ''' Closes the track call right away, with no %%more%% marker.
        ''' </summary>
        Public Shared Function Track(eventName As String) As String
            Return Track(eventName, False)
        End Function

        Public Shared Function Track(eventName As String, addMore As Boolean) As String
            Dim script As New StringBuilder
            Dim licenseInfo As SELVILOR.License.Objects.License
            licenseInfo = SELVILOR.License.Manager.GetLicenseInfo()

            ' Enum.ToObject turns the stored integer license type and status into their enum
            ' member names; an integer with no matching member prints as its number. Every value
            ' is inserted between single quotes.
            script.AppendLine("mixpanel.track('" & eventName & "', 
                {version: '" & GetProductVersion() & "', 
                customer: '" & licenseInfo.Customer & "', 
                licenseType: '" & [Enum].ToObject(GetType(SELVILOR.License.Constantes.LicenseTypes), (licenseInfo.LicenseType)).ToString() & "',
                licenseStatus: '" & [Enum].ToObject(GetType(SELVILOR.License.Constantes.LicenseStatusValues), (licenseInfo.Status)).ToString() & "',
                licensedUsers: '" & UserLicense.GetLicendedUsers & "',
                licenseExpiration: '" & GetLicenseExpirationDate() & "',
                proccessActivationLimit: '" & UserLicense.GetProcessActivationLimit() & "',
                activeUsers: '" & UserLicense.GetExistingCount().ToString() & "',
                serveName: '" & licenseInfo.ServerName & "',
                alias: '" & licenseInfo.Alias & "', 
                licenseName: '" & licenseInfo.FileName & "'")

            ' With addMore, a %%more%% marker is left inside the property object just before the
            ' closing braces, at the spot where further properties would go through text
            ' substitution.
            If addMore Then
                script.Append("%%more%%});")
            Else
                script.Append("});")
            End If

            Return script.ToString
        End Function


        ''' <summary>
        ''' Returns the expiration's default string form, NOEXPIRE for a license without an
        ''' expiration, or an empty string if reading the license info throws.
        ''' </summary>
        Private Shared Function GetLicenseExpirationDate() As String
            Dim expmsg As String = String.Empty
            Try
                Dim licenseInfo As SELVILOR.License.Objects.License
                licenseInfo = SELVILOR.License.Manager.GetLicenseInfo()

                If licenseInfo.Expiration.HasValue Then
                    expmsg = licenseInfo.Expiration.Value.ToString
                Else
                    expmsg = "NOEXPIRE"
                End If

            Catch ex As Exception

            End Try

            Return expmsg
        End Function

        Private Shared Function GetProductVersion() As String
            Return TryGetDatabasesVersionAndDate()
        End Function

        ''' <summary>
        ''' Queries the three connections in a fixed order, sharing one list of seen database names
        ''' so that a database reached through more than one connection is reported only once. An
        ''' exception from any query skips the remaining connections, but text already appended is
        ''' kept.
        ''' </summary>
        Private Shared Function TryGetDatabasesVersionAndDate() As String
            Dim version As New StringBuilder

            Try
                Dim dbList As New List(Of String)
                GetDbData("WFFramework", dbList, version)
                GetDbData("SelbeRa", dbList, version)
                GetDbData("AlvitixMobile", dbList, version)
            Catch ex As Exception

            End Try

            Return version.ToString
        End Function

        Private Shared Sub GetDbData(connection As String, dbs As IList(Of String), version As StringBuilder)
            Dim cmd = New DACommand() With {.CommandText = "Select db_name()"}
            Dim dbVersion As String = Nothing
            Dim versionDate As DateTimeOffset? = Nothing
            ' db_name() returns the name of the database the named connection points at; the
            ' scalar result is then turned into text with ToString.
            Dim dbName As String = DAContext.ExecuteScalar(connection, cmd, "").ToString()
            If Not String.IsNullOrWhiteSpace(dbName) AndAlso Not dbs.Contains(dbName) Then
                dbs.Add(dbName)
                GetDbVersion(connection, dbVersion, versionDate)
                version.Append($"Database {dbName}: ")
                ' Trim removes the trailing space left when there is no date, so dbName X with
                ' version 1.0 appends "Database X: 1.0".
                version.Append($"{dbVersion} {If(versionDate.HasValue, versionDate.ToString(), String.Empty)}".Trim)
            End If
        End Sub

        ''' <summary>
        ''' Reads the database-level (class = 0) extended property named Version, cast to at most 50
        ''' characters, into the ByRef version argument.
        ''' </summary>
        Private Shared Sub GetDbVersion(connection As String, ByRef version As String, ByRef versionDate As DateTimeOffset?)
            Dim query As String = "select cast(value as varchar(50)) name from sys.extended_properties where class = 0 and name = 'Version'"

            Dim cmd = New DACommand() With {.CommandText = query}
            version = DAContext.ExecuteScalar(connection, cmd, "").ToString

        End Sub

    End Class
End Namespace
