' Defines a form button whose value, size and type live in the first DataFields entry, which each
' constructor adds when none exists. Its settings become generated VB source: GetUIInitCode writes
' the AddField line, GetUIDeclareCode declares the matching n-prefixed variable, and
' GetUIReadFieldCode writes the block that copies the value into returnValue when this action is
' the one triggered. GetMobileConfig hands the same settings to the mobile client as type
' "action".
Imports System.Web
Imports DrataVia.Library
Imports System.ComponentModel
Imports System.Text
Imports DrataVia.DataMapper.DMPAttributes

<Serializable()> Public Class ActionField
    Inherits FormField

    Public Sub New()
        DataFields.Add(New FieldDataConfig() With {.NameKey = "fieldvalue", .IsMultiple = True, .FieldType = Constants.FieldTypeValues.Text, .Field = Me})
    End Sub

    ''' <summary>
    ''' The default entry is added only when the copied field brought no data entries, so stored
    ''' entries are kept as they are.
    ''' </summary>
    Public Sub New(ByVal objFormField As FormField)
        MyBase.New(objFormField)
        If DataFields Is Nothing OrElse DataFields.Count = 0 Then
            DataFields.Add(New FieldDataConfig() With {.NameKey = "fieldvalue", .IsMultiple = True, .FieldType = Constants.FieldTypeValues.Text, .Field = Me})
        End If
    End Sub

    Overrides Property GroupName As String
        Get
            ' Always returns empty even if the DB get a value
            Return String.Empty
        End Get
        Set(value As String)
            ' Do nothing, value not allowed to be set
        End Set
    End Property


    Public Overridable Property IsMainAction As Boolean
        Get
            Return ReadConfiguration(Of Boolean)("isMainAction", True)
        End Get
        Set(value As Boolean)
            WriteConfiguration("isMainAction", value)
        End Set
    End Property

    Public Overridable Property Color As String
        Get
            Return ReadConfiguration(Of String)("Color", "")
        End Get
        Set(value As String)
            WriteConfiguration("Color", value)
        End Set
    End Property

    ''' <summary>
    ''' Delegates to DataFields(0), as FieldSize and FieldType also do, so all three rely on the
    ''' entry the constructors add.
    ''' </summary>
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
        ' UpdateSources is always False for actions, whatever the base property holds; Value is
        ' the configured DefaultValue.
        Return New With {.Name = Name, .Title = Title, .IsRequired = IsRequired, .IsReadOnly = IsReadOnly, .UpdateSources = False, .Type = "action", .ValidationGroup = ValidationGroup, .isMainAction = IsMainAction, .Color = Color, .Value = DefaultValue}
    End Function

    Private Overloads Shared Function GetUIInitCode(
                                    ByVal name As String,
                                    ByVal groupname As String,
                                    ByVal title As String,
                                    ByVal value As String,
                                    ByVal isMainAction As Boolean,
                                    ByVal validationGroup As String, color As String) As String

        ' {1} serves as both the variable suffix and the ID, and doubled braces produce the With
        ' block's literal braces. Line feeds in the value become spaces and carriage returns are
        ' dropped, so "Yes" CR LF "No" becomes "Yes No" and the literal stays on one line. The
        ' Boolean formats as True or False, which is a valid VB literal.
        Return String.Format(System.Globalization.CultureInfo.InvariantCulture, "        n{1} = AddField(New WF.Alvitix.Engine.AlvitixAction() With {{.ID = ""{1}"", .Title = ""{3}"", .Value = ""{4}"", .IsMainAction = {5}, .ValidationGroup=""{6}"", .Color = ""{7}""}}, ""{2}""){0}", ControlChars.CrLf, name, groupname, EscapeCodeString(title), EscapeCodeString(value.Replace(ControlChars.Lf, " ").Replace(ControlChars.Cr, String.Empty)), isMainAction, validationGroup, color)
    End Function

    Friend Overrides Function GetUIInitCode() As String
        Return GetUIInitCode(Name, GroupName, Title, DefaultValue, IsMainAction, ValidationGroup, Color)
    End Function

    Friend Overrides Function GetUIDeclareCode() As String

        Return GetUIDeclareCode("AlvitixAction", Name)
    End Function

    Friend Shared Function GetUIDefaultActionInitCode() As String
        ' Uses Defaults.OKButtonValue as both ID and value, so the variable it assigns matches the
        ' one GetUIDefaultActionDeclareCode declares.
        Return GetUIInitCode(Defaults.OKButtonValue, String.Empty, Defaults.OKButtonText, Defaults.OKButtonValue, True, String.Empty, String.Empty)
    End Function

    Friend Shared Function GetUIDefaultActionDeclareCode() As String
        Return GetUIDeclareCode("AlvitixAction", Defaults.OKButtonValue)
    End Function

    Friend Overrides Function GetUIReadFieldCode(ByVal fields As System.Collections.Generic.IEnumerable(Of FormField)) As String
        Dim sb As New StringBuilder

        If DataFields IsNot Nothing AndAlso DataFields.Any Then
            Dim dataFieldConfig As FieldDataConfig = DataFields.FirstOrDefault
            Dim fieldValueField As FormField = Me
            ' With IsMultiple, which the constructors' default entry sets, the property name comes
            ' from the first field in fields with this ColumnName. Several actions bound to one
            ' column then all write the same property.
            If dataFieldConfig.IsMultiple Then
                fieldValueField = fields.Where(Function(f) f.ColumnName = ColumnName).Select(Function(f) f).FirstOrDefault
            End If

            sb.AppendFormat("        If action.ID = ""{1}"" Then{0}", ControlChars.CrLf, Name)
            ' Example: Name "btnOk" with FieldFormat "{0}" gives If action.ID = "btnOk" Then,
            ' returnValue.btnOk = nbtnOk.Value, returnValue.UpdatedProperties.Add("btnOk"), End
            ' If.
            sb.AppendFormat("            returnValue.{2} = n{1}.Value{0}", ControlChars.CrLf, Name, String.Format(dataFieldConfig.FieldFormat, fieldValueField.Name))
            sb.AppendFormat("            returnValue.UpdatedProperties.Add(""{1}""){0}", ControlChars.CrLf, String.Format(dataFieldConfig.FieldFormat, fieldValueField.Name))
            sb.AppendLine("        End If")

        End If
        Return sb.ToString
    End Function

End Class
