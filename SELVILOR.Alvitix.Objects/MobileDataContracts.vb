''' <summary>
''' Defines two form field types, a boolean checkbox and a list selection, that keep their stored
''' value in entries of the inherited DataFields collection keyed by NameKey and expose it through
''' DefaultValue. Each field describes itself in two forms: an anonymous object for the mobile
''' client from GetMobileConfig, and Visual Basic source fragments from the GetUI methods that
''' declare, initialise and read back a control named "n" plus the field Name. The selection field
''' can also fill its items from a data source. GetDataSourceIds reports the sources it references,
''' ApplyDataSource merges rows into ListItems, and PrepareInterface then fixes up a single-select
''' default and applies sorting. When SaveTextToDB is set, a second "fieldtext" data field carries
''' the selected text next to the value, and LoadColumnValues and GetUIReadFieldCode then produce
''' both columns.
''' </summary>
<Serializable()>
Public Class CheckBoxField
    Inherits FormField

    ''' <summary>
    ''' The "fieldvalue" entry added here is the one that DefaultValue, GetMobileConfig and the
    ''' generated read code all depend on.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        DataFields.Add(New FieldDataConfig() With {.NameKey = "fieldvalue", .FieldType = Constants.FieldTypeValues.Boolean, .Field = Me})
    End Sub

    ''' <summary>
    ''' The boolean "fieldvalue" entry is added only when the copied base left no data fields, so a
    ''' copied configuration keeps its own entries.
    ''' </summary>
    Public Sub New(objFormField As FormField)
        MyBase.New(objFormField)

        If DataFields Is Nothing OrElse DataFields.Count = 0 Then
            DataFields.Add(New FieldDataConfig() With {.NameKey = "fieldvalue", .FieldType = Constants.FieldTypeValues.Boolean, .Field = Me})
        End If
    End Sub


    ''' <summary>
    ''' The default lives on the "fieldvalue" data field rather than on the field itself, so
    ''' GetDataField must be able to find that entry.
    ''' </summary>
    Public Overrides Property DefaultValue As String
        Get
            Return GetDataField("fieldvalue").DefaultValue
        End Get
        Set(value As String)
            GetDataField("fieldvalue").DefaultValue = value
        End Set
    End Property

    Public Overrides Function GetMobileConfig() As Object
        ' Value passes DefaultValue through GetValue(Of Boolean) with False as the fallback, and
        ' Type is fixed to "boolean" for the mobile client.
        Return New With {.Name = Name,
                         .Title = Title,
                         .IsRequired = IsRequired,
                         .IsReadOnly = IsReadOnly,
                         .UpdateSources = UpdateSources,
                         .Type = "boolean",
                         .ValidationGroup = ValidationGroup,
                         .Value = Me.GetValue(Of Boolean)(DefaultValue, False)
                         }

    End Function

    Friend Overrides Function GetUIInitCode() As String
        ' Placeholder {0} is a newline, {1} the Name used as both variable suffix and ID, {2} the
        ' GroupName passed to AddField, {3} the escaped Title and {4} the boolean default; doubled
        ' braces emit the literal braces of the With initializer, e.g. Name "agree" and group "g1"
        ' give nagree = AddField(New ...AlvitixCheckBox() With {.ID = "agree", ...}, "g1").
        Return String.Format(System.Globalization.CultureInfo.InvariantCulture, "        n{1} = AddField(New WF.Alvitix.Engine.AlvitixCheckBox() With {{.ID = ""{1}"", .Title = ""{3}"", .IsChecked = ""{4}"", .UpdateSources = {5}, .IsRequired = {6}, .IsReadOnly = {7}, .ValidationGroup=""{8}""}}, ""{2}""){0}", ControlChars.NewLine, Name, GroupName, EscapeCodeString(Title), Me.GetValue(Of Boolean)(DefaultValue, False), UpdateSources, IsRequired, IsReadOnly, If(ValidationGroup, String.Empty))
    End Function
    Friend Overrides Function GetUIDeclareCode() As String
        ' The declared variable name has to match the n-prefixed name that the init and read code
        ' refer to.
        Return FormField.GetUIDeclareCode("AlvitixCheckBox", Name)
    End Function
    Friend Overrides Function GetUIReadFieldCode(fields As IEnumerable(Of FormField)) As String
        Dim returnCode As New Text.StringBuilder

        If DataFields IsNot Nothing AndAlso DataFields.Any() Then

            ' Only the first data field is used; its FieldFormat applied to the Name gives the
            ' returnValue property, so a format of "{0}" and Name "agree" yields returnValue.agree
            ' = nagree.IsChecked.
            Dim cf = DataFields.FirstOrDefault()
            Dim f As FormField = Me
            ' Each assignment is followed by adding the same property name to UpdatedProperties,
            ' so the caller can tell which values were set.
            returnCode.AppendFormat("    returnValue.{2} = n{1}.IsChecked{0}    returnValue.UpdatedProperties.Add(""{2}""){0}{0}", ControlChars.NewLine, Name, String.Format(cf.FieldFormat, f.Name))

        End If


        Return returnCode.ToString()

    End Function

End Class

<Serializable()>
Public Class SelectionField
    Inherits FormField

    ''' <summary>
    ''' MultipleList forces FieldType to Text, sends "multiple" to the mobile client, sets
    ''' IsMultiple in generated code and skips every default-value check; SingleListScroll only sets
    ''' isScroll.
    ''' </summary>
    Public Enum SelectionType
        SingleList = 0
        SingleListScroll = 1
        MultipleList = 2
    End Enum

    ''' <summary>
    ''' Order decides item order in GetObjectItems when Sorted is off; PrepareInterface and
    ''' ApplyDataSource add items without setting it.
    ''' </summary>
    <Serializable()>
    Public Class ListItem
        Public Text As String
        Public Value As String
        Public Order As Integer
    End Class
    ''' <summary>
    ''' This is the shape sent to the mobile client, with the item Text renamed to Name.
    ''' </summary>
    Public Class SelItemObject
        Public Name As String
        Public Value As String
        Public Sub New(listItem As ListItem)
            Name = listItem.Text
            Value = listItem.Value
        End Sub

    End Class

    Public Sub New()
        MyBase.New()
        DataFields.Add(New FieldDataConfig() With {.NameKey = "fieldvalue", .FieldType = Constants.FieldTypeValues.Text, .Field = Me})
    End Sub

    ''' <summary>
    ''' Keeps a "fieldtext" entry in step with SaveTextToDB, so it is added with format "{0}_TXT"
    ''' and size 100 or removed; for Name "color" the text column becomes "color_TXT".
    ''' </summary>
    Public Overridable Sub CheckSaveText()
        If SaveTextToDB Then
            ' Add field for text
            If (From f In DataFields Where f.NameKey = "fieldtext").Any Then
                ' Returning early keeps repeated calls from adding a second "fieldtext" entry.
                Exit Sub
            End If
            DataFields.Add(New FieldDataConfig() With {.NameKey = "fieldtext", .NeedsCustomConfig = False, .FieldFormat = "{0}_TXT", .FieldType = Constants.FieldTypeValues.Text, .FieldSize = 100, .Field = Me})
        Else
            If (From f In DataFields Where f.NameKey = "fieldtext").Any Then
                ' The CType to List(Of FieldDataConfig) throws InvalidCastException unless
                ' DataFields is actually backed by such a list.
                CType(DataFields, List(Of FieldDataConfig)).Remove((From f In DataFields Where f.NameKey = "fieldtext").FirstOrDefault())
            End If
        End If

    End Sub
    ''' <summary>
    ''' As in the checkbox, a "fieldvalue" entry, here of type Text, is added only when the copied
    ''' base brought no data fields.
    ''' </summary>
    Public Sub New(objFormField As FormField)
        MyBase.New(objFormField)
        If DataFields Is Nothing OrElse DataFields.Count = 0 Then
            DataFields.Add(New FieldDataConfig() With {.NameKey = "fieldvalue", .FieldType = Constants.FieldTypeValues.Text, .Field = Me})
        End If

    End Sub

    Public Overridable Property ListType() As SelectionType
        Get
            ' This and the other configuration properties go through ReadConfiguration and
            ' WriteConfiguration, with the second argument as the value returned when nothing is
            ' stored.
            Return ReadConfiguration(Of SelectionType)("ListType", SelectionType.SingleList)
        End Get
        Set(value As SelectionType)
            WriteConfiguration("ListType", value)
        End Set
    End Property

    Public Overridable Property Sorted() As Boolean
        Get
            Return ReadConfiguration(Of Boolean)("Sorted", False)
        End Get
        Set(value As Boolean)
            WriteConfiguration("Sorted", value)
        End Set
    End Property

    Public Overridable Property SaveTextToDB() As Boolean
        Get
            Return ReadConfiguration(Of Boolean)("SaveTextToDB", False)
        End Get
        Set(value As Boolean)
            WriteConfiguration("SaveTextToDB", value)
            ' Calling CheckSaveText after the write makes the data fields follow the flag right
            ' away instead of waiting for a later call.
            CheckSaveText()
        End Set
    End Property

    ''' <summary>
    ''' When set, DefaultValue is matched against item Text instead of item Value in ApplyDataSource
    ''' and PrepareInterface.
    ''' </summary>
    Public Overridable Property SelectByText As Boolean
        Get
            Return ReadConfiguration(Of Boolean)("SelectByText", False)
        End Get
        Set(value As Boolean)
            WriteConfiguration("SelectByText", value)
        End Set
    End Property

    ''' <summary>
    ''' A reference beginning "%@" is parsed by DataSourceValue; its return value name picks the
    ''' column that supplies item text, while ValueDataSource picks the column for item values.
    ''' </summary>
    Public Overridable Property NameDataSource() As String
        Get
            Return ReadConfiguration(Of String)("NameDataSource", "")
        End Get
        Set(value As String)
            WriteConfiguration("NameDataSource", value)
        End Set
    End Property

    Public Overridable Property ValueDataSource() As String
        Get
            Return ReadConfiguration(Of String)("ValueDataSource", "")
        End Get
        Set(value As String)
            WriteConfiguration("ValueDataSource", value)
        End Set
    End Property

    Public Overridable Property ListItems() As IEnumerable(Of ListItem)
        Get
            ' Nothing is returned when no items are stored, which is why callers check for Nothing
            ' before using the list.
            Return ReadConfiguration(Of IEnumerable(Of ListItem))("ListItems", Nothing)
        End Get
        Set(value As IEnumerable(Of ListItem))
            WriteConfiguration("ListItems", value)
        End Set
    End Property

    Public Overrides Function GetDataSourceIds() As IEnumerable(Of Integer)
        Dim ids As List(Of Integer) = Nothing
        ' The default only contributes a source id while Updated is false; the name source, value
        ' source and title are always checked.
        If Not Updated Then
            AddDataSourceId(ids, DefaultValue)
        End If
        AddDataSourceId(ids, NameDataSource)
        AddDataSourceId(ids, ValueDataSource)
        AddDataSourceId(ids, Title)
        Return ids
    End Function
    Public Overrides Sub ApplyDataSource(datasourceId As Integer, dataSourceValues As DataTable, replaceCurrentItems As Boolean)
        DefaultValue = ApplyDataSourcetoField(DefaultValue, datasourceId, dataSourceValues)
        Title = ApplyDataSourcetoField(Title, datasourceId, dataSourceValues)
        ' Only a NameDataSource beginning "%@" whose parsed id equals datasourceId drives the
        ' list; any other source only updates DefaultValue and Title above.
        If NameDataSource.StartsWith("%@") Then
            Dim dsNameValue As New DataSourceValue
            dsNameValue.Value = NameDataSource
            If dsNameValue.DataSourceId = datasourceId Then
                ' An empty result clears the items and the default only when replaceCurrentItems
                ' is set; otherwise the current items stay as they are.
                If dataSourceValues Is Nothing OrElse dataSourceValues.Rows.Count = 0 Then
                    ' No list values; if option specified; clear all items
                    If replaceCurrentItems Then
                        Me.ListItems = New List(Of SelectionField.ListItem)
                        DefaultValue = Nothing
                    End If
                Else
                    Dim dsValueValue As New DataSourceValue
                    dsValueValue.Value = ValueDataSource
                    ' Add items that are not already there.
                    Dim tempListItems As New List(Of SelectionField.ListItem)
                    ' Existing items are carried over when merging, and dropped when replacing.
                    If ListItems IsNot Nothing AndAlso Not replaceCurrentItems Then
                        tempListItems.AddRange(ListItems)
                    End If
                    For index = 0 To dataSourceValues.Rows.Count - 1
                        ' A null text cell becomes an empty string rather than being skipped.
                        Dim listText As String = If(dataSourceValues.Rows(index).IsNull(dsNameValue.DataSourceReturnValueName), String.Empty, CType(dataSourceValues.Rows(index)(dsNameValue.DataSourceReturnValueName), String))
                        Dim listValue As String = Nothing
                        ' With no value column configured, or a null value cell, the text doubles
                        ' as the value, e.g. a row with name "Red" gives Text "Red" and Value
                        ' "Red".
                        If Not String.IsNullOrWhiteSpace(dsValueValue.DataSourceReturnValueName) AndAlso Not dataSourceValues.Rows(index).IsNull(dsValueValue.DataSourceReturnValueName) Then
                            listValue = CType(dataSourceValues.Rows(index)(dsValueValue.DataSourceReturnValueName), String)
                        End If
                        If listValue Is Nothing Then
                            listValue = listText
                        End If
                        ' Duplicates are detected on the Text and Value pair, so the same value
                        ' under different text is still added.
                        If Not (From item In tempListItems Where item.Value = listValue AndAlso item.Text = listText).Any() Then
                            tempListItems.Add(New SelectionField.ListItem() With {.Text = listText, .Value = listValue})
                        End If
                    Next
                    Me.ListItems = tempListItems
                    ' For single-select lists, a default that no longer matches any item, by Text
                    ' or by Value as SelectByText decides, is cleared.
                    If Me.ListType <> SelectionField.SelectionType.MultipleList AndAlso Not String.IsNullOrWhiteSpace(DefaultValue) Then
                        ' determine if default is in the lists
                        If SelectByText Then
                            If Not (From f In Me.ListItems Where f.Text = DefaultValue).Any() Then
                                DefaultValue = Nothing
                            End If
                        Else
                            If Not (From f In Me.ListItems Where f.Value = DefaultValue).Any() Then
                                DefaultValue = Nothing
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    Public Overrides Sub PrepareInterface()
        ' for option fields; if there is a default value; check it has a matching value; if not; add it
        If ListItems IsNot Nothing Then
            If Me.ListType <> SelectionField.SelectionType.MultipleList AndAlso Not String.IsNullOrWhiteSpace(DefaultValue) Then
                Dim s As SelectionField.ListItem = Nothing
                ' A default matched by text is replaced with that item's Value, e.g. item {Text
                ' "Red", Value "R"} turns default "Red" into "R".
                If SelectByText Then
                    s = (From f In Me.ListItems Where f.Text = DefaultValue).FirstOrDefault()
                    If s IsNot Nothing Then
                        DefaultValue = s.Value
                    End If
                Else
                    s = (From f In Me.ListItems Where f.Value = DefaultValue).FirstOrDefault()
                End If

                ' An unmatched default is appended as an item whose Text and Value are both the
                ' default, so the control can still show it.
                If s Is Nothing Then
                    Dim tempItems As List(Of SelectionField.ListItem) = Me.ListItems.ToList()
                    tempItems.Add(New SelectionField.ListItem With {.Text = DefaultValue, .Value = DefaultValue})
                    Me.ListItems = tempItems
                End If
            End If
            ' Sorting by Text happens after the default item is added, so that item takes its
            ' sorted place too.
            If Sorted Then
                ' sort list items
                Me.ListItems = (From f In Me.ListItems Select f Order By f.Text)
            End If
        End If
    End Sub
    Public Overrides Property DefaultValue As String
        Get
            Return GetDataField("fieldvalue").DefaultValue
        End Get
        Set(value As String)
            GetDataField("fieldvalue").DefaultValue = value
        End Set
    End Property

    Public Overrides Property FieldSize As Integer
        Get
            Return GetDataField("fieldvalue").FieldSize
        End Get
        Set(value As Integer)
            GetDataField("fieldvalue").FieldSize = value
        End Set
    End Property

    Public Overrides Property FieldType As Constants.FieldTypeValues
        Get
            ' A multiple list always reports Text, while the setter still writes the stored type,
            ' which applies again once the list type changes back.
            If ListType = SelectionField.SelectionType.MultipleList Then
                Return Constants.FieldTypeValues.Text
            Else
                Return GetDataField("fieldvalue").FieldType
            End If
        End Get
        Set(value As Constants.FieldTypeValues)
            GetDataField("fieldvalue").FieldType = value
        End Set
    End Property

    ''' <summary>
    ''' Reads return 0 and writes are ignored while no "fieldtext" entry exists, i.e. while
    ''' SaveTextToDB is off.
    ''' </summary>
    Public Property TextFieldSize As Integer
        Get
            If GetDataField("fieldtext") Is Nothing Then Return 0
            Return GetDataField("fieldtext").FieldSize
        End Get
        Set(value As Integer)
            If GetDataField("fieldtext") IsNot Nothing Then
                GetDataField("fieldtext").FieldSize = value
            End If
        End Set
    End Property

    Public Overrides Function GetMobileConfig() As Object
        ' Value is sent as the raw DefaultValue string, and Items is Nothing when there are no
        ' list items.
        Return New With {.Name = Name,
                         .Title = Title,
                         .IsRequired = IsRequired,
                         .IsReadOnly = IsReadOnly,
                         .UpdateSources = UpdateSources,
                         .Type = If(ListType = SelectionField.SelectionType.MultipleList, "multiple", "option"),
                         .ValidationGroup = ValidationGroup,
                         .Value = DefaultValue,
                         .isScroll = (ListType = SelectionField.SelectionType.SingleListScroll),
                         .Items = GetObjectItems()}
    End Function

    ''' <summary>
    ''' Returns the raw response under columnName, plus a text column when "fieldtext" exists, e.g.
    ''' response "r", item {Value "R", Text "Red"} and column "color" give {"color": "r",
    ''' "color_TXT": "Red"}; the value match ignores case.
    ''' </summary>
    Public Overrides Function LoadColumnValues(columnName As String, responseValue As Object) As Dictionary(Of String, Object)
        Dim val = responseValue
        Dim updatedValues As New Dictionary(Of String, Object)
        updatedValues.Add(columnName, val)
        Dim textItem As ListItem = Nothing
        If ListItems IsNot Nothing Then
            textItem = (From i In ListItems Where i.Value.ToString().Equals(val.ToString(), StringComparison.OrdinalIgnoreCase) Select i).FirstOrDefault()
        End If
        Dim df As FieldDataConfig = GetDataField("fieldtext")
        If df IsNot Nothing Then
            If textItem IsNot Nothing Then
                updatedValues.Add(String.Format(df.FieldFormat, columnName), textItem.Text)
            Else
                ' With no matching item, the raw response is stored in the text column as well.
                updatedValues.Add(String.Format(df.FieldFormat, columnName), val)
            End If
        End If
        Return updatedValues
    End Function

    ''' <summary>
    ''' Returns Nothing for an empty list; otherwise items are ordered by Text when Sorted is on and
    ''' by Order when it is off.
    ''' </summary>
    Friend Function GetObjectItems() As IList(Of SelItemObject)
        If ListItems Is Nothing OrElse ListItems.Count = 0 Then
            Return Nothing
        End If
        Dim mscItems As New List(Of SelItemObject)
        If Sorted Then
            For Each item In (From i In ListItems Select i Order By i.Text)
                mscItems.Add(New SelItemObject(item))
            Next
        Else
            For Each item In ListItems.Select(Function(i) i).OrderBy(Function(i) i.Order)
                mscItems.Add(New SelItemObject(item))
            Next
        End If
        Return mscItems
    End Function


    Friend Overrides Function GetUIInitCode() As String
        ' Unlike the checkbox, the default is emitted as an escaped string, and {8} writes whether
        ' the list is MultipleList as the IsMultiple flag.
        Return String.Format(System.Globalization.CultureInfo.InvariantCulture, "        n{1} = AddField(New WF.Alvitix.Engine.AlvitixSelection() With {{.ID = ""{1}"", .Title = ""{3}"", .SelectedValue = ""{4}"", .UpdateSources = {5}, .IsRequired = {6}, .IsReadOnly = {7}, .IsMultiple = {8}, .ValidationGroup=""{9}""}}, ""{2}""){0}", ControlChars.NewLine, Name, GroupName, EscapeCodeString(Title), EscapeCodeString(DefaultValue), UpdateSources, IsRequired, IsReadOnly, ListType = SelectionField.SelectionType.MultipleList, If(ValidationGroup, String.Empty))
    End Function
    Friend Overrides Function GetUIDeclareCode() As String
        Return FormField.GetUIDeclareCode("AlvitixSelection", Name)
    End Function
    Friend Overrides Function GetUIReadFieldCode(fields As IEnumerable(Of FormField)) As String
        Dim returnCode As New Text.StringBuilder
        If DataFields IsNot Nothing AndAlso DataFields.Any() Then
            Dim f As FormField = Me
            ' One assignment is emitted per data field: "fieldtext" reads SelectedText and any
            ' other entry reads SelectedValue, so with SaveTextToDB on and Name "color" the code
            ' also sets returnValue.color_TXT = ncolor.SelectedText.
            For Each df In DataFields
                If df.NameKey = "fieldtext" Then
                    ' This one will be the text value
                    returnCode.AppendFormat("    returnValue.{2} = n{1}.SelectedText{0}    returnValue.UpdatedProperties.Add(""{2}""){0}{0}", ControlChars.NewLine, Name, String.Format(df.FieldFormat, f.Name))
                Else
                    returnCode.AppendFormat("    returnValue.{2} = n{1}.SelectedValue{0}    returnValue.UpdatedProperties.Add(""{2}""){0}{0}", ControlChars.NewLine, Name, String.Format(df.FieldFormat, f.Name))
                End If
            Next
        End If

        Return returnCode.ToString()
    End Function
End Class
