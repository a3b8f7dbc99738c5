''' <summary>
''' Represents the authentication modes
''' </summary>
Public Enum AuthenticationModes
    ''' <summary>
    ''' Values start at 0 in declaration order, so OAuth is the default.
    ''' </summary>
    OAuth
    MTLS
    Basic
    None
End Enum
