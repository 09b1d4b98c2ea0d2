Namespace Structs
    ''' <summary>
    ''' How a form runs: button texts, the validation rule checked before saving and partial saves.
    ''' Stored as JSON in the form's ExecConfig.
    ''' </summary>
    <Serializable()>
    Public Class FormExecConfig
        Public Property SaveText As String
        Public Property ValidationMessage As String
        Public Property ValidationValue As String
        Public Property AllowPartialSave As Boolean
        Public Property PartialSaveText As String

        ''' <summary>
        ''' Two configurations are equal when all their settings are.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other As FormExecConfig = TryCast(obj, FormExecConfig)
            If other Is Nothing Then Return False
            Return String.Equals(SaveText, other.SaveText) AndAlso String.Equals(ValidationMessage, other.ValidationMessage) AndAlso
                String.Equals(ValidationValue, other.ValidationValue) AndAlso AllowPartialSave = other.AllowPartialSave AndAlso
                String.Equals(PartialSaveText, other.PartialSaveText)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return If(SaveText, String.Empty).GetHashCode Xor If(ValidationValue, String.Empty).GetHashCode
        End Function
    End Class

    ''' <summary>
    ''' Settings of the form module placed on a portal page: which form and the actions run after saving.
    ''' </summary>
    <Serializable()>
    Public Class ContentModuleConfig
        Public Property ContentId As Integer
        Public Property FormAlias As String
        ''' <summary>
        ''' Sections (DIV aliases) of the form shown, separated by ";"; all when blank.
        ''' </summary>
        Public Property SelectedDIVs As String
        Public Property Actions As List(Of ActionConfig)
    End Class

    ''' <summary>
    ''' One action (ActionProvider) of a form module; Configuration is the action's own settings text.
    ''' </summary>
    <Serializable()>
    Public Class ActionConfig
        Public Property Identifier As String
        Public Property ModuleIdentifier As String
        Public Property Title As String
        Public Property Order As Integer
        Public Property Configuration As String
    End Class

    ''' <summary>
    ''' One column of a form's data table, as the database reports it.
    ''' </summary>
    <Serializable()>
    Public Class FormFieldInfo
        Public Property FieldName As String
        Public Property FieldType As String
        Public Property FieldSize As Integer
        Public Property Precision As Integer
    End Class

    ''' <summary>
    ''' A link between controls and data sources of a running form: when ObservedIdentifier changes,
    ''' TriggeredIdentifier is updated (DependentType DATASOURCE, SECTIONVIEW or CONTROLUPDATEDS).
    ''' </summary>
    <Serializable()>
    Public Class FormDependency
        Public Property TriggeredIdentifier As String
        Public Property ObservedIdentifier As String
        Public Property DependentType As String
    End Class

    ''' <summary>
    ''' Which form record a workflow activity opens. The editors and the migration name the same
    ''' choices differently, so several names stand for each value.
    ''' </summary>
    Public Enum FormWorkflowSelectionType
        ''' <summary>A new, empty record.</summary>
        Create = 0
        NewEmpty = 0
        NewWorkFlow = 0
        New_Instance = 0
        ''' <summary>The record attached to the workflow item.</summary>
        Previous = 1
        ItemCurrent = 1
        WorkflowAttachment = 1
        Attached_Form = 1
        ByProcess = 1
        ''' <summary>The record whose id a context variable (SelectionArgument) holds.</summary>
        CtxVariable = 2
        ItemDDS = 2
        FormByIDSelection = 2
        Selected_by_Context = 2
        ById = 2
        ''' <summary>The record attached to the workflow item whose id a context variable holds.</summary>
        pItemWorkflow = 3
        ItemAttachment = 3
        WorkflowArgument = 3
        Selected_in_Parent = 3
        ''' <summary>The record whose automatic code (alias) SelectionArgument gives.</summary>
        ByAlias = 4
        ''' <summary>Several records attached to the workflow item.</summary>
        MultipleIds = 5
    End Enum
End Namespace
