' Wraps the myRolePicker combo box for picking a single role. The selection is exchanged as "Name
' [code]" text, with the code made by Encryption.EncNumber from the item id and read back with
' DecNumber. Initialize(RoleId) loads one role by id and selects it.
Imports DrataVia.Library
Imports DrataVia.AccessManagement.RoleManager
Imports Telerik.Web.UI
Imports DrataVia.ServerControls

Public Class RoleSelect
    Inherits System.Web.UI.UserControl

    Public Property Width() As Int16
        Get
            Return myRolePicker.Width.Value
        End Get
        Set(ByVal value As Int16)
            myRolePicker.Width = value
        End Set
    End Property

    Public WriteOnly Property OwnerId As Integer
        Set(value As Integer)
            myRolePicker.Owner = value
        End Set
    End Property

    Public Property SelectedValue As String
        Get
            ' Returns empty when the picker has no value or its value converts to 0.
            If String.IsNullOrWhiteSpace(myRolePicker.SelectedValue) OrElse CInt(myRolePicker.SelectedValue) = 0 Then
                Return String.Empty
            Else
                Return String.Format("{0} [{1}]", myRolePicker.SelectedItem.Text, Encryption.EncNumber(myRolePicker.SelectedItem.Value))
            End If
        End Get
        Set(value As String)
            ' Clears all items before parsing. Input lacking "[" ends with an empty picker, and
            ' Nothing input fails at Contains.
            myRolePicker.Items.Clear()
            If value.Contains("[") Then
                ' Splits on the first "[": the left part, right-trimmed, becomes the text, and the
                ' right part without "]" is decoded into the item value.
                Dim Name = value.Split("[")(0).TrimEnd()
                Dim Id = Encryption.DecNumber(value.Split("[")(1).Replace("]", String.Empty))
                myRolePicker.Items.Add(New RadComboBoxItem With {
                        .Text = Name,
                        .Value = Id.ToString
                    })
            End If
        End Set
    End Property

    Public ReadOnly Property SelectedId As Integer
        Get
            Return myRolePicker.SelectedValue
        End Get
    End Property

    Public Sub Initialize()

    End Sub
    Public Sub Initialize(RoleId As Integer)
        ' The item is added only when the role is found. SelectedIndex 0 picks the first item in
        ' the list, so earlier items would take precedence.
        Dim Role = RoleManagement.GetRole(RoleId)
        If Not Role Is Nothing Then
            myRolePicker.Items.Add(New RadComboBoxItem With {
                    .Text = Role.Name,
                    .Value = Role.Id.ToString
                })
            myRolePicker.SelectedIndex = 0
        End If
    End Sub
End Class
