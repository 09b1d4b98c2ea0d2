Option Strict On
Option Explicit On

Imports DrataVia.WebControls

Partial Public Class Tutorial
End Class
