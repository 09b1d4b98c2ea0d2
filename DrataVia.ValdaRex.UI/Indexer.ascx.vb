' During Init, loads the control file named by the "ValdaRex.IndexerModule" setting from the
' WFControls/IndexControl folder under the application root into a placeholder; with the setting
' empty, nothing is loaded.
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Library
Imports DrataVia.BaseProviders

Public Class Indexer
    Inherits System.Web.UI.UserControl

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        Dim ctlpath As String = Library.Settings.GetSetting("ValdaRex.IndexerModule", "")
        If Not String.IsNullOrEmpty(ctlpath) Then
            ctlpath = Management.Settings.AppSettings.Paths.Root & "WFControls/IndexControl/" & ctlpath
            phindexer.Controls.Add(Page.LoadControl(ctlpath))
        End If
    End Sub

    ''' <summary>
    ''' Only valid when a control was loaded; with an empty placeholder, reading position 0 raises
    ''' an exception.
    ''' </summary>
    Public ReadOnly Property LoadedControl()
        Get
            Return phindexer.Controls(0)
        End Get
    End Property

End Class
