Imports SELVILOR.Alvitix.Objects

Partial Public MustInherit Class AlvitixControl

    ''' <summary>
    ''' The field of type T whose Name is the control ID, ignoring case, or Nothing. The generated
    ''' UI gives each control the name of its field as ID.
    ''' </summary>
    Protected Shared Function FindFormField(Of T As FormField)(ByVal id As String, ByVal fields As IEnumerable(Of FormField)) As T
        If fields Is Nothing OrElse String.IsNullOrWhiteSpace(id) Then Return Nothing
        Return fields.OfType(Of T)().FirstOrDefault(Function(f) id.Equals(f.Name, StringComparison.OrdinalIgnoreCase))
    End Function

End Class
