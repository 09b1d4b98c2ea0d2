' Wraps the myUserPicker combo box for picking one user, identified to callers as "FullName
' [code]" text, where the code comes from Encryption.EncNumber of the user id. Initialize(UserId)
' seeds and selects a user. The SelectedValue setter rebuilds the list from such text, and
' SelectedId gives the raw picker value.
Imports DrataVia.Library
Imports DrataVia.AccessManagement.AdvancedManagement
Imports Telerik.Web.UI
Imports DrataVia.ServerControls

Public Class UserSelect
    Inherits System.Web.UI.UserControl

    Public Property Width() As Int16
        Get
            Return myUserPicker.Width.Value
        End Get
        Set(ByVal value As Int16)
            myUserPicker.Width = value
        End Set
    End Property

    Public WriteOnly Property OwnerId As Integer
        Set(value As Integer)
            myUserPicker.Owner = value
        End Set
    End Property

    Public Property SelectedValue As String
        Get
            ' A blank value or a value of 0 means nothing is chosen, so an empty string is
            ' returned.
            If String.IsNullOrWhiteSpace(myUserPicker.SelectedValue) OrElse CInt(myUserPicker.SelectedValue) = 0 Then
                Return String.Empty
            Else
                Return String.Format("{0} [{1}]", myUserPicker.SelectedItem.Text, Encryption.EncNumber(myUserPicker.SelectedItem.Value))
            End If
        End Get
        Set(value As String)
            ' The list is emptied first. Text with no "[" leaves it empty, and a Nothing value
            ' throws at Contains.
            myUserPicker.Items.Clear()
            If value.Contains("[") Then
                ' Everything before the first "[" is the display name after trimming its end. The
                ' bracketed part is handed to Encryption.DecNumber.
                Dim Name = value.Split("[")(0).TrimEnd()
                Dim Id = Encryption.DecNumber(value.Split("[")(1).Replace("]", String.Empty))
                myUserPicker.Items.Add(New RadComboBoxItem With {
                        .Text = Name,
                        .Value = Id.ToString
                    })
            End If
        End Set
    End Property

    Public ReadOnly Property SelectedId As Integer
        Get
            Return myUserPicker.SelectedValue
        End Get
    End Property

    Public Sub Initialize()

    End Sub
    Public Sub Initialize(UserId As Integer)
        ' Nothing from GetUser adds no item. Otherwise the user's FullName is appended and index 0
        ' selected, which is this user only when the list started empty.
        Dim User = UserInfoManager.GetUser(UserId)
        If Not User Is Nothing Then
            myUserPicker.Items.Add(New RadComboBoxItem With {
                    .Text = User.FullName,
                    .Value = User.Id.ToString
                })
            myUserPicker.SelectedIndex = 0
        End If
    End Sub
End Class
