Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Namespace GARMERIA
''' <summary>
''' Loads the taxpayer's certificate with an exportable private key from a PKCS#12 file, its bytes
''' or the personal ("My") store. Every failure throws an exception whose message says why.
''' </summary>
Friend Module CertificateLoader
    Public Function FromFile(path As String, password As String, certLocation As CertStoreLocation) As X509Certificate2
        If Not IO.File.Exists(path) Then
            Throw New IO.FileNotFoundException("Certificate file " & path & " was not found.", path)
        End If
        Return Load(Function(flags) New X509Certificate2(path, password, flags), certLocation)
    End Function

    Public Function FromBytes(bytes As Byte(), password As String, certLocation As CertStoreLocation) As X509Certificate2
        Return Load(Function(flags) New X509Certificate2(bytes, password, flags), certLocation)
    End Function

    ''' <summary>
    ''' Finds a certificate with a private key whose friendly name or subject name is the given name.
    ''' </summary>
    Public Function FromStore(name As String, certLocation As CertStoreLocation) As X509Certificate2
        For Each location In {CertStoreLocation.CurrentUser, CertStoreLocation.LocalMachine}
            If (certLocation And location) = 0 Then Continue For
            Dim store As New X509Store(StoreName.My, If(location = CertStoreLocation.CurrentUser, StoreLocation.CurrentUser, StoreLocation.LocalMachine))
            store.Open(OpenFlags.ReadOnly)
            Try
                For Each cert In store.Certificates
                    If cert.HasPrivateKey AndAlso (cert.FriendlyName = name OrElse cert.GetNameInfo(X509NameType.SimpleName, False) = name) Then
                        Return cert
                    End If
                Next
            Finally
                store.Close()
            End Try
        Next
        Throw New CryptographicException("Certificate " & name & " with a private key was not found in the store.")
    End Function

    Private Function Load(create As Func(Of X509KeyStorageFlags, X509Certificate2), certLocation As CertStoreLocation) As X509Certificate2
        Dim flags = X509KeyStorageFlags.Exportable
        If certLocation = CertStoreLocation.CurrentUser Then flags = flags Or X509KeyStorageFlags.UserKeySet
        If certLocation = CertStoreLocation.LocalMachine Then flags = flags Or X509KeyStorageFlags.MachineKeySet
        Try
            Return create(flags)
        Catch ex As CryptographicException
            Throw New CryptographicException("Certificate cannot be loaded, wrong password or file: " & ex.Message, ex)
        End Try
    End Function
End Module
End Namespace
