' Builds client-side MixPanel tracking script text for page loads and user events. The base script
' and event snippets come from AccessManagement.MixPanel.Events, and the "%%more%%" placeholder in
' the snippets is filled with extra properties. Every public method catches exceptions and returns
' Nothing or an empty string, so callers get no script instead of an error. PageLoad is gated only
' by GetScript returning a script and adds counts read from a semicolon-separated config row. The
' user events are gated by MixPanelEnabled instead.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Domain
Imports DrataVia.AccessManagement.MixPanel
Imports DrataVia.Library
Imports System.Web
Imports System.Text

Namespace MixPanel
Public Class Events

    ''' <summary>
    ''' The order of these members must match the order of the values stored in the LORVAVEX.MIXPANEL
    ''' config data.
    ''' </summary>
    Private Enum ConfigData
        ''' <summary>
        ''' The underlying values 0, 1 and 2 are used directly as indexes into the split config
        ''' string.
        ''' </summary>
        ProcessosAtivos
        Processos
        Itens
    End Enum

    ''' <summary>
    ''' Returns Nothing both when the shared call yields Nothing and when it throws, and PageLoad
    ''' treats either as "emit nothing".
    ''' </summary>
    Public Shared Function GetScript() As StringBuilder
        Try
            Dim script As StringBuilder = AccessManagement.MixPanel.Events.GetScript
            If script IsNot Nothing Then
                Return script
            End If
        Catch ex As Exception
        End Try
        'Default behavior
        Return Nothing
    End Function

    Public Shared Function PageLoad() As String
        Try
            Dim MixInit As StringBuilder = GetScript()
            If MixInit IsNot Nothing Then
                ' Each fragment below begins with a comma so it can be spliced after existing
                ' properties wherever "%%more%%" appears in this text.
                Dim mixTrack As String = AccessManagement.MixPanel.Events.Track("PortalCore.PageLoad", True)

                Dim more As New StringBuilder

                'PageLoad, adicionando informação de contagem de processos
                Dim ProcessosAtivos As Integer = GetConfigData(ConfigData.ProcessosAtivos)
                ' Each call reloads the config row without caching, so the three counts come from
                ' three separate reads.
                Dim Processos As Integer = GetConfigData(ConfigData.Processos)
                Dim Itens As Integer = GetConfigData(ConfigData.Itens)

                more.Append(", activeProccesses: '" & ProcessosAtivos.ToString & "'")
                more.Append(", createdProccesses: '" & Processos.ToString & "'")
                more.Append(", activeItems: '" & Itens.ToString & "'")

                ' The track call is appended after the init script, so the page runs
                ' initialisation before tracking.
                MixInit.AppendLine(mixTrack.Replace("%%more%%", more.ToString))

                Return MixInit.ToString

            End If
        Catch ex As Exception
        End Try
        'Default behavior
        Return String.Empty
    End Function


    Public Shared Function AddUser(Optional user As Global.DrataVia.Objects.Interfaces.IUserInfo = Nothing) As String
        Try
            If MixPanelEnabled() Then
                ' Without a user, the event is tracked with no extra properties.
                If user Is Nothing Then
                    Return AccessManagement.MixPanel.Events.Track("User Created")
                End If

                If user IsNot Nothing Then
                    Dim singup As String = AccessManagement.MixPanel.Events.Track("User Created", True)

                    Dim more As New StringBuilder

                    more.Append(", userId: '" & user.Id.ToString & "'")
                    more.Append(", userGuid: '" & user.Guid.ToString & "'")
                    ' The free-text fields go through JavaScriptStringEncode because they sit
                    ' inside single-quoted script literals. Id, Guid and WinUser are written with
                    ' ToString only.
                    more.Append(", userEmail: '" & HttpUtility.JavaScriptStringEncode(user.Email) & "'")
                    more.Append(", userName: '" & HttpUtility.JavaScriptStringEncode(user.FullName) & "'")
                    more.Append(", userLogin: '" & HttpUtility.JavaScriptStringEncode(user.Login) & "'")
                    more.Append(", userWinLogon: '" & HttpUtility.JavaScriptStringEncode(user.WinLogon) & "'")
                    more.Append(", userWinUser: '" & user.WinUser.ToString & "'")

                    Return singup.Replace("%%more%%", more.ToString)

                End If
            End If
        Catch ex As Exception
        End Try
        'Default behavior
        Return String.Empty
    End Function

    Public Shared Function ChangeUserStatus(Optional user As System.Web.Security.MembershipUser = Nothing) As String
        Try
            If MixPanelEnabled() Then
                If user Is Nothing Then
                    Return AccessManagement.MixPanel.Events.Track("User Enabled")
                End If

                If Not user Is Nothing Then
                    Dim singup As String = AccessManagement.MixPanel.Events.Track("User Enabled", True)

                    Dim more As New StringBuilder
                    more.Append(", userEmail: '" & HttpUtility.JavaScriptStringEncode(user.Email) & "'")
                    ' IsApproved is written as the quoted text "True" or "False".
                    more.Append(", userEnabled: '" & user.IsApproved.ToString & "'")

                    Return singup.Replace("%%more%%", more.ToString)
                End If
            End If

        Catch ex As Exception

        End Try
        Return String.Empty

    End Function

    ''' <summary>
    ''' Has no user-specific properties, so it is tracked with the plain event text only.
    ''' </summary>
    Public Shared Function MaxUsersReached() As String
        Try
            If MixPanelEnabled() Then
                Return AccessManagement.MixPanel.Events.Track("Max Users Reached")
            End If
        Catch ex As Exception
        End Try
        Return String.Empty
    End Function

    Private Shared Function MixPanelEnabled() As Boolean
        ' When the setting is absent, the default True applies, so tracking stays on unless it is
        ' explicitly disabled.
        If Library.Settings.GetSetting(Of Boolean)("ValdaRex.MixPanel.Enable", True) Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Shared Function GetConfigData(ByVal confData As ConfigData) As Integer
        ' Looks up the single row with ConfigType LORVAVEX.MIXPANEL and ConfigId 1, bypassing the
        ' cache.
        Dim config As WFWorkflow.Objects.LorvavexConfig = DataMapper.DBContext.FindItem(Of WFWorkflow.Objects.LorvavexConfig)(New Dictionary(Of String, String) From {{"ConfigType", "LORVAVEX.MIXPANEL"}, {"ConfigId", "1"}}, Nothing, Nothing, CacheManagement.CacheType.NoCache)
        If config IsNot Nothing Then
            'valor que será retornado
            Dim retorno As Integer
            ' For example, ConfigData "5;12;40" gives Itens 40. A non-numeric field leaves retorno
            ' at 0. With fewer fields than the index, Split's array indexing throws, and
            ' PageLoad's Try turns that into an empty result.
            Integer.TryParse(config.ConfigData.Split(";"c)(confData), retorno)
            Return retorno
        End If
        Return 0
    End Function

End Class
End Namespace
