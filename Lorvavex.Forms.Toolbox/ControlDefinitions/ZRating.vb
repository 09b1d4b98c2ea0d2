' Describes a rating control for the form designer toolbox: its identifier, glossary title, icons,
' its place in the "07-Misc" category, and the page directive and tag that place a twu:ZFRating
' server control. SetupConfiguration shows the designer panels it uses. ValidateConfig accepts a
' setup only when it has items or both data source fields. GetFieldConfig copies IControlConfig
' values and defaults into the nested Configuration. GetValidators delegates required-field
' checking to Tools.
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Providers
Imports Lorvavex.Forms.Structs

Namespace ControlDefinitions
Public Class ZRating
    Inherits ControlProviderBase

    ''' <summary>
    ''' Fixed GUID string returned by Identifier for every instance.
    ''' </summary>
    Public Const MODULEID As String = "CA814178-4AA3-4AF6-B6EC-660F453EEBCC"

    Public Overrides ReadOnly Property Identifier As String
        Get
            Return MODULEID
        End Get
    End Property

    Public Overrides ReadOnly Property Titulo As String
        Get
            ' The title comes from MngGlossary under the key "rating" on each read.
            Return MngGlossary.GetText("rating")
        End Get
    End Property

    Public Overrides ReadOnly Property NomeControle As String
        Get
            Return "Rating"
        End Get
    End Property

    Public Overrides ReadOnly Property Icone As String
        Get
            Return "rating.gif"
        End Get
    End Property

    Public Overrides ReadOnly Property ImagemControle As String
        Get
            Return "rating.png"
        End Get
    End Property

    Public Overrides ReadOnly Property Category As String
        Get
            Return "07-Misc"
        End Get
    End Property

    Public Overrides ReadOnly Property ItemOrder As Integer
        Get
            Return 2
        End Get
    End Property

    Public Overrides ReadOnly Property ControlDeclarations As IEnumerable(Of String)
        Get
            ' Registers the twu prefix that ControlTag uses, so the page can resolve twu:ZFRating.
            Return {
                "<%@ Register TagPrefix=""twu"" Namespace=""Lorvavex.Forms.Toolbox.ServerControls"" Assembly=""Lorvavex.Forms.Toolbox"" %>"
            }
        End Get
    End Property

    Public Overrides ReadOnly Property ControlTag As String
        Get
            ' The id value fills {0}, for example "Score" giving id="Score".
            Return "<twu:ZFRating id=""{0}"" runat=""server"" />"
        End Get
    End Property

    Public Overrides ReadOnly Property ContextMode As ControlContextUsage
        Get
            ' Value only, whereas the radio button list definition reports Both.
            Return ControlContextUsage.Value
        End Get
    End Property

    ''' <summary>
    ''' Only sets panels visible and skips keys the dictionary lacks. No repeat column or direction
    ''' panels are shown for this control.
    ''' </summary>
    Public Overrides Sub SetupConfiguration(ctrls As Dictionary(Of String, Web.UI.Control))
        If ctrls.ContainsKey("pnltooltip") Then ctrls("pnltooltip").Visible = True
        If ctrls.ContainsKey("pnlsensibledata") Then ctrls("pnlsensibledata").Visible = True
        If ctrls.ContainsKey("phcontentcontrols") Then ctrls("phcontentcontrols").Visible = True
        If ctrls.ContainsKey("pnlacessar") Then ctrls("pnlacessar").Visible = True
        If ctrls.ContainsKey("pnldefaultvisibility") Then ctrls("pnldefaultvisibility").Visible = True

        If ctrls.ContainsKey("pnldefaultvalue") Then ctrls("pnldefaultvalue").Visible = True
        If ctrls.ContainsKey("pnldatasource") Then ctrls("pnldatasource").Visible = True
        If ctrls.ContainsKey("phitems") Then ctrls("phitems").Visible = True

        If ctrls.ContainsKey("pnleditar") Then ctrls("pnleditar").Visible = True
        If ctrls.ContainsKey("pnldbmaxlenght") Then ctrls("pnldbmaxlenght").Visible = True

        If ctrls.ContainsKey("pnlselectdatasource") Then ctrls("pnlselectdatasource").Visible = True
    End Sub

    Public Overrides Function ValidateConfig(configuration As IControlConfig) As Boolean
        ' Non-empty items suffice. A Nothing collection makes the null-conditional yield Nothing,
        ' read as False, so the data source names are then checked.
        If configuration.Collection?.Any Then Return True
        ' Both names must be non-blank when there are no items. For example, text "" with value
        ' "Id" returns False.
        If String.IsNullOrWhiteSpace(configuration.GetPropertyValue(Of String)("ItemTextDataSource", String.Empty)) OrElse
           String.IsNullOrWhiteSpace(configuration.GetPropertyValue(Of String)("ItemValueDataSource", String.Empty)) Then Return False

        Return True
    End Function

    Public Overrides Function GetFieldConfig(configuration As IControlConfig) As Object
        ' Absent properties fall back to Sorted True, SelectBy "Value", DefaultVisibility True,
        ' DisableAfterEdit False, RepeatColums 0 and empty strings. AC_VIEW and AC_EDIT fill
        ' ViewAccessList and EditAccessList. No RepeatDirection is read here.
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
            .RepeatColums = configuration.GetPropertyValue(Of Integer)("RepeatColums", 0),
            .Sorted = (configuration.GetPropertyValue(Of Boolean)("Sorted", True)),
            .SelectBy = (configuration.GetPropertyValue(Of String)("SelectBy", "Value")),
            .DefaultVisibility = (configuration.GetPropertyValue(Of Boolean)("DefaultVisibility", True)),
            .DisableAfterEdit = (configuration.GetPropertyValue(Of Boolean)("DisableAfterEdit", False)),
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

    Public Overrides Function GetValidators(configuration As IControlConfig) As IEnumerable(Of ValidationConfig)
        ' Nothing as the second argument leaves only the required check that Tools builds from the
        ' configuration.
        Return Tools.GetRequiredValidator(configuration, Nothing)
    End Function

    ''' <summary>
    ''' Serializable snapshot returned by GetFieldConfig. It has the same members as the radio
    ''' button list's Configuration except RepeatDirection. Objects stored in Collection must be
    ''' serializable for attribute-based serializers to accept it.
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
        Public Property RepeatColums As Integer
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
        Public Property Collection As IEnumerable(Of Structs.ControlConfig.CollectionItem)
    End Class

End Class
End Namespace
