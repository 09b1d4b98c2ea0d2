Public Partial Class roottemplate
    Inherits PortalCore.Page

End Class
