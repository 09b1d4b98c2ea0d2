' Server control that renders as a section element carrying the class "actions"; TagKey returns
' Unknown so that the tag name comes from the TagName override.
Imports System.ComponentModel
Imports System.Web.UI

<DefaultProperty("Text")> _
<ToolboxData("<{0}:AlvitixActionsGroup runat='server' />")> _
Friend Class AlvitixActionsGroup
  Inherits AlvitixControl

  Protected Overrides ReadOnly Property TagKey As HtmlTextWriterTag
    Get
      Return HtmlTextWriterTag.Unknown
    End Get
  End Property

  Protected Overrides ReadOnly Property TagName As String
    Get
      Return "section"
    End Get
  End Property

  Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
    writer.AddAttribute("class", "actions")
  End Sub

End Class
