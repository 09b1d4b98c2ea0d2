Imports System.Text.RegularExpressions
Imports System.Web
Imports Xunit
Imports Enc = DrataVia.Library.Encryption
Imports RequestAction = DrataVia.ValdaRex.ValueObjects.RequestSettings.RequestAction

Namespace Forms

    ''' <summary>
    ''' A page of the site with a module on it, as a site's editor makes it: a new page of the site's home area, the
    ''' module inserted in the page editor (ACTION DisplayPageEditor) in the template's main zone, where the page shows it
    ''' in its container. (A visitor's view of published contents goes through Page.ParseControl, which Mono can't
    ''' compile, unless page export is on: it isn't on the tests' site.)
    ''' </summary>
    Public Class ModulePage

        ''' <summary>The page's address (site/Home/alias.ashx).</summary>
        Public ReadOnly Path As String
        ''' <summary>The inserted module's content, whose id is the module control's ID.</summary>
        Public ReadOnly ContentId As Integer
        ''' <summary>The page editor as the editor left it.</summary>
        Public ReadOnly Editor As Browser

        ''' <summary>A new page of the home area with the module (by its name in the editor's list) inserted under the title.</summary>
        Public Sub New(editor As Browser, moduleName As String, title As String)
            Dim page As New DrataVia.ValdaRex.ValueObjects.PortalPage With {.Alias = "p" & Guid.NewGuid().ToString("N").Substring(0, 10), .Title = title,
                .Area = DrataVia.ValdaRex.Management.Area.GetInfo(1), .Readers = "", .Editors = "", .Keywords = "", .MetaTags = "", .Published = True}
            DrataVia.ValdaRex.Management.PortalPage.Create(page)
            Path = "site/Home/" & page.Alias & ".ashx"
            Me.Editor = editor
            editor.Open(Path, "ACTION=" & Enc.EncNumber(RequestAction.DisplayPageEditor))
            Dim moduleId As String = Regex.Match(editor.Html, "<option value=""(\d+)"">" & Regex.Escape(moduleName) & "<").Groups(1).Value
            Assert.True(moduleId <> "", "no module " & moduleName & " in the page editor")
            editor.Set("lstmodules", moduleId).Set("lstareas", "DZMain").Set("txttitle", title).Click("btninsert")
            ' the page editor, opened again, shows the page's module
            ContentId = CInt(Regex.Match(Edit().Html, "id=""LOADER_(\d+)""").Groups(1).Value)
        End Sub

        ''' <summary>The page editor again (after the module's configuration).</summary>
        Public Function Edit() As Browser
            Return Editor.Open(Path, "ACTION=" & Enc.EncNumber(RequestAction.DisplayPageEditor))
        End Function

    End Class

End Namespace
