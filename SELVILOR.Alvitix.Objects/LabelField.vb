''' <summary>
''' A read-only text label. Its text lives in configuration metadata, or in a "fieldtext" data
''' entry when SaveTextToDB is on.
''' </summary>
<Serializable()>
Public Class LabelField
    Inherits FormField

#Region "Properties"

    ''' <summary>
    ''' Switches where the label text is stored. DefaultValue reads whichever store exists, so
    ''' the text is captured before DataFields changes and written back afterwards, which moves
    ''' it to the new store.
    ''' </summary>
    Public Overridable Sub CheckSaveText()
        'Save State
        Dim state As String = DefaultValue

        If SaveTextToDB Then
            If Not (From f In DataFields Where f.NameKey = "fieldtext").Select(Function(f) f).Any Then
                ' The restore at the end of this method copies the captured text into this
                ' entry.
                DataFields.Add(New FieldDataConfig With {.NameKey = "fieldtext", .IsHiddenField = False, .Field = Me})
            End If
        Else
            ' When removing Fieldtext from datafields, fieldtext gets intpu=only marked as immutable
            ' due to null values are not saved in database. Therefore, the input text cannot be changed
            ' at a later point in time.
            If (From f In DataFields Where f.NameKey = "fieldtext").Select(Function(f) f).Any Then
                ' This clears every data entry, not only "fieldtext". Afterwards DefaultValue
                ' falls back to configuration.
                DataFields = New List(Of FieldDataConfig)
            End If
        End If
        ' Restore State
        DefaultValue = state
    End Sub

    ''' <summary>
    ''' Saves Text as a field to the database (true) or not (false).
    ''' The latter allows to change the label of a particular field at a later stage.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Property SaveTextToDB() As Boolean
        Get
            Return ReadConfiguration(Of Boolean)("SaveTextToDB", False)
        End Get
        Set(ByVal value As Boolean)
            ' The flag must be written before CheckSaveText, which reads it to decide whether
            ' to add or drop the entry.
            WriteConfiguration("SaveTextToDB", value)
            CheckSaveText()
        End Set
    End Property

    Public Overrides Property IsReadOnly() As Boolean
        Get
            Return True ' always!!!
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    Public Overrides Property IsRequired() As Boolean
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    Public Overrides Property DefaultValue() As String
        Get
            ' Without a "fieldtext" entry the text is a configuration value; with one, the
            ' entry holds it.
            If GetDataField("fieldtext") Is Nothing Then
                Return ReadConfiguration(Of String)("DefaultValue", String.Empty)
            Else
                Return GetDataField("fieldtext").DefaultValue
            End If
        End Get
        Set(ByVal value As String)
            If GetDataField("fieldtext") Is Nothing Then
                WriteConfiguration("DefaultValue", value)
            Else
                GetDataField("fieldtext").DefaultValue = value
            End If
        End Set
    End Property

    Public Overrides Property FieldSize() As Integer
        Get
            ' With no "fieldtext" entry the label has no stored column. Size 0 and NotSet are
            ' reported, and writes are dropped.
            If GetDataField("fieldtext") Is Nothing Then
                Return 0
            Else
                Return GetDataField("fieldtext").FieldSize
            End If
        End Get
        Set(ByVal value As Integer)
            If GetDataField("fieldtext") IsNot Nothing Then
                GetDataField("fieldtext").FieldSize = value
            End If
        End Set
    End Property

    Public Overrides Property FieldType() As Constants.FieldTypeValues
        Get
            If GetDataField("fieldtext") Is Nothing Then
                Return Constants.FieldTypeValues.NotSet
            Else
                Return GetDataField("fieldtext").FieldType
            End If
        End Get
        Set(ByVal value As Constants.FieldTypeValues)
            If GetDataField("fieldtext") IsNot Nothing Then
                GetDataField("fieldtext").FieldType = value
            End If
        End Set
    End Property

#End Region

#Region "Functions"

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal objFormField As FormField)
        MyBase.New(objFormField)
    End Sub

    ''' <summary>
    ''' Get the mobile configuration settings
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetMobileConfig() As Object
        Return New With {.Name = Me.Name, .Title = Me.Title, .Value = Me.DefaultValue, .IsRequired = Me.IsRequired, .IsReadOnly = Me.IsReadOnly, .UpdateSources = False, .Type = "label", .ValidationGroup = Me.ValidationGroup}
    End Function

    ''' <summary>
    ''' Get UI Initialization Code
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Overrides Function GetUIInitCode() As String
        ' Placeholders: {0} line break, {1} name, {2} group, {3} title, {4} text. LF becomes a
        ' space and CR is dropped, so "a" CR LF "b" becomes "a b" and the generated string
        ' literal stays on one line.
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "        n{1} = AddField(New WF.Alvitix.Engine.AlvitixLabel() With {{.ID = ""{1}"", .Title = ""{3}"", .Value = ""{4}""}}, ""{2}""){0}", vbCrLf, Name, GroupName, EscapeCodeString(Title), EscapeCodeString(DefaultValue.Replace(vbLf, " ").Replace(vbCr, String.Empty)))
    End Function

    ''' <summary>
    ''' Get UI Declare Code
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Overrides Function GetUIDeclareCode() As String
        Return FormField.GetUIDeclareCode("AlvitixLabel", Name)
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
            ' Unlike SystemField, the label is always listed as updated, even when blank. When
            ' there are no data entries, no read-back code is produced.
            retorno.AppendFormat("    returnValue.{2} = n{1}.Value{0}    returnValue.UpdatedProperties.Add(""{2}""){0}{0}", vbCrLf, Name, String.Format(field.FieldFormat, Me.Name))
        End If

        Return retorno.ToString
    End Function

#End Region

End Class
