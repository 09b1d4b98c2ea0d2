' Provides create, read, update, delete and list operations for menu patterns and menu styles,
' usage checks for both, and export and import of a style as a binary-serialized string or file.
' The shared methods of Style and its nested Patterns and Management classes only forward to one
' shared MenuStyleManager, which does the work through DataMapping. Each manager method catches
' its own exceptions, raises an Error event and returns a fixed failure value instead of throwing.
' Updating or deleting a style that menus use clears the menu cache. Import matches the style's
' three patterns by name to stored rows, creating any that are missing, and then updates or
' creates the style by its alias.
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.Data
Imports System.Configuration
Imports DrataVia.Library.Compatibility

Public Class Style

    ''' <summary>
    ''' One instance serves every facade method, including those in the nested Patterns and
    ''' Management classes. It is built during Style's shared initialisation, so its constructor's
    ''' connection mapping runs before the first data call made through the facade.
    ''' </summary>
    Private Shared _MenuStyleManager As New MenuStyleManager


#Region "Patterns"

    ''' <summary>
    ''' Each method returns the manager's result unchanged, including its failure values: -1 from
    ''' add, False from delete, update and the in-use check, and Nothing from get, find, list and
    ''' PatternStyles.
    ''' </summary>
    Public Class Patterns

        Public Shared Function AddMenuPattern(ByVal MenuPatternInfo As ValueObjects.MenuPattern) As Integer
            Return _MenuStyleManager.AddMenuPattern(MenuPatternInfo)
        End Function

        Public Shared Function DeleteMenuPattern(ByVal MenuPatternId As Integer) As Boolean
            Return _MenuStyleManager.DeleteMenuPattern(MenuPatternId)
        End Function

        Public Shared Function GetMenuPattern(ByVal Id As Integer, Optional FullRetrieve As Boolean = False) As ValueObjects.MenuPattern
            Return _MenuStyleManager.GetMenuPattern(Id, FullRetrieve)
        End Function

        ''' <summary>
        ''' PropertyName is the name of a MenuPattern property and PropertyValue is the value to
        ''' match on it. The import looks patterns up this way with "Name".
        ''' </summary>
        Public Shared Function FindMenuPattern(ByVal PropertyName As String, ByVal PropertyValue As String, Optional FullRetrieve As Boolean = False) As ValueObjects.MenuPattern
            Return _MenuStyleManager.FindMenuPattern(PropertyName, PropertyValue, FullRetrieve)
        End Function

        Public Shared Function UpdateMenuPattern(ByVal MenuPatternInfo As ValueObjects.MenuPattern) As Boolean
            Return _MenuStyleManager.UpdateMenuPattern(MenuPatternInfo)
        End Function

        ''' <summary>
        ''' The sort and filter lists may be Nothing. MaximumRows and StartRowIndex default to 0 and
        ''' are passed unchanged to DataMapping.ListItems. A failed call yields Nothing rather than
        ''' an empty list.
        ''' </summary>
        Public Shared Function ListMenuPattern(Optional ByVal SortFields As IList = Nothing,
                                                Optional ByVal ListFilters As IList = Nothing,
                                                Optional ByVal MaximumRows As Integer = 0,
                                                Optional ByVal StartRowIndex As Integer = 0) As ArrayList
            Return _MenuStyleManager.ListMenuPattern(SortFields, ListFilters, MaximumRows, StartRowIndex)
        End Function

        Public Shared Function PatternIsInUse(PatternId As Integer) As Boolean
            Return _MenuStyleManager.PatternIsInUse(PatternId)
        End Function

        Public Shared Function PatternStyles(PatternId As Integer) As IList(Of ValueObjects.MenuStyle)
            Return _MenuStyleManager.PatternStyles(PatternId)
        End Function

    End Class
#End Region


#Region "MenuStyle"
    Public Shared Function AddMenuStyle(ByVal MenuStyleInfo As ValueObjects.MenuStyle) As Integer
        Return _MenuStyleManager.AddMenuStyle(MenuStyleInfo)
    End Function

    Public Shared Function DeleteMenuStyle(ByVal MenuStyleId As Integer) As Boolean
        Return _MenuStyleManager.DeleteMenuStyle(MenuStyleId)
    End Function

    Public Shared Function GetMenuStyle(ByVal Id As Integer, Optional FullRetrieve As Boolean = False) As ValueObjects.MenuStyle
        Return _MenuStyleManager.GetMenuStyle(Id, FullRetrieve)
    End Function

    Public Shared Function GetMenuStylebyAlias(ByVal StyleAlias As String, Optional FullRetrieve As Boolean = False) As ValueObjects.MenuStyle
        Return _MenuStyleManager.GetMenuStylebyAlias(StyleAlias, FullRetrieve)
    End Function

    Public Shared Function UpdateMenuStyle(ByVal MenuStyleInfo As ValueObjects.MenuStyle) As Boolean
        Return _MenuStyleManager.UpdateMenuStyle(MenuStyleInfo)
    End Function

    Public Shared Function ListMenuStyle(Optional ByVal SortFields As IList = Nothing,
                                            Optional ByVal ListFilters As IList = Nothing,
                                            Optional ByVal MaximumRows As Integer = 0,
                                            Optional ByVal StartRowIndex As Integer = 0) As ArrayList
        Return _MenuStyleManager.ListMenuStyle(SortFields, ListFilters, MaximumRows, StartRowIndex)
    End Function

    ''' <summary>
    ''' True when at least one menu references the style. DeleteMenuStyle and UpdateMenuStyle use it
    ''' to decide whether the menu cache must be cleared.
    ''' </summary>
    Public Shared Function IsInUse(StyleId As Integer) As Boolean
        Return _MenuStyleManager.IsInUse(StyleId)
    End Function

    ''' <summary>
    ''' On failure the export methods return "" or False, and the import methods return 0.
    ''' </summary>
    Public Class Management
        Public Shared Function ExportMenuStyletoFile(MenuStyleAlias As String, Filename As String) As Boolean
            Return _MenuStyleManager.ExportMenuStyletoFile(MenuStyleAlias, Filename)
        End Function

        Public Shared Function ExportMenuStyletoMemory(MenuStyleAlias As String) As String
            Return _MenuStyleManager.ExportMenuStyletoMemory(MenuStyleAlias)
        End Function

        Public Shared Function ExportMenuStyletoMemory(MenuStyleObject As ValueObjects.MenuStyle) As String
            Return _MenuStyleManager.ExportMenuStyletoMemory(MenuStyleObject)
        End Function

        Public Shared Function ImportsMenuStyleFromFile(Filename As String) As Integer
            Return _MenuStyleManager.ImportsMenuStyleFromFile(Filename)
        End Function

        Public Shared Function ImportMenuStylefromMemory(MenuStyleInfo As String) As Integer
            Return _MenuStyleManager.ImportMenuStylefromMemory(MenuStyleInfo)
        End Function
    End Class
