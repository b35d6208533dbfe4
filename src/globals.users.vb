''' <summary>
''' The network sign-in of the users: classusers.login checks passwords through it when the
''' selection type is networkauthorisation, and remove/removeall clear its password cache.
''' </summary>
Partial Module globals
    Public userauthenticator As New classUserAuthenticator
End Module
