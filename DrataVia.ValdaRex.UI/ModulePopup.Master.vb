''' <summary>
''' Master page for module popups; GetRegionalization returns the current culture's two-letter
''' language code.
''' </summary>
Public Class ModulePopup
    Inherits System.Web.UI.MasterPage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

    Public Function GetRegionalization() As String
        Return System.Globalization.CultureInfo.CurrentCulture.TwoLetterISOLanguageName
    End Function
End Class
