' Describes the label field: fixed designer metadata, the register directive and tag for the
' ZFLabel server control, and a minimal settings object. IsDBField returns False, so the label is
' not treated as a database field, and SetupConfiguration shows only the access and default value
' panels, giving the default value caption a glossary text. GetFieldConfig copies six identifying
' and text values into the nested serializable Configuration; this class overrides no validators
' or value checks.
Imports System.Web.UI
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Providers.ControlProviderBase
Imports System.Web.UI.WebControls

Namespace ControlDefinitions
  Public Class ZLabel
    Inherits Lorvavex.Forms.Providers.ControlProviderBase

    Public Const MODULEID As String = "6EEBABA1-68CA-4B76-A6F6-3559880A2E3F"

    Public Overrides ReadOnly Property Identifier As String
      Get
        Return MODULEID
      End Get
    End Property

    Public Overrides ReadOnly Property Titulo As String
      Get
        Return Management.MngGlossary.GetText("label")
      End Get
    End Property

    Public Overrides ReadOnly Property NomeControle As String
      Get
        Return "Label"
      End Get
    End Property

    Public Overrides ReadOnly Property Icone As String
      Get
        Return "label.gif"
      End Get
    End Property

    Public Overrides ReadOnly Property ImagemControle As String
      Get
        Return "label.png"
      End Get
    End Property

    Public Overrides ReadOnly Property Category As String
      Get
        Return "01-Text"
      End Get
    End Property

    Public Overrides ReadOnly Property ItemOrder As Integer
      Get
        Return 2
      End Get
    End Property

    Public Overrides ReadOnly Property IsDBField As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides ReadOnly Property ControlDeclarations As IEnumerable(Of String)
      Get
        ' Registers the twu prefix against a namespace in the Toolbox assembly, so ZFLabel comes
        ' from a compiled server control rather than a user control file.
        Return New String() {
          "<%@ Register TagPrefix=""twu"" Namespace=""Lorvavex.Forms.Toolbox.ServerControls"" Assembly=""Lorvavex.Forms.Toolbox"" %>"
        }
      End Get
    End Property

    Public Overrides ReadOnly Property ControlTag As String
      Get
        ' The {0} placeholder receives the field's id.
        Return "<twu:ZFLabel id=""{0}"" runat=""server"" />"
      End Get
    End Property

    Public Overrides Sub SetupConfiguration(ctrls As Dictionary(Of String, Control))
      If ctrls.ContainsKey("pnlacessar") Then
        ctrls("pnlacessar").Visible = True
      End If

      If ctrls.ContainsKey("pnldefaultvalue") Then
        ctrls("pnldefaultvalue").Visible = True
      End If

      ' Reuses the default value panel under a different caption; the cast throws if defValueLbl
      ' is not a Label.
      If ctrls.ContainsKey("defValueLbl") Then
        CType(ctrls("defValueLbl"), Label).Text = Management.MngGlossary.GetText("T51")
      End If
    End Sub

    Public Overrides ReadOnly Property ContextMode As ControlContextUsage
      Get
        Return ControlContextUsage.KeepOriginal
      End Get
    End Property

    ''' <summary>
    ''' Only identity and text values are copied; any other settings stored on the field are ignored
    ''' for labels.
    ''' </summary>
    Public Overrides Function GetFieldConfig(configuration As IControlConfig) As Object
      Return New Configuration() With {
        .Apelido = configuration.Apelido,
        .DefaultValue = configuration.DefaultValue,
        .Identifier = configuration.Identifier,
        .ModuleIdentifier = configuration.ModuleIdentifier,
        .ParentIdentifier = configuration.ParentIdentifier,
        .Titulo = configuration.Titulo
      }
    End Function

    <Serializable>
    Public Class Configuration
      Public Property Identifier As String
      Public Property ModuleIdentifier As String
      Public Property Apelido As String
      Public Property Titulo As String
      Public Property DefaultValue As String
      Public Property ParentIdentifier As String
    End Class
  End Class
End Namespace
