' Describes a radio button list for the form designer toolbox: fixed metadata such as identifier,
' glossary title, icons, category and order, plus the page directive and tag that place a
' twu:ZFRadioButtonList server control. SetupConfiguration shows the designer panels this control
' uses. ValidateConfig accepts a setup only when it has items or both data source fields.
' GetFieldConfig copies the IControlConfig values into the nested Configuration, filling in
' defaults for missing properties. GetValidators hands required-field checking to Tools.
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Providers
Imports Lorvavex.Forms.Structs

Namespace ControlDefinitions
Public Class ZRadioButtonList
    Inherits ControlProviderBase

    ''' <summary>
    ''' Fixed GUID string returned by Identifier, so every instance of this definition reports the
    ''' same identifier.
    ''' </summary>
    Public Const MODULEID As String = "9949BEEF-D317-4456-89D4-94527291FBD4"

    Public Overrides ReadOnly Property Identifier As String
        Get
            Return MODULEID
        End Get
    End Property

    Public Overrides ReadOnly Property Titulo As String
        Get
            ' The title is looked up through MngGlossary by the key "radiobuttonlist" each time it
            ' is read, not stored here.
            Return MngGlossary.GetText("radiobuttonlist")
        End Get
    End Property

    Public Overrides ReadOnly Property NomeControle As String
        Get
            Return "Radio"
        End Get
    End Property

    Public Overrides ReadOnly Property Icone As String
        Get
            Return "radio.gif"
        End Get
    End Property

    Public Overrides ReadOnly Property ImagemControle As String
        Get
            Return "radio.png"
        End Get
    End Property

    Public Overrides ReadOnly Property Category As String
        Get
            Return "02-SingleSelection"
        End Get
    End Property

    Public Overrides ReadOnly Property ItemOrder As Integer
        Get
            Return 2
        End Get
    End Property

    Public Overrides ReadOnly Property ControlDeclarations As IEnumerable(Of String)
        Get
            ' Registers the twu tag prefix for the Lorvavex.Forms.Toolbox.ServerControls
            ' namespace, which ControlTag's prefix needs in order to resolve on the page.
            Return {
                "<%@ Register TagPrefix=""twu"" Namespace=""Lorvavex.Forms.Toolbox.ServerControls"" Assembly=""Lorvavex.Forms.Toolbox"" %>"
            }
        End Get
    End Property

    Public Overrides ReadOnly Property ControlTag As String
        Get
            ' The {0} slot is where the control's id goes, for example "{0}" becoming "Field1"
            ' yields id="Field1".
            Return "<twu:ZFRadioButtonList id=""{0}"" runat=""server"" />"
        End Get
    End Property

    Public Overrides ReadOnly Property ContextMode As ControlContextUsage
        Get
            ' Both, unlike definitions that report only Value.
            Return ControlContextUsage.Both
        End Get
    End Property

    ''' <summary>
    ''' Only switches panels on and never hides any. Each key is checked first, so a dictionary
    ''' without a panel skips it instead of raising KeyNotFoundException.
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

        ' Layout panels for the columns and direction that GetFieldConfig reads as RepeatColums
        ' and RepeatDirection.
        If ctrls.ContainsKey("pnlrepeatcolumns") Then ctrls("pnlrepeatcolumns").Visible = True
        If ctrls.ContainsKey("pnlrepeatdirection") Then ctrls("pnlrepeatdirection").Visible = True


        If ctrls.ContainsKey("pnleditar") Then ctrls("pnleditar").Visible = True
        If ctrls.ContainsKey("pnldbmaxlenght") Then ctrls("pnldbmaxlenght").Visible = True

        If ctrls.ContainsKey("pnlselectdatasource") Then ctrls("pnlselectdatasource").Visible = True
    End Sub

    Public Overrides Function ValidateConfig(configuration As IControlConfig) As Boolean
        ' A non-empty item collection is enough by itself. When Collection is Nothing, the
        ' null-conditional yields Nothing, which If treats as False, so the data source check
        ' runs.
        If configuration.Collection?.Any Then Return True
        ' Without items, both data source names must be non-blank. For example, text "Name" with
        ' value "" returns False.
        If String.IsNullOrWhiteSpace(configuration.GetPropertyValue(Of String)("ItemTextDataSource", String.Empty)) OrElse
           String.IsNullOrWhiteSpace(configuration.GetPropertyValue(Of String)("ItemValueDataSource", String.Empty)) Then Return False

        Return True
    End Function

    Public Overrides Function GetFieldConfig(configuration As IControlConfig) As Object
        ' Missing properties take the defaults given here: Sorted True, SelectBy "Value",
        ' DefaultVisibility True, DisableAfterEdit False, RepeatColums 0. AC_VIEW and AC_EDIT fill
        ' the access lists. RepeatDirection is Horizontal only when the stored value equals
        ' "Horizontal" or is absent. Any other value, such as "Vertical" or a stray word, gives
        ' Vertical.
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
            .RepeatDirection = If(configuration.GetPropertyValue(Of String)("RepeatDirection", "Horizontal") = "Horizontal", Web.UI.WebControls.RepeatDirection.Horizontal, Web.UI.WebControls.RepeatDirection.Vertical),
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
        ' Passes Nothing as the second argument, so only the required check built by Tools
        ' applies.
        Return Tools.GetRequiredValidator(configuration, Nothing)
    End Function

    ''' <summary>
    ''' Serializable flat snapshot returned by GetFieldConfig. Any object put in Collection must
    ''' itself be serializable for serializers that honour this attribute.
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
        Public Property RepeatDirection As Web.UI.WebControls.RepeatDirection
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
