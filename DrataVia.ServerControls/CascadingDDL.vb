Option Strict On
Imports Telerik.Web.UI
Imports DrataVia.Globalization
Imports System
Imports System.Collections.Generic
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

<ValidationProperty("Id")>
Public Class CascadingDDL
    Inherits RadComboBox

    ''' <summary>
    ''' Required: Provides the Method to return the data needed to populate the DropDownList
    ''' </summary>
    Public Delegate Sub ItemRequestEventHandler(ByVal parentValue As String, ByRef ItemsCollection As Dictionary(Of String, String))

    ''' <summary>
    ''' Required: There are no default Method providers, you must provide the Delegate for each instance of the Control
    ''' </summary>
    Public Event ItemRequest As ItemRequestEventHandler

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Required: Supply this value with the Current RadComboBox control ClientID so that Parent Value is available on the client
    ''' </summary>
    Public Overloads Property ParentDDLClientID As String

    Public Overloads Property PagerSize As Integer

    Private Sub CascadingDDL_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
        ' This must match the function name that LoadScripts registers. Renaming either side
        ' stops items loading when the list opens.
        OnClientDropDownOpened = "CascadingDDLHandler"

    End Sub


    ''' <summary>
    ''' Handles the Control setup for running on the client and server
    ''' </summary>
    Private Sub CascadingDDL_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' The handler is attached on every Load because event wiring does not carry over
        ' between postbacks.
        AddHandler ItemsRequested, AddressOf ItemsRequestedHandler

        ' A ParentControlId attribute already set in markup wins. ParentDDLClientID fills it
        ' only when none is present.
        If String.IsNullOrWhiteSpace(Attributes.Item("ParentControlId")) Then
            'the hidden valuefield of the parent rad combo box control will be here
            Attributes.Add("ParentControlId", Me.ParentDDLClientID)
        End If

        ' Load-on-demand must be on, or the client's requestItems call never raises
        ' ItemsRequested on the server.
        EnableLoadOnDemand = True

        If String.IsNullOrWhiteSpace(EmptyMessage) Then
            EmptyMessage = Glossary.GetText("msgselect", Nothing)
        End If

        LoadingMessage = Glossary.GetText("loading", Nothing)
        Me.LoadScripts()
    End Sub

    Private Sub LoadScripts()
        Dim sb As New StringBuilder
        sb.AppendLine()
        sb.AppendLine("function CascadingDDLHandler(sender, eventArgs) {")
        sb.AppendLine("    var parentId = sender.get_attributes().getAttribute(""ParentControlId"");")
        sb.AppendLine("    var parentControl = document.getElementById(parentId);")
        sb.AppendLine("    if (parentControl) {")
        ' The parent element's value goes up as the request text and arrives as e.Text. If the
        ' parent element is not found, nothing is requested.
        sb.AppendLine("        sender.requestItems(parentControl.value, false);")
        sb.AppendLine("    } else {")
        sb.AppendLine("        return;")
        sb.AppendLine("    }")
        sb.AppendLine("}")
        ' The fixed key means the script is emitted once per page, however many instances
        ' there are.
        Page.ClientScript.RegisterClientScriptBlock(GetType(String), "LorvavexCascadingDDL", sb.ToString, True)
    End Sub

    ''' <summary>
    ''' handles initial load of the drop down list values
    ''' </summary>
    Public Sub ItemsRequestedHandler(ByVal sender As Object, ByVal e As RadComboBoxItemsRequestedEventArgs)
        ' An empty parent value leaves the current items untouched and raises no ItemRequest.
        If Not String.IsNullOrWhiteSpace(e.Text) Then
            Dim ddl As RadComboBox = CType(sender, RadComboBox)
            Dim ItemsDictionary As New Dictionary(Of String, String)

            ' Handlers fill the dictionary as value to text, so keys become item values. With
            ' no handler attached, the list ends up cleared and empty.
            RaiseEvent ItemRequest(e.Text, ItemsDictionary)

            ddl.Items.Clear()
            For Each key In ItemsDictionary.Keys
                ddl.Items.Add(New RadComboBoxItem() With {.Text = ItemsDictionary.Item(key), .Value = key})
            Next
        End If
    End Sub

End Class
