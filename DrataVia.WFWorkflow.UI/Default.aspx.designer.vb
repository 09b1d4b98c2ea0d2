Option Strict On
Option Explicit On

Partial Public Class _Default
End Class
