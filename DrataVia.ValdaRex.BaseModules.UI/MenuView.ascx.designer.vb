Partial Public Class MenuView
End Class
