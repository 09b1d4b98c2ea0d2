' Converts a filter value held as text into a value typed by the database type of the matching
' form field, so the dynamic query in LorvavexFormData compares it against typed fields.
Imports Lorvavex.Forms.Engine

Public Module FormTools
    Friend Function GetTypedValue(FormFields As IEnumerable(Of Lorvavex.Forms.Structs.ControlConfig), fieldName As String, value As String) As Object
        Try
            ' Names match case-insensitively and the first match wins; no match returns the text
            ' unchanged.
            Dim fData = FormFields.Where(Function(f) f.Apelido IsNot Nothing AndAlso f.Apelido.Equals(fieldName, StringComparison.OrdinalIgnoreCase)).Select(Function(f) f).FirstOrDefault
            If fData Is Nothing Then
                Return value
            Else
                Select Case fData.DBType.ToLower
                    Case "nvarchar"
                        Return value
                    Case "datetime", "datetimefull"
                        ' Blank and unparseable dates both become the fixed default date below
                        ' rather than Nothing.
                        If String.IsNullOrWhiteSpace(value) Then
                            Return New Date(1900, 1, 1)
                        Else
                            Dim ConvDt As Date
                            If Date.TryParse(value, ConvDt) Then
                                Return ConvDt
                            End If
                        End If
                        Return New Date(1900, 1, 1)
                    Case "int"
                        If IsNumeric(value) Then
                            ' CInt rounds, so "12.7" gives 13; a number beyond Integer range
                            ' throws and the Catch returns the original text.
                            Return CInt(value)
                        End If
                        Return 0
                    Case "decimal"
                        If IsNumeric(value) Then
                            ' Decimal fields yield a Double, while the fallback below is an
                            ' Integer 0.
                            Return CDbl(value)
                        End If
                        Return 0
                    Case Else
                        Return value
                End Select
            End If
        Catch ex As Exception
            ' Any failure, such as a Nothing DBType, returns the text unchanged.
            Return value
        End Try
    End Function
End Module
