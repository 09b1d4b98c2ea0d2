''' <summary>
''' Base for data objects that keeps a list of the names of properties whose values actually
''' changed. Each SetProperty overload takes the new value as text and converts it to the target
''' type. Only when the converted value differs from the current backing field does it write through
''' the ByRef field and append the name. Callers then read UpdatedProperties to learn what changed.
''' </summary>
Public Class DBBaseObject


#Region "Properties"
    ''' <summary>
    ''' Names are appended once per real change and are never removed or deduplicated, so a property
    ''' changed twice appears twice.
    ''' </summary>
    Private _UpdatedProperties As List(Of String)
    Public Property UpdatedProperties() As List(Of String)
        Get
            Return _UpdatedProperties
        End Get
        Set(ByVal value As List(Of String))
            _UpdatedProperties = value
        End Set
    End Property

#End Region

#Region "Constructor"
    Public Sub New()

        ' SetProperty appends without a null check, so this list must not be Nothing whenever a
        ' change is recorded.
        Me.UpdatedProperties = New List(Of String)()

    End Sub

#End Region

#Region "Generic methods"

    Public Sub SetProperty(name As String, value As String, ByRef prop As Integer)
        ' Starts from the current value, so Nothing, or text that Integer.TryParse rejects, leaves
        ' the field unchanged and unrecorded; for example prop 5 with value "7" becomes 7 and the
        ' name is added, while with "abc" nothing happens.
        Dim old = prop
        Dim i As Integer
        If value IsNot Nothing AndAlso Integer.TryParse(value, i) Then
            old = i
        End If
        If Not EqualityComparer(Of Integer).Default.Equals(prop, old) Then
            prop = old
            UpdatedProperties.Add(name)
        End If
    End Sub

    Public Sub SetProperty(name As String, value As String, ByRef prop As String)
        ' Plain ordinal, case-sensitive comparison, so "a" to "A" is recorded, and a Nothing value
        ' also replaces the field.
        If Not EqualityComparer(Of String).Default.Equals(prop, value) Then
            prop = value
            UpdatedProperties.Add(name)
        End If
    End Sub

    Public Sub SetProperty(name As String, value As String, ByRef prop As Nullable(Of Date))
        Dim old = prop
        Dim i As Date
        ' In the nullable overloads Nothing clears the field, while non-Nothing text that fails to
        ' parse keeps the current value; parsing follows the current culture, and Boolean accepts
        ' True or False in any letter case.
        If value Is Nothing Then
            old = Nothing
        ElseIf Date.TryParse(value, i) Then
            old = i
        End If
        If Not EqualityComparer(Of Nullable(Of Date)).Default.Equals(prop, old) Then
            prop = old
            UpdatedProperties.Add(name)
        End If
    End Sub

    Public Sub SetProperty(name As String, value As String, ByRef prop As Nullable(Of Integer))
        Dim old = prop
        Dim i As Integer
        If value Is Nothing Then
            old = Nothing
        ElseIf Integer.TryParse(value, i) Then
            old = i
        End If
        If Not EqualityComparer(Of Nullable(Of Integer)).Default.Equals(prop, old) Then
            prop = old
            UpdatedProperties.Add(name)
        End If
    End Sub

    Public Sub SetProperty(name As String, value As String, ByRef prop As Nullable(Of Decimal))
        Dim old = prop
        Dim i As Decimal
        If value Is Nothing Then
            old = Nothing
        ElseIf Decimal.TryParse(value, i) Then
            old = i
        End If
        If Not EqualityComparer(Of Nullable(Of Decimal)).Default.Equals(prop, old) Then
            prop = old
            UpdatedProperties.Add(name)
        End If
    End Sub

    Public Sub SetProperty(name As String, value As String, ByRef prop As Nullable(Of Boolean))
        Dim old = prop
        Dim i As Boolean
        If value Is Nothing Then
            old = Nothing
        ElseIf Boolean.TryParse(value, i) Then
            old = i
        End If
        If Not EqualityComparer(Of Nullable(Of Boolean)).Default.Equals(prop, old) Then
            prop = old
            UpdatedProperties.Add(name)
        End If
    End Sub

#End Region

End Class
