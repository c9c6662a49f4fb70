Namespace GARMERIA
Public Enum CertStoreLocation
    CurrentUser = 1
    LocalMachine = 2
    ''' <summary>
    ''' Equals CurrentUser Or LocalMachine, since 1 Or 2 gives 3.
    ''' </summary>
    Both = 3
End Enum
End Namespace
