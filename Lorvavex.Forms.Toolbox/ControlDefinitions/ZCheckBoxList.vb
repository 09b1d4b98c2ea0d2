' Describes the check box list to the form designer toolbox. It supplies fixed metadata, including
' the id, the glossary title, icons, category and order, plus the register directive and tag
' template that place the user control on a page. At design time, SetupConfiguration shows the
' settings panels and ValidateConfig decides whether the stored settings are enough. At run time,
' GetFieldConfig turns an IControlConfig into the serializable Configuration, reading extra
' settings by key with defaults, and GetValidators adds the required check.
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Providers
Imports Lorvavex.Forms.Structs

Namespace ControlDefinitions
''' <summary>
''' Toolbox definition of the check box list. It is also the grid form of the connected lists
''' (ZConnectedLists.GridModuleIdentifier), so its settings come from the same designer keys.
''' </summary>
Public Class ZCheckBoxList
    Inherits ControlProviderBase

    ''' <summary>
    ''' Public so other code can name this provider without an instance; Identifier returns the same
    ''' value.
    ''' </summary>
    Public Const MODULEID As String = "28C2D99F-3AA8-48EA-BC20-48D12D3074B2"

    Public Overrides ReadOnly Property Identifier As String
        Get
            Return MODULEID
        End Get
    End Property

    Public Overrides ReadOnly Property Titulo As String
        Get
            ' The title is looked up in the glossary under the "checkboxlist" key on each read
            ' rather than held here.
            Return MngGlossary.GetText("checkboxlist")
        End Get
    End Property

    Public Overrides ReadOnly Property NomeControle As String
        Get
            Return "CheckBoxList"
        End Get
    End Property

    Public Overrides ReadOnly Property Icone As String
        Get
            Return "checkbox.gif"
        End Get
    End Property

    Public Overrides ReadOnly Property ImagemControle As String
        Get
            Return "checkbox.png"
        End Get
    End Property

    Public Overrides ReadOnly Property Category As String
        Get
            Return "03-MultipleSelection"
        End Get
    End Property

    Public Overrides ReadOnly Property ItemOrder As Integer
        Get
            Return 1
        End Get
    End Property

    ''' <summary>
    ''' The same registration as ZConnectedLists uses for its grid tag.
    ''' </summary>
    Public Overrides ReadOnly Property ControlDeclarations As IEnumerable(Of String)
        Get
            Return {"<%@ Register Src=""~/WFControls/LorvavexForms/ZFCheckBoxList.ascx"" TagPrefix=""twu"" TagName=""ZFCheckBoxList"" %>"}
        End Get
    End Property

    Public Overrides ReadOnly Property ControlTag As String
        Get
            ' {0} is a format placeholder: filled with "chk1", the tag reads <twu:ZFCheckBoxList
            ' id="chk1" runat="server" />.
            Return "<twu:ZFCheckBoxList id=""{0}"" runat=""server"" />"
        End Get
    End Property

    Public Overrides ReadOnly Property ContextMode As ControlContextUsage
        Get
            Return ControlContextUsage.Both
        End Get
    End Property

    Public Overrides Sub SetupConfiguration(ctrls As Dictionary(Of String, Web.UI.Control))
        ' A panel is shown only if the settings page supplied it, and names missing from the
        ' dictionary are skipped. Panels not in this list keep whatever visibility they already
        ' had.
        For Each panel As String In {"pnltooltip", "pnlsensibledata", "phcontentcontrols", "pnlacessar", "pnldefaultvisibility",
                                     "pnldefaultvalue", "pnldatasource", "phitems", "pnleditar", "pnldbmaxlenght", "pnlselectdatasource"}
            If ctrls.ContainsKey(panel) Then ctrls(panel).Visible = True
        Next
    End Sub

    ''' <summary>
    ''' Items come from the fixed collection or from both data source names, as for the other lists.
    ''' </summary>
    Public Overrides Function ValidateConfig(configuration As IControlConfig) As Boolean
        ' A non-empty fixed collection is enough on its own. A Nothing collection makes ?.Any
        ' yield Nothing, which If treats as False, so the check falls through to the data source
        ' names.
        If configuration.Collection?.Any Then Return True
        ' Both names must be non-blank. For example, ItemTextDataSource "Nome" with
        ' ItemValueDataSource unset reads the String.Empty default, so the configuration is
        ' rejected.
        If String.IsNullOrWhiteSpace(configuration.GetPropertyValue(Of String)("ItemTextDataSource", String.Empty)) OrElse
           String.IsNullOrWhiteSpace(configuration.GetPropertyValue(Of String)("ItemValueDataSource", String.Empty)) Then Return False
        Return True
    End Function

    Public Overrides Function GetFieldConfig(configuration As IControlConfig) As Object
        ' Core fields are copied straight from the interface, and the rest are read by key with a
        ' default for unset keys. Some keys differ from the property names, such as AC_VIEW and
        ' AC_EDIT for the access lists. RepeatColums stays text, "0" by default, and Collection is
        ' the same reference as the source's.
        Return New Configuration With {
            .Apelido = configuration.Apelido,
            .DBMaxLenght = configuration.DBMaxLenght,
            .DBType = configuration.DBType,
            .DefaultValue = configuration.DefaultValue,
            .Enabled = configuration.Enabled,
            .Identifier = configuration.Identifier,
            .ModuleIdentifier = configuration.ModuleIdentifier,
            .Obrigatorio = configuration.Obrigatorio,
            .ParentIdentifier = configuration.ParentIdentifier,
            .Sensivel = configuration.Sensivel,
            .Titulo = configuration.Titulo,
            .ToolTip = configuration.GetPropertyValue(Of String)("ToolTip", String.Empty),
            .RepeatColums = configuration.GetPropertyValue(Of String)("RepeatColums", "0"),
            .RepeatDirection = configuration.GetPropertyValue(Of String)("RepeatDirection", "Horizontal"),
            .Sorted = configuration.GetPropertyValue(Of Boolean)("Sorted", True),
            .SelectBy = configuration.GetPropertyValue(Of String)("SelectBy", "Value"),
            .DefaultVisibility = configuration.GetPropertyValue(Of Boolean)("DefaultVisibility", True),
            .DisableAfterEdit = configuration.GetPropertyValue(Of Boolean)("DisableAfterEdit", False),
            .ObrigatorioMsg = configuration.GetPropertyValue(Of String)("ObrigatorioMsg", String.Empty),
            .ViewAccessList = configuration.GetPropertyValue(Of String)("AC_VIEW", String.Empty),
            .EditAccessList = configuration.GetPropertyValue(Of String)("AC_EDIT", String.Empty),
            .ItemTextDataSource = configuration.GetPropertyValue(Of String)("ItemTextDataSource", String.Empty),
            .ItemValueDataSource = configuration.GetPropertyValue(Of String)("ItemValueDataSource", String.Empty),
            .FilterDistinctText = configuration.GetPropertyValue(Of Boolean)("FilterDistinctText", False),
            .FilterDistinctValue = configuration.GetPropertyValue(Of Boolean)("FilterDistinctValue", False),
            .Collection = configuration.Collection
        }
    End Function

    ''' <summary>
    ''' The selected values are kept in the control's hidden text box, which the required check targets.
    ''' </summary>
    Public Overrides Function GetValidators(configuration As IControlConfig) As IEnumerable(Of ValidationConfig)
        ' '$' is the ASP.NET UniqueID separator, so Identifier "chk1" puts the required check on
        ' "chk1$hiddenSelectedValues".
        Return Tools.GetRequiredValidator(configuration, $"{configuration.Identifier}$hiddenSelectedValues")
    End Function

    ''' <summary>
    ''' Because the class is marked Serializable, a property added here must hold a serializable
    ''' type, or serializing the object fails.
    ''' </summary>
    <Serializable>
    Public Class Configuration
        Public Property Identifier As String
        Public Property ModuleIdentifier As String
        Public Property Apelido As String
        Public Property Titulo As String
        Public Property Sensivel As Boolean
        Public Property DefaultValue As String
        Public Property DBType As String
        Public Property DBMaxLenght As Integer
        Public Property Obrigatorio As Boolean
        Public Property Enabled As Boolean
        Public Property ParentIdentifier As String
        Public Property ToolTip As String
        ''' <summary>
        ''' Columns of the list as the designer stored them; a text that is no number means no limit.
        ''' </summary>
        Public Property RepeatColums As String
        ''' <summary>
        ''' "Horizontal" or "Vertical".
        ''' </summary>
        Public Property RepeatDirection As String
        ''' <summary>
        ''' GetFieldConfig fills these when their keys are unset: Sorted True, SelectBy "Value",
        ''' DefaultVisibility True and DisableAfterEdit False.
        ''' </summary>
        Public Property Sorted As Boolean
        Public Property SelectBy As String
        Public Property DefaultVisibility As Boolean
        Public Property DisableAfterEdit As Boolean
        Public Property ObrigatorioMsg As String
        ''' <summary>
        ''' Raw text of the AC_VIEW and AC_EDIT settings, empty when unset.
        ''' </summary>
        Public Property ViewAccessList As String
        Public Property EditAccessList As String
        Public Property ItemTextDataSource As String
        Public Property ItemValueDataSource As String
        Public Property FilterDistinctText As Boolean
        Public Property FilterDistinctValue As Boolean
        Public Property Collection As IEnumerable(Of ControlConfig.CollectionItem)
    End Class

End Class
End Namespace
