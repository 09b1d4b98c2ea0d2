' Defines the toolbox provider for a container element rendered by the ZFDIV server control.
' Unlike field controls, it emits an opening tag that receives the instance id and a separate
' closing tag, so other controls can be placed between them. It reports that it is not a database
' field and is hidden from the form grid. SetupConfiguration exposes only the tooltip, access,
' edit and div panels. ValidateConfig requires a condition when the visibility mode is
' conditional, and GetFieldConfig copies the core fields plus visibility, access and tooltip
' settings into the nested serializable Configuration.
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Providers
Imports Lorvavex.Forms.Structs

Namespace ControlDefinitions
    Public Class ZDIV
        Inherits ControlProviderBase
        Public Const MODULEID As String = "7EF7C972-91A5-49AB-82A0-B7AFD7AED5B1"
        Public Overrides ReadOnly Property Identifier As String
            Get
                Return MODULEID
            End Get
        End Property

        Public Overrides ReadOnly Property Titulo As String
            Get
                Return MngGlossary.GetText("div")
            End Get
        End Property
        Public Overrides ReadOnly Property NomeControle As String
            Get
                Return "DIV"
            End Get
        End Property
        Public Overrides ReadOnly Property Icone As String
            Get
                Return "div.gif"
            End Get
        End Property
        Public Overrides ReadOnly Property ImagemControle As String
            Get
                Return ""
            End Get
        End Property
        Public Overrides ReadOnly Property Category As String
            Get
                Return "01-Text"
            End Get
        End Property
        Public Overrides ReadOnly Property ItemOrder As Integer
            Get
                Return 4
            End Get
        End Property
        ''' <summary>
        ''' Not a database field, which fits a Configuration that carries no DBType, DBMaxLenght or
        ''' DefaultValue.
        ''' </summary>
        Public Overrides ReadOnly Property IsDBField As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property ControlDeclarations As IEnumerable(Of String)
            Get
                ' Registers this assembly's server-control namespace under the twu prefix, which
                ' both ControlTag and ClosingTag depend on.
                Return New String() {"<%@ Register TagPrefix=""twu"" Namespace=""Lorvavex.Forms.Toolbox.ServerControls"" Assembly=""Lorvavex.Forms.Toolbox"" %>"}
            End Get
        End Property

        Public Overrides ReadOnly Property ControlTag As String
            Get
                ' Opening tag only; {0} receives the instance id, and ClosingTag must be written
                ' after the contained controls, e.g. <twu:ZFDIV id="divA" runat="server"> ...
                ' </twu:ZFDIV>.
                Return "<twu:ZFDIV id=""{0}"" runat=""server"">"
            End Get
        End Property

        Public Overrides ReadOnly Property ClosingTag As String
            Get
                Return "</twu:ZFDIV>"
            End Get
        End Property

        Public Overrides ReadOnly Property ContextMode As ControlContextUsage
            Get
                ' Container marks this provider as one that holds other controls between its
                ' opening and closing tags.
                Return ControlContextUsage.Container
            End Get
        End Property

        Public Overrides ReadOnly Property ShowOnFormGrid As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides Sub SetupConfiguration(ctrls As Dictionary(Of String, Web.UI.Control))
            If ctrls.ContainsKey("pnltooltip") Then
                ctrls("pnltooltip").Visible = True
            End If
            If ctrls.ContainsKey("pnlacessar") Then
                ctrls("pnlacessar").Visible = True
            End If
            If ctrls.ContainsKey("pnleditar") Then
                ctrls("pnleditar").Visible = True
            End If
            If ctrls.ContainsKey("pnldivcontrols") Then
                ctrls("pnldivcontrols").Visible = True
            End If
            ' Removes the onkeyup handler from the alias text box, so typing there no longer runs
            ' the client script attached to it. DirectCast throws InvalidCastException if that
            ' entry is not a WebControl.
            If ctrls.ContainsKey("txtApelido") Then
                DirectCast(ctrls("txtApelido"), Web.UI.WebControls.WebControl).Attributes.Remove("onkeyup")
            End If
        End Sub

        Public Overrides Function ValidateConfig(configuration As IControlConfig) As Boolean
            ' Invalid only when VisibilityMode is CONDITIONAL and ConditionalShow is blank. A
            ' missing VisibilityMode defaults to DIV, which passes. Equals compares ordinally and
            ' is case-sensitive, so "conditional" in lower case does not require a condition.
            If configuration.GetPropertyValue(Of String)("VisibilityMode", "DIV").Equals("CONDITIONAL") AndAlso String.IsNullOrWhiteSpace(configuration.GetPropertyValue(Of String)("ConditionalShow", String.Empty)) Then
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
            ' Unlike the data-field providers, it copies no DB type, length, required flag or
            ' default value. VisibilityMode defaults to DIV and ConditionalShow to empty, the same
            ' defaults ValidateConfig uses, so both read an unset property the same way.
            Return New Configuration With {.Apelido = configuration.Apelido, .Enabled = configuration.Enabled,
                .Identifier = configuration.Identifier, .ModuleIdentifier = configuration.ModuleIdentifier,
                .ParentIdentifier = configuration.ParentIdentifier, .Titulo = configuration.Titulo,
                .VisibilityMode = configuration.GetPropertyValue(Of String)("VisibilityMode", "DIV"),
                .ConditionalShow = configuration.GetPropertyValue(Of String)("ConditionalShow", String.Empty),
                .ViewAccessList = configuration.GetPropertyValue(Of String)("AC_VIEW", String.Empty),
                .EditAccessList = configuration.GetPropertyValue(Of String)("AC_EDIT", String.Empty),
                .ToolTip = configuration.GetPropertyValue(Of String)("ToolTip", String.Empty)}
        End Function

        ''' <summary>
        ''' Serializable settings object returned by GetFieldConfig and read as the final
        ''' configuration class of the DIV control.
        ''' </summary>
        <Serializable>
        Public Class Configuration

            Public Property Identifier As String
            Public Property ModuleIdentifier As String
            Public Property Apelido As String
            Public Property Titulo As String
            Public Property Enabled As Boolean
            Public Property ParentIdentifier As String
            Public Property ToolTip As String
            Public Property ViewAccessList As String
            Public Property EditAccessList As String
            Public Property VisibilityMode As String
            Public Property ConditionalShow As String
        End Class

    End Class
End Namespace
