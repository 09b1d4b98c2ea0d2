Public Module Constantes

#Region " LICENSE TYPES "

    Public Enum LicenseStatusValues As Byte
        Expired
        Invalid
        OK
        NotFound
        ' Names the callers use for a licence in force.
        Active = OK
        Valid = OK
        Legitimate = OK
    End Enum

    Public Enum LicenseTypes As Short
        NotSet = 0
        Full = 1
        Demo = 2
        Development = 3
        Homolog = 4
        ' The licence type on which the usage tracking runs (PortalCore MixPanel.Control), a type of its own.
        PrintStyle = 5
        ' Names the callers use for the types above.
        LICENSE_TYPE_TRIAL = Demo
        Developer = Development
        DevForNonProd = Homolog
    End Enum

#End Region

    Public ReadOnly Property LicenseFileName() As String
        Get
            Return "WFLicense.{0}.lic"
        End Get
    End Property

    Public ReadOnly Property PublicLicenseKey() As String
        Get
            Return "<RSAKeyValue><Modulus>ueuU1QJrcl/t6sW7RCOQAWblBMnjW652Q9j6f5C45zpNqkvxlSDhZQnFkvKMsjBrIHsVG6q0Fa5lHgiZ6X0r+7/RI82dUrZPwmbyaqwlLsGoQMTNMfg7xpSOIpdqQphdZpRBJI2QvdE+94J66Cwy7l8yKQ4j1YAskAqFIyw5Wo0=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"
        End Get
    End Property

End Module
