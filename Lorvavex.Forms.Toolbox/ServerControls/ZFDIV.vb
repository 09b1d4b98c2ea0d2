' A Panel whose output depends on the VisibilityMode in its configuration, compiled only when
' NETFRAMEWORK is defined: a styled div, a hidden div, a fieldset with legend, or a conditionally
' hidden div. The configuration is fetched once from the enclosing form module by this control's
' ID. SetupControl applies the mode and Render handles the fieldset case. In conditional mode,
' CheckVisibility reads a data source value, and UpdateDataSourceValues re-runs it. Disabling the
' panel cascades to every control configured with this panel as its parent.
#If NETFRAMEWORK Then

Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Lorvavex.Forms.Interfaces


Namespace ServerControls
    <ValidationProperty("ID")>
    Public Class ZFDIV
        Inherits Panel
        Implements IFormControl

        Private _FormControl As IFormModule = Nothing
        Private _ControlConfig As ControlDefinitions.ZDIV.Configuration

#Region "Declarations"

        ''' <summary>
        ''' Same upward parent search as the other form controls, cached once found.
        ''' </summary>
        Private ReadOnly Property FormControl As IFormModule
            Get
                If _FormControl Is Nothing Then
                    Dim ctrl As Control = Parent

                    While ctrl IsNot Nothing AndAlso Not TypeOf ctrl Is IFormModule
                        ctrl = ctrl.Parent
                    End While

                    _FormControl = ctrl
                End If

                Return _FormControl
            End Get
        End Property
        ''' <summary>
        ''' Needs FormControl to resolve, since the lookup goes through the module using this
        ''' control's ID.
        ''' </summary>
        Private ReadOnly Property ControlConfig As ControlDefinitions.ZDIV.Configuration
            Get
                If _ControlConfig Is Nothing Then _ControlConfig = FormControl.GetControlConfig(Me.ID)

                Return _ControlConfig
            End Get
        End Property

#End Region


#Region "Implemented Interface"

        Public Event ControlChanged As IFormControl.ControlChangedEventHandler Implements IFormControl.ControlChanged

        Public Sub SetControlClass(cssClass As String) Implements IFormControl.SetControlClass
            Me.SetControlCSS(cssClass)
        End Sub

        Public Property ControlValue As Object Implements IFormControl.ControlValue
            Get
                Return Nothing
            End Get
            Set(value As Object)
            End Set
        End Property
        Public Property ControlText As String Implements IFormControl.ControlText
            Get
                Return Nothing
            End Get
            Set(value As String)
            End Set
        End Property
        Private ReadOnly Property IsEnabled As Boolean Implements IFormControl.IsEnabled
            Get
                Return Enabled
            End Get
        End Property
        Public Sub SetAutoPostback(isEnabled As Boolean) Implements IFormControl.SetAutoPostback
        End Sub


        Public Sub SetupControl(ByVal isFormPostback As Boolean) Implements IFormControl.SetupControl
            ' Fieldset needs no setup here because Render wraps the output. Unrecognized modes
            ' leave the panel unchanged.
            Select Case ControlConfig.VisibilityMode.ToLower().Trim()
                Case "div" : CssClass = "lorvavex-forms-div"
                Case "hiddendiv" : Attributes.Add("style", "display:none;")
                Case "fieldset"
                Case "conditional" : CheckVisibility()
            End Select
        End Sub

        Private Sub CheckVisibility()
            ' vis True means hide. A missing value keeps it True, so the panel is hidden. "False"
            ' hides it and "True" shows it. A value CBool cannot convert sets vis to False, so the
            ' panel is shown.
            Dim vis As Boolean = True
            Dim baseval As Object = FormControl.GetDataSourceValue(ControlConfig.ConditionalShow)

            If Not baseval Is Nothing Then
                Try
                    vis = Not CBool(baseval.ToString)
                Catch ex As Exception
                    vis = False
                End Try
            End If

            If vis Then
                Attributes.Add("style", "display:none;")
            Else
                ' Removes the whole style attribute, including any other inline styles set on the
                ' panel.
                If Not String.IsNullOrWhiteSpace(Attributes("style")) Then Attributes.Remove("style")
            End If
        End Sub

        ''' <summary>
        ''' Runs for any data source name and any VisibilityMode, not only conditional panels.
        ''' </summary>
        Public Sub UpdateDataSourceValues(dsName As String) Implements IFormControl.UpdateDataSourceValues
            Call CheckVisibility()
        End Sub


        Public Sub SetControlAttribute(attributeName As String, attributeValue As String) Implements IFormControl.SetControlAttribute
            Call Me.SetControlAtt(attributeName, attributeValue)
        End Sub


        ''' <summary>
        ''' Only disabling cascades. Each configured child whose ParentIdentifier equals this
        ''' Identifier is found on the module cast to UserControl and disabled. Enabling touches
        ''' only this panel.
        ''' </summary>
        Public Sub ToggleEnabled(isEnabled As Boolean) Implements IFormControl.ToggleEnabled
            Enabled = isEnabled

            If Not isEnabled Then
                For Each c As Structs.ControlConfig In (From x In FormControl.ControlsConfig Where x.ParentIdentifier = ControlConfig.Identifier Select x)
                    CType(CType(Me.FormControl, System.Web.UI.UserControl).FindControl(c.Identifier), IFormControl).ToggleEnabled(False)
                Next
            End If
        End Sub


#End Region

#Region "Aux Methods"

        ''' <summary>
        ''' In fieldset mode, the panel's own markup is rendered into a buffer and placed inside a
        ''' fieldset whose legend is the configured Titulo. Other modes render normally.
        ''' </summary>
        Protected Overrides Sub Render(writer As HtmlTextWriter)
            If ControlConfig.VisibilityMode.ToLower().Trim() = "fieldset" Then
                Dim sw As New IO.StringWriter
                MyBase.Render(New HtmlTextWriter(sw))

                writer.Write($"<fieldset class=""lorvavex-forms-fieldset"">" +
                                 $"<legend>{ControlConfig.Titulo}</legend>" +
                                 $"{sw}" +
                               $"</fieldset>")
            Else
                MyBase.Render(writer)
            End If
        End Sub

#End Region

    End Class

End Namespace


#End If
