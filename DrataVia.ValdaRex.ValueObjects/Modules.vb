Imports System.Web.UI.WebControls

''' <summary>
''' Acts only as a container, so implementers name these interfaces as Modules.IPortalModule and
''' so on.
''' </summary>
Public Class Modules


    'Notes:
    'Portal Module components MUST desend from this interface
    'Interface provides function templates for methods that any implementing class MUST
    'provide working code for
    Public Interface IPortalModule

        Function GetText(ByVal NameKey As String) As String
        Function DuplicateContent(ByVal BaseContentId As Integer, _
                                  ByVal NewContentId As Integer) As Boolean
        Function DeleteContent(ByVal ContentId As Integer) As Boolean
        ReadOnly Property MetadataCollection() As List(Of Modules.Metadata)
        ReadOnly Property EditText() As String
        ReadOnly Property ConfigPage() As String
        ReadOnly Property ConfigPageHeight As Integer
        ReadOnly Property ConfigPageWidth As Integer
        Property MetaValues() As Hashtable
        ReadOnly Property HideMetadataEditor() As Boolean


    End Interface

    Public Interface IAutoInstall
        ReadOnly Property ModuleName() As String
        ReadOnly Property ModuleGUID() As String
        ReadOnly Property ModuleOwner() As String
        ReadOnly Property Category() As String
        ReadOnly Property Interactive() As Boolean
        ReadOnly Property LocalOnly() As Boolean

    End Interface

    Public Interface IExportable
        Function ExportContent(ByVal ContentId As Integer) As String
        Function ImportContent(ByVal ContentId As Integer, ByVal ContentConfig As String) As Boolean
        Function GetDependencies(ByVal ContentId As Integer) As ArrayList

    End Interface

    Public Interface IIndexer
        Function CreateIndex() As Generic.Dictionary(Of String, String)
        Sub LoadIndex(ByVal IndexInfo As Generic.Dictionary(Of String, String))
    End Interface

    Public Interface IPortalRepositoryCreator
        Function GetRepositoryRelations(ByVal BaseContentId As Integer, ByVal NewContentId As Integer) As Generic.Dictionary(Of String, String)
    End Interface

    Public Interface ILicensedModule
        Function LicenseOK() As Boolean

    End Interface

    ''' <summary>
    ''' Metadata is a structure, so an item read from MetadataCollection is a copy. Change a
    ''' field on it and write it back to the list for the change to hold. ListItems is a
    ''' reference, so copies share one list.
    ''' </summary>
    Public Structure Metadata

        Dim PropertyName As String
        Dim PropertyTitle As String
        'syntax of actual settings data values in database record
        Dim InputType As Modules.Metadata.InputTypes
        'validation definitions for metadata collected via input controls
        Dim Validation As String
        ''' <summary>
        ''' Typed as Object, so the value's type is not tied to InputType here.
        ''' </summary>
        Dim DefaultValue As Object
        'List of drop down list items
        Dim ListItems As List(Of ListItem)

        ''' <summary>
        ''' Numbering starts at Text = 1, so YesNo is 2 and SelectList is 16. A default
        ''' InputType of 0 matches no member, and inserting a member renumbers all that follow.
        ''' </summary>
        Public Enum InputTypes As Byte
            Text = 1
            YesNo
            Numeric
            [Date]
            AccessList
            DropDownList
            RadioButtonList
            CheckboxList
            ColorPicker
            PortalPicker
            AreaPicker
            PagePicker
            ImagePicker
            URLPicker
            FilePicker
            SelectList
            ' A value that the module's own configuration control holds (not shown in the metadata editor).
            BindControl
            ' Other names the modules use for the same inputs.
            TextBox = Text
            ShortText = Text
            SmallNumber = Numeric
            CheckBox = YesNo
            ListBox = DropDownList
            ' ... and the names the base modules (DrataVia.ValdaRex.BaseModules.UI) use.
            [Boolean] = YesNo
            BooleanType = YesNo
            TrueFalse = YesNo
            YesNoInput = YesNo
            WFPCheckBox = YesNo
            [Integer] = Numeric
            Int32 = Numeric
            Number = Numeric
            NumericTextField = Numeric
            TextNumber = Numeric
            StringType = Text
            Simplestring = Text
            List = DropDownList
            DropDown = DropDownList
            ComboBoxList = DropDownList
            WFPPagingCombo = DropDownList
            MultiList = CheckboxList
            Page = PagePicker
            PageID = PagePicker
            PageListInput = PagePicker
            URL = URLPicker
            Link = URLPicker
            ' ... and the names the workflow modules (DrataVia.WFWorkflow.UI) use.
            Check = YesNo
            ddl = DropDownList
            Options = RadioButtonList
            Lista = CheckboxList
            ListOfValue = DropDownList
            InputText = Text
        End Enum

    End Structure

End Class