#End Region

#Region "MenuStyleManager"



    Private Class MenuStyleManager
        Public Sub New()
            ' With the default "" no mapping is added, and both value-object types stay on
            ' whatever connection DataMapping uses by default.
            Dim ConnectionAlias As String = Library.Settings.GetSetting("WFFramework.ConnectionAlias", "")

            If ConnectionAlias <> "" Then
                ' Mappings are keyed by full type name, so both MenuPattern and MenuStyle reads
                ' and writes go through the aliased connection.
                DataMapping.AddConnStringMapping(GetType(ValueObjects.MenuPattern).FullName, ConnectionAlias)
                DataMapping.AddConnStringMapping(GetType(ValueObjects.MenuStyle).FullName, ConnectionAlias)
            End If

        End Sub

#Region "Menu Patterns"

        Public Function AddMenuPattern(ByVal MenuPatternInfo As ValueObjects.MenuPattern) As Integer
            Try
                ' The Id read from the object after AddItem is returned, so AddItem has to fill in
                ' the new Id on the instance it is given. If AddItem throws, the method returns
                ' -1.
                DataMapping.AddItem(MenuPatternInfo, "")
                Return MenuPatternInfo.Id
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "MenuPattern Management", "AddMenuPattern Error : " & ex.Message, EventCodes.MenuStyle_Added, ex)
                Return -1
            End Try

        End Function

        Public Function DeleteMenuPattern(ByVal MenuPatternId As Integer) As Boolean
            Try
                ' The integer Id is converted to a string for the DeleteItem key. True only means
                ' no exception was raised.
                DataMapping.DeleteItem(GetType(ValueObjects.MenuPattern), CStr(MenuPatternId), "")
                Return True
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "MenuPattern Management", "DeleteMenuPattern Error : " & ex.Message, EventCodes.MenuStyle_Added, ex)
                Return False
            End Try
        End Function

        Public Function GetMenuPattern(ByVal Id As Integer, Optional FullRetrieve As Boolean = False) As ValueObjects.MenuPattern

            ' A fresh instance is filled in place and returned whenever GetItem does not throw.
            ' Callers test Id to tell whether a row was found, as the export does with Id < 1 and
            ' the import does with Id > 0.
            Dim MenuPatternInfo As New ValueObjects.MenuPattern
            Try
                DataMapping.GetItem(MenuPatternInfo, Id, "", FullRetrieve, False)
                Return MenuPatternInfo
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "MenuPattern Management", "GetMenuPattern Error : " & ex.Message, EventCodes.MenuStyle_Added, ex)
                Return Nothing
            End Try


        End Function

        Public Function FindMenuPattern(ByVal PropertyName As String, ByVal PropertyValue As String, Optional FullRetrieve As Boolean = False) As ValueObjects.MenuPattern

            Dim MenuPatternInfo As New ValueObjects.MenuPattern
            Try
                ' The value comes before the property name in the FindItem call, which is the
                ' reverse of this method's parameter order. The result is handled like
                ' GetMenuPattern: only an exception produces Nothing.
                DataMapping.FindItem(MenuPatternInfo, PropertyValue, PropertyName, "", FullRetrieve, False)
                Return MenuPatternInfo
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "MenuPattern Management", "GetMenuPattern Error : " & ex.Message, EventCodes.MenuStyle_Added, ex)
                Return Nothing
            End Try


        End Function

        Public Function UpdateMenuPattern(ByVal MenuPatternInfo As ValueObjects.MenuPattern) As Boolean
            Try
                DataMapping.UpdateItem(MenuPatternInfo, "")
                Return True
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "MenuPattern Management", "UpdateMenuPattern Error : " & ex.Message, EventCodes.MenuStyle_Added, ex)
                Return False
            End Try

        End Function


        Public Function ListMenuPattern(Optional ByVal SortFields As IList = Nothing,
                                            Optional ByVal ListFilters As IList = Nothing,
                                            Optional ByVal MaximumRows As Integer = 0,
                                            Optional ByVal StartRowIndex As Integer = 0) As ArrayList
            Try
                ' The third and sixth arguments are fixed at False and Nothing for every listing.
                ' Only the caller's sort, filter and paging values vary.
                Return DataMapping.ListItems(GetType(ValueObjects.MenuPattern), "", False, SortFields, ListFilters, Nothing, MaximumRows, StartRowIndex)
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "MenuPattern Management", "ListMenuPattern Error : " & ex.Message, EventCodes.MenuStyle_Added, ex)
                Return Nothing
            End Try

        End Function

        Public Function PatternIsInUse(PatternId As Integer) As Boolean
            Try
                Dim MenuPatternInfo As New ValueObjects.MenuPattern
                ' FullRetrieve is True so that the Styles collection is loaded before it is
                ' counted.
                DataMapping.GetItem(MenuPatternInfo, PatternId, "", True, False)
                If MenuPatternInfo.Styles.Count > 0 Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "MenuPattern Management", "PatternIsInUse Error : " & ex.Message, EventCodes.MenuStyle_Added, ex)
                ' A failed lookup returns False, which is the same result as a pattern with no
                ' styles.
                Return False
            End Try

        End Function

        Public Function PatternStyles(PatternId As Integer) As IList(Of ValueObjects.MenuStyle)
            Try
                Dim MenuPatternInfo As New ValueObjects.MenuPattern
                DataMapping.GetItem(MenuPatternInfo, PatternId, "", True, False)
                ' Returns the Styles collection of the freshly loaded pattern, or Nothing if the
                ' load threw.
                Return MenuPatternInfo.Styles
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "MenuPattern Management", "PatternIsInUse Error : " & ex.Message, EventCodes.MenuStyle_Added, ex)
                Return Nothing
            End Try

        End Function

