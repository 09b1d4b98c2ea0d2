Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Content
    ''' <summary>
    ''' Published form of an interactive module (Repository.LoadPublishMode writes its tag with the
    ''' serialized ContentConfig). The module is loaded on each request, inside its container.
    ''' </summary>
    Public Class DynamicLoader
        Inherits PlaceHolder

        ''' <summary>
        ''' The module's ContentConfig, serialized as Binary.
        ''' </summary>
        Public Property Configuration As String = ""

        Public Property Horizontal As Boolean = False

        Protected Overrides Sub OnInit(ByVal e As EventArgs)
            If Configuration <> "" Then
                Dim ContentConfig As ValueObjects.ContentConfig = Library.Objects.GetObjectFromString(GetType(ValueObjects.ContentConfig), System.Configuration.SettingsSerializeAs.Binary, Configuration)
                Tools.LoadContainer(Me, ContentConfig, Horizontal)
            End If
            MyBase.OnInit(e)
        End Sub

    End Class
End Namespace
