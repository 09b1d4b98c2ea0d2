' Defines the toolbox provider for a multiple-selection control rendered by the ZFConnectedList
' user control. Its read-only properties give the designer what it needs to list and place the
' control: a glossary title, icon, category, order, page register directives and a tag template
' that receives the instance id. SetupConfiguration chooses which editor panels appear for it.
' ValidateConfig accepts a definition that has collection items, or one that has both a text and a
' value data source. GetFieldConfig then flattens the definition, with defaults, into the nested
' serializable Configuration, and GetValidators adds a required check on the hidden
' selected-values field.
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Providers
Imports Lorvavex.Forms.Structs
Imports Lorvavex.Forms.Interfaces

Namespace ControlDefinitions

    Public Class ZConnectedLists
        Inherits ControlProviderBase

        ''' <summary>
        ''' Public constant, so it can be read without a provider instance; Identifier returns this
        ''' same value.
        ''' </summary>
        Public Const MODULEID As String = "5ABE82CD-FFAB-497E-943B-219454A00C88"
        Public Overrides ReadOnly Property Identifier As String
            Get
                Return MODULEID
            End Get
        End Property

        Public Overrides ReadOnly Property Titulo As String
            Get
                Return MngGlossary.GetText("connectedlists")
            End Get
        End Property
        Public Overrides ReadOnly Property NomeControle As String
            Get
                Return "ListaAcesso"
            End Get
        End Property
        Public Overrides ReadOnly Property Icone As String
            Get
                Return "listaacesso.gif"
            End Get
        End Property
        Public Overrides ReadOnly Property ImagemControle As String
            Get
                Return "listasel.png"
            End Get
        End Property
        Public Overrides ReadOnly Property Category As String
            Get
                Return "03-MultipleSelection"
            End Get
        End Property

        Public Overrides ReadOnly Property ItemOrder As Integer
            Get
                Return 2
            End Get
        End Property

        Public Overrides ReadOnly Property ControlDeclarations As IEnumerable(Of String)
            Get
                ' The ffc prefix registered here must match the prefix used in ControlTag, or the
                ' generated page cannot resolve the tag; the checkbox list is registered alongside
                ' it under twu.
                Return New String() {"<%@ Register Src=""~/WFControls/LorvavexForms/ZFCheckBoxList.ascx"" TagPrefix=""twu"" TagName=""ZFCheckBoxList"" %>",
                    "<%@ Register Src=""~/WFControls/LorvavexForms/ZFConnectedList.ascx"" TagPrefix=""ffc"" TagName=""ZFConnectedList"" %>"}
            End Get
        End Property

        Public Overrides ReadOnly Property ControlTag As String
            Get
                ' The {0} placeholder takes the control's id, so an id of lstRoles gives
                ' <ffc:ZFConnectedList id="lstRoles" runat="server" />. The tag closes itself,
                ' unlike the container provider, which also supplies a ClosingTag.
                Return "<ffc:ZFConnectedList id=""{0}"" runat=""server"" />"
            End Get
        End Property

        Public Overrides ReadOnly Property GridModuleIdentifier As String
            Get
                Return "28C2D99F-3AA8-48EA-BC20-48D12D3074B2"
            End Get
        End Property

        Public Overrides ReadOnly Property ContextMode As ControlContextUsage
            Get
                ' Local, in contrast to the Container mode returned by the DIV provider, which
                ' wraps other controls.
                Return ControlContextUsage.Local
            End Get
        End Property

        ''' <summary>
        ''' Only switches panels on; any panel not named here keeps the visibility it already had.
        ''' Each lookup is guarded by ContainsKey, so a dictionary that lacks a panel skips it
        ''' instead of throwing KeyNotFoundException.
        ''' </summary>
        Public Overrides Sub SetupConfiguration(ctrls As Dictionary(Of String, Web.UI.Control))
            If ctrls.ContainsKey("pnltooltip") Then
                ctrls("pnltooltip").Visible = True
            End If
            If ctrls.ContainsKey("pnlsensibledata") Then
                ctrls("pnlsensibledata").Visible = True
            End If
            If ctrls.ContainsKey("phcontentcontrols") Then
                ctrls("phcontentcontrols").Visible = True
            End If
            If ctrls.ContainsKey("pnlacessar") Then
                ctrls("pnlacessar").Visible = True
            End If
            If ctrls.ContainsKey("pnldefaultvisibility") Then
                ctrls("pnldefaultvisibility").Visible = True
            End If
            If ctrls.ContainsKey("pnldefaultvalue") Then
                ctrls("pnldefaultvalue").Visible = True
            End If
            If ctrls.ContainsKey("pnldatasource") Then
                ctrls("pnldatasource").Visible = True
            End If
            If ctrls.ContainsKey("phitems") Then
                ctrls("phitems").Visible = True
            End If
            If ctrls.ContainsKey("pnleditar") Then
                ctrls("pnleditar").Visible = True
            End If

            If ctrls.ContainsKey("pnldatasource") Then
                ctrls("pnldatasource").Visible = True
            End If

            If ctrls.ContainsKey("pnldatasource") Then
                ctrls("pnldatasource").Visible = True
            End If

            If ctrls.ContainsKey("pnldatasource") Then
                ctrls("pnldatasource").Visible = True
            End If

            ' The key is matched exactly as spelled, so it must equal the key the editor uses in
            ' the dictionary.
            If ctrls.ContainsKey("pnldbmaxlenght") Then
                ctrls("pnldbmaxlenght").Visible = True
            End If
            If ctrls.ContainsKey("pnlselectdatasource") Then
                ctrls("pnlselectdatasource").Visible = True
            End If
        End Sub

        ''' <summary>
        ''' A definition is valid if it has at least one collection item, or else if both
        ''' ItemTextDataSource and ItemValueDataSource are non-blank. For example, with no items, a
        ''' text source set and the value source empty, it returns False.
        ''' </summary>
        Public Overrides Function ValidateConfig(configuration As IControlConfig) As Boolean
            ' Collection?.Any yields Nothing when Collection is Nothing, and If treats that as
            ' False, so a null collection falls through to the data-source check.
            If configuration.Collection?.Any Then Return True
            If String.IsNullOrWhiteSpace(configuration.GetPropertyValue(Of String)("ItemTextDataSource", String.Empty)) OrElse String.IsNullOrWhiteSpace(configuration.GetPropertyValue(Of String)("ItemValueDataSource", String.Empty)) Then
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Obtem um objeto genérico com as configurações para esta instância de controle, geralmente é utilizado pelo
        ''' ControlsFactory para instanciar um objeto genérico que é interpretado em runtime (como dynamic e depois casted para
        ''' a classe final de configurações do controle)
        ''' </summary>
        Public Overrides Function GetFieldConfig(configuration As IControlConfig) As Object
            ' Each named property is read with an explicit default, so a property that is absent
            ' gives Sorted True, SelectBy "Value", DefaultVisibility True, DisableAfterEdit and
            ' both distinct filters False, and empty strings for the rest. The access lists come
            ' from the AC_VIEW and AC_EDIT keys, and Collection is assigned from
            ' configuration.Collection as it is.
            Return New Configuration With {.Apelido = configuration.Apelido, .DBMaxLenght = configuration.DBMaxLenght,
                .DBType = configuration.DBType, .DefaultValue = configuration.DefaultValue, .Enabled = configuration.Enabled,
                .Identifier = configuration.Identifier, .ModuleIdentifier = configuration.ModuleIdentifier,
                .Obrigatorio = configuration.Obrigatorio, .ParentIdentifier = configuration.ParentIdentifier,
                .Sensivel = configuration.Sensivel, .Titulo = configuration.Titulo, .ToolTip = configuration.GetPropertyValue(Of String)("ToolTip", String.Empty),
                .Sorted = configuration.GetPropertyValue(Of Boolean)("Sorted", True), .SelectBy = configuration.GetPropertyValue(Of String)("SelectBy", "Value"),
                .DefaultVisibility = configuration.GetPropertyValue(Of Boolean)("DefaultVisibility", True),
                .DisableAfterEdit = configuration.GetPropertyValue(Of Boolean)("DisableAfterEdit", False),
                .ObrigatorioMsg = configuration.GetPropertyValue(Of String)("ObrigatorioMsg", String.Empty),
                .ViewAccessList = configuration.GetPropertyValue(Of String)("AC_VIEW", String.Empty),
                .EditAccessList = configuration.GetPropertyValue(Of String)("AC_EDIT", String.Empty),
                .ItemTextDataSource = configuration.GetPropertyValue(Of String)("ItemTextDataSource", String.Empty),
                .ItemValueDataSource = configuration.GetPropertyValue(Of String)("ItemValueDataSource", String.Empty),
                .FilterDistinctText = configuration.GetPropertyValue(Of Boolean)("FilterDistinctText", False),
                .FilterDistinctValue = configuration.GetPropertyValue(Of Boolean)("FilterDistinctValue", False),
                .Collection = configuration.Collection}
        End Function

        Public Overrides Function GetValidators(configuration As IControlConfig) As IEnumerable(Of ValidationConfig)
            ' The validator targets the instance's hiddenSelectedValues child. Its name joins the
            ' identifier and the child id with the ASP.NET $ separator, so identifier lstRoles
            ' gives lstRoles$hiddenSelectedValues.
            Return Tools.GetRequiredValidator(configuration, $"{configuration.Identifier}$hiddenSelectedValues")
        End Function

        ''' <summary>
        ''' Flat settings object built by GetFieldConfig. For the whole object to serialize, the
        ''' items in Collection must be serializable as well.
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
            Public Property Sorted As Boolean
            Public Property SelectBy As String
            Public Property DefaultVisibility As Boolean
            Public Property DisableAfterEdit As Boolean
            Public Property ObrigatorioMsg As String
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
