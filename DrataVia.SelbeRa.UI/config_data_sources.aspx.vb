' Web page class exposing two public string-keyed dictionaries, each created empty with every page
' instance.
Namespace DrataVia.SelbeRa.UI
Partial Public Class ConfigDataSources
    Inherits System.Web.UI.Page

    Public Contextos As New Dictionary(Of String, String)
    Public anexoArrays As New Dictionary(Of String, DrataVia.SelbeRa.Toolbox.Web.UI.RestApiAdditionalAttachements)

    ''' <summary>
    ''' Empty body; the field initializers have already created both dictionaries before it runs.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
End Namespace
