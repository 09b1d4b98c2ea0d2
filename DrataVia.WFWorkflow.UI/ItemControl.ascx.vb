' Portal module that hosts ControlItem. It passes three checkbox settings (batch observers, batch
' attachments, item restart) to ControlItem and hides itself when ControlItem reports that it is
' not active.
Imports DrataVia.ValdaRex.ValueObjects.Modules
Public Class ItemControl
    Inherits ModuleFactory

    Public Overrides ReadOnly Property ModuleGUID As String
        Get
            Return "3FCA43CF-052A-47B7-A0B6-31C341E6F184"
        End Get
    End Property
    Public Overrides ReadOnly Property ModuleName As String
        Get
            Return "wfitemcontrol"
        End Get
    End Property
    Public Overrides ReadOnly Property HideMetadataEditor As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property MetadataCollection() As Generic.List(Of Metadata)
        Get
            Dim ls As New List(Of Metadata)
            AddMetaData(ls, Metadata.InputTypes.checkbox, "batchobservers", "batchobservers", False)
            AddMetaData(ls, Metadata.InputTypes.checkbox, "batchattach", "batchattach", False)
            AddMetaData(ls, Metadata.InputTypes.checkbox, "restartitem", "restartitem", False)
            Return ls
        End Get
    End Property
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Setup runs only on the first request, so a postback neither re-reads the settings nor
        ' re-checks IsActive.
        If IsPostBack = False Then
            PrepareControls()
        End If
    End Sub
    Private Sub PrepareControls()
        ' Each flag is read with CBool. Their registered defaults are False.
        ControlItem.PrepareControls(CBool(GetMetaValue("batchobservers")), CBool(GetMetaValue("batchattach")), CBool(GetMetaValue("restartitem")))
        If ControlItem.IsActive = False Then
            HideMe()
        End If
    End Sub
End Class
