' Defines the child-form toolbox entry, which embeds a ZFFormChild user control registered from an
' .ascx file rather than a compiled server control. The entry is not a database field and stays
' off the form grid. ValidateConfig requires grid columns. GetFieldConfig flattens the settings
' into the nested Configuration class, turning the ChildMode text into a LoadModes value through
' GetLoadMode, and GetValidators points the required check at the control's hidden item counter.
Namespace ControlDefinitions
Public Class ZFormChild
    Inherits Providers.ControlProviderBase

    Public Const MODULEID As String = "D7BBE01D-A427-42EA-9486-9E609E33C932"
    Public Overrides ReadOnly Property Identifier As String
        Get
            Return MODULEID
        End Get
    End Property

    Public Overrides ReadOnly Property Titulo As String
        Get
            Return Management.MngGlossary.GetText("formchild")
        End Get
    End Property

    Public Overrides ReadOnly Property NomeControle As String
        Get
            Return "FormChild"
        End Get
    End Property

    Public Overrides ReadOnly Property Icone As String
        Get
            Return "formfilho.gif"
        End Get
    End Property

    Public Overrides ReadOnly Property ImagemControle As String
        Get
            Return "childform.png"
        End Get
    End Property

    Public Overrides ReadOnly Property Category As String
        Get
            Return "05-SubForms"
        End Get
    End Property

    Public Overrides ReadOnly Property ItemOrder As Integer
        Get
            Return 1
        End Get
    End Property

    Public Overrides ReadOnly Property IsDBField As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property ShowOnFormGrid As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property ControlDeclarations As Generic.IEnumerable(Of String)
        Get
            ' The user control is loaded from this virtual path under the ffc prefix, which
            ' ControlTag must use too.
            Return {"<%@ Register Src=""~/WFControls/LorvavexForms/ZFFormChild.ascx"" TagPrefix=""ffc"" TagName=""ZFFormChild"" %>"}
        End Get
    End Property

    Public Overrides ReadOnly Property ControlTag As String
        Get
            Return "<ffc:ZFFormChild id=""{0}"" runat=""server"" />"
        End Get
    End Property

    Public Overrides ReadOnly Property ContextMode As Providers.ControlProviderBase.ControlContextUsage
        Get
            Return Providers.ControlProviderBase.ControlContextUsage.FormFields
        End Get
    End Property

    ''' <summary>
    ''' Uses the same ContainsKey guard as the drop-down list, but switches on the child-form
    ''' panels, including pnlexcluir and pnlformfields, and none of the tooltip, default-value or
    ''' data-source panels.
    ''' </summary>
    Public Overrides Sub SetupConfiguration(ctrls As Generic.Dictionary(Of String, Web.UI.Control))

        If ctrls.ContainsKey("pnlacessar") Then
            ctrls.Item("pnlacessar").Visible = True
        End If
        If ctrls.ContainsKey("phcontentcontrols") Then
            ctrls.Item("phcontentcontrols").Visible = True
        End If
        If ctrls.ContainsKey("pnlformfields") Then
            ctrls.Item("pnlformfields").Visible = True
        End If
        If ctrls.ContainsKey("pnleditar") Then
            ctrls.Item("pnleditar").Visible = True
        End If
        If ctrls.ContainsKey("pnlexcluir") Then
            ctrls.Item("pnlexcluir").Visible = True
        End If
        If ctrls.ContainsKey("phformchild") Then
            ctrls.Item("phformchild").Visible = True
        End If
    End Sub

    Public Overrides Function ValidateConfig(configuration As Interfaces.IControlConfig) As Boolean
        ' A null GridColumns and an empty one both give False, since GridColumns?.Any is Nothing
        ' when GridColumns is Nothing and If treats Nothing as False.
        If configuration.GridColumns?.Any Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Overrides Function GetFieldConfig(configuration As Interfaces.IControlConfig) As Object
        ' A missing ChildMode defaults to "POPUP", which GetLoadMode maps to Popup. SaveParent
        ' stays text with default "NO", and the window sizes stay strings defaulting to empty, so
        ' no numeric parsing happens here.
        Return New Configuration() With {.EditAccessList = configuration.GetPropertyValue(Of String)("AC_EDIT", String.Empty),
                           .ViewAccessList = configuration.GetPropertyValue(Of String)("AC_VIEW", String.Empty),
                           .DeleteAccessList = configuration.GetPropertyValue(Of String)("AC_DELETE", String.Empty),
                           .AddText = configuration.GetPropertyValue(Of String)("AddText", String.Empty),
                           .Apelido = configuration.Apelido,
                           .ChildFormAlias = configuration.GetPropertyValue(Of String)("ChildFormAlias", String.Empty),
                           .ChildFormDIVs = configuration.GetPropertyValue(Of String)("ChildFormDIVs", String.Empty),
                           .GridColumns = configuration.GridColumns,
                           .Identifier = configuration.Identifier,
                           .ModuleIdentifier = configuration.ModuleIdentifier,
                           .LoadMode = GetLoadMode(configuration.GetPropertyValue(Of String)("ChildMode", "POPUP")),
                           .ParentIdentifier = configuration.ParentIdentifier,
                           .SaveParent = configuration.GetPropertyValue(Of String)("SaveParent", "NO"),
                           .Titulo = configuration.Titulo,
                           .WindowHeight = configuration.GetPropertyValue(Of String)("WindowHeight", String.Empty),
                           .WindowWidth = configuration.GetPropertyValue(Of String)("WindowWidth", String.Empty),
                           .Enabled = configuration.Enabled,
                           .DisableAfterEdit = configuration.GetPropertyValue(Of Boolean)("DisableAfterEdit", False)}
    End Function

    Private Function GetLoadMode(mode As String) As Configuration.LoadModes
        ' Matching ignores case and surrounding spaces: " InlineOver " becomes "inlineover" and
        ' maps to InlineOver. Any other text, including an empty string, falls to Grid, so an
        ' unrecognised mode gives Grid while an absent one gives Popup.
        Select Case mode.ToLower.Trim
            Case "popup"
                Return Configuration.LoadModes.Popup
            Case "inlinetop"
                Return Configuration.LoadModes.InlineTop
            Case "inlineover"
                Return Configuration.LoadModes.InlineOver
            Case Else
                Return Configuration.LoadModes.Grid
        End Select
    End Function

    Public Overrides Function GetValidators(configuration As Interfaces.IControlConfig) As Generic.IEnumerable(Of Structs.ValidationConfig)

        ' The target is the identifier, a $, then hidItemsCount: for Identifier "child1" it is
        ' "child1$hidItemsCount", the $ being the separator ASP.NET uses between naming-container
        ' ids in a UniqueID.
        Return Tools.GetRequiredValidator(configuration, $"{configuration.Identifier}$hidItemsCount")
    End Function

    <Serializable>
    Public Class Configuration


        Public Property Identifier As String
        Public Property ModuleIdentifier As String
        Public Property Enabled As Boolean
        Public Property DisableAfterEdit As Boolean
        Public Property Apelido As String
        Public Property Titulo As String
        Public Property ParentIdentifier As String
        Public Property WindowWidth As String
        Public Property WindowHeight As String
        Public Property SaveParent As String
        Public Property AddText As String
        Public Property ChildFormAlias As String
        Public Property ChildFormDIVs As String
        Public Property ViewAccessList As String
        Public Property EditAccessList As String
        Public Property DeleteAccessList As String
        Public Property LoadMode As LoadModes
        Public Property GridColumns As IEnumerable(Of Structs.ControlConfig.GridColumn)
        ''' <summary>
        ''' Popup, InlineTop, InlineOver and Grid take the values 0 to 3, so reordering them changes
        ''' the numbers held by serialized configurations.
        ''' </summary>
        Public Enum LoadModes
            Popup
            InlineTop
            InlineOver
            Grid
            ' The child form control's names for the same modes.
            Inline = InlineTop
            ''' <summary>
            ''' Inline and GridInline share the values of InlineTop and Grid, so converting 1 or 3
            ''' back to a name may give either name of the pair.
            ''' </summary>
            GridInline = Grid
        End Enum
    End Class

End Class

End Namespace
