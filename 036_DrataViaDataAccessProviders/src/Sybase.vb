''' <summary>
''' Adds no members and uses the OLE DB behaviour unchanged.
''' </summary>
Public Class Sybase : Inherits OLEDb

End Class
