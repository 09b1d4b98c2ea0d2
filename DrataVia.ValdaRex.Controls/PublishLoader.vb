''' <summary>
''' Adds a module control passed to LoadDynModule as its child.
''' </summary>
Public Class PublishLoader

    Inherits System.Web.UI.UserControl

    Public Sub LoadDynModule(ByVal DynModule As Object)
        Me.Controls.Add(DynModule)
    End Sub

End Class
