''' <summary>
''' What the connection manager shows: the profile list, the add or edit form, the sign-in browser, the
''' progress template or the proxy settings (the auth control's DataTriggers bind these names).
''' </summary>
Public Enum ConnectionManagerStates
    ListProfiles
    AddProfile
    EditProfile
    Login
    ProgressRing
    ProxySettings
End Enum
