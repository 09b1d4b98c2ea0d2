''' <summary>
''' Values are powers of two so they combine, e.g. Basic Or Token = 3.
''' </summary>
<Flags>
Public Enum ApiAuthenticationType As Integer
    None = 0
    Basic = 1
    Token = 2
    Web = 4
    ''' <summary>
    ''' The calls of a running form or process (the mobile runtime): any of the three ways.
    ''' </summary>
    Runtime = Basic Or Token Or Web
End Enum
