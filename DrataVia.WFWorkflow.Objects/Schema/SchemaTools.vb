Namespace Schema
    ''' <summary>
    ''' Utility class for working with schema properties
    ''' </summary>
    Public Module SchemaTools
        ''' <summary>
        ''' Gets the default value nullable
        ''' </summary>
        ''' <param name="sProperty">The s property.</param>
        ''' <returns>Default value ready for casting or null</returns>
        Public Function GetDefaultValue(sProperty As SchemaPropertyType) As [Object]
            Select Case sProperty
                Case SchemaPropertyType.Boolean
                    Return False
                Case SchemaPropertyType.Date, SchemaPropertyType.DateTime
                    Return DateTime.MinValue
                ' A boxed Integer 0 is returned for Decimal as well, so callers must convert
                ' rather than unbox it as Decimal.
                Case SchemaPropertyType.Integer, SchemaPropertyType.Decimal
                    Return 0
                ' Reference-like types get Nothing as their default.
                Case SchemaPropertyType.String, SchemaPropertyType.FileName, SchemaPropertyType.Object, SchemaPropertyType.[Enumerable]
                    Return Nothing
                Case SchemaPropertyType.Time
                    Return New TimeSpan()
                Case Else
                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' Validate the default value according to schema property type
        ''' </summary>
        ''' <param name="sProperty">The schema property type</param>
        ''' <param name="defaultValue">The default value</param>
        ''' <returns>True if is valid. otherwise, false</returns>
        Public Function ValidateDefault(sProperty As SchemaPropertyType, defaultValue As [Object]) As Boolean
            ' Parsing runs on the value's ToString text, so any object whose text parses is
            ' accepted.
            Select Case sProperty
                ' Boolean.TryParse accepts only "True" or "False" in any case; "1" or "yes" fail.
                Case SchemaPropertyType.Boolean
                    Dim r As Boolean
                    Return Boolean.TryParse(defaultValue.ToString(), r)
                Case SchemaPropertyType.Date, SchemaPropertyType.DateTime
                    Dim r As DateTime
                    Return DateTime.TryParse(defaultValue.ToString(), r)
                Case SchemaPropertyType.Time
                    Dim r As TimeSpan
                    Return TimeSpan.TryParse(defaultValue.ToString(), r)
                ' Both numeric types parse as Double; Integer also requires a whole number.
                Case SchemaPropertyType.Integer, SchemaPropertyType.Decimal
                    Dim r As Double
                    If Not Double.TryParse(defaultValue.ToString(), r) Then Return False
                    Return sProperty <> SchemaPropertyType.Integer OrElse r = Math.Truncate(r)
                ' These types accept any default value without checking.
                Case SchemaPropertyType.String, SchemaPropertyType.FileName, SchemaPropertyType.Object, SchemaPropertyType.[Enumerable]
                    Return True
                ' A type not listed above is always rejected.
                Case Else
                    Return False
            End Select
        End Function
    End Module
End Namespace
