' Wraps an inner myAccessList control and exposes its settings as properties of this user control,
' so a hosting page configures the list through them. Most properties pass straight through to the
' inner control. AnonymousValue instead toggles the token "-6;" inside the DisableItems string,
' and DisableItems reads and writes that same string directly, so the two properties share state.
Imports DrataVia.Library
Imports DrataVia.ServerControls
Imports Telerik.Web.UI

Public Class AccessList
    Inherits System.Web.UI.UserControl

    Public Property Owner() As Integer
        Get
            Return myAccessList.Owner
        End Get
        Set(ByVal value As Integer)
            myAccessList.Owner = value
        End Set
    End Property

    Public Property Enabled() As Boolean
        Get
            Return myAccessList.Enabled
        End Get
        Set(ByVal value As Boolean)
            myAccessList.Enabled = value
        End Set
    End Property

    Public Property AnonymousValue() As Integer?
        Get
            ' Reading this property turns a Nothing DisableItems into an empty string on the inner
            ' control, so the getter has a side effect.
            If myAccessList.DisableItems Is Nothing Then
                myAccessList.DisableItems = String.Empty
            End If
            ' Returns 1 when the token appears anywhere in the string and 0 otherwise, so the
            ' result is never Nothing even though the type is nullable.
            If myAccessList.DisableItems.Contains("-6;") Then
                Return 1
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Integer?)
            If myAccessList.DisableItems Is Nothing Then
                myAccessList.DisableItems = String.Empty
            End If
            ' A value of 1 appends the token at most once. Nothing, or any other number, falls to
            ' the removal branch. Example: DisableItems "3;" with value 1 becomes "3;-6;", and
            ' setting 0 afterwards gives "3;" again.
            If value = 1 Then
                If Not myAccessList.DisableItems.Contains("-6;") Then
                    myAccessList.DisableItems &= "-6;"
                End If
            Else
                ' Replace strips every occurrence, so copies added through DisableItems are
                ' removed too.
                myAccessList.DisableItems = myAccessList.DisableItems.Replace("-6;", String.Empty)
            End If
        End Set
    End Property

    Public Property AdmMode() As Boolean
        Get
            Return myAccessList.AdmMode
        End Get
        Set(ByVal value As Boolean)
            myAccessList.AdmMode = value
        End Set
    End Property

    Public Property IncludeGlobal() As Boolean
        Get
            Return myAccessList.IncludeGlobal
        End Get
        Set(ByVal value As Boolean)
            myAccessList.IncludeGlobal = value
        End Set
    End Property

    Public Property MaxResults() As Integer
        Get
            Return myAccessList.MaxResults
        End Get
        Set(ByVal value As Integer)
            myAccessList.MaxResults = value
        End Set
    End Property

    Public Property SelectedValues() As String
        Get
            Return myAccessList.SelectedValues
        End Get
        Set(ByVal value As String)
            myAccessList.SelectedValues = value
        End Set
    End Property

    Public Property EnableUser() As Boolean
        Get
            Return myAccessList.EnableUser
        End Get
        Set(ByVal value As Boolean)
            myAccessList.EnableUser = value
        End Set
    End Property

    Public Property EnableRole() As Boolean
        Get
            Return myAccessList.EnableRole
        End Get
        Set(ByVal value As Boolean)
            myAccessList.EnableRole = value
        End Set
    End Property

    Public Property EnableRoleGroup() As Boolean
        Get
            Return myAccessList.EnableRoleGroup
        End Get
        Set(ByVal value As Boolean)
            myAccessList.EnableRoleGroup = value
        End Set
    End Property

    Public Property PanelsHeight As Int16
        Get
            ' Only the numeric part of the Height unit is read, and it is narrowed to Int16, so
            ' the unit type is dropped.
            Return myAccessList.Height.Value
        End Get
        Set(value As Int16)
            ' The Int16 widens to an Integer and becomes a pixel Unit.
            myAccessList.Height = value
        End Set
    End Property

    Public Property DisableItems As String
        Get
            Return myAccessList.DisableItems
        End Get
        Set(value As String)
            myAccessList.DisableItems = value
        End Set
    End Property

    Private Property HiddenValues As String
        Get
            ' A missing ViewState entry reads as an empty string rather than Nothing, and the
            ' value survives postbacks.
            If ViewState("HiddenValues") Is Nothing Then
                Return String.Empty
            Else
                Return ViewState("HiddenValues")
            End If
        End Get
        Set(value As String)
            ViewState.Add("HiddenValues", value)
        End Set
    End Property
    Public Sub Initialize()

    End Sub

End Class
