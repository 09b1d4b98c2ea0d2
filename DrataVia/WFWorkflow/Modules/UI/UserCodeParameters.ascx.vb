' Shows user-code parameters as repeater rows whose name, type, value and test value are held in
' hidden fields, with each row's label rendered as HTML from an optional list of generated
' parameter strings. Items is the working list: once assigned it returns that same list, and
' otherwise it rebuilds one from the hidden fields of the posted rows. Adding and removing read
' Items, change it, assign it back to rebind, then raise ItemsChanged. GeneratedParams survives
' postbacks by being wrapped with the base view state in UserCodeParametersState, and
' ParseGeneratedParams rebinds so new strings appear at once.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.WFWorkflow.Modules.Domain.MngGlossary
Imports DrataVia.WFWorkflow.Modules.Objects.UserCodeConfig

Namespace WFWorkflow.Modules.UI
Public Class UserCodeParameters
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below can attach to the repeater.
    ''' </summary>
    Protected WithEvents actionParameters As Global.System.Web.UI.WebControls.Repeater

#Region "Classes"
    ''' <summary>
    ''' Serializable so it can be stored in view state; it pairs the base control state with
    ''' GeneratedParams.
    ''' </summary>
    <Serializable()> _
    Private Class UserCodeParametersState
        Public Property BaseState() As Object
        Public Property GeneratedParams() As String()
    End Class
#End Region

#Region "Events"

    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        Dim baseState As Object = savedState

        ' State that is not the wrapper goes to the base unchanged, and GeneratedParams stays
        ' Nothing.
        Dim myState As UserCodeParametersState = TryCast(savedState, UserCodeParametersState)
        If myState IsNot Nothing Then
            baseState = myState.BaseState
            Me.GeneratedParams = myState.GeneratedParams
        End If

        MyBase.LoadViewState(baseState)
    End Sub

    Protected Overrides Function SaveViewState() As Object
        Return New UserCodeParametersState() With {
            .BaseState = MyBase.SaveViewState(),
            .GeneratedParams = Me.GeneratedParams
        }
    End Function

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Regionalization()
    End Sub

    Private Sub Regionalization()

    End Sub

    Private Function GetText(ByVal key As String) As String
        Return Domain.MngGlossary.GetText(key)
    End Function

    ''' <summary>
    ''' Raised after the add button or a remove command changes the list, not when Items is assigned
    ''' directly.
    ''' </summary>
    Public Event ItemsChanged As EventHandler

    Private Sub OnItemsChanged()
        RaiseEvent ItemsChanged(Me, New EventArgs())
    End Sub
#End Region

#Region "Items"
    ''' <summary>
    ''' Not saved in view state, so it is Nothing at the start of each request until Items is
    ''' assigned.
    ''' </summary>
    Private _Items As IList(Of UserCodeParameter)
    Friend Property Items() As IList(Of UserCodeParameter)
        Get
            ' When _Items is set, the same instance is returned, so Add or RemoveAt by a caller
            ' changes the stored list; assigning it back is still needed to rebind.
            Dim result As IList(Of UserCodeParameter) = If(_Items, New List(Of UserCodeParameter))
            If _Items Is Nothing Then
                For Each ri As RepeaterItem In actionParameters.Items
                    If ri.ItemType = ListItemType.Item OrElse ri.ItemType = ListItemType.AlternatingItem Then
                        result.Add(New UserCodeParameter() With
                        {
                            .Name = Me.ReadText(ri, "hdName"),
                            .Type = Me.ReadText(ri, "hdType"),
                            .Value = Me.ReadText(ri, "hdValue"),
                            .TestValue = Me.ReadText(ri, "hdTest")
                        })
                    End If
                Next
            End If

            Return result
        End Get

        Set(ByVal value As IList(Of UserCodeParameter))
            _Items = value

            actionParameters.DataSource = _Items
            actionParameters.DataBind()
        End Set
    End Property

    ''' <summary>
    ''' Element 0 is the header text and element n+1 describes data row n.
    ''' </summary>
    Private Property GeneratedParams() As String()
    Friend Sub ParseGeneratedParams(ByVal arguments As String())
        Me.GeneratedParams = arguments

        ' Reassigning Items rebinds the rows so the item binding renders them with the new
        ' strings.
        Dim args As IList(Of UserCodeParameter) = Me.Items
        Me.Items = args
    End Sub

    ''' <summary>
    ''' Empty string for a missing hidden field or a null value.
    ''' </summary>
    Private Function ReadText(ByVal item As RepeaterItem, ByVal name As String) As String
        Dim result As String = String.Empty
        Dim hdn As HiddenField = TryCast(item.FindControl(name), HiddenField)

        If hdn IsNot Nothing Then result = If(hdn.Value, String.Empty)

        Return result
    End Function

    Protected Sub addParam_Click(sender As Object, e As EventArgs)
        Dim parameters As IList(Of UserCodeParameter) = Me.Items
        ' Starts at the count plus one and steps past names already taken, ignoring case. Example:
        ' param1 and param3 give a count of 2, index 3 is taken, so the new name is param4.
        Dim index As Integer = parameters.Count + 1
        While parameters.Any(Function(p) String.Equals(p.Name, String.Format("param{0}", index), StringComparison.OrdinalIgnoreCase))
            index += 1
        End While
        Dim newArg As New UserCodeParameter() With
            {
                .Name = String.Format("param{0}", index),
                .Type = "System.String",
                .Value = String.Empty,
                .TestValue = String.Empty
            }

        parameters.Add(newArg)
        Me.Items = parameters
        OnItemsChanged()
    End Sub

    Private Sub actionParameters_ItemDataBound(ByVal sender As Object, ByVal e As RepeaterItemEventArgs) Handles actionParameters.ItemDataBound
        ' The ?. gives Nothing when GeneratedParams is Nothing, which the AndAlso treats as false.
        If e.Item.ItemType = ListItemType.Header AndAlso Me.GeneratedParams?.Any Then
            Dim header As HtmlControls.HtmlButton = TryCast(e.Item.FindControl("ctx"), HtmlControls.HtmlButton)
            If header IsNot Nothing Then
                header.InnerText = Me.GeneratedParams.First()
            End If

        ElseIf e.Item.ItemType = ListItemType.Item OrElse e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim paramName As HtmlControls.HtmlButton = TryCast(e.Item.FindControl("argument"), HtmlControls.HtmlButton)
            Dim parameter As UserCodeParameter = CType(e.Item.DataItem, UserCodeParameter)
            ' A blank name becomes param plus the row's one-based position; this writes into the
            ' bound object, so the hidden field and the list keep the name.
            parameter.Name = If(String.IsNullOrWhiteSpace(parameter.Name), String.Format("param{0}", e.Item.ItemIndex + 1), parameter.Name)

            Dim displayText As String = parameter.Name
            Dim hdName As HiddenField = TryCast(e.Item.FindControl("hdName"), HiddenField)
            Dim hdType As HiddenField = TryCast(e.Item.FindControl("hdType"), HiddenField)
            Dim hdValue As HiddenField = TryCast(e.Item.FindControl("hdValue"), HiddenField)
            Dim hdTest As HiddenField = TryCast(e.Item.FindControl("hdTest"), HiddenField)

            ' Example: with three generated strings, rows 0 and 1 use entries 1 and 2, and row 2
            ' keeps its plain name; a null entry also falls back to the name.
            If Me.GeneratedParams IsNot Nothing AndAlso (e.Item.ItemIndex + 1) < Me.GeneratedParams?.Count Then
                displayText = If(Me.GeneratedParams(e.Item.ItemIndex + 1), displayText)
            End If

            ' Every whole-word occurrence of the name becomes # so the pattern below can put the
            ' encoded name back in. Example: "string param1" becomes "string #".
            Dim escaper As String = System.Text.RegularExpressions.Regex.Escape(parameter.Name)
            displayText = Text.RegularExpressions.Regex.Replace(displayText, $"\b{escaper}\b", "#").Trim()
            ' The added space moves a leading ByVal off the start of the string, so the
            ' start-anchored type branch cannot capture it.
            displayText = displayText.Replace("ByVal", " ByVal")
            Dim encodedName As String = System.Web.HttpUtility.HtmlEncode(parameter.Name)
            ' The first or last word becomes a type span, # becomes a name span, and every other
            ' character is HTML-encoded on its own. Example: "string #" gives a type span for
            ' string, an encoded space and a name span for param1. With no generated strings,
            ' "param1" turns into "#" and only the name span is left.
            displayText = System.Text.RegularExpressions.Regex.Replace(displayText, "(?i)(?<t>^[a-z0-9.?]+|[a-z0-9.??]+$)|(?<n>#)|[^#]",
                Function(m As System.Text.RegularExpressions.Match) As String
                    If m.Groups("t").Success Then Return $"<span class='type'>{m.Value}</span>"
                    If m.Groups("n").Success Then Return $"<span class='name'>{encodedName}</span>"
                    Return System.Web.HttpUtility.HtmlEncode(m.Value)
                End Function)

            If paramName IsNot Nothing Then
                paramName.InnerHtml = displayText.Trim
            End If
            ' The hidden fields hold what the Items getter reads back on the next postback.
            If hdName IsNot Nothing Then hdName.Value = If(parameter.Name, String.Empty)
            If hdType IsNot Nothing Then hdType.Value = If(parameter.Type, String.Empty)
            If hdValue IsNot Nothing Then hdValue.Value = If(parameter.Value, String.Empty)
            If hdTest IsNot Nothing Then hdTest.Value = If(parameter.TestValue, String.Empty)
        End If
    End Sub

    Private Sub actionParameters_ItemCommand(source As Object, e As RepeaterCommandEventArgs) Handles actionParameters.ItemCommand
        ' Removes the entry at the clicked row's index from the current list, rebinds, then
        ' notifies listeners.
        If "remove".Equals(e.CommandName, StringComparison.InvariantCultureIgnoreCase) Then
            Dim args As IList(Of UserCodeParameter) = Me.Items
            args.RemoveAt(e.Item.ItemIndex)
            Me.Items = args
            OnItemsChanged()
        End If
    End Sub
#End Region

End Class
End Namespace
