' A Panel whose outer element can be any tag named in Tag; with no Tag it renders as the ordinary
' Panel element.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.ComponentModel

<Designer("System.Web.UI.Design.WebControls.PanelContainerDesigner, System.Design, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")>
<ParseChildren(False)> <PersistChildren(True)> <ToolboxData("<{0}:ExtendedPanel runat='server'></{0}:ExtendedPanel>")>
Public Class ExtendedPanel
    Inherits Panel

    <Description("The tag to render for the Panel. The Default tag is 'div'")> <DefaultValue("div")>
    Public Property Tag As String

    Protected Overrides ReadOnly Property TagKey As HtmlTextWriterTag
        Get
            If String.IsNullOrWhiteSpace(Tag) Then Return MyBase.TagKey
            ' Returning Unknown makes the control render its element from TagName instead of a
            ' known tag.
            Return HtmlTextWriterTag.Unknown
        End Get
    End Property


    Protected Overrides ReadOnly Property TagName As String
        Get
            ' If() falls back only when Tag is Nothing.
            Return If(Tag, MyBase.TagName)
        End Get
    End Property

End Class
