' Shows a form's closing screen: on each load it copies the title and closing text of the assigned
' form configuration into two labels.
Namespace DrataVia.SelbeRa.UI
Public Class FormsReturn
    Inherits System.Web.UI.UserControl

#Region "Properties"
    Private objFormulario As Structs.confFormulario
#End Region

#Region "Getters/Setters"
    Public Property Formulario() As Structs.confFormulario
        Get
            Return objFormulario
        End Get
        Set(ByVal value As Structs.confFormulario)
            objFormulario = value
        End Set
    End Property
#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Without an assigned Formulario, the labels keep whatever text the markup gives them.
        If Not Me.Formulario Is Nothing Then
            Me.lblTitle.Text = objFormulario.Titulo
            Me.lblText.Text = objFormulario.TextoFechamento
        End If
    End Sub

End Class
End Namespace
