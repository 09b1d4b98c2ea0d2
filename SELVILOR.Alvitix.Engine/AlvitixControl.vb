#Region " Imports "

Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports SELVILOR.Alvitix.Objects

#End Region

Partial Public MustInherit Class AlvitixControl
    Inherits WebControl

#Region " Public properties "

    ''' <summary>
    ''' Gets or sets the validation group.
    ''' </summary>
    ''' <value>The validation group.</value>
    Public Property ValidationGroup As String
    ''' <summary>
    ''' Gets or sets a value indicating whether [update sources].
    ''' </summary>
    ''' <value>
    '''   <c>true</c> if [update sources]; otherwise, <c>false</c>.
    ''' </value>
    Public Property UpdateSources As Boolean
    ''' <summary>
    ''' Gets or sets a value indicating whether this field is required.
    ''' </summary>
    ''' <value>
    ''' <c>true</c> if required; otherwise, <c>false</c>.
    ''' </value>
    Public Property IsRequired As Boolean
    ''' <summary>
    ''' Gets or sets a value indicating whether this instance is read only.
    ''' </summary>
    ''' <value>
    ''' <c>true</c> if this instance is read only; otherwise, <c>false</c>.
    ''' </value>
    Public Property IsReadOnly As Boolean

#End Region
#Region " Control state "

    ''' <summary>
    ''' Control state is kept even when view state is turned off. The base state is wrapped, not
    ''' replaced, so the WebControl state still makes the round trip.
    ''' </summary>
    Protected Overrides Function SaveControlState() As Object
        Return New AlvitixControlState With {.BaseState = MyBase.SaveControlState, .ValidationGroup = ValidationGroup, .UpdateSources = UpdateSources, .IsRequired = IsRequired, .IsReadOnly = IsReadOnly}
    End Function

    Protected Overrides Sub OnInit(e As EventArgs)
        ' Without this registration the page never calls SaveControlState or LoadControlState
        ' for this control.
        Page.RegisterRequiresControlState(Me)
        MyBase.OnInit(e)
    End Sub

    Protected Overrides Sub LoadControlState(savedState As Object)
        ' When the saved state is not a AlvitixControlState, it goes to the base unchanged and
        ' the four properties keep their current values.
        Dim state As AlvitixControlState = TryCast(savedState, AlvitixControlState)
        Dim baseState As Object = savedState
        If state IsNot Nothing Then
            baseState = state.BaseState
            ValidationGroup = state.ValidationGroup
            UpdateSources = state.UpdateSources
            IsRequired = state.IsRequired
            IsReadOnly = state.IsReadOnly
        End If
        MyBase.LoadControlState(baseState)
    End Sub

    ''' <summary>
    ''' Control state is serialized into the page, so this class must stay serializable.
    ''' </summary>
    <Serializable()>
    Private Class AlvitixControlState
        Public Property BaseState As Object
        Public Property ValidationGroup As String
        Public Property UpdateSources As Boolean
        Public Property IsRequired As Boolean
        Public Property IsReadOnly As Boolean
    End Class

#End Region
#Region " Public overridable methods "

    ''' <summary>
    ''' Loads the field information based on a Field
    ''' </summary>
    ''' <param name="fields">The form field.</param>
    Public Overridable Sub LoadField(fields As IEnumerable(Of FormField))
        ' With no field matching ID, all properties keep their current values. ValidationGroup
        ' is never taken from the field.
        Dim field As FormField = FindFormField(Of FormField)(ID, fields)
        If field IsNot Nothing Then
            Me.UpdateSources = field.UpdateSources
            Me.IsReadOnly = field.IsReadOnly
            Me.IsRequired = field.IsRequired
        End If
    End Sub

#End Region

End Class
