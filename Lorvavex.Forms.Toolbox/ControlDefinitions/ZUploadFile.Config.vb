' ZUploadFile describes a file-upload field to the form framework through the ControlProviderBase
' overrides. It supplies the field's identifier, glossary title and icons, plus the register
' directive and tag template that place the ZFUploadFile user control on a page.
' SetupConfiguration turns on the editor panels that apply to this field. GetConfiguration builds
' a serializable Configuration from the shared IControlConfig members and from named extra
' properties, each with a default, and GetFieldConfig returns that object. GetValidators makes the
' required check target the hidden file-name field inside the user control.
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Structs

Namespace ControlDefinitions
    Public Class ZUploadFile
        Inherits Providers.ControlProviderBase

        ''' <summary>
        ''' Identifier returns this constant, so every instance of this provider reports the same
        ''' value.
        ''' </summary>
        Public Const MODULEID As String = "DE8A3AAA-D888-4117-860A-7CDE4DF3F3E3"

        Public Overrides ReadOnly Property Identifier As String
            Get
                Return MODULEID
            End Get
        End Property

        Public Overrides ReadOnly Property Titulo As String
            Get
                ' The title is looked up in the glossary under "uploadfile", so its text comes
                ' from MngGlossary and is not fixed here.
                Return MngGlossary.GetText("uploadfile")
            End Get
        End Property

        Public Overrides ReadOnly Property NomeControle As String
            Get
                Return "UpLoad"
            End Get
        End Property

        Public Overrides ReadOnly Property Icone As String
            Get
                Return "upload.gif"
            End Get
        End Property

        Public Overrides ReadOnly Property ImagemControle As String
            Get
                Return "upload.png"
            End Get
        End Property

        Public Overrides ReadOnly Property Category As String
            Get
                Return "01-Text"
            End Get
        End Property

        Public Overrides ReadOnly Property ItemOrder As Integer
            Get
                Return 3
            End Get
        End Property

        Public Overrides ReadOnly Property ControlDeclarations As IEnumerable(Of String)
            Get
                ' This directive registers the ffc prefix and the ZFUploadFile tag name, which
                ' must match the tag that ControlTag writes.
                Return New String() {"<%@ Register Src=""~/WFControls/LorvavexForms/ZFUploadFile.ascx"" TagPrefix=""ffc"" TagName=""ZFUploadFile"" %>"}
            End Get
        End Property

        Public Overrides ReadOnly Property ControlTag As String
            Get
                ' {0} is a composite-format placeholder for the control id; formatting with "doc1"
                ' gives id="doc1".
                Return "<ffc:ZFUploadFile id=""{0}"" runat=""server"" />"
            End Get
        End Property

        Public Overrides ReadOnly Property ContextMode As ControlContextUsage
            Get
                Return ControlContextUsage.None
            End Get
        End Property

        ''' <summary>
        ''' Panels are only ever made visible, never hidden. Keys missing from the dictionary are
        ''' skipped, so a dictionary that lacks some of these eight names is accepted.
        ''' </summary>
        Public Overrides Sub SetupConfiguration(ctrls As Dictionary(Of String, System.Web.UI.Control))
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
            If ctrls.ContainsKey("pnleditar") Then
                ctrls("pnleditar").Visible = True
            End If
            If ctrls.ContainsKey("pnlexcluir") Then
                ctrls("pnlexcluir").Visible = True
            End If
            If ctrls.ContainsKey("phfilecontrols") Then
                ctrls("phfilecontrols").Visible = True
            End If
            If ctrls.ContainsKey("pnldbmaxlenght") Then
                ctrls("pnldbmaxlenght").Visible = True
            End If
        End Sub

        ''' <summary>
        ''' This method is Shared, so no provider instance is needed. The access lists, extensions,
        ''' file name and required message default to an empty string, DefaultVisibility defaults to
        ''' True and DisableAfterEdit to False when the named property is absent.
        ''' </summary>
        Public Shared Function GetConfiguration(configuration As IControlConfig) As ZUploadFile.Configuration
            Return New ZUploadFile.Configuration With {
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
                .DeleteAccessList = configuration.GetPropertyValue(Of String)("AC_DELETE", String.Empty),
                .EditAccessList = configuration.GetPropertyValue(Of String)("AC_EDIT", String.Empty),
                .ViewAccessList = configuration.GetPropertyValue(Of String)("AC_VIEW", String.Empty),
                .DefaultVisibility = configuration.GetPropertyValue(Of Boolean)("DefaultVisibility", True),
                .DisableAfterEdit = configuration.GetPropertyValue(Of Boolean)("DisableAfterEdit", False),
                .Extensoes = configuration.GetPropertyValue(Of String)("Extensoes", String.Empty),
                .FileName = configuration.GetPropertyValue(Of String)("FileName", String.Empty),
                .ObrigatorioMsg = configuration.GetPropertyValue(Of String)("ObrigatorioMsg", String.Empty)
            }
        End Function

        Public Overrides Function GetFieldConfig(configuration As IControlConfig) As Object
            Return GetConfiguration(configuration)
        End Function

        Public Overrides Function GetValidators(configuration As IControlConfig) As IEnumerable(Of ValidationConfig)
            ' The validated control id is "<Identifier>$hidfileName"; for Identifier "doc1" it is
            ' "doc1$hidfileName". It uses the ASP.NET naming-container separator, so the check
            ' applies to the hidden file-name field and not to the user control itself.
            Return Tools.GetRequiredValidator(configuration, String.Format("{0}$hidfileName", configuration.Identifier))
        End Function

        ''' <summary>
        ''' A flat property bag marked Serializable, so instances can be serialized.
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
            Public Property FileName As String
            Public Property Extensoes As String
            Public Property DefaultVisibility As Boolean
            Public Property DisableAfterEdit As Boolean
            Public Property ObrigatorioMsg As String
            Public Property ViewAccessList As String
            Public Property EditAccessList As String
            Public Property DeleteAccessList As String
        End Class

    End Class
End Namespace
