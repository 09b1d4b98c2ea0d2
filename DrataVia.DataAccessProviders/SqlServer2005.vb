''' <summary>
''' Adds nothing of its own and uses SQLServer's behaviour unchanged.
''' </summary>
Public Class SQLServer2005 : Inherits SQLServer

End Class
