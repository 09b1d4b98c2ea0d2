' Wraps a TextBox as a form field. It finds its enclosing IFormModule by walking up the parent
' chain, loads its own configuration from that module by its ID, and uses that configuration for
' setup, postback behaviour, default values and display formatting. Both lookups are cached after
' the first non-null result, so the control must already sit inside the module's control tree
' before these members run. Its ID must also match the stored configuration.
Imports Lorvavex.Forms
Imports Lorvavex.Forms.Toolbox.ControlDefinitions
Imports Lorvavex.Forms.Toolbox.ServerControls
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Structs
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace ServerControls

  Public Class ZFTextbox : Inherits TextBox : Implements IFormControl

#Region "Variables"
    ''' <summary>
    ''' Cached ancestor module. It stays Nothing if no ancestor implements IFormModule, and in that
    ''' case the parent walk repeats on every access.
    ''' </summary>
    Private _FormControl As IFormModule = Nothing
    Private _ControlConfig As ZTextbox.Configuration
#End Region

#Region "Properties"
    Private ReadOnly Property FormControl As IFormModule
      Get
        If _FormControl Is Nothing Then
          Dim actualControl As Control = Me.Parent
          ' Stops at the first ancestor implementing IFormModule, or at Nothing once it passes the
          ' root.
          While actualControl IsNot Nothing AndAlso TypeOf (actualControl) IsNot IFormModule
            actualControl = actualControl.Parent
          End While
          _FormControl = actualControl
        End If
        Return _FormControl
      End Get
    End Property

    Private ReadOnly Property ControlConfig As ZTextbox.Configuration
      Get
        If _ControlConfig Is Nothing Then
          ' FormControl is Nothing when no module ancestor exists, so this call throws in that
          ' case.
          _ControlConfig = FormControl.GetControlConfig(Me.ID)
        End If
        Return _ControlConfig
      End Get
    End Property
#End Region

#Region "IFormControl Required Methods"
    ' IFormControl Base
    Public Property ControlValue As Object Implements IFormControl.ControlValue
      Get
        Return Me.Text
      End Get
      Set(value As Object)
        SetControlValue(value)
      End Set
    End Property

    Public Property ControlText As String Implements IFormControl.ControlText
      Get
        ' No display text is ever exposed, and the setter discards whatever it is given.
        Return Nothing
      End Get
      Set(value As String)
      End Set
    End Property

    Private ReadOnly Property isEnabled As Boolean Implements IFormControl.IsEnabled
      Get
        Return Me.Enabled
      End Get
    End Property

    Public Sub SetControlClass(cssClass As String) Implements IFormControl.SetControlClass
      WebControlExtensions.SetControlCSS(Me, cssClass)
    End Sub

    Public Sub SetAutoPostback(isEnabled As Boolean) Implements IFormControl.SetAutoPostback
      ' Decimal and date fields get a blur-driven postback instead of AutoPostBack, so the
      ' isEnabled argument has no effect for them.
      If Not ControlConfig Is Nothing AndAlso Not String.IsNullOrWhiteSpace(ControlConfig.DBType) Then
        If ControlConfig.DBType.Equals("DECIMAL", StringComparison.OrdinalIgnoreCase) OrElse ControlConfig.DBType.ToLower.StartsWith("date") Then
          ' The script stores the last seen value per element id in window.formBlurFields, so
          ' leaving the field without changing it does nothing. A changed value restarts one
          ' shared 200 ms timer, so quick blurs across several fields end in a single postback
          ' targeting this control's UniqueID plus "$txtBox".
          Me.Attributes.Add("onblur", "window.formBlurFields = window.formBlurFields || {}; if(window.formBlurFields[this.id] !== this.value){window.formBlurFields[this.id] = this.value; if(window.formsBlurTimer){clearTimeout(window.formsBlurTimer);window.formsBlurTimer=null;} window.formsBlurTimer = setTimeout('__doPostBack(\'" & Me.UniqueID & "$txtBox\',\'\')', 200);}")
          Exit Sub
        End If
      End If

      Me.AutoPostBack = isEnabled
    End Sub

    Public Sub SetControlAttribute(attributeName As String, attributeValue As String) Implements IFormControl.SetControlAttribute
      WebControlExtensions.SetControlAtt(Me, attributeName, attributeValue)
    End Sub

    Public Sub ToggleEnabled(isEnabled As Boolean) Implements IFormControl.ToggleEnabled
      Me.Enabled = isEnabled
    End Sub

    Public Event ControlChanged(sender As Control, newValue As Object) Implements IFormControl.ControlChanged

    Private Sub ZFTextbox_TextChanged(sender As Object, e As EventArgs) Handles Me.TextChanged
      RaiseEvent ControlChanged(Me, Text)
    End Sub
