Imports System.Web.UI
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.Management
Imports Settings = DrataVia.ValdaRex.Management.Settings

''' <summary>
''' Muy sencillo el modulo que muestra cuando el modulo ha sido descontinuado
''' </summary>
Partial Public Class Discontinued
    Inherits BaseModulesFactory

    Public Overrides ReadOnly Property ModuleGUID() As String
        Get
            Return ""
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleName() As String
        Get
            Return "Discontinued"
        End Get
    End Property

    Private Sub Discontinued_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Settings.Request.IsEditMode Then
            Dim msg As String = String.Empty

            Dim moduleInfo As PortalModule = Nothing
            ' The control's ID is read as the content id. If the content or its module cannot be
            ' found, the notice is shown without a name.
            Dim contentInfo As ValdaRex.ValueObjects.Content = ValdaRex.Management.Content.GetInfo(CInt(ID))
            If contentInfo IsNot Nothing Then
                moduleInfo = ValdaRex.Management.Modules.GetInfo(contentInfo.ModuleId)
            End If

            If moduleInfo IsNot Nothing Then
                msg = String.Format("{0} -- {1}.", Management.MngGlossary.GetText("discontinued"), moduleInfo.Name)
            Else
                msg = String.Format("{0}.", Management.MngGlossary.GetText("discontinued"))
            End If

            Me.Controls.Add(New LiteralControl(String.Format("<span style=""color:red;"">{0}</span>", msg)))
        Else
            HideMe()
        End If
    End Sub

End Class
