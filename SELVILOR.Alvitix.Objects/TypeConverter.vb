' Turns a field or data source loaded as its base type into the concrete class named by its
' ControlClass. Each pair of overloads matches the same names. One overload rebuilds the object
' through the subclass's copy constructor; the other deserializes a Json.NET JObject into that
' subclass and uses fieldInfo only to choose the type. Before matching, the "SELVILOR.Alvitix."
' prefix is rewritten to "WF.Alvitix.", so names stored under either prefix reach the same case. A
' new field or data source class needs a case in both overloads of its kind, or it falls through
' to the base type.
Imports Newtonsoft.Json.Linq

Public Module TypeConverter

''' <summary>
''' Rebuilds the field through the concrete class's copy constructor. ControlClass is the full class
''' name, under SELVILOR.Alvitix (the class's own) or WF.Alvitix (the names in the cases).
''' </summary>
Public Function GetTypedObj(ByVal fieldInfo As FormField) As FormField

    If fieldInfo Is Nothing Then

        Return Nothing

    Else

        ' A null ControlClass becomes an empty string and so takes Case Else. Example:
        ' "SELVILOR.Alvitix.Objects.TextBoxField" becomes "WF.Alvitix.Objects.TextBoxField" and
        ' yields a TextBoxField.
        Select Case If(fieldInfo.ControlClass, String.Empty).Replace("SELVILOR.Alvitix.", "WF.Alvitix.")

            case "WF.Alvitix.Objects.ActionField"
                Return New ActionField(fieldInfo)

            case "WF.Alvitix.Objects.AttachmentField"
                Return New AttachmentField(fieldInfo)

            case "WF.Alvitix.Objects.CheckBoxField"
                Return New CheckBoxField(fieldInfo)

            case "WF.Alvitix.Objects.DateTimeField"
                Return New DateTimeField(fieldInfo)

            case "WF.Alvitix.Objects.GroupDelimeter"
                Return New GroupDelimeter(fieldInfo)

            case "WF.Alvitix.Objects.LabelField"
                Return New LabelField(fieldInfo)

            case "WF.Alvitix.Objects.LocationField"
                Return New LocationField(fieldInfo)

            case "WF.Alvitix.Objects.MapField"
                Return New MapField(fieldInfo)

            case "WF.Alvitix.Objects.ScaleField"
                Return New ScaleField(fieldInfo)

            case "WF.Alvitix.Objects.SelectionField"
                Return New SelectionField(fieldInfo)

            case "WF.Alvitix.Objects.SystemField"
                Return New SystemField(fieldInfo)

            case "WF.Alvitix.Objects.TextBoxField"
                Return New TextBoxField(fieldInfo)

            case "WF.Alvitix.Objects.QRCodeField"
                Return New QRCodeField(fieldInfo)

            ' An unknown class returns the very instance that was passed in, not a copy, so
            ' changes made to the result also change fieldInfo.
            Case Else
                Return fieldInfo
        End Select
    End If
End Function

''' <summary>
''' Uses the same matching for data sources; here too an unknown class returns the input instance
''' itself.
''' </summary>
Public Function GetTypedObj(ByVal fieldInfo As DataSource) As DataSource

    If fieldInfo Is Nothing Then

        Return Nothing

    Else

        Select Case If(fieldInfo.ControlClass, String.Empty).Replace("SELVILOR.Alvitix.", "WF.Alvitix.")

            case "WF.Alvitix.Objects.AlvitixDS"
                 Return New AlvitixDS(fieldInfo)

            case "WF.Alvitix.Objects.ProcedureDS"
                 Return New ProcedureDS(fieldInfo)

            case "WF.Alvitix.Objects.RestDS"
                 Return New RestDS(fieldInfo)

            case "WF.Alvitix.Objects.WebServiceDS"
                 Return New WebServiceDS(fieldInfo)

            case "WF.Alvitix.Objects.XMLFileDS"
                 Return New XMLFileDS(fieldInfo)
            Case Else
                Return fieldInfo
        End Select

    End If

End Function

''' <summary>
''' The returned object is built entirely from serializedValue; no other values of fieldInfo are
''' carried over.
''' </summary>
Public Function GetTypedObj(ByVal fieldInfo As FormField, ByVal serializedValue As JObject) As FormField

    If fieldInfo Is Nothing Then

        Return Nothing

    Else

        Select Case If(fieldInfo.ControlClass, String.Empty).Replace("SELVILOR.Alvitix.", "WF.Alvitix.")

            case "WF.Alvitix.Objects.ActionField"
                Return serializedValue.ToObject(Of ActionField)()

            case "WF.Alvitix.Objects.AttachmentField"
                Return serializedValue.ToObject(Of AttachmentField)()

            case "WF.Alvitix.Objects.CheckBoxField"
                Return serializedValue.ToObject(Of CheckBoxField)()

            case "WF.Alvitix.Objects.DateTimeField"
                Return serializedValue.ToObject(Of DateTimeField)()

            case "WF.Alvitix.Objects.GroupDelimeter"
                Return serializedValue.ToObject(Of GroupDelimeter)()

            case "WF.Alvitix.Objects.LabelField"
                Return serializedValue.ToObject(Of LabelField)()

            case "WF.Alvitix.Objects.LocationField"
                Return serializedValue.ToObject(Of LocationField)()

            case "WF.Alvitix.Objects.MapField"
                Return serializedValue.ToObject(Of MapField)()

            case "WF.Alvitix.Objects.ScaleField"
                Return serializedValue.ToObject(Of ScaleField)()

            case "WF.Alvitix.Objects.SelectionField"
                Return serializedValue.ToObject(Of SelectionField)()

            case "WF.Alvitix.Objects.SystemField"
                Return serializedValue.ToObject(Of SystemField)()

            case "WF.Alvitix.Objects.TextBoxField"
                Return serializedValue.ToObject(Of TextBoxField)()

            case "WF.Alvitix.Objects.QRCodeField"
                Return serializedValue.ToObject(Of QRCodeField)()

            ' Unknown or empty class names still deserialize, as a plain FormField, so this
            ' overload always returns a new object rather than fieldInfo.
            Case Else
                Return serializedValue.ToObject(Of FormField)()
        End Select

    End If

End Function

''' <summary>
''' Mirrors the JObject overload for fields, with DataSource as the fallback type.
''' </summary>
Public Function GetTypedObj(ByVal fieldInfo As DataSource, ByVal serializedValue As JObject) As DataSource

    If fieldInfo Is Nothing Then

        Return Nothing

    Else

        Select Case If(fieldInfo.ControlClass, String.Empty).Replace("SELVILOR.Alvitix.", "WF.Alvitix.")

            case "WF.Alvitix.Objects.AlvitixDS"
                Return serializedValue.ToObject(Of AlvitixDS)()

            case "WF.Alvitix.Objects.ProcedureDS"
                Return serializedValue.ToObject(Of ProcedureDS)()

            case "WF.Alvitix.Objects.RestDS"
                Return serializedValue.ToObject(Of RestDS)()

            case "WF.Alvitix.Objects.WebServiceDS"
                Return serializedValue.ToObject(Of WebServiceDS)()

            case "WF.Alvitix.Objects.XMLFileDS"
                Return serializedValue.ToObject(Of XMLFileDS)()
            Case Else
                Return serializedValue.ToObject(Of DataSource)()
        End Select

    End If

End Function

End Module
