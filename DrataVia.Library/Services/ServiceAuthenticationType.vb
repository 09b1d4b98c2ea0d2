Namespace Services
    ''' <summary>
    ''' Explicit values fix each member's number whatever the declaration order.
    ''' </summary>
    Public Enum ServiceAuthenticationType As Short
        None = 0
        Basic = 1
        WindowsAuthentication = 2
        WSSE = 3
        Certificate = 4

        ' Names the service modules also use: user name and password (sent as Basic), certificate.
        Credentials = Basic
        CERT = Certificate
    End Enum
End Namespace
