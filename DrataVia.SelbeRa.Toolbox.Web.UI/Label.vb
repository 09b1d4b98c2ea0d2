' Shows text that observers push in and rewrites it through one of two substitution paths. Update
' turns a DateTime into a short date string. When the request items hold an ItemParametro under
' "WFLParams", the text goes through TrataCamposDinamicos; otherwise it goes through
' ReplaceEnvironment and then ReplaceContextStrs. Load repeats the same substitution on the markup
' text after setting visibility. Refresh feeds the current Text back into Update, so the
' substitution runs again on text that was already processed.
Imports System.ComponentModel
Imports System.Web.UI
Imports DrataVia.Library
Imports DrataVia.Entities
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.ValdaRex.PortalCore
Imports System.Web
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Services

<DefaultProperty("Text"), ToolboxData("<{0}:Label runat=""server""></{0}:Label>")> _
Public Class Label
    Inherits System.Web.UI.WebControls.Label
    Implements IObserver

    Dim strDataSourceProperty As String
    Dim strPermission As String

    <Category("Permission")> _
    <NotifyParentPropertyAttribute(True)> _
    <Bindable(True)> _
    Property Permission() As String
        Get
            Return strPermission
        End Get
        Set(ByVal Value As String)
            strPermission = Value
        End Set
    End Property

    Public Property DataSourceProperty() As String Implements IObserver.DataSourceProperty
        Get
            Return strDataSourceProperty
        End Get
        Set(ByVal Value As String)
            strDataSourceProperty = Value
        End Set
    End Property

    Public Sub Update(ByVal Value As Object) Implements IObserver.Update

        If Value IsNot Nothing AndAlso (Value.GetType Is GetType(System.DateTime) OrElse Value.GetType Is GetType(Date)) Then

            Me.Text = Library.DateTime.ToShortDate(Value)
        Else
            Me.Text = Value
        End If

        ' The two paths never both run: the workflow parameters, when present, replace the
        ' environment and context substitution entirely.
        Dim wfLParams As ItemParametro = TryCast(HttpContext.Current.Items("WFLParams"), ItemParametro)

        If Not wfLParams Is Nothing Then
            Me.Text = DrataVia.WFWorkflow.Services.Tools.TrataCamposDinamicos(Me.Text, wfLParams)
        Else
            Me.Text = ValdaRex.PortalCore.Render.ReplaceEnvironment(Me.Text)
            Me.Text = Library.Context.ReplaceContextStrs(Me.Text)
        End If
    End Sub

    Public Overrides Property Enabled() As Boolean Implements IObserver.Enabled
        Get
            Return MyBase.Enabled
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Enabled = Value
        End Set
    End Property

    ''' <summary>
    ''' The isValueFromDB flag is ignored, so both overloads behave the same.
    ''' </summary>
    Public Sub Update(ByVal Value As Object, ByVal isValueFromDB As Boolean) Implements IObserver.Update
        Update(Value)
    End Sub

    Public Function GetControlValue() As Object Implements IObserver.GetControlValue
        Return Me.Text
    End Function

    Public Property IsLinkableRefresh As Boolean Implements IObserver.IsLinkableRefresh

    ''' <summary>
    ''' dependenciesOnly has no effect here.
    ''' </summary>
    Public Overloads Sub Refresh(Optional dependenciesOnly As Boolean = False) Implements IObserver.Refresh
        Update(GetControlValue())
    End Sub

    Private Sub Label_Load(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles MyBase.Load

        ' The check is trimmed and case-insensitive, so " PageAccess " also hides the label.
        ' Otherwise Visible takes the AccessVerify result directly, so it can be set to True as
        ' well as False.
        If Me.Text.Trim.ToLower = "pageaccess" Then
            Me.Visible = False
        Else
            Me.Visible = ControlPermission.AccessVerify(Me)
        End If

        Dim wfLParams As ItemParametro = TryCast(HttpContext.Current.Items("WFLParams"), ItemParametro)

        If Not wfLParams Is Nothing Then
            Me.Text = DrataVia.WFWorkflow.Services.Tools.TrataCamposDinamicos(Me.Text, wfLParams)
        Else
            Me.Text = ValdaRex.PortalCore.Render.ReplaceEnvironment(Me.Text)
            Me.Text = Library.Context.ReplaceContextStrs(Me.Text)
        End If
    End Sub

End Class
