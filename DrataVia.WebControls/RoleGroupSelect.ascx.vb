' Wraps the myRoleGroupPicker combo box for picking one role group. The selection moves in and out
' as text of the form "Name [code]", where the code is the item id passed through
' Encryption.EncNumber. Initialize(RoleGroupId) preloads and selects a group by id. SelectedId
' returns the raw picker value.
Imports DrataVia.Library
Imports DrataVia.AccessManagement.RoleManager
Imports Telerik.Web.UI
Imports DrataVia.ServerControls

Public Class RoleGroupSelect
    Inherits System.Web.UI.UserControl

    Public Property Width() As Int16
        Get
            Return myRoleGroupPicker.Width.Value
        End Get
        Set(ByVal value As Int16)
            myRoleGroupPicker.Width = value
        End Set
    End Property

    Public WriteOnly Property OwnerId As Integer
        Set(value As Integer)
            myRoleGroupPicker.Owner = value
        End Set
    End Property

    Public Property SelectedValue As String
        Get
            ' An empty picker value and a value of 0 both count as no selection.
            If String.IsNullOrWhiteSpace(myRoleGroupPicker.SelectedValue) OrElse CInt(myRoleGroupPicker.SelectedValue) = 0 Then
                Return String.Empty
            Else
                Return String.Format("{0} [{1}]", myRoleGroupPicker.SelectedItem.Text, Encryption.EncNumber(myRoleGroupPicker.SelectedItem.Value))
            End If
        End Get
        Set(value As String)
            ' Existing items are cleared first. Text without "[" leaves the picker empty, and
            ' value must not be Nothing.
            myRoleGroupPicker.Items.Clear()
            If value.Contains("[") Then
                ' The name is everything before the first "[" with trailing spaces trimmed. The
                ' rest, minus "]", goes to Encryption.DecNumber.
                Dim Name = value.Split("[")(0).TrimEnd()
                Dim Id = Encryption.DecNumber(value.Split("[")(1).Replace("]", String.Empty))
                myRoleGroupPicker.Items.Add(New RadComboBoxItem With {
                        .Text = Name,
                        .Value = Id.ToString
                    })
            End If
        End Set
    End Property

    Public ReadOnly Property SelectedId As Integer
        Get
            Return myRoleGroupPicker.SelectedValue
        End Get
    End Property

    Public Sub Initialize()

    End Sub
    Public Sub Initialize(RoleGroupId As Integer)
        ' A Nothing lookup leaves the picker untouched. Otherwise the item is appended and index 0
        ' selected, which is the new item only if the list was empty.
        Dim RoleGroup = RoleGroupManagement.GetRoleGroup(RoleGroupId)
        If Not RoleGroup Is Nothing Then
            myRoleGroupPicker.Items.Add(New RadComboBoxItem With {
                    .Text = RoleGroup.Name,
                    .Value = RoleGroup.Id.ToString
                })
            myRoleGroupPicker.SelectedIndex = 0
        End If
    End Sub
End Class
