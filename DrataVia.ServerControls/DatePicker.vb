' A Telerik date picker with a lightweight render mode, 130px width and an earliest date of 1910.
' Designer properties switch the date divider, pin the minimum or maximum to today and choose how
' unparsable text reads back. Text converts between strings and SelectedDate, raising
' DateFormatError when typed text did not parse. When DisableLowerValuesFor names a sibling
' picker, PreRender registers a script that, on date selection, raises that sibling's minimum date
' to this picker's selected date.
Imports System
Imports System.Web.HttpContext
Imports System.Web
Imports DrataVia
Imports System.Web.UI
Imports System.ComponentModel
Imports System.Text
Imports System.Web.UI.WebControls
Imports DrataVia.Library

<DefaultProperty("Text")> _
Public Class DatePicker
    Inherits Telerik.Web.UI.RadDatePicker

    Public Delegate Sub DateFormatErrorEventHandler(ByVal wrongDate As String)

    <CategoryAttribute("DatePicker"), _
    DefaultValueAttribute(False), _
    DescriptionAttribute("If true replaces the date divider from / to -")>
    Public Property DashDivider As Boolean
        Get
            ' Reports true whenever the format already holds a dash, even if the property was
            ' never set.
            Return Me.DateInput.DateFormat.Contains("-")
        End Get
        Set(value As Boolean)
            If value Then
                ' Swaps every divider, so "MM/dd/yyyy" becomes "MM-dd-yyyy"; false swaps them
                ' back.
                Me.DateInput.DateFormat = Me.DateInput.DateFormat.Replace("/", "-")
            Else
                Me.DateInput.DateFormat = Me.DateInput.DateFormat.Replace("-", "/")
            End If
        End Set
    End Property

    <CategoryAttribute("DatePicker"), _
    DefaultValueAttribute(False), _
    DescriptionAttribute("If this value is set all dates brfore the current date are disabled")>
    Public Property MinToday As Boolean
        Get
            ' Compared against today's date at read time, so this stays true only on the day it
            ' was set; setting false leaves MinDate unchanged.
            Return (Me.MinDate = Now.Date)
        End Get
        Set(value As Boolean)
            If value Then
                Me.MinDate = Now.Date
            End If
        End Set
    End Property

    <CategoryAttribute("DatePicker"), _
    DefaultValueAttribute(False), _
    DescriptionAttribute("If this value is set all dates after the current date are disabled")>
    Public Property MaxToday As Boolean
        Get
            Return (Me.MaxDate = Now.Date)
        End Get
        Set(value As Boolean)
            If value Then
                Me.MaxDate = Now.Date
            End If
        End Set
    End Property

    <CategoryAttribute("DatePicker"), _
    DefaultValueAttribute(False), _
    DescriptionAttribute("If the date is not valid then returns blank for the control value")>
    Public Property OnErrorReturnBlank As Boolean
        Get
            ' Kept in ViewState so it survives postbacks; an unset value reads as False.
            If Me.ViewState("OnErrorReturnBlank") Is Nothing Then
                Return False
            Else
                Return CType(Me.ViewState("OnErrorReturnBlank"), Boolean)
            End If
        End Get
        Set(value As Boolean)
            Me.ViewState.Add("OnErrorReturnBlank", value)
        End Set
    End Property

    <CategoryAttribute("DatePicker"), _
    DefaultValueAttribute(""), _
    DescriptionAttribute("Name of another date control that will have its dates limited to values grater than this value")>
    Public Property DisableLowerValuesFor As String
        Get
            Return CType(Me.ViewState("DisableLowerValuesFor"), String)
        End Get
        Set(value As String)
            Me.ViewState.Add("DisableLowerValuesFor", value)
        End Set
    End Property


    Public Sub New()
        ' Unless the inherited minimum is already today, the floor becomes 1 January 1910.
        If (Me.MinDate <> Now.Date) Then
            Me.MinDate = CType("01/01/1910", Date)
        End If
        Me.RenderMode = Telerik.Web.UI.RenderMode.Lightweight
        Me.Width = Unit.Pixel(130)
    End Sub

    Public Event DateFormatError As DateFormatErrorEventHandler

    Private ReadOnly Property ReferenceScript As String
        Get
            Try
                ' Returns Nothing when no target is named or none is found under the same parent.
                ' It also returns Nothing on any exception, such as the found control not being a
                ' DatePicker.
                If String.IsNullOrWhiteSpace(DisableLowerValuesFor) Then
                    Return Nothing
                End If
                Dim RefPicker As DatePicker = CType(Me.Parent.FindControl(DisableLowerValuesFor), DatePicker)

                If RefPicker Is Nothing Then Return Nothing
                ' Reading this property also wires the client OnDateSelected handler. The function
                ' name carries Me.ID so that several pickers on one page get distinct functions.
                Me.ClientEvents.OnDateSelected = "updateMinDate" & Me.ID
                Dim sb As New StringBuilder
                sb.AppendLine()
                sb.AppendFormat("   function updateMinDate{0}()", Me.ID)
                sb.AppendLine(" {")
                ' Tokens are separated by ChrW(160), a non-breaking space, which JavaScript
                ' accepts as whitespace.
                sb.AppendFormat("        var" & _
                    ChrW(160) & "parentDatePicker" & ChrW(160) & "=" & ChrW(160) & "$telerik.findControl(document," & _
                    ChrW(160) & """{0}"");", Me.ClientID)
                sb.AppendLine()
                sb.AppendFormat("        var" & _
                    ChrW(160) & "childDatePicker" & ChrW(160) & "=" & ChrW(160) & "$telerik.findControl(document," & _
                    ChrW(160) & """{0}"");", RefPicker.ClientID)
                sb.AppendLine()
                sb.AppendLine("        childDatePicker.set_minDate(parentDatePicker.get_selectedDate());")
                sb.AppendLine()
                sb.AppendLine("}")
                Return sb.ToString
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public Property Text As String
        Get
            ' Empty text with no date gives "". Unparsed text gives "" when OnErrorReturnBlank is
            ' set; otherwise it raises DateFormatError and returns Nothing. A valid date gives its
            ' culture's short date string.
            If String.IsNullOrWhiteSpace(Me.DateInput.Text) _
                AndAlso Not Me.SelectedDate.HasValue Then
                Return String.Empty
            End If

            If OnErrorReturnBlank AndAlso Not Me.SelectedDate.HasValue _
               AndAlso Not String.IsNullOrWhiteSpace(Me.DateInput.Text) Then
                Return String.Empty
            End If

            If Not Me.SelectedDate.HasValue Then
                RaiseEvent DateFormatError(Me.DateInput.Text)
                Return Nothing
            End If
            Return Me.SelectedDate.Value.ToShortDateString
        End Get
        Set(value As String)
            ' Blank or unparsable input clears the selection instead of throwing.
            If Not String.IsNullOrWhiteSpace(value) AndAlso IsDate(value) Then
                Me.SelectedDate = CType(value, Date)
            Else
                Me.SelectedDate = Nothing
            End If
        End Set
    End Property

    Private Sub DatePicker_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
        If Not String.IsNullOrWhiteSpace(ReferenceScript) Then
            ' The key includes ClientID, so each picker registers its own block once.
            MyBase.Page.ClientScript.RegisterClientScriptBlock(GetType(String), _
                                   "DEPENDENT" & Me.ClientID, _
                                   Me.ReferenceScript, True)
        End If
    End Sub

End Class
