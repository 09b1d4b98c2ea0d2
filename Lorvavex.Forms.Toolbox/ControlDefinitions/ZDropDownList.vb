' Defines the drop-down list toolbox entry: its names, icons, category, ordering and the
' twu:ZFDropdownList tag it emits. SetupConfiguration turns on the editor panels a list needs.
' ValidateConfig accepts a setup with either fixed items or both data-source fields.
' GetConfiguration flattens the generic IControlConfig and its named properties into the
' serializable Configuration class; GetFieldConfig hands out that flattened object, and
' GetValidators delegates the required-field check to Tools.
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Providers

Namespace ControlDefinitions
Public Class ZDropDownList
    Inherits ControlProviderBase

    Public Const MODULEID As String = "584C7DEB-1025-4721-BBBB-40F937CC1617"
    Public Overrides ReadOnly Property Identifier As String
        Get
            Return MODULEID
        End Get
    End Property

    Public Overrides ReadOnly Property Titulo As String
        Get
            Return Management.MngGlossary.GetText("dropdownlist")
        End Get
    End Property

    Public Overrides ReadOnly Property NomeControle As String
        Get
            Return "Combo"
        End Get
    End Property

    Public Overrides ReadOnly Property Icone As String
        Get
            Return "combo.gif"
        End Get
    End Property


    Public Overrides ReadOnly Property ImagemControle As String
        Get
            Return "dropdown.png"
        End Get
    End Property


    Public Overrides ReadOnly Property Category As String
        Get
            Return "02-SingleSelection"
        End Get
    End Property

    Public Overrides ReadOnly Property ItemOrder As Integer
        Get
            Return 1
        End Get
    End Property


    Public Overrides ReadOnly Property ControlDeclarations As Generic.IEnumerable(Of String)
        Get
            Return {"<%@ Register TagPrefix=""twu"" Namespace=""Lorvavex.Forms.Toolbox.ServerControls"" Assembly=""Lorvavex.Forms.Toolbox"" %>"}
        End Get
    End Property

    Public Overrides ReadOnly Property ControlTag As String
        Get
            Return "<twu:ZFDropdownList id=""{0}"" runat=""server"" />"
        End Get
    End Property

    Public Overrides ReadOnly Property ContextMode As Providers.ControlProviderBase.ControlContextUsage
        Get
            Return Providers.ControlProviderBase.ControlContextUsage.Anywhere
        End Get
    End Property

    ''' <summary>
    ''' Each key is checked with ContainsKey first, so a panel missing from the dictionary is
    ''' skipped rather than raising KeyNotFoundException. The method only sets Visible to True and
    ''' never hides a panel, and each key must match the dictionary's key exactly as written here,
    ''' such as pnldbmaxlenght.
    ''' </summary>
    Public Overrides Sub SetupConfiguration(ctrls As Generic.Dictionary(Of String, Web.UI.Control))
        If ctrls.ContainsKey("pnltooltip") Then
            ctrls.Item("pnltooltip").Visible = True
        End If
        If ctrls.ContainsKey("pnlsensibledata") Then
            ctrls.Item("pnlsensibledata").Visible = True
        End If
        If ctrls.ContainsKey("phcontentcontrols") Then
            ctrls.Item("phcontentcontrols").Visible = True
        End If
        If ctrls.ContainsKey("pnlacessar") Then
            ctrls.Item("pnlacessar").Visible = True
        End If
        If ctrls.ContainsKey("pnldefaultvisibility") Then
            ctrls.Item("pnldefaultvisibility").Visible = True
        End If
        If ctrls.ContainsKey("pnldefaultvalue") Then
            ctrls.Item("pnldefaultvalue").Visible = True
        End If
        If ctrls.ContainsKey("pnldatasource") Then
            ctrls.Item("pnldatasource").Visible = True
        End If
        If ctrls.ContainsKey("pnlautocomplete") Then
            ctrls.Item("pnlautocomplete").Visible = True
        End If
        If ctrls.ContainsKey("phitems") Then
            ctrls.Item("phitems").Visible = True
        End If
        If ctrls.ContainsKey("pnleditar") Then
            ctrls.Item("pnleditar").Visible = True
        End If
        If ctrls.ContainsKey("pnldbmaxlenght") Then
            ctrls.Item("pnldbmaxlenght").Visible = True
        End If
        If ctrls.ContainsKey("pnlselectdatasource") Then
            ctrls.Item("pnlselectdatasource").Visible = True
        End If

    End Sub

    Public Overrides Function ValidateConfig(configuration As Interfaces.IControlConfig) As Boolean
        ' Collection?.Any yields Nothing when Collection is Nothing, and If treats that as False,
        ' so a null collection and an empty one both fall through to the data-source check.
        If configuration.Collection?.Any Then
            Return True
        Else
            ' Without fixed items both data-source names must be non-blank: ItemTextDataSource
            ' "Name" with ItemValueDataSource "   " returns False, while "Name" with "Id" returns
            ' True.
            If String.IsNullOrWhiteSpace(configuration.GetPropertyValue(Of String)("ItemTextDataSource", String.Empty)) OrElse String.IsNullOrWhiteSpace(configuration.GetPropertyValue(Of String)("ItemValueDataSource", String.Empty)) Then
                Return False
            Else
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Shared, so a Configuration can be built without a provider instance. Scalar fields are
    ''' copied from the interface, and the rest come from the named property bag with defaults:
    ''' Sorted and DefaultVisibility default to True, SelectBy to "Value", and the others to False
    ''' or empty. The bag keys differ from the property names for the access lists (AC_EDIT,
    ''' AC_VIEW) and for EnableAutoComplete (AutoComplete).
    ''' </summary>
    Public Shared Function GetConfiguration(configuration As Interfaces.IControlConfig) As Configuration
        Return New Configuration() With {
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
                        .Sorted = configuration.GetPropertyValue(Of Boolean)("Sorted", True),
                        .SelectBy = configuration.GetPropertyValue(Of String)("SelectBy", "Value"),
                        .DefaultVisibility = configuration.GetPropertyValue(Of Boolean)("DefaultVisibility", True),
                        .DisableAfterEdit = configuration.GetPropertyValue(Of Boolean)("DisableAfterEdit", False),
                        .ObrigatorioMsg = configuration.GetPropertyValue(Of String)("ObrigatorioMsg", String.Empty),
                        .ItemTextDataSource = configuration.GetPropertyValue(Of String)("ItemTextDataSource", String.Empty),
                        .ItemValueDataSource = configuration.GetPropertyValue(Of String)("ItemValueDataSource", String.Empty),
                        .FilterDistinctText = configuration.GetPropertyValue(Of Boolean)("FilterDistinctText", False),
                        .FilterDistinctValue = configuration.GetPropertyValue(Of Boolean)("FilterDistinctValue", False),
                        .Collection = configuration.Collection,
                        .EditAccessList = configuration.GetPropertyValue(Of String)("AC_EDIT", String.Empty),
                        .ViewAccessList = configuration.GetPropertyValue(Of String)("AC_VIEW", String.Empty),
                        .EnableAutoComplete = configuration.GetPropertyValue(Of Boolean)("AutoComplete", False)
                        }
    End Function

    Public Overrides Function GetFieldConfig(configuration As Interfaces.IControlConfig) As Object
        ' Callers that only see the base type get the same object GetConfiguration builds.
        Return GetConfiguration(configuration)
    End Function

    Public Overrides Function GetValidators(configuration As Interfaces.IControlConfig) As Generic.IEnumerable(Of Structs.ValidationConfig)

        ' Passes Nothing as the second argument, where ZFormChild passes a path to its hidden item
        ' counter.
        Return Tools.GetRequiredValidator(configuration, Nothing)
    End Function

    ''' <summary>
    ''' Serializable marks the class for runtime serialization, so whatever object is placed in
    ''' Collection must also be serializable for an instance to serialize.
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
        ''' <summary>
        ''' Holds the text read from the property bag as is; "Value" is used only when the key is
        ''' absent.
        ''' </summary>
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
        ''' <summary>
        ''' Fixed list items; when this holds at least one item, ValidateConfig ignores the
        ''' data-source fields.
        ''' </summary>
        Public Property Collection As IEnumerable(Of Structs.ControlConfig.CollectionItem)
        Public Property EnableAutoComplete As Boolean
    End Class

End Class

End Namespace
