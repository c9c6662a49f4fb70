' Stand-in for Rebex's pluggable key algorithms: the runtime's own TLS handles the keys, so
' registering a factory changes nothing.
Namespace Rebex.Security.Cryptography

    Public Class AsymmetricKeyAlgorithm
        Public Shared Sub Register(factory As Func(Of String, Object))
        End Sub
    End Class

    Public Class EllipticCurveAlgorithm
        Public Shared Function Create(algorithmName As String) As Object
            Return Nothing
        End Function
    End Class

End Namespace
