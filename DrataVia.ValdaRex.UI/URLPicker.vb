' Lets a user give a link either as free text or as a page chosen in a page picker, and exposes
' both as one URL string. Non-blank text in the text box always takes precedence over the picker.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.WebControls
Imports DrataVia.ServerControls
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.PortalCore.Navigation
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.Globalization

Public Class URLPicker
    Inherits UserControl

    Protected WithEvents txturl As TextBox
    Protected WithEvents URLPagePicker As WFPagePicker

    Public Property PageURL() As String
        Get
            Dim turl As String = ""

            ' Whitespace-only text counts as empty and falls through to the picker, but non-blank
            ' text is returned untrimmed.
            If txturl.Text.Trim() <> "" Then
                turl = txturl.Text
            Else
                turl = URLPagePicker.PageURL
            End If

            Return turl
        End Get
        Set(ByVal Value As String)
            If (Value Is Nothing) Then
                Value = ""
            End If

            ' A URL that resolves to a portal page goes to the picker and clears the text box; any
            ' other value stays as raw text.
            Dim p As ValueObjects.PortalPage = Management.PortalPage.GetPageFromURL(Value)
            If p Is Nothing Then
                txturl.Text = Value
                URLPagePicker.InitializeValues(0, 0, 0)
            Else
                txturl.Text = ""
                URLPagePicker.PageURL = Value
            End If
        End Set
    End Property

End Class
