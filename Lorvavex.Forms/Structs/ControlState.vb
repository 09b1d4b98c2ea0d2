' Keeps one list of control visibility states per web request by storing it in
' HttpContext.Current.Items under a single key, so each ControlStateList built later in the same
' request picks up the same entries. The constructor reads that stored list or starts an empty
' one, SaveState merges an entry by case-insensitive control name and writes the list back, and
' the GetState overloads and Contains read it. Methods with a Try block log failures through the
' monitoring event raiser and return Nothing or False instead of throwing. ControlState holds one
' control's name, visibility and priority flag.
Imports DrataVia.Monitoring.Events

Namespace Structs
<Serializable()>
Public Class ControlStateList
    ''' <summary>
    ''' Stays Nothing only if the constructor failed, which is why Count checks it.
    ''' </summary>
    Private Property lst As List(Of ControlState)
    Public ReadOnly Property Count() As Integer
        Get
            If lst IsNot Nothing Then Return lst.Count
            Return 0
        End Get
    End Property

    Public Function GetState(ByVal control As String) As ControlState
        Try
            ' Names match case-insensitively and the first match wins; a blank name or missing
            ' list gives Nothing.
            If Not String.IsNullOrWhiteSpace(control) AndAlso Not lst Is Nothing Then
                Return (From l In lst Where l.Control.Equals(control, StringComparison.InvariantCultureIgnoreCase) Select l).FirstOrDefault
            Else
                Return Nothing
            End If
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Errors, "ControlStateList.GetState()", ex.ToString, DrataVia.Monitoring.EventCodes.Page_Controls, Nothing)
            Return Nothing
        End Try
    End Function

    Public Function GetState(ByVal index As Integer) As ControlState
        Try
            ' A negative or past-the-end index gives Nothing; a missing list throws here and is
            ' logged, also giving Nothing.
            If index > -1 AndAlso (lst.Count - 1) >= index Then
                Return lst(index)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Errors, "ControlStateList.GetState()", ex.ToString, DrataVia.Monitoring.EventCodes.Page_Controls, Nothing)
            Return Nothing
        End Try
    End Function

    Public Function SaveState(ByVal control As String, ByVal visible As Boolean, ByVal isPriority As Boolean) As Boolean
        Try
            If Not String.IsNullOrWhiteSpace(control) Then
                Dim n As New ControlState(control, visible, isPriority)
                Dim e As ControlState = GetState(control)
                ' Merge rules: a priority entry replaces the existing one if it is visible, or if
                ' it is hidden and the existing one is not priority; a non-priority entry replaces
                ' only when it is visible and the existing one is not priority. Example: existing
                ' (priority, visible) followed by SaveState(name, False, False) keeps the existing
                ' entry.
                If e IsNot Nothing Then
                    If isPriority Then
                        If visible Then
                            e = n
                        Else
                            If Not e.IsPriority Then
                                e = n
                            End If
                        End If
                    Else
                        If visible AndAlso Not e.IsPriority Then
                            e = n
                        End If
                    End If

                    ' The chosen entry is written back at the first matching position, because e
                    ' is a local reference that was replaced rather than changed in place.
                    For i = 0 To (lst.Count - 1)
                        If lst(i).Control.Equals(control, StringComparison.InvariantCultureIgnoreCase) Then
                            lst(i) = e
                            Exit For
                        End If
                    Next
                Else
                    ' Unknown names are appended.
                    lst.Add(New ControlState(control, visible, isPriority))
                End If

                ' Outside a web request nothing is stored, so the list lives only in this
                ' instance.
                If Not System.Web.HttpContext.Current Is Nothing Then
                If System.Web.HttpContext.Current.Items("NINKICONTROLSTATE") Is Nothing AndAlso (Not lst Is Nothing AndAlso lst.Any) Then
                    System.Web.HttpContext.Current.Items.Add("NINKICONTROLSTATE", lst)
                ElseIf Not lst Is Nothing AndAlso lst.Any Then
                    System.Web.HttpContext.Current.Items("NINKICONTROLSTATE") = lst
                Else
                    If Not System.Web.HttpContext.Current.Items("NINKICONTROLSTATE") Is Nothing Then
                        System.Web.HttpContext.Current.Items.Remove("NINKICONTROLSTATE")
                    End If
                End If
                End If
            End If
            ' Also True when the name is blank and nothing was saved.
            Return True
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Errors, "ControlStateList.SaveState()", ex.ToString, DrataVia.Monitoring.EventCodes.Page_Controls, Nothing)
            Return False
        End Try
    End Function

    Public Sub New()
        Try
            ' Reuses the request's stored list when there is one, so states saved earlier in the
            ' request carry over.
            If lst Is Nothing OrElse Not lst.Any Then
                If Not System.Web.HttpContext.Current Is Nothing AndAlso Not System.Web.HttpContext.Current.Items("NINKICONTROLSTATE") Is Nothing Then
                    lst = System.Web.HttpContext.Current.Items("NINKICONTROLSTATE")
                Else
                    lst = New List(Of ControlState)
                End If
            End If
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Errors, "ControlStateList.New()", ex.ToString, DrataVia.Monitoring.EventCodes.Page_Controls, Nothing)
        End Try
    End Sub

    Public Function Contains(ByVal control As String) As Boolean
        Try
            If Not String.IsNullOrWhiteSpace(control) Then
                ' Uses the same case-insensitive name match as GetState.
                For index = 0 To (lst.Count - 1)
                    If lst(index).Control.Equals(control, StringComparison.InvariantCultureIgnoreCase) Then
                        Return True
                    End If
                Next
            End If
            Return False
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Errors, "ControlStateList.Contains()", ex.ToString, DrataVia.Monitoring.EventCodes.Page_Controls, Nothing)
            Return False
        End Try
    End Function

End Class
<Serializable()>
Public Class ControlState
    Public Property Control As String
    Public Property Visible As Boolean
    Public Property IsPriority As Boolean

    Public Sub New()
    End Sub
    Public Sub New(ByVal control As String, ByVal visible As Boolean, ByVal isPriority As Boolean)
        Me.Control = control
        Me.Visible = visible
        Me.IsPriority = isPriority
    End Sub

    ''' <summary>
    ''' A ControlState argument must match name, visibility and priority; any other argument is
    ''' treated as a string and compared by name only. Blank names on either side never match.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing Then Return False
        If obj.GetType Is GetType(ControlState) Then
            Dim cs As ControlState = obj
            If Not String.IsNullOrWhiteSpace(cs.Control) AndAlso Not String.IsNullOrWhiteSpace(Me.Control) AndAlso Me.Control.Equals(cs.Control, StringComparison.InvariantCultureIgnoreCase) AndAlso Me.IsPriority = cs.IsPriority AndAlso Me.Visible = cs.Visible Then
                Return True
            End If
        Else
            Dim s As String = obj
            If Not String.IsNullOrWhiteSpace(s) AndAlso Not String.IsNullOrWhiteSpace(Me.Control) AndAlso Me.Control.Equals(s, StringComparison.InvariantCultureIgnoreCase) Then
                Return True
            End If
        End If
        Return False
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Hashes only the name with the same case-insensitive comparer, so objects that Equals
        ' treats as equal get the same hash.
        Return If(Control Is Nothing, 0, System.StringComparer.InvariantCultureIgnoreCase.GetHashCode(Control))
    End Function

End Class
End Namespace
