' Shows one report filter input chosen by FilterType: a single text box for "SEARCH", two text
' boxes joined by a separator label for "RANGE", or a drop-down list for "VALUES". The string
' settings are kept in ViewState so they survive postbacks, but Values is a plain property and is
' not kept. Callers set the properties and then call Initialize, which decides which controls are
' visible. PropertyValue and PropertyValue2 then read whichever control Initialize left visible.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class LorvavexReportFilter
    Inherits UserControl

    Public Property FilterType As String
        Get
            Return ViewState("FilterType")
        End Get
        Set(value As String)
            ViewState.Add("FilterType", value)
        End Set
    End Property
    Public Property PropertyName As String
        Get
            Return ViewState("PropertyName")
        End Get
        Set(value As String)
            ViewState.Add("PropertyName", value)
        End Set
    End Property
    Public Property PropertyTitle As String
        Get
            Return ViewState("PropertyTitle")
        End Get
        Set(value As String)
            ViewState.Add("PropertyTitle", value)
        End Set
    End Property
    Public Property PropertyType As String
        Get
            Return ViewState("PropertyType")
        End Get
        Set(value As String)
            ViewState.Add("PropertyType", value)
        End Set
    End Property
    ''' <summary>
    ''' Returns the first text box for SEARCH and RANGE, or the list's selected value for VALUES,
    ''' which is "" while the placeholder is chosen; any other FilterType yields "".
    ''' </summary>
    Public ReadOnly Property PropertyValue As String
        Get
            If txtValue.Visible Then
                Return txtValue.Text
            ElseIf ddlItems.Visible Then
                Return ddlItems.SelectedValue
            Else
                Return String.Empty
            End If
        End Get
    End Property
    Public ReadOnly Property PropertyValue2 As String
        Get
            If txtvalue2.Visible Then
                Return txtvalue2.Text
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' Only read when FilterType is "VALUES" and the list is still empty, and then it must not be
    ''' Nothing, or the For Each fails.
    ''' </summary>
    Public Property Values As String()
    Public Sub Initialize()
        lbltitle.Text = PropertyTitle
        lblTo.Text = " a "
        ' Everything is hidden first, so a later call with a different FilterType leaves only that
        ' type's controls showing.
        txtValue.Visible = False
        lblTo.Visible = False
        txtvalue2.Visible = False
        ddlItems.Visible = False
        Select Case FilterType
            Case "SEARCH"
                txtValue.Visible = True
                SetFieldType(txtValue)
            Case "RANGE"
                txtValue.Visible = True
                lblTo.Visible = True
                txtvalue2.Visible = True
                SetFieldType(txtValue)
                SetFieldType(txtvalue2)
            Case "VALUES"
                ddlItems.Visible = True
                ' Filling only an empty list keeps repeated calls from adding the items twice. The
                ' placeholder has an empty value, so PropertyValue is "" until a real item is
                ' picked.
                If (ddlItems.Items.Count = 0) Then
                    Me.ddlItems.Items.Add(New ListItem("Selecione", String.Empty))
                    For Each obj As String In Values
                        Me.ddlItems.Items.Add(obj)
                    Next
                End If
        End Select
    End Sub

    Private Sub SetFieldType(control As TextBox)
        Dim tpName As String = String.Empty
        If Not String.IsNullOrWhiteSpace(PropertyType) Then tpName = PropertyType.ToLower
        ' The date check matches a substring, so "datetime" gets Date mode. "int" must match
        ' exactly, so "integer" keeps the default text mode.
        If tpName.Contains("date") Then
            control.TextMode = TextBoxMode.Date
        ElseIf tpName = "int" Then
            control.TextMode = TextBoxMode.Number
        End If
    End Sub
End Class
