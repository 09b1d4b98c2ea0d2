''' <summary>
''' Adds nothing of its own and uses the OLEDb provider's behaviour unchanged.
''' </summary>
Public Class Sybase : Inherits DrataVia.DataAccess.Providers.OLEDb

End Class
