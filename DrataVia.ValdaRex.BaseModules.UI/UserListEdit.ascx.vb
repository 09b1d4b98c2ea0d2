' A user control for editing one address-book entry. LoadItem reads an entry, fills the text boxes
' from it and opens the edit panel. Save copies the boxes back and persists the entry through
' UserBookCustom; Delete removes it, and both then reset the form and raise ItemChanged. The
' loaded entry is kept across postbacks by storing it alongside the base view state, so later
' click handlers work on the same entry.
Imports DrataVia.Library
Imports DrataVia.ValdaRex.BaseModules.Management
Imports DrataVia.ValdaRex.BaseModules.Management.UserBook
Imports DrataVia.ValdaRex.BaseModules.Management.UserBookCustom
Imports DrataVia.ValdaRex.BaseModules.ValueObjects
Imports DrataVia.ValdaRex.Management

Public Class UserListEdit
    Inherits System.Web.UI.UserControl

#Region " View State "
    ''' <summary>
    ''' The class must be serializable because ASP.NET persists it as view state.
    ''' </summary>
    <Serializable()>
    Private Class UserListEditState
        Public Property BaseState As Object
        Public Property Item As UserBookItem
    End Class

    Protected Overrides Function SaveViewState() As Object
        Return New UserListEditState With {.BaseState = MyBase.SaveViewState(), .Item = Me.Item}
    End Function

    Protected Overrides Sub LoadViewState(savedState As Object)
        ' TryCast passes any state not produced by SaveViewState unchanged to the base class.
        Dim state As UserListEditState = TryCast(savedState, UserListEditState)
        Dim stateToPassToBase As Object = savedState
        If state IsNot Nothing Then
            stateToPassToBase = state.BaseState
            Me.Item = state.Item
        End If
        MyBase.LoadViewState(stateToPassToBase)
    End Sub
#End Region

    Private Property Item As UserBookItem

    ''' <summary>
    ''' Decrypted from the request's "ID" value and used only to stamp a newly created entry.
    ''' </summary>
    Private ReadOnly Property ContentId As Integer
        Get
            Return Encryption.DecNumber(Request("ID"))
        End Get
    End Property

    Public Event ItemChanged As EventHandler
    ''' <summary>
    ''' Clear runs before the event, so handlers see a reset form.
    ''' </summary>
    Private Sub OnItemChanged()
        Clear()
        RaiseEvent ItemChanged(Me, New EventArgs)
    End Sub

    ''' <summary>
    ''' When Read returns Nothing, each If falls back to an empty string, giving a blank form.
    ''' </summary>
    Friend Sub LoadItem(settings As UserBookSettings, itemid As Integer)

        Me.Item = Management.UserBook.Read(settings, itemid)

        txName.Text = If(Me.Item?.Name, String.Empty)
        txEmail.Text = If(Me.Item?.Email, String.Empty)
        txJobTitle.Text = If(Me.Item?.JobTitle, String.Empty)
        txCompany.Text = If(Me.Item?.Company, String.Empty)
        txArea.Text = If(Me.Item?.Area, String.Empty)
        txWorkPhone.Text = If(Me.Item?.WorkTelephone, String.Empty)
        txExtension.Text = If(Me.Item?.Extension, String.Empty)
        txHomePhone.Text = If(Me.Item?.HomeTelephone, String.Empty)
        txMobilePhone.Text = If(Me.Item?.MobileTelephone, String.Empty)
        txFree1.Text = If(Me.Item?.Free1, String.Empty)
        txFree2.Text = If(Me.Item?.Free2, String.Empty)

        SetVisibility(True)

    End Sub

    ''' <summary>
    ''' Delete is offered only when an entry is loaded, whatever the view flag.
    ''' </summary>
    Private Sub SetVisibility(view As Boolean)
        btDelete.Visible = Item IsNot Nothing
        Me.pnItem.Visible = view
        Me.phActions.Visible = view
        Me.btAdd.Visible = Not view
    End Sub

    Private Sub Clear()
        ' LoadItem's visibility is overridden right after, hiding the panel again.
        LoadItem(Nothing, 0)
        SetVisibility(False)
    End Sub

    Private Sub btAdd_Click(sender As Object, e As EventArgs) Handles btAdd.Click
        ' Item becomes whatever Read returns for no settings and id 0.
        LoadItem(Nothing, 0)
    End Sub

    Private Sub btSave_Click(sender As Object, e As EventArgs) Handles btSave.Click

        If Me.Page.IsValid Then

            ' A new entry is created only when nothing was loaded, tied to the current content id.
            If Me.Item Is Nothing Then
                Item = New UserBookCustom.UserBookItemCustom With {.ContentId = Me.ContentId}
            End If

            Me.Item.Name = txName.Text
            Me.Item.Email = txEmail.Text
            Me.Item.JobTitle = txJobTitle.Text
            Me.Item.Company = txCompany.Text
            Me.Item.Area = txArea.Text
            Me.Item.WorkTelephone = txWorkPhone.Text
            Me.Item.Extension = txExtension.Text
            Me.Item.HomeTelephone = txHomePhone.Text
            Me.Item.MobileTelephone = txMobilePhone.Text
            Me.Item.Free1 = txFree1.Text
            Me.Item.Free2 = txFree2.Text

            ' CType requires Item to be a UserBookItemCustom; any other UserBookItem type throws
            ' InvalidCastException here.
            UserBookCustom.Save(CType(Item, UserBookCustom.UserBookItemCustom))

            OnItemChanged()

        End If

    End Sub

    Private Sub btCancel_Click(sender As Object, e As EventArgs) Handles btCancel.Click
        Clear()
    End Sub

    Private Sub btDelete_Click(sender As Object, e As EventArgs) Handles btDelete.Click
        ' The same cast rule applies as in Save.
        UserBookCustom.Delete(CType(Item, UserBookCustom.UserBookItemCustom))
        OnItemChanged()
    End Sub

End Class
