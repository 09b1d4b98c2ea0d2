''' <summary>
''' Hidden system value field whose value, size and type all live in the first entry of DataFields,
''' a hidden "fieldvalue" data field that the constructors add when it is missing. It reports itself
''' to mobile clients as a read-only "hiddenvalue" with an empty title and group. It emits generated
''' code that declares and initialises an AlvitixSystem control holding its value, plus read code
''' that copies the control's value back to the returned object.
''' </summary>
<Serializable()>
Public Class SystemField
    Inherits FormField

    Public Sub New()
        MyBase.New()

        ' Each new instance gets the single data field that the property overrides below read as
        ' DataFields(0).
        Me.DataFields.Add(New FieldDataConfig With {.NameKey = "fieldvalue", .IsHiddenField = True, .Field = Me})
    End Sub

    Public Sub New(ByVal objFormField As FormField)
        MyBase.New(objFormField)

        ' A copied field keeps its own data fields, and the fieldvalue entry is added only when
        ' the copy brings no entries.
        If Me.DataFields Is Nothing OrElse Me.DataFields.Count = 0 Then
            Me.DataFields.Add(New FieldDataConfig With {.NameKey = "fieldvalue", .IsHiddenField = True, .Field = Me})
        End If
    End Sub

    Public Overrides Property DefaultValue() As String
        Get
            ' Relies on DataFields holding at least one entry; if the list is emptied after
            ' construction, these accessors throw ArgumentOutOfRangeException.
            Return DataFields(0).DefaultValue
        End Get
        Set(ByVal value As String)
            DataFields(0).DefaultValue = value
        End Set
    End Property

    Public Overrides Property FieldSize() As Integer
        Get
            Return DataFields(0).FieldSize
        End Get
        Set(ByVal value As Integer)
            DataFields(0).FieldSize = value
        End Set
    End Property

    Public Overrides Property FieldType() As Constants.FieldTypeValues
        Get
            Return DataFields(0).FieldType
        End Get
        Set(ByVal value As Constants.FieldTypeValues)
            DataFields(0).FieldType = value
        End Set
    End Property

    Public Overrides Function GetMobileConfig() As Object
        Return New With {.Name = Name, .Title = String.Empty, .IsRequired = False, .IsReadOnly = True, .UpdateSources = False, .GroupName = String.Empty, .Type = "hiddenvalue", .ValidationGroup = "", .Value = DefaultValue}
    End Function

    ''' <summary>
    ''' Get UI Initialization Code
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Overrides Function GetUIInitCode() As String
        Return GetUIInitCode(Me.Name, GroupName, DefaultValue)
    End Function

    ''' <summary>
    ''' Get UI Initialization Code
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Overloads Function GetUIInitCode(ByVal name As String, ByVal groupName As String, ByVal value As String) As String
        ' The arguments are ordered {0} CRLF, {1} group, {2} name and {3} escaped value, so name
        ' s1, group g and value x give ns1 = AddField(new WF.Alvitix.Engine.AlvitixSystem() With
        ' {.ID = "s1" , .Value = "x"}, "g").
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "        n{2} = AddField(new WF.Alvitix.Engine.AlvitixSystem() With {{.ID = ""{2}"" , .Value = ""{3}""}}, ""{1}""){0}", vbCrLf, groupName, name, EscapeCodeString(value))
    End Function

    Friend Shared Overloads Function GetUIDeclareCode(ByVal name As String) As String
        Return FormField.GetUIDeclareCode("AlvitixSystem", name)
    End Function

    ''' <summary>
    ''' Get UI Declare Code
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Overrides Function GetUIDeclareCode() As String
        Return GetUIDeclareCode(Name)
    End Function

    ''' <summary>
    ''' Get UI Read form code
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Overrides Function GetUIReadFieldCode(ByVal fields As Generic.IEnumerable(Of FormField)) As String
        Dim retorno As New Text.StringBuilder
        If DataFields IsNot Nothing AndAlso DataFields.Any() Then
            Dim field = DataFields.FirstOrDefault()
            ' The target property name comes from formatting the first data field's FieldFormat
            ' with Name. The generated line adds that name to UpdatedProperties only when the
            ' control value is not blank, so a blank hidden value is assigned but not reported as
            ' updated.
            retorno.AppendFormat("    returnValue.{2} = n{1}.Value{0}    If not string.IsNullOrWhiteSpace(n{1}.Value) Then returnValue.UpdatedProperties.Add(""{2}""){0}{0}", vbCrLf, Name, String.Format(field.FieldFormat, Me.Name))
        End If

        Return retorno.ToString
    End Function

End Class