#End Region

    Private Sub ZFTextbox_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
      TextboxExtensions.FixStringFormat(Me, ControlConfig)
    End Sub

    Public Sub SetupControl(isFormPostback As Boolean) Implements IFormControl.SetupControl
      ' The dependency string is built here and passed to the shared setup together with the
      ' configuration.
      TextboxExtensions.SetupConfig(Me, ControlConfig, GetDependencyConfig)
    End Sub

    ''' <summary>
    ''' Gets the configuration for the Dependency fields for a SetupControl
    ''' </summary>
    ''' <returns>Dependency config for the JS (if any)</returns>
    Private Function GetDependencyConfig() As String
      Dim ddConfig As String = String.Empty

      ' Only enabled fields whose DBType starts with "datetime" get a dependency string, and all
      ' others return empty.
      If Enabled AndAlso ControlConfig.DBType.ToLower.StartsWith("datetime") Then
        If Not String.IsNullOrWhiteSpace(ControlConfig.DateStart) Then
          Dim datestart As String = ControlConfig.DateStart
          ' A bound containing "%" or parsing as a date is taken as a literal value. Any other
          ' value is matched against control Identifiers, and the matching control's Apelido is
          ' used.
          If Not datestart.Contains("%") AndAlso Not IsDate(datestart) Then
            Dim configDef = (From c In FormControl.ControlsConfig
                             Where c.Identifier.Equals(datestart)
                             Select c).FirstOrDefault
            If configDef IsNot Nothing Then
              ddConfig = configDef.Apelido
            End If
          End If
        End If
        If Not String.IsNullOrWhiteSpace(ControlConfig.DateEnd) Then
          Dim dateend As String = ControlConfig.DateEnd
          If Not dateend.Contains("%") AndAlso Not IsDate(dateend) Then
            Dim configDef = (From c In FormControl.ControlsConfig
                             Where c.Identifier.Equals(dateend)
                             Select c).FirstOrDefault
            If configDef IsNot Nothing Then
              ' The end alias is always preceded by the separator, even when no start alias was
              ' found.
              ddConfig = $"{ddConfig}|{configDef.Apelido}"
            End If
          End If
        End If
        ' Pads the missing side with "-" so the result reads "start|end". Start A only gives
        ' "A|-"; end B only gives "|B" and then "-|B"; both give "A|B"; neither leaves the string
        ' empty.
        If Not String.IsNullOrWhiteSpace(ddConfig) Then
          If Not ddConfig.Contains("|") Then
            ddConfig = $"{ddConfig}|-"
          End If
          If ddConfig.StartsWith("|") Then
            ddConfig = $"-{ddConfig}"
          End If
        End If
      End If

      Return ddConfig
    End Function

    ''' <summary>
    ''' Setup the value for a Control based on the type of value
    ''' </summary>
    ''' <param name="newValue">Value to be set on the control (considering the type to convert)</param>
    Private Sub SetControlValue(newValue As String)
      Me.Text = newValue
    End Sub

    ''' <summary>
    ''' Updates the DS dependent (if any) values based on selections on the form
    ''' </summary>
    ''' <param name="dsName">Name of the DS as defined on the Form/DS</param>
    Public Sub UpdateDataSourceValues(dsName As String) Implements IFormControl.UpdateDataSourceValues
      ' dsName is not consulted here. Any non-blank DefaultValue is resolved through the module
      ' and overwrites the current text.
      If Not String.IsNullOrWhiteSpace(ControlConfig.DefaultValue) Then
        Me.Text = FormControl.GetDataSourceValue(ControlConfig.DefaultValue)
      End If
    End Sub

  End Class

End Namespace
