Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Content
    ''' <summary>
    ''' Content of an exported page (PortalCore.ExportPage) that has dates, readers or an index. It
    ''' is shown under the same rules as Repository.LoadBrowseMode.
    ''' </summary>
    Public Class ExportedLoader
        Inherits PlaceHolder

        ''' <summary>
        ''' The ExportedContent, serialized as Binary.
        ''' </summary>
        Public Property Configuration As String = ""

        Protected Overrides Sub OnInit(ByVal e As EventArgs)
            MyBase.OnInit(e)
            If Configuration = "" Then Return
            Dim Info As ValueObjects.ExportedContent = Library.Objects.GetObjectFromString(GetType(ValueObjects.ExportedContent), System.Configuration.SettingsSerializeAs.Binary, Configuration)
            ' StartDate is inclusive and EndDate is exclusive
            If Info.StartDate.HasValue AndAlso Info.StartDate.Value > Now Then Return
            If Info.EndDate.HasValue AndAlso Info.EndDate.Value <= Now Then Return
            If Info.ContentIndex <> "" AndAlso Not PortalCore.Content.VerifyIndex(Info.ContentIndex) Then Return
            If Info.Readers.Trim <> "" AndAlso Not PortalCore.Security.User.IsInRoles(Info.Readers, True, False) Then Return
            If Info.Content.StartsWith("<WFC:") Then
                Const reg As String = "<%@ Register Assembly=""DrataVia.ValdaRex.Controls"" Namespace=""DrataVia.ValdaRex.Controls.Content"" TagPrefix=""WFC"" %>"
                Me.Controls.Add(Page.ParseControl(reg & Info.Content))
            ElseIf Info.Content.StartsWith("<%@ Register") Then
                Me.Controls.Add(Page.ParseControl(Info.Content))
            Else
                Me.Controls.Add(New LiteralControl(Info.Content))
            End If
        End Sub

    End Class
End Namespace
