' Returns a menu's items as objects instead of markup. LoadMenuInfo loads the menu by alias,
' checks the readers and duplicate hierarchies, and translates names. Every failure ends in an
' empty list: IgnoreException cases are not logged, while other exceptions are raised as warnings.
' Start and end events bracket each call.
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Web
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.Objects
Imports DrataVia.Objects.Constants

Namespace Render

    Public Module ObjectList

        Public Function GetMenuObjects(ByVal menuAlias As String, Optional ByVal culture As String = Nothing, Optional ByVal checkCredentials As Boolean = False) As IEnumerable(Of MenuItem)
            Try
                Events.Raise(EventTypes.Info, "Menu.Render.GetMenuObjects", "MenuScriptStarted", EventCodes.Framework)
                Dim menuInfo As New Objects.Menu

                ' menuInfo is passed ByRef and is replaced by the loaded configuration, so the New
                ' object above only serves as the initial reference.
                LoadMenuInfo(menuAlias, menuInfo, culture, checkCredentials, True)
                Return menuInfo.Items

            Catch iex As IgnoreException
                Return New List(Of DrataVia.Objects.MenuItem)
            Catch wex As WarningException
                Events.Raise(EventTypes.Warning, "Menu.Render.GetMenuObjects", wex.ToString, EventCodes.General)
                Return New List(Of DrataVia.Objects.MenuItem)
            Catch ex As Exception
                Events.Raise(EventTypes.Warning, "Menu.Render.GetMenuObjects", ex.ToString, EventCodes.General)
                Return New List(Of DrataVia.Objects.MenuItem)
            Finally
                Events.Raise(EventTypes.Info, "Menu.Render.GetMenuObjects", "MenuScriptEnded", EventCodes.Framework)
            End Try

        End Function

    End Module

End Namespace