#End Region

#Region "MenuStyle"
        Public Function AddMenuStyle(ByVal MenuStyleInfo As ValueObjects.MenuStyle) As Integer
            Try
                DataMapping.AddItem(MenuStyleInfo, "")
                ' An Information event records the alias, but only after AddItem has succeeded.
                Events.Raise(EventTypes.Information, "AddMenuStyle", "Name : " & MenuStyleInfo.StyleAlias, EventCodes.MenuStyle_Added, Nothing)
                Return MenuStyleInfo.Id
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "MenuStyle Management", "AddMenuStyle Error : " & ex.Message, EventCodes.MenuStyle_Added, ex)
                Return -1
            End Try

        End Function

        Public Function DeleteMenuStyle(ByVal MenuStyleId As Integer) As Boolean
            Try
                ' The in-use check runs before the delete, while the style and its Menus can still
                ' be loaded. The cache is cleared only if at least one menu references the style.
                If IsInUse(MenuStyleId) Then Configuration.ClearMenuCache()
                DataMapping.DeleteItem(GetType(ValueObjects.MenuStyle), CStr(MenuStyleId), "")
                Events.Raise(EventTypes.Information, "DeleteMenuStyle", "Id : " & CStr(MenuStyleId), EventCodes.MenuStyle_Added, Nothing)
                Return True
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "MenuStyle Management", "DeleteMenuStyle Error : " & ex.Message, EventCodes.MenuStyle_Added, ex)
                Return False
            End Try
        End Function

        Public Function GetMenuStyle(ByVal Id As Integer, Optional FullRetrieve As Boolean = False) As ValueObjects.MenuStyle

            Dim MenuStyleInfo As New ValueObjects.MenuStyle
            Try
                ' Same pattern as GetMenuPattern: the returned object is non-Nothing unless
                ' GetItem throws, so Id must be checked to tell whether a style was found.
                DataMapping.GetItem(MenuStyleInfo, Id, "", FullRetrieve, False)
                Return MenuStyleInfo
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "MenuStyle Management", "GetMenuStyle Error : " & ex.Message, EventCodes.MenuStyle_Added, ex)
                Return Nothing
            End Try


        End Function

        Public Function GetMenuStylebyAlias(ByVal StyleAlias As String, Optional FullRetrieve As Boolean = False) As ValueObjects.MenuStyle

            Dim MenuStyleInfo As New ValueObjects.MenuStyle
            Try
                ' Looks up by the StyleAlias property. ExportMenuStyletoMemory and the import rely
                ' on the alias to identify a style.
                DataMapping.FindItem(MenuStyleInfo, StyleAlias, "StyleAlias", "", FullRetrieve, False)
                Return MenuStyleInfo
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "MenuStyle Management", "GetMenuStylebyAlias Error : " & ex.Message, EventCodes.MenuStyle_Added, ex)
                Return Nothing
            End Try


        End Function

        Public Function UpdateMenuStyle(ByVal MenuStyleInfo As ValueObjects.MenuStyle) As Boolean
            Try
                DataMapping.UpdateItem(MenuStyleInfo, "")
                ' The update runs first. IsInUse then reloads the style with its menus, so the
                ' cache is cleared only for styles that menus reference. If UpdateItem throws, the
                ' cache is left alone and False is returned.
                If IsInUse(MenuStyleInfo.Id) Then Configuration.ClearMenuCache()
                Events.Raise(EventTypes.Information, "UpdateMenuStyle", "Name : " & MenuStyleInfo.StyleAlias, EventCodes.MenuStyle_Added, Nothing)
                Return True
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "MenuStyle Management", "UpdateMenuStyle Error : " & ex.Message, EventCodes.MenuStyle_Added, ex)
                Return False
            End Try

        End Function


        Public Function ListMenuStyle(Optional ByVal SortFields As IList = Nothing,
                                                Optional ByVal ListFilters As IList = Nothing,
                                                Optional ByVal MaximumRows As Integer = 0,
                                                Optional ByVal StartRowIndex As Integer = 0) As ArrayList
            Try

                ' Same call shape as ListMenuPattern, with MenuStyle as the listed type.
                Return DataMapping.ListItems(GetType(ValueObjects.MenuStyle), "", False, SortFields, ListFilters, Nothing, MaximumRows, StartRowIndex)
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "MenuStyle Management", "ListMenuStyle Error : " & ex.Message, EventCodes.MenuStyle_Added, ex)
                Return Nothing
            End Try

        End Function

        Public Function IsInUse(StyleId As Integer) As Boolean
            Try
                ' Does a full retrieve so that Menus is loaded. If GetMenuStyle fails, it returns
                ' Nothing, and the Menus access throws. That exception is caught below, so the
                ' result is False.
                If GetMenuStyle(StyleId, True).Menus.Count > 0 Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "MenuStyle Management", "IsInUse Error : " & ex.Message, EventCodes.MenuStyle_Added, ex)
                Return False
            End Try

        End Function

        Public Function ExportMenuStyletoFile(menuStyleAlias As String, Filename As String) As Boolean
            Try
                ' Both inputs are checked before any database or file access. A missing filename
                ' or alias returns False.
                If String.IsNullOrEmpty(Filename) Then Return False

                If String.IsNullOrEmpty(menuStyleAlias) Then Return False

                Dim MenuStyleInfo As String = ExportMenuStyletoMemory(menuStyleAlias)
                ' "" covers three cases: an empty alias, no style with that alias, or a failed
                ' serialization. In each case no file is written.
                If MenuStyleInfo = "" Then Return False

                Files.WriteFile(Filename, MenuStyleInfo, Nothing, Nothing)
                Return True
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Menu Style Export", ex.ToString(), EventCodes.MenuStyle_Added, ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Produces the string that ImportMenuStylefromMemory reads back. Both sides must use the
        ''' SettingsSerializeAs.Binary mode.
        ''' </summary>
        Public Function ExportMenuStyletoMemory(ByVal MenuStyleAlias As String) As String
            Try
                If String.IsNullOrEmpty(MenuStyleAlias) Then Return ""
                Dim MenuStyleObject As New ValueObjects.MenuStyle
                ' FullRetrieve is True, so the style is loaded with its related data before
                ' serialization. The import later reads RootPattern, SubPattern and SelPattern
                ' from the deserialized object.
                DataMapping.FindItem(MenuStyleObject, MenuStyleAlias, "StyleAlias", "", True, True)
                ' An Id below 1 means FindItem matched no style with this alias, so "" is returned
                ' instead of serializing an empty object.
                If MenuStyleObject.Id < 1 Then Return ""
                Return Objects.ConvertObjectToString(MenuStyleObject, SettingsSerializeAs.Binary)
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Menu Style Export", ex.ToString(), EventCodes.MenuStyle_Added, ex)
                Return ""
            End Try

        End Function

        ''' <summary>
        ''' Overload for a style object the caller already holds. The caller's instance is not
        ''' serialized directly.
        ''' </summary>
        Public Function ExportMenuStyletoMemory(ByVal MenuStyleObject As ValueObjects.MenuStyle) As String
            Try
                If MenuStyleObject Is Nothing Then Return ""
                Dim AppClone As New ValueObjects.MenuStyle
                ' Copies the caller's style into a new instance, passing 0 as given, and
                ' serializes that copy.
                CloneObject(AppClone, MenuStyleObject, 0)
                ' A style that has never been saved (Id below 1) is not exported.
                If AppClone.Id < 1 Then Return ""
                Return Objects.ConvertObjectToString(AppClone, SettingsSerializeAs.Binary)
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Menu Style Export", ex.ToString(), EventCodes.MenuStyle_Added, ex)
                Return ""
            End Try

        End Function

        Public Function ImportsMenuStyleFromFile(Filename As String) As Integer
            Try
                ' Return Nothing from an Integer function yields 0, the same value the catch block
                ' returns on failure.
                If String.IsNullOrEmpty(Filename) Then Return Nothing
                ' The file content is passed unchanged to the in-memory import, which does all
                ' validation and saving.
                Dim MenuStyleInfo As String = Files.ReadFile(Filename, Nothing, Nothing)
                Return ImportMenuStylefromMemory(MenuStyleInfo)
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Menu Style Import", ex.ToString(), EventCodes.MenuStyle_Added, ex)
                Return 0
            End Try
        End Function

        Public Function ImportMenuStylefromMemory(ByVal MenuStyleInfo As String) As Integer
            Try
                ' Deserializes with the same Binary mode the export uses. A string in any other
                ' format throws, which is caught below and returns 0.
                Dim MenuStyleClone As ValueObjects.MenuStyle = CType(Objects.GetObjectFromString(GetType(ValueObjects.MenuStyle), SettingsSerializeAs.Binary, MenuStyleInfo), ValueObjects.MenuStyle)
                If MenuStyleClone Is Nothing Then Return 0
                ' The alias is the key used to find an existing style, so imported data without
                ' one is rejected with 0.
                If MenuStyleClone.StyleAlias = "" Then Return 0
                ' Make sure all bits and pieces are in place, and update existing style if needed
                Dim MenuPatternTemp As ValueObjects.MenuPattern = FindMenuPattern("Name", MenuStyleClone.RootPattern.Name, True)
                ' Patterns are matched by Name. The Id carried in the imported data is always
                ' replaced, either by the matching row's Id or by 0 before an add.
                If Not MenuPatternTemp Is Nothing AndAlso MenuPatternTemp.Id > 0 Then
                    MenuStyleClone.RootPattern.Id = MenuPatternTemp.Id

                    ' The stored row's RootStyles, SelStyles and SubStyles collections are put on
                    ' the imported pattern, so the update writes those and not the deserialized
                    ' ones. The pattern's other values come from the import.
                    MenuStyleClone.RootPattern.RootStyles = MenuPatternTemp.RootStyles
                    MenuStyleClone.RootPattern.SelStyles = MenuPatternTemp.SelStyles
                    MenuStyleClone.RootPattern.SubStyles = MenuPatternTemp.SubStyles

                    DataMapping.UpdateItem(MenuStyleClone.RootPattern, "")
                Else
                    ' With no match, the style collections are cleared and Id is set to 0 so that
                    ' AddItem creates a new row. AddItem is expected to set the Id that the sub
                    ' and selected patterns may then copy.
                    MenuStyleClone.RootPattern.RootStyles = Nothing
                    MenuStyleClone.RootPattern.SelStyles = Nothing
                    MenuStyleClone.RootPattern.SubStyles = Nothing
                    MenuStyleClone.RootPattern.Id = 0
                    DataMapping.AddItem(MenuStyleClone.RootPattern, "")
                End If

                ' If the sub pattern has the same name as the root pattern, it takes the root's Id
                ' with no lookup or write of its own. For example, with Root "Blue" and Sub
                ' "Blue", only one Blue row is found or added.
                If MenuStyleClone.SubPattern.Name = MenuStyleClone.RootPattern.Name Then
                    MenuStyleClone.SubPattern.Id = MenuStyleClone.RootPattern.Id
                Else
                    ' A differently named sub pattern goes through the same
                    ' find-then-update-or-add steps as the root pattern.
                    MenuPatternTemp = FindMenuPattern("Name", MenuStyleClone.SubPattern.Name, True)
                    If Not MenuPatternTemp Is Nothing AndAlso MenuPatternTemp.Id > 0 Then
                        MenuStyleClone.SubPattern.RootStyles = MenuPatternTemp.RootStyles
                        MenuStyleClone.SubPattern.SelStyles = MenuPatternTemp.SelStyles
                        MenuStyleClone.SubPattern.SubStyles = MenuPatternTemp.SubStyles
                        MenuStyleClone.SubPattern.Id = MenuPatternTemp.Id
                        DataMapping.UpdateItem(MenuStyleClone.SubPattern, "")
                    Else
                        MenuStyleClone.SubPattern.RootStyles = Nothing
                        MenuStyleClone.SubPattern.SelStyles = Nothing
                        MenuStyleClone.SubPattern.SubStyles = Nothing
                        MenuStyleClone.SubPattern.Id = 0
                        DataMapping.AddItem(MenuStyleClone.SubPattern, "")
                    End If
                End If

                ' The selected pattern is compared with the root first and then with the sub. With
                ' Root "Blue", Sub "Red" and Sel "Red", Sel takes Red's Id and no third pattern is
                ' looked up.
                If MenuStyleClone.SelPattern.Name = MenuStyleClone.RootPattern.Name Then
                    MenuStyleClone.SelPattern.Id = MenuStyleClone.RootPattern.Id
                ElseIf MenuStyleClone.SelPattern.Name = MenuStyleClone.SubPattern.Name Then
                    MenuStyleClone.SelPattern.Id = MenuStyleClone.SubPattern.Id
                Else
                    ' Only a name different from both root and sub gets its own lookup and its own
                    ' update or add.
                    MenuPatternTemp = FindMenuPattern("Name", MenuStyleClone.SelPattern.Name, True)
                    If Not MenuPatternTemp Is Nothing AndAlso MenuPatternTemp.Id > 0 Then
                        MenuStyleClone.SelPattern.Id = MenuPatternTemp.Id
                        MenuStyleClone.SelPattern.RootStyles = MenuPatternTemp.RootStyles
                        MenuStyleClone.SelPattern.SelStyles = MenuPatternTemp.SelStyles
                        MenuStyleClone.SelPattern.SubStyles = MenuPatternTemp.SubStyles
                        DataMapping.UpdateItem(MenuStyleClone.SelPattern, "")
                    Else
                        MenuStyleClone.SelPattern.RootStyles = Nothing
                        MenuStyleClone.SelPattern.SelStyles = Nothing
                        MenuStyleClone.SelPattern.SubStyles = Nothing
                        MenuStyleClone.SelPattern.Id = 0
                        DataMapping.AddItem(MenuStyleClone.SelPattern, "")
                    End If
                End If

                ' Loads any existing style with the same alias in full, so it can be updated in
                ' place rather than duplicated.
                Dim MenuStyleTemp As ValueObjects.MenuStyle = GetMenuStylebyAlias(MenuStyleClone.StyleAlias, True)
                If Not MenuStyleTemp Is Nothing AndAlso MenuStyleTemp.Id > 0 Then
                    ' Update Style and merge new Styles
                    MenuStyleTemp.OpenOnClick = MenuStyleClone.OpenOnClick
                    ' The existing style keeps its Id, alias and every other stored property. Only
                    ' OpenOnClick and the three patterns, now carrying resolved Ids, are replaced
                    ' from the import.
                    MenuStyleTemp.RootPattern = MenuStyleClone.RootPattern
                    MenuStyleTemp.SelPattern = MenuStyleClone.SelPattern
                    MenuStyleTemp.SubPattern = MenuStyleClone.SubPattern
                    DataMapping.UpdateItem(MenuStyleTemp, "")
                Else
                    ' Style does not exist so create and initialise
                    MenuStyleTemp = New ValueObjects.MenuStyle
                    ' A new style copies only the alias, OpenOnClick and the three patterns from
                    ' the imported data. Any other imported properties are not carried over.
                    MenuStyleTemp.StyleAlias = MenuStyleClone.StyleAlias
                    MenuStyleTemp.OpenOnClick = MenuStyleClone.OpenOnClick
                    MenuStyleTemp.RootPattern = MenuStyleClone.RootPattern
                    MenuStyleTemp.SelPattern = MenuStyleClone.SelPattern
                    MenuStyleTemp.SubPattern = MenuStyleClone.SubPattern
                    DataMapping.AddItem(MenuStyleTemp, "")
                End If

                ' Returns the Id of the updated or newly added style, so AddItem has to set Id on
                ' MenuStyleTemp. Any failure in the steps above returns 0 instead.
                Return MenuStyleTemp.Id
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Menu Style Import", ex.ToString(), EventCodes.MenuStyle_Added, ex)
                Return 0
            End Try

        End Function

#End Region
    End Class

#End Region

End Class
