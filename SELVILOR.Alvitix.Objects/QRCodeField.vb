' Defines a QR code field that the generated form code builds as a text box: init and declare code
' are delegated to TextBoxField, and the read-back copies the control's Text into returnValue. Its
' value, size and type live in DataFields(0), which the constructors add when it is missing. The
' mobile client instead sees type "qrcode", with MaxLength taken from FieldSize and the
' ShowAsAlert setting.
Imports System.Web
Imports DrataVia.Library
Imports System.ComponentModel
Imports System.Text
Imports DrataVia.DataMapper.DMPAttributes

<Serializable()> Public Class QRCodeField
    Inherits FormField

    Public Sub New()
        ' IsMultiple is not set, so the entry keeps its False default, and read-back always uses
        ' this field's own Name.
        DataFields.Add(New FieldDataConfig() With {.NameKey = "fieldvalue", .FieldType = Constants.FieldTypeValues.Text, .Field = Me})
    End Sub

    Public Sub New(ByVal objFormField As FormField)
        MyBase.New(objFormField)
        If DataFields Is Nothing OrElse DataFields.Count = 0 Then
            DataFields.Add(New FieldDataConfig() With {.NameKey = "fieldvalue", .FieldType = Constants.FieldTypeValues.Text, .Field = Me})
        End If
    End Sub

    Public Overridable Property ShowAsAlert As Boolean
        Get
            Return ReadConfiguration(Of Boolean)("ShowAsAlert", False)
        End Get
        Set(value As Boolean)
            WriteConfiguration("ShowAsAlert", value)
        End Set
    End Property

    Public Overrides Property DefaultValue As String
        Get
            Return DataFields(0).DefaultValue
        End Get
        Set(value As String)
            DataFields(0).DefaultValue = value
        End Set
    End Property

    Public Overrides Property FieldSize As Integer
        Get
            Return DataFields(0).FieldSize
        End Get
        Set(value As Integer)
            DataFields(0).FieldSize = value
        End Set
    End Property

    Public Overrides Property FieldType As Constants.FieldTypeValues
        Get
            Return DataFields(0).FieldType
        End Get
        Set(value As Constants.FieldTypeValues)
            DataFields(0).FieldType = value
        End Set
    End Property

    Public Overrides Function GetMobileConfig() As Object
        Return New With {.Name = Name, .Title = Title, .IsRequired = IsRequired, .IsReadOnly = IsReadOnly, .UpdateSources = UpdateSources, .Type = "qrcode", .ValidationGroup = ValidationGroup, .Value = DefaultValue, .MaxLength = FieldSize, .ShowAsAlert = ShowAsAlert}
    End Function

    Friend Overrides Function GetUIInitCode() As String
        ' Passes FieldSize for the text box size and always Text as the type, regardless of the
        ' FieldType property.
        Return TextBoxField.GetUIInitCode(Name, GroupName, Title, DefaultValue, UpdateSources, IsRequired, IsReadOnly, FieldSize, False, 1, Nothing, Constants.FieldTypeValues.Text, Nothing, ValidationGroup)
    End Function

    Friend Overrides Function GetUIDeclareCode() As String
        Return TextBoxField.GetUIDeclareCode(Name)
    End Function

    Friend Overrides Function GetUIReadFieldCode(ByVal fields As System.Collections.Generic.IEnumerable(Of FormField)) As String
        Dim sb As New StringBuilder

        If DataFields IsNot Nothing AndAlso DataFields.Any Then
            Dim dataFieldConfig As FieldDataConfig = DataFields.FirstOrDefault
            Dim fieldValueField As FormField = Me
            ' Example: Name "qr1" with FieldFormat "{0}" gives returnValue.qr1 = nqr1.Text, then
            ' UpdatedProperties.Add("qr1"), then an empty line.
            sb.AppendFormat("    returnValue.{2} = n{1}.Text{0}    returnValue.UpdatedProperties.Add(""{2}""){0}{0}", ControlChars.CrLf, Name, String.Format(dataFieldConfig.FieldFormat, fieldValueField.Name))
        End If

        Return sb.ToString
    End Function

End Class
