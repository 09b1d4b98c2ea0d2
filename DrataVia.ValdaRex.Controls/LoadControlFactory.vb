' Abstract server control that, when RenderComponent is true, loads a user control from
' ComponentPath plus a file name and adds it as its only child. FileName overrides the subclass's
' default ComponentFile. Any Parameters string reaches the loaded control as a hidden Label with
' ID loadparams. Render renders only the children, with no outer tag.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public MustInherit Class LoadControlFactory
    Inherits WebControl
    Implements INamingContainer
#Region "Control Properties"

    Private _FileName As String = ""

#End Region
    Public MustOverride ReadOnly Property ComponentPath() As String
    Public MustOverride ReadOnly Property ComponentFile() As String
    Public MustOverride ReadOnly Property RenderComponent() As Boolean
    Public MustOverride ReadOnly Property Parameters() As String
    Public Property FileName() As String
        Get
            Return _FileName
        End Get
        Set(ByVal Value As String)
            _FileName = Value
        End Set
    End Property
    ''' <summary>
    ''' The child gets ID "CT" plus this control's ID, so several factories on one page produce
    ''' distinct children.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()
        If RenderComponent Then
            If _FileName.Trim = "" Then _FileName = ComponentFile
            Dim ctrl As UserControl = Me.Page.LoadControl(ComponentPath & _FileName)
            ctrl.ID = "CT" & Me.ID
            If Not String.IsNullOrWhiteSpace(Parameters) Then
                Dim LoadParamsLabel As New Label() With {
                .ID = "loadparams",
                .Visible = False,
                .Text = Parameters
            }
                ctrl.Controls.Add(LoadParamsLabel)
            End If
            Controls.Add(ctrl)
        End If
    End Sub

    Protected Overrides Sub Render(ByVal [output] As HtmlTextWriter)
        EnsureChildControls()
        RenderChildren([output])
    End Sub

End Class
