' Panel that carries an Order number and renders it as a data-index attribute during PreRender.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace ServerControls
    ''' <summary>
    ''' Validators pointed at this panel read its ID property as the value to validate.
    ''' </summary>
    <ValidationProperty("ID")>
    Public Class ZFPanel : Inherits Panel
        Private _Order As Integer

        Public Property Order As Integer
            Set(value As Integer)
                Me._Order = value
            End Set
            Get
                Return Me._Order
            End Get
        End Property

        Private Sub ZFPanel_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
            Me.SetControlAtt("data-index", Me.Order.ToString)
        End Sub
    End Class
End Namespace
