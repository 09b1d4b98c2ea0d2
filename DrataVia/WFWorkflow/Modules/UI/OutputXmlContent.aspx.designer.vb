Option Strict On
Option Explicit On


Namespace WFWorkflow.Modules.UI
Partial Public Class OutputXmlContent
End Class
End Namespace
