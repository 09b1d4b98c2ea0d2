Partial Public Class Discontinued
End Class
