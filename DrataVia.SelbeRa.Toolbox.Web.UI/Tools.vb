' Helpers shared by the toolbox controls: finding the nearest enclosing UpdatePanel, registering
' startup scripts, and splitting delimited lists. Scripts go through ScriptManager when an
' UpdatePanel is found, because page ClientScript registrations are not sent back on partial
' postbacks. Otherwise they go through the page's ClientScript.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.ValdaRex.PortalCore

Public Module Tools

    Public Function GetParentUpdatePanel(baseControl As Control) As UpdatePanel
        Dim obj As Object = baseControl
        Dim objPanel As UpdatePanel = Nothing

        ' The walk starts at the parent, not the control itself. The type match is exact, so a
        ' subclass of UpdatePanel is passed over, and Nothing is returned when no panel exists.
        While obj.Parent IsNot Nothing
            obj = obj.Parent
            If obj.GetType Is GetType(UpdatePanel) Then
                objPanel = CType(obj, UpdatePanel)
                Exit While
            End If
        End While

        Return objPanel
    End Function

    Public Sub RegisterStartupScript(currentPage As System.Web.UI.Page,
                                     baseControl As Control,
                                     strMessage As String)
        Dim myPanel As UpdatePanel

        myPanel = Tools.GetParentUpdatePanel(baseControl)
        If Not myPanel Is Nothing Then
            ' The message is JavaScript-string encoded before going into the alert. Because the
            ' key "SelbeRaMessage" is fixed, a second message in the same request is not added.
            ScriptManager.RegisterStartupScript(myPanel,
                                                myPanel.GetType, "SelbeRaMessage",
                                                "alert('" & System.Web.HttpUtility.JavaScriptStringEncode(strMessage) & "');",
                                                True)
        Else
            currentPage.ClientScript.RegisterStartupScript(
                                                currentPage.GetType,
                                                "SelbeRaMessage",
                                                "alert('" & System.Web.HttpUtility.JavaScriptStringEncode(strMessage) & "');", True)
        End If
    End Sub

    Public Sub RegisterStartupScript(currentPage As System.Web.UI.Page, fomsInfo As UserControl,
                                     execScript As String)
        Dim myPanel As UpdatePanel = Nothing

        If Not fomsInfo Is Nothing Then
            ' Only a panel with the ID "updateFormAuto" inside the user control's naming container
            ' is used.
            myPanel = CType(fomsInfo.FindControl("updateFormAuto"), UpdatePanel)
        End If

        If Not myPanel Is Nothing Then
            ScriptManager.RegisterStartupScript(myPanel,
                                                myPanel.GetType, "SelbeRaScript",
                                                execScript, True)
        Else
            currentPage.ClientScript.RegisterStartupScript(
                                               currentPage.GetType,
                                               "SelbeRaScript",
                                               execScript, True)
        End If
    End Sub

    Public Function GetArrayElements(content As String) As String()
        Dim WFList As New List(Of String)

        ' Only one separator is used, tried in the order þ, ;, |, so "a;b|c" splits on ";" into
        ' "a" and "b|c". Blank entries are then dropped and the rest trimmed and de-duplicated, so
        ' " x ; x;" gives {"x"}.
        If content.Contains("þ") Then
            WFList.AddRange(content.Split("þ"c).Distinct)
        ElseIf content.Contains(";") Then
            WFList.AddRange(content.Split(";"c).Distinct)
        ElseIf content.Contains("|") Then
            WFList.AddRange(content.Split("|"c).Distinct)
        Else
            WFList.Add(content)
        End If

        Return WFList.Where(Function(l) Not String.IsNullOrWhiteSpace(l)).Select(Function(l) l.Trim).Distinct.ToArray

    End Function

End Module
