' Adds Mixpanel analytics to Web Forms pages. InitializeMixPanel puts the loader and init script
' into the page head, which defines the mixpanel object that AppendEvent's startup scripts call
' into, so it must run on a page before its events can track. AppendEvent asks ProviderManager for
' the providers of an event category and name, and registers one track call per provider script.
' Both first pass IsMixPanelEnabled, which checks the license type and settings and can throttle
' repeated events through the cache. Errors are raised to Monitoring.Events instead of reaching
' the page.
Imports System.Text
Imports DrataVia.Monitoring
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Namespace MixPanel
Public Module Control

    Public Sub InitializeMixPanel(head As HtmlHead, eventCategory As String)
        Try
            ' Passing no category or name skips the throttle, so only the license and settings
            ' decide.
            If Not IsMixPanelEnabled(Nothing, Nothing) Then Exit Sub

            ' The CDATA markers sit inside JavaScript comments so the block works in both HTML and
            ' XHTML pages.
            Dim script As New Literal() With {.Text = String.Format("<script type=""text/javascript"">//<![CDATA[{0}//]]></script>", GetMPScript)}
            head.Controls.Add(script)
        Catch ex As Exception
            Monitoring.Events.Raise(EventTypes.Error, String.Format("MixPanel.{0}", eventCategory), ex.ToString(), EventCodes.Mixpanel, Nothing)
        End Try
    End Sub

    Public Sub AppendEvent(scriptManager As ClientScriptManager, eventCategory As String, eventName As String, eventObject As Object)
        Try
            If Not IsMixPanelEnabled(eventCategory, eventName) Then Exit Sub

            Dim providers = ProviderManager.GetProvider(eventCategory, eventName)
            If providers IsNot Nothing AndAlso providers.Any Then
                For Each provider In providers
                    Dim script As String = provider.GetEventScript(eventObject)
                    Dim identifier As String
                    If Not String.IsNullOrWhiteSpace(script) Then
                        ' Failures are caught per provider, so one bad script is logged and the
                        ' remaining providers still run.
                        Try
                            identifier = String.Format("{0}.{1}.{2}", eventCategory, eventName, provider.ProviderName)
                            script = GetTrackScript(identifier, script)
                            ' The key holds category, event and provider, so the same provider's
                            ' event is registered once per page even if AppendEvent is called
                            ' again.
                            scriptManager.RegisterStartupScript(GetType(String), String.Format("MIXPANEL.{0}", identifier), script, True)
                        Catch ex As Exception
                            Monitoring.Events.Raise(EventTypes.Error, String.Format("MixPanel.{0}.{1}.{2}", eventCategory, eventName, provider.ProviderName), ex.ToString(), EventCodes.Mixpanel, Nothing)
                        End Try
                    End If
                Next
            End If
        Catch ex As Exception
            Monitoring.Events.Raise(EventTypes.Error, String.Format("MixPanel.{0}.{1}", eventCategory, eventName), ex.ToString(), EventCodes.Mixpanel, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Throttles per event: when the sleep timespan is positive and both names are given, the first
    ''' call stores a cache key for that many seconds and continues, and later calls within that
    ''' time return False. For example, a five-minute timespan keeps the key for 300 seconds. Keys
    ''' are lowercased, so differences in case share one throttle, and the key is stored before the
    ''' license check.
    ''' </summary>
    Private Function IsMixPanelEnabled(eventCategory As String, eventName As String) As Boolean
        If (Not String.IsNullOrWhiteSpace(eventCategory)) AndAlso (Not String.IsNullOrWhiteSpace(eventName)) Then
            If Settings.ExecuteSleepTimespan.TotalMinutes > 0 Then
                Dim cacheKey As String = String.Format("Lorvavex.Mixpanel.SleepTimer.{0}.{1}", eventCategory.ToLower(), eventName.ToLower())
                If Library.CacheManagement.GetFromCache(cacheKey) IsNot Nothing Then
                    Return False
                Else
                    Library.CacheManagement.SaveToCache(cacheKey, True, CInt(Settings.ExecuteSleepTimespan.TotalSeconds), Nothing)
                End If
            End If
        End If

        ' Only the PrintStyle license type can enable tracking; for it, the result is
        ' Settings.IsEnabled.
        Return If(SELVILOR.License.Manager.GetLicenseInfo.LicenseType <> SELVILOR.License.Constantes.LicenseTypes.PrintStyle, False, Settings.IsEnabled)
    End Function

    Private Function GetMPScript() As StringBuilder
        Dim runscript As New StringBuilder
        runscript.AppendLine(String.Empty)
        runscript.AppendLine("(function(f,b){if(!b.__SV){var e,g,i,h;window.mixpanel=b;b._i=[];b.init=function(e,f,c){function g(a,d){var b=d.split(""."");2==b.length&&(a=a[b[0]],d=b[1]);a[d]=function(){a.push([d].concat(Array.prototype.slice.call(arguments,0)))}}var a=b;""undefined""!==typeof c?a=b[c]=[]:c=""mixpanel"";a.people=a.people||[];a.toString=function(a){var d=""mixpanel"";""mixpanel""!==c&&(d+="".""+c);a||(d+="" (stub)"");return d};a.people.toString=function(){return a.toString(1)+"".people (stub)""};i=""disable time_event track track_pageview track_links track_forms track_with_groups add_group set_group remove_group register register_once Alias unregister identify name_tag set_config reset opt_in_tracking opt_out_tracking has_opted_in_tracking has_opted_out_tracking clear_opt_in_out_tracking start_batch_senders people.Set people.set_once people.unset people.increment people.append people.union people.track_charge people.clear_charges people.delete_user people.remove"".split("" "");")
        runscript.AppendLine("for(h=0;h<i.length;h++)g(a,i[h]);var j=""set set_once union unset remove delete"".split("" "");a.get_group=function(){function b(c){d[c]=function(){call2_args=arguments;call2=[c].concat(Array.prototype.slice.call(call2_args,0));a.push([e,call2])}}for(var d={},e=[""get_group""].concat(Array.prototype.slice.call(arguments,0)),c=0;c<j.length;c++)b(j[c]);return d};b._i.push([e,f,c])};b.__SV=1.2;e=f.createElement(""script"");e.type=""text/javascript"";e.async=!0;e.src=""undefined""!==typeof MIXPANEL_CUSTOM_LIB_URL?MIXPANEL_CUSTOM_LIB_URL:""file:""===f.location.protocol&&""//cdn.mxpnl.com/libs/mixpanel-2-latest.min.js"".match(/^\/\//)?""https://cdn.mxpnl.com/libs/mixpanel-2-latest.min.js"":""//cdn.mxpnl.com/libs/mixpanel-2-latest.min.js"";g=f.getElementsByTagName(""script"")[0];g.parentNode.insertBefore(e,g)}})(document,window.mixpanel||[]);")
        runscript.AppendLine(String.Empty)
        ' Doubled braces produce literal braces, and the debug flag is lowercased to a JavaScript
        ' boolean.
        runscript.AppendLine(String.Format("mixpanel.init('{0}', {{debug: {1}}}); ", Settings.Token, Settings.IsDebugMode.ToString.ToLower))
        Return runscript
    End Function

    ''' <summary>
    ''' Single quotes become double quotes so the provider script fits inside the single-quoted
    ''' alert string. Test mode shows the identifier and script in an alert, with line breaks kept
    ''' as \n escapes. Otherwise line breaks are removed, and the script becomes the properties
    ''' argument of mixpanel.track under the identifier.
    ''' </summary>
    Private Function GetTrackScript(eventIdentifier As String, basescript As String) As String
        basescript = basescript.Replace("'", """")
        If Settings.IsTestMode Then
            basescript = basescript.Replace(vbCrLf, "\n")
            Return String.Format("alert('##{0}##\n{1}');", eventIdentifier, basescript)
        Else
            basescript = basescript.Replace(vbCrLf, String.Empty)
            Return String.Format("mixpanel.track('{0}',{1});{2}", eventIdentifier, basescript, vbCrLf)
        End If
    End Function
End Module
End Namespace
