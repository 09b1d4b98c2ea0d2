' Server control that writes a menu's HTML straight to the page. At run time the markup comes from
' Tags.MenuTags, built from the alias, root DIV, CSS classes, image path and the thread's UI
' culture. In the designer a one-line summary is shown instead.
Imports System.Web.UI
Imports DrataVia.Menu.Render
Imports System.Threading

Public Class Menu
    Inherits WebControls.WebControl
    Implements INamingContainer

#Region " Properties "
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.Description("Alias of the menu to be rendered")> _
    Public Property MenuAlias As String

    <System.ComponentModel.Browsable(False)> _
    <System.ComponentModel.Description("Name of the DIV used as base for the menu creation")> _
    Public Property RootDivName As String

    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.Description("List of CSS Classes in format LEVEL1;LEVEL2;LEVEL3;....")> _
    Public Property CSSClasses As String

    <System.ComponentModel.Browsable(False)> _
    <System.ComponentModel.DefaultValue("/WFContent/Menus/")> _
    <System.ComponentModel.Description("Path for menu images")> _
    Public Property ImagesPath As String

    <System.ComponentModel.Browsable(False)> _
    <System.ComponentModel.Description("Disables all links on the rendered menu")> _
    Public Property DisableLinks As Boolean

    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.Description("Indicates when the div surrounding the menu should not be rendered")> _
    Public Property NoSurroundingDiv As Boolean
#End Region

    Protected Overrides Sub Render(ByVal output As System.Web.UI.HtmlTextWriter)

        ' A blank image path falls back to the default, and a trailing slash is added so image
        ' names can be appended directly; "/img/menus" becomes "/img/menus/".
        If String.IsNullOrWhiteSpace(ImagesPath) Then ImagesPath = "/WFContent/Menus/"
        If Not ImagesPath.EndsWith("/") Then ImagesPath &= "/"

        Dim TempText As String
        If Me.DesignMode Then
            TempText = String.Format("DrataVia Menu Render -- MenuAlias:{0} / RootDivName:{1} / CSSClasses:{2}", MenuAlias, RootDivName, CSSClasses)
        Else
            ' Passing the current UI culture name lets the menu text follow the request's
            ' language.
            TempText = Tags.MenuTags(MenuAlias, RootDivName, CSSClasses, ImagesPath, Thread.CurrentThread.CurrentUICulture.Name, DisableLinks, NoSurroundingDiv)
        End If

        output.Write(TempText)

    End Sub

End Class
