' A Button that joins the form control contract but carries no data, compiled only when
' NETFRAMEWORK is defined. SetupControl chooses its caption from its ID, using the enclosing form
' module's ExecConfig texts first and glossary entries otherwise. FormControl finds that module by
' walking up the parent chain, so it must run after the button is in the control tree. Most other
' interface members are empty or return Nothing.
#If NETFRAMEWORK Then

Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Toolbox.ServerControls

Namespace ServerControls
    ''' <summary>
    ''' Lets validators refer to the button through its ID property.
    ''' </summary>
    <ValidationProperty("ID")>
    Public Class ZFButton
        Inherits Button
        Implements IFormControl

        Private _FormControl As IFormModule = Nothing

#Region "Implemented Properties"

        ''' <summary>
        ''' Always returns Nothing and discards assignments, so the form reads no value from the
        ''' button.
        ''' </summary>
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

        ''' <summary>
        ''' Although private, this stays reachable through the IFormControl interface.
        ''' </summary>
        Private ReadOnly Property IsEnabled As Boolean Implements IFormControl.IsEnabled
            Get
                Return Enabled
            End Get
        End Property
#End Region


        ''' <summary>
        ''' Walks up Parent to the nearest IFormModule and caches it. If none is found, it stays
        ''' Nothing and the search repeats on the next access.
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


#Region "Public Interface"

        ''' <summary>
        ''' Declared to satisfy the interface, but never raised in this class.
        ''' </summary>
        Public Event ControlChanged As IFormControl.ControlChangedEventHandler Implements IFormControl.ControlChanged

        Public Sub SetControlClass(cssClass As String) Implements IFormControl.SetControlClass
            Me.SetControlCSS(cssClass)
        End Sub

        Public Sub SetAutoPostback(isEnabled As Boolean) Implements IFormControl.SetAutoPostback
        End Sub

        Public Sub ToggleEnabled(isEnabled As Boolean) Implements IFormControl.ToggleEnabled
            Enabled = isEnabled
        End Sub

        Public Sub SetupControl(isFormPostback As Boolean) Implements IFormControl.SetupControl
            ' Only btnSave, btnOK and btnCancel get a caption, and other IDs keep their markup
            ' text. A non-blank ExecConfig text wins. Otherwise btnOK uses "B4" in grid mode and
            ' "B1" outside it.
            If ID.Equals("btnSave", StringComparison.OrdinalIgnoreCase) Then
                If Not String.IsNullOrWhiteSpace(FormControl.ExecConfig.PartialSaveText) Then
                    Text = FormControl.ExecConfig.PartialSaveText
                Else
                    Text = MngGlossary.GetText("savepartial")
                End If
            ElseIf ID.Equals("btnOK", StringComparison.OrdinalIgnoreCase) Then
                If Not String.IsNullOrWhiteSpace(FormControl.ExecConfig.SaveText) Then
                    Text = FormControl.ExecConfig.SaveText
                ElseIf FormControl.IsGridMode Then
                    Text = MngGlossary.GetText("B4")
                Else
                    Text = MngGlossary.GetText("B1")
                End If
            ElseIf ID.Equals("btnCancel", StringComparison.OrdinalIgnoreCase) Then
                Text = MngGlossary.GetText("B2")
            End If
        End Sub

        ''' <summary>
        ''' Empty, so the button ignores data source updates.
        ''' </summary>
        Public Sub UpdateDataSourceValues(dsName As String) Implements IFormControl.UpdateDataSourceValues
        End Sub

        Public Sub SetControlAttribute(attributeName As String, attributeValue As String) Implements IFormControl.SetControlAttribute
            Call Me.SetControlAtt(attributeName, attributeValue)
        End Sub

#End Region
    End Class
End Namespace

#End If
