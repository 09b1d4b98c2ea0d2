' Shared helpers for the menu renderers: two exception types that callers catch to tell silent
' skips from logged warnings, name translation, and LoadMenuInfo, which loads a menu configuration
' by alias and prepares its items. LoadMenuInfo first settles the culture, then sorts items by
' hierarchy and renumbers duplicates. It can optionally drop items the user may not see and
' translate names through GetMenuText. The sorting and de-duplication come first because filtering
' and tree building depend on sorted, unique hierarchies.
Imports System.Threading
Imports DrataVia.Library
Imports DrataVia.Objects
Imports DrataVia.Objects.Constants
Imports DrataVia.Monitoring
Imports DrataVia.Globalization
Imports DrataVia.AccessManagement

Public Module Tools

    Public Class WarningException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

    End Class

    Public Class IgnoreException
        Inherits Exception
    End Class

    ''' <summary>
    ''' Without a culture the name is returned unchanged. It is returned trimmed when no key or
    ''' language is set, or when the first two letters of culture and language match ("en-GB" vs
    ''' "en-US"); both must then have at least two characters. Otherwise the translation lookup and
    ''' the glossary use the current UI culture, not culture, and fall back to the name.
    ''' </summary>
    Public Function GetMenuText(ByVal menuName As String, ByVal menuNameKey As String, ByVal language As String, ByVal culture As String) As String

        If String.IsNullOrWhiteSpace(culture) Then Return menuName

        If String.IsNullOrWhiteSpace(menuNameKey) OrElse String.IsNullOrWhiteSpace(language) Then
            Return menuName.Trim
        End If

        If culture.Substring(0, 2) = language.Substring(0, 2) Then
            Return menuName.Trim
        End If

        Dim menuTranslated As String = Management.MenuTranslation.GetTranslation(menuNameKey, Thread.CurrentThread.CurrentUICulture.Name)

        If String.IsNullOrWhiteSpace(menuTranslated) Then menuTranslated = Glossary.GetText(menuNameKey, Thread.CurrentThread.CurrentUICulture.Name)
        If String.IsNullOrWhiteSpace(menuTranslated) Then menuTranslated = menuName
        Return menuTranslated
    End Function

    ''' <summary>
    ''' menuConfiguration and cultureInfo are ByRef: the first is replaced by the loaded
    ''' configuration, and the second returns the culture used. An empty alias, unmet readers or an
    ''' empty item list throw IgnoreException; an unknown alias throws WarningException.
    ''' </summary>
    Public Sub LoadMenuInfo(ByVal menuAlias As String, ByRef menuConfiguration As Objects.Menu, ByRef cultureInfo As String, Optional ByVal removeForbidden As Boolean = False, Optional ByVal translateText As Boolean = False)

        menuConfiguration = Management.MenuConfig.GetInfobyAlias(menuAlias)

        If String.IsNullOrWhiteSpace(menuAlias) Then
            Throw New IgnoreException
        End If

        If menuConfiguration Is Nothing OrElse menuConfiguration.Id < 1 Then
            Throw New WarningException(String.Format("Menu Configuration not found for {0}", menuAlias))
        End If

        If Not String.IsNullOrWhiteSpace(menuConfiguration.Readers) And Not AccessManagement.Security.IsInRoles(menuConfiguration.Readers) Then
            Throw New IgnoreException
        End If

        If menuConfiguration.Items.Count = 0 Then
            Throw New IgnoreException
        End If

        ' The requested culture survives only if its first two letters match an entry of the
        ' semicolon list, e.g. with "en-US;fr-FR", "fr-CA" stays, while "de-DE" is cleared and
        ' falls back to Settings.CurrentCulture.
        If Not String.IsNullOrWhiteSpace(menuConfiguration.Languages) And Not String.IsNullOrWhiteSpace(cultureInfo) Then
            Dim MenuCultures() As String = menuConfiguration.Languages.Split(";"c)

            Dim Found As Boolean = False
            For i As Integer = 0 To UBound(MenuCultures)
                If MenuCultures(i).Length >= 2 AndAlso cultureInfo.Substring(0, 2) = MenuCultures(i).Substring(0, 2) Then
                    Found = True : Exit For
                End If
            Next

            If Not Found Then cultureInfo = String.Empty
        End If

        If String.IsNullOrWhiteSpace(cultureInfo) Then cultureInfo = Settings.CurrentCulture

        'Clean duplicates
        Dim menuItemInfo = (From it In menuConfiguration.Items
                            Select it
                            Order By it.Hierarchy).ToList

        Dim tmpMenu As New List(Of MenuItem)
        Dim existingHierarchy As New List(Of String)

        For Each Item As MenuItem In menuItemInfo

            If String.IsNullOrWhiteSpace(Item.Hierarchy) Then
                Monitoring.Events.Raise(EventTypes.Trace, "GetMenuObjects", "MenuHierarchy not set. ItemID = " & Item.Id, EventCodes.Framework)

            ElseIf Not existingHierarchy.Contains(Item.Hierarchy) Then
                tmpMenu.Add(Item)
                existingHierarchy.Add(Item.Hierarchy)

            Else 'Duplicated hierachy
                ' A duplicate is moved to the next free last segment, trying up to 50 values, and
                ' passed to Management.MenuItem.Update; if none is free it is left out. With
                ' sorted items "001", "001", "002", the second "001" becomes "002" and the
                ' original "002" then moves to "003". The last three characters must parse as an
                ' integer.
                Dim newValue As Integer
                SyncLock tmpMenu
                    newValue = Integer.Parse(Right(Item.Hierarchy, 3))
                    For j = 1 To 50
                        newValue += 1
                        Item.Hierarchy = Left(Item.Hierarchy, Item.Hierarchy.Length - 3) & newValue.ToString("000")
                        If Not existingHierarchy.Contains(Item.Hierarchy) Then
                            Management.MenuItem.Update(Item)
                            tmpMenu.Add(Item)
                            existingHierarchy.Add(Item.Hierarchy)

                            Exit For
                        End If
                    Next
                End SyncLock
            End If

        Next
        menuConfiguration.Items = tmpMenu

        If removeForbidden Then

            Dim visibleItems As New List(Of DrataVia.Objects.MenuItem)
            Dim invisibleItems As New List(Of String)

            ' Items are still sorted, so a hidden parent is recorded before its children, which
            ' are then hidden by prefix match, e.g. hiding "001" also hides "001004". LocalOnly
            ' items show only under Windows authentication.
            For Each menuEntry As MenuItem In CType(menuConfiguration.Items, IEnumerable(Of MenuItem))

                Dim isforbidden As Boolean = False

                menuEntry.Hierarchy = menuEntry.Hierarchy.Trim

                If menuEntry.LocalOnly AndAlso Not Settings.IsWindowsAuthentication Then
                    invisibleItems.Add(menuEntry.Hierarchy.Trim) : isforbidden = True

                ElseIf Not AccessManagement.Security.IsInRoles(menuEntry.Readers) Then
                    invisibleItems.Add(menuEntry.Hierarchy.Trim) : isforbidden = True

                ElseIf Int(menuEntry.Hierarchy.Length / 3) > 1 And invisibleItems.Count > 0 Then

                    For Each invisibleItem As String In invisibleItems
                        If menuEntry.Hierarchy.Trim.StartsWith(invisibleItem) Then
                            invisibleItems.Add(menuEntry.Hierarchy.Trim) : isforbidden = True
                            Exit For
                        End If
                    Next

                End If

                If Not isforbidden Then visibleItems.Add(menuEntry)

            Next

            menuConfiguration.Items = (From it In visibleItems
                                             Select it
                                             Order By it.Hierarchy).ToList
        End If

        If translateText Then
            For Each menuEntry As MenuItem In menuConfiguration.Items
                menuEntry.Name = GetMenuText(menuEntry.Name, menuEntry.NameKey, menuEntry.Language, cultureInfo)
            Next
        End If

    End Sub

End Module
