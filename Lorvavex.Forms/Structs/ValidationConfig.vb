Namespace Structs
    ''' <summary>
    ''' Kind of validator the compiler writes for a field. Two names stand for each value.
    ''' </summary>
    Public Enum ValidationTypes
        Required = 0
        RequiredField = 0
        Range = 1
        RangeValidator = 1
        RegularExpression = 2
        RegularExpressionValidator = 2
        Custom = 3
        CustomValidator = 3
    End Enum

    ''' <summary>
    ''' One validator of a field, as a toolbox definition (ControlProviderBase.GetValidators) asks for it.
    ''' </summary>
    <Serializable()>
    Public Class ValidationConfig
        Public Property ValidationType As ValidationTypes
        ''' <summary>
        ''' Control to validate; the field's own control when blank.
        ''' </summary>
        Public Property ValidationControlId As String
        Public Property ErrorMessage As String
        ''' <summary>
        ''' Range validators: the compare type (Integer, Date, Currency...) and the bounds.
        ''' </summary>
        Public Property DataType As String
        Public Property RangeMinimum As String
        Public Property RangeMaximum As String
        Public Property ValidationExpression As String
        ''' <summary>
        ''' Custom validators: also run on an empty value.
        ''' </summary>
        Public Property ValidateEmpty As Boolean
    End Class
End Namespace
