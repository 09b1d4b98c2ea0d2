' A text box that takes part in the subject's observer loop: the subject pushes a value-object
' field into it through Update and reads its Text back through GetControlValue. Update formats
' dates and currency according to the ControlValidation named by Validator, and may disable the
' box once it holds text. On Load the box narrows Enabled and Visible through permission checks
' and adds a client-side character limit to multiline boxes. It also resolves "%%" placeholders
' from workflow parameters when present, or from environment and context strings otherwise.
Imports System.ComponentModel
Imports DrataVia.SelbeRa.Toolbox.Entity
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.ValdaRex.PortalCore

<DefaultProperty("Text")>
<ToolboxData("<{0}:TextBox runat=""server""></{0}:TextBox>")>
Public Class TextBox
    Inherits System.Web.UI.WebControls.TextBox
    Implements IObserver

    'Variables to store the control state
    Private strDataSourceProperty As String
    Private strPermission As String
    ''' <summary>
    ''' Holds the ID of a sibling ControlValidation, found with Parent.FindControl; its Type picks
    ''' date or currency formatting in Update.
    ''' </summary>
    Private strValidator As String

    <Category("Validation")>
    Public Property Validator() As [String]
        Get
            Return strValidator
        End Get
        Set(ByVal Value As [String])
            strValidator = Value
        End Set
    End Property

    <Category("Permission")>
    <NotifyParentProperty(True)>
    <Bindable(True)>
    Public Property Permission() As [String]
        Get
            Return strPermission
        End Get
        Set(ByVal Value As [String])
            strPermission = Value
        End Set
    End Property

    Public Property DataSourceProperty() As String Implements IObserver.DataSourceProperty
        Get
            Return strDataSourceProperty
        End Get
        Set(ByVal Value As String)
            Me.strDataSourceProperty = Value
        End Set
    End Property

    ''' <summary>
    ''' The isValueFromDB flag is ignored, so values from the database and from a refresh are
    ''' formatted the same way.
    ''' </summary>
    Public Sub Update(Value As Object, isValueFromDB As Boolean) Implements IObserver.Update
        Update(Value)
    End Sub

    Public Sub Update(Value As Object) Implements IObserver.Update

        ' Value must not be Nothing, since ToString and GetType are called on it directly.
        Text = Value.ToString()

        If Value.GetType Is GetType(DateTime) Then
            'remove time from date type.
            If Parent.FindControl(Validator) IsNot Nothing AndAlso DirectCast(Parent.FindControl(Validator), ControlValidation).Type = ValidationDataType.Date Then
                ' CDate(Value) = Nothing compares with the default Date, so DateTime.MinValue
                ' shows as an empty box instead of a formatted date.
                If CDate(Value) = Nothing Then
                    Text = ""
                Else
                    Text = DrataVia.Library.DateTime.ToShortDate(CType(Value, DateTime))
                End If
            End If

        End If

        ' Once the box shows text, DisableAfterEdit may switch it off; this step can only disable
        ' the box, never enable it.
        If Text.Trim <> "" Then
            If Enabled Then
                Enabled = Not ControlPermission.DisableAfterEdit(Me)
            End If
        End If

        'Enable TextArea on multiline
        If TextMode = TextBoxMode.MultiLine AndAlso Rows > 0 Then
            If Not Enabled Then
                Me.ReadOnly = True
                Enabled = True
            End If
        End If

        If Not Parent.FindControl(Validator) Is Nothing AndAlso (DirectCast(Parent.FindControl(Validator), ControlValidation)).Type = ValidationDataType.Currency Then
            ' {0:C} uses the current culture. When the result has a space, only the part after the
            ' first space is kept, so "R$ 1.234,50" becomes "1.234,50". A negative in parentheses
            ' such as "($5.00)" has its parentheses and symbol removed, giving "-5.00".
            Text = String.Format("{0:C}", Value)

            If Text.IndexOf(" ") <> -1 Then
                Text = Text.Split(" "c)(1)
            End If

            If Text.IndexOf(")") > -1 Then
                Text = "-" & Text.Replace(")", "").Replace("(", "").Replace(System.Globalization.NumberFormatInfo.CurrentInfo.CurrencySymbol, "")
            End If
        End If
    End Sub

    Public Function GetControlValue() As Object Implements IObserver.GetControlValue
        Return Text
    End Function

    Public Overloads Overrides Property Enabled As Boolean Implements IObserver.Enabled
        Get
            Return MyBase.Enabled
        End Get
        Set(value As Boolean)
            MyBase.Enabled = value
        End Set
    End Property

    Private Function IsDivEnabled() As Boolean
        Dim objParent As Object = Parent

        ' The parent is held as Object so Enabled can be read late-bound from a DIV; any other
        ' kind of parent counts as enabled.
        If objParent.GetType Is GetType(DIV) Then
            Return objParent.Enabled
        End If

        Return True
    End Function

    Public Property IsLinkableRefresh As Boolean Implements IObserver.IsLinkableRefresh

    ''' <summary>
    ''' Re-applies the current Text through Update, which reformats it and rechecks the disable
    ''' rule; dependenciesOnly is ignored.
    ''' </summary>
    Public Sub Refresh(Optional dependenciesOnly As Boolean = False) Implements IObserver.Refresh
        Update(GetControlValue)
    End Sub

    Private Sub TextBox_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Permission checks run on every Load. They can only narrow Enabled and Visible, so a
        ' box hidden on purpose stays hidden.
        If Enabled Then
            Enabled = ControlPermission.EnableVerify(Me)

        End If
        If Not ControlPermission.AccessVerify(Me) Then
            Visible = False
        End If

        Dim js As String

        js = "<script>function CharacterLimit(Object, MaxLength){if (Object.value.length >= (MaxLength - 1))" & _
            "{Object.value = Object.value.substring(0, MaxLength);}}</script>"

        ' The fixed key "KeyLock" means the script is added once per page, however many boxes
        ' load.
        Page.RegisterStartupScript("KeyLock", js)

        If TextMode = TextBoxMode.MultiLine AndAlso Rows > 0 AndAlso MaxLength > 0 Then
            ' On the client, the handler cuts the value to MaxLength once its length reaches
            ' MaxLength - 1.
            Attributes.Add("onkeyup", "CharacterLimit(this, " & MaxLength & ")")
        End If

        ' A disabled, visible box holding "%%" placeholders and a ListaEdicao attribute is cleared
        ' when the user lacks the roles decoded from that attribute, or when its parent DIV is
        ' disabled.
        If Text.IndexOf("%%") > -1 AndAlso Visible AndAlso Not Attributes.Item("ListaEdicao") Is Nothing AndAlso Enabled = False Then
            If DrataVia.ValdaRex.PortalCore.Security.User.IsInRoles(DrataVia.Library.Encryption.DecQueryStr(Attributes("ListaEdicao")), True, False) = False OrElse IsDivEnabled() = False Then
                Me.Text = ""
            End If
        End If

        ' Workflow parameters stored in the request Items under "WFLParams" take precedence over
        ' environment and context replacement.
        Dim objParam As Execucao.ItemParametro = TryCast(System.Web.HttpContext.Current.Items("WFLParams"), Execucao.ItemParametro)

        'Aplicando tratamento para campos dinâmicos. Esses dados são carregados no application da sessão do usuário.
        If Text.IndexOf("%%") > -1 Then
            If Visible Then
                If Not objParam Is Nothing Then
                    Text = DrataVia.WFWorkflow.Services.Tools.TrataCamposDinamicos(Text, objParam)
                Else
                    Text = DrataVia.ValdaRex.PortalCore.Render.ReplaceEnvironment(Text)
                    Text = DrataVia.Library.Context.ReplaceContextStrs(Text)
                End If
            Else
                ' A hidden box with placeholders is cleared instead of resolved.
                Me.Text = ""
            End If
        ElseIf Not objParam Is Nothing Then
            Text = DrataVia.WFWorkflow.Services.Tools.TrataCamposDinamicos(Text, objParam)
        Else
            Text = DrataVia.ValdaRex.PortalCore.Render.ReplaceEnvironment(Text)
            Text = DrataVia.Library.Context.ReplaceContextStrs(Text)
        End If

        Dim objParent As Object = Parent
        ' A DIV parent can only turn the box off, never back on.
        If objParent.GetType Is GetType(DIV) Then
            If Enabled Then
                Enabled = objParent.Enabled
            End If
        End If

        'Enable TextArea on multiline
        If TextMode = TextBoxMode.MultiLine AndAlso Rows > 0 Then
            ' A disabled multiline area becomes ReadOnly with Enabled set back to True; this runs
            ' last, after every Load check has settled Enabled.
            If Not Enabled Then
                Me.ReadOnly = True
                Enabled = True
            End If
        End If
    End Sub

End Class
