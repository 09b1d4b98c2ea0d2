<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WFRemotingService
    Inherits System.ServiceProcess.ServiceBase

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'WFRemotingService
        '
        Me.ServiceName = "WFDataService"

    End Sub

End Class
