''' <summary>
''' Checks on values read from controls, grids and data rows.
''' </summary>
Public Module ValueHelper

    ''' <summary>
    ''' True when the value holds something: not Nothing and not a database null.
    ''' </summary>
    Public Function IsSomething(value As Object) As Boolean
        Return value IsNot Nothing AndAlso Not Convert.IsDBNull(value)
    End Function

End Module
