Option Strict On
Option Explicit On


Namespace DrataVia.SelbeRa.UI
Partial Public Class OutputXmlContent
End Class
End Namespace
