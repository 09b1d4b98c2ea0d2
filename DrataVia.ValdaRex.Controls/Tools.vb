' Shared helpers for building module pages: a glossary lookup with a fallback, a recursive search
' for named child controls, a parser from size strings to Unit values, and a wrapper that renders
' one content item. LoadContainer writes an opening styled div as a literal, loads the container
' user control and adds it only if it loads its content. It logs any error and always appends the
' closing div in Finally.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class Tools

    Public Shared Function Translate(ByVal NameKey As String, ByVal DefaultValue As String) As String

        ' Any "{0}" placeholder is stripped and the text trimmed. Example: "Save {0}" becomes
        ' "Save". An empty or Nothing glossary entry returns DefaultValue instead.
        Dim Value As String = DrataVia.Globalization.Glossary.GetText(NameKey, Nothing)
        If String.IsNullOrEmpty(Value) = False Then
            Value = Value.Replace("{0}", "").Trim
            Return Value
        End If

        Return DefaultValue

    End Function

    ''' <summary>
    ''' Wraps a single ID in a one-key table and reuses GetControls; the result is Nothing when no
    ''' control with that ID is found.
    ''' </summary>
    Public Shared Function GetControl(ByVal BaseControl As Object, ByVal ControlID As String)
        Dim myList As New Hashtable
        Dim ItemsLoaded As Boolean = False
        myList.Add(ControlID, Nothing)
        DrataVia.ValdaRex.Controls.Tools.GetControls(BaseControl, myList, ItemsLoaded)
        Return myList.Item(ControlID)
    End Function

    ''' <summary>
    ''' Each key whose value is still Nothing is filled with the matching control. AllItemsLoaded is
    ''' True when at least one lookup at this level failed, which triggers the descent into
    ''' children. The ByRef ItemsLoaded flag carries "all found" back up so outer loops stop early.
    ''' </summary>
    Public Shared Sub GetControls(ByVal BaseControl As Object, ByRef Controls As Hashtable, ByRef ItemsLoaded As Boolean)

        If ItemsLoaded = True Then Exit Sub

        Dim AllItemsLoaded As Boolean = False
        Dim KeyList As New ArrayList

        ' The keys are copied first because assigning Hashtable values while enumerating its Keys
        ' would invalidate the enumerator.
        For Each Key As String In Controls.Keys
            KeyList.Add(Key)
        Next

        For i As Int16 = 0 To KeyList.Count - 1
            If Controls(KeyList(i)) Is Nothing Then
                Dim newControl = BaseControl.FindControl(KeyList(i))
                If Not newControl Is Nothing Then
                    Controls.Item(KeyList(i)) = BaseControl.FindControl(KeyList(i))
                Else
                    AllItemsLoaded = True
                End If
            End If
        Next

        ' Nothing is missing at this level, so the whole search is marked complete.
        If AllItemsLoaded = False Then
            ItemsLoaded = True
            Exit Sub
        End If

        ' Only children that have their own children are searched, and they share the same table,
        ' so finds accumulate. A key never found stays Nothing and ItemsLoaded stays False.
        For i As Int16 = 0 To BaseControl.Controls.Count - 1
            If BaseControl.Controls(i).Controls.Count > 0 Then
                DrataVia.ValdaRex.Controls.Tools.GetControls(BaseControl.Controls(i), Controls, ItemsLoaded)
                If ItemsLoaded = True Then
                    Exit For
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Examples: "" becomes 1px, "50%" becomes 50%, "12pt" becomes 12pt, "200" or "200px" becomes
    ''' 200px, and anything else, such as "auto", becomes 100%. The numeric part is converted
    ''' implicitly, so text like "abcpx" throws.
    ''' </summary>
    Public Shared Function GetSize(ByVal Size As String) As Unit

        If Size.Trim = "" Then Return Unit.Pixel(1)
        If Size.EndsWith("%") Then Return Unit.Percentage(Size.Replace("%", ""))
        If Size.ToLower.EndsWith("pt") Then Return Unit.Point(Size.ToLower.Replace("pt", ""))
        If IsNumeric(Size) = True Or Size.ToLower.IndexOf("px") <> -1 Then Return Unit.Pixel(Size.ToLower.Replace("px", ""))
        Return Unit.Percentage(100)

    End Function

    Public Shared Sub LoadContainer(ByRef BaseControl As Object, ByVal Configuration As DrataVia.ValdaRex.ValueObjects.ContentConfig, ByVal Horizontal As Boolean)

        Dim ContentModuleName As String = ""

        Try

            'Muestra Borde
            Dim Height As String
            ' Height rules: "auto" adds no height; "300px" gives height:250px because 50 is
            ' subtracted above 50; "40" is not above 50 and is written raw as height:40.
            If Configuration.Height.ToLower.Trim = "auto" Then
                Height = ""
            ElseIf IsNumeric(Configuration.Height.Replace("px", "")) AndAlso CInt(Configuration.Height.Replace("px", "")) > 50 Then
                Height = ";height:" & CInt(Configuration.Height.Replace("px", "")) - 50 & "px"
            Else
                Height = ";height:" & Configuration.Height
            End If
            ' Appending String.Empty turns a Nothing CssClass into an empty string; Width is
            ' inserted without any checking.
            Dim html As String = "<div class=" & Chr(34) & "wfcontent " & (Configuration.CssClass & String.Empty) & Chr(34) & " style=" & Chr(34) & "width:" & Configuration.Width & Height & ";position:relative;"
            If Horizontal Then
                html &= "float:left;"
            End If
            If Configuration.BgColor.Trim <> "" Then
                html &= "background-color:" & Configuration.BgColor.Trim & ";"
            End If
            If Configuration.BorderColor.Trim <> "" Then
                html &= "border-style:solid;border-width:1px;border-color:" & Configuration.BorderColor.Trim & ";"
            End If
            html &= Chr(34) & ">"
            BaseControl.Controls.Add(New LiteralControl(html))
            ' IIf evaluates both branches, so ContentInfo must exist even when a Title is set. An
            ' empty title gives a name such as "Module 12".
            ContentModuleName = IIf(Configuration.Title = "", "Module " & [Configuration].ContentInfo.ModuleId, Configuration.Title)
            DrataVia.Library.Trace.Write("ValdaRex", String.Format("Init {0} loading [{1}]", ContentModuleName, Configuration.ContentId))
            ' The page being served, where there is one, hosts LoadControl, since on Mono a loaded control
            ' keeps the page that loaded it (and that page's ScriptManager).
            Dim Obj As Page = If(TryCast(System.Web.HttpContext.Current?.Handler, Page), New Page)
            Dim cInfo As DrataVia.ValdaRex.ValueObjects.Container = DrataVia.ValdaRex.Management.Container.GetInfo(Configuration.ContainerId)
            ' The container's markup file sits under the configured containers path, and the
            ' loaded control must be a Container.
            Dim wControl As Container = Obj.LoadControl(DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.Containers & cInfo.Filename)
            wControl.ContainerInfo = cInfo
            wControl.ContentConfig = Configuration
            ' Naming by content ID keeps IDs unique per content on the page, for example
            ' CONTAINER_42.
            wControl.ID = "CONTAINER_" & Configuration.ContentId
            ' When LoadContent returns False, the div is left empty.
            If wControl.LoadContent(Configuration.ContentId) Then
                BaseControl.Controls.Add(wControl)
            End If
        Catch ex As Exception
            ' The error is raised as a Critical monitoring event and not rethrown, so the
            ' remaining content of the page still loads.
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Critical, "LoadContent [" & ContentModuleName & "]", ex.ToString, DrataVia.Monitoring.EventCodes.General_170, ex)
        Finally
            ' The closing tag is appended whether or not loading succeeded.
            BaseControl.Controls.Add(New LiteralControl("</div>"))
            DrataVia.Library.Trace.Write("ValdaRex", String.Format("End {0} loading [{1}]", ContentModuleName, Configuration.ContentId))
        End Try
    End Sub

End Class
