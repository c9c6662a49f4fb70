Imports System.Security.Cryptography.X509Certificates
Imports Rebex.Net

Namespace GARMERIA
''' <summary>
''' Decides whether the EET server's TLS certificate is trusted: its chain must build against the
''' machine's trusted roots. Each verdict is kept with its time and reused for the same certificate.
''' </summary>
Friend Class CertificateValidator
    ''' <summary>
    ''' How long a verdict is reused, in seconds; shared by every instance. 0 checks every time.
    ''' </summary>
    Public Shared Property CacheTimeout As Integer = 300

    Private ReadOnly _cache As New Dictionary(Of String, KeyValuePair(Of Boolean, Date))

    Public Sub Validate(e As ValidatingCertificateEventArgs)
        Dim thumbprint = e.Certificate.Thumbprint
        Dim entry As KeyValuePair(Of Boolean, Date)
        SyncLock _cache
            If Not _cache.TryGetValue(thumbprint, entry) OrElse (Date.UtcNow - entry.Value).TotalSeconds >= CacheTimeout Then
                Using chain As New X509Chain
                    chain.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck
                    entry = New KeyValuePair(Of Boolean, Date)(chain.Build(e.Certificate), Date.UtcNow)
                End Using
                _cache(thumbprint) = entry
            End If
        End SyncLock
        If entry.Key Then e.Accept() Else e.Reject()
    End Sub
End Class
End Namespace
