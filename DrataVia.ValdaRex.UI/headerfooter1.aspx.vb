''' <summary>
''' Page class adding no members to the PortalCore Page base.
''' </summary>
Public Class HeaderFooter1
    Inherits DrataVia.ValdaRex.PortalCore.Page

End Class
