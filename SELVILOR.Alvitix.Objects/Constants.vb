' Shared lookup values for the form objects: control kinds with their class-name strings, the
' database name, result message kinds, and the field value types with their alias names. No member
' keeps state. Each member is an enum, a plain structure or a function that returns a fixed value
' for its input.
Option Explicit On
Option Infer Off


Public Class Constants

    ''' <summary>
    ''' Numbering starts at 1, so an unset ControlTypes value (0) matches no case in
    ''' GetControlClass.
    ''' </summary>
    Public Enum ControlTypes
        LabelField = 1
        TextBoxField = 2
        DropDownField = 3
        ScaleField = 4
        LocationField = 5
    End Enum

    ''' <summary>
    ''' Returns one class-name string per control kind; any value outside the five members, 0
    ''' included, gives an empty string.
    ''' </summary>
    Shared Function GetControlClass(ByVal t As ControlTypes) As String
        Select Case t
            Case ControlTypes.LabelField : Return "Alvitix.Objects.LabelField"
            Case ControlTypes.TextBoxField : Return "Alvitix.Objects.TextBoxField"
            Case ControlTypes.DropDownField : Return "Alvitix.Objects.DropDownField"
            Case ControlTypes.ScaleField : Return "Alvitix.Objects.ScaleField"
            Case ControlTypes.LocationField : Return "Alvitix.Objects.LocationField"
            Case Else : Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' The same name appears as the first argument of the DMPTableClass attribute on FormField.
    ''' </summary>
    Public Shared Function AlvitixDBName() As String
        Return "AlvitixMobile"
    End Function

    Public Enum MessageType
        Success
        Warning
        [Error]
        Info
    End Enum

    ''' <summary>
    ''' Pairs a MessageType with its text; a new instance starts as Success (the first member, 0)
    ''' with a Nothing message.
    ''' </summary>
    Public Structure ConfigurationResultMessage
        Public Type As MessageType
        Public Message As String
    End Structure

    Public Enum FieldTypeValues
        NotSet = 0
        Text = 1
        [Integer] = 2
        [Decimal] = 3
        [Boolean] = 4
        [Date] = 5
        ' Image references and other values have no column type of their own.
        FieldImage = 6
        OtherType = 7
        ' Other names the callers use for the same types.
        UserDefined = NotSet
        CharacterField = Text
        TextType = Text
        IntegerField = [Integer]
        Number = [Integer]
        NumberType = [Integer]
        DecimalField = [Decimal]
        Currency = [Decimal]
        Money = [Decimal]
        MoneyType = [Decimal]
        BooleanField = [Boolean]
        Check = [Boolean]
        DateTimeField = [Date]
        DateTime = [Date]
        Date_YMD = [Date]
        DateType = [Date]
    End Enum

End Class
