Imports System.Security.Cryptography

Namespace GARMERIA
''' <summary>
''' Describes RSA PKCS#1 v1.5 signatures over SHA-256 so that CryptoConfig can map the rsa-sha256
''' signature URI to these formatter and deformatter types; XmlSigner registers it before both
''' signing and verifying.
''' </summary>
Public NotInheritable Class RSAPKCS1SHA256SignatureDescription
	Inherits SignatureDescription
	Public Sub New()
		KeyAlgorithm = GetType(RSACryptoServiceProvider).FullName
		DigestAlgorithm = GetType(SHA256Managed).FullName
		FormatterAlgorithm = GetType(RSAPKCS1SignatureFormatter).FullName
		DeformatterAlgorithm = GetType(RSAPKCS1SignatureDeformatter).FullName
	End Sub


	Public Overrides Function CreateDeformatter(ByVal key As AsymmetricAlgorithm) As AsymmetricSignatureDeformatter
		If key Is Nothing Then
			Throw New ArgumentNullException("key")
		End If
		Dim asymmetricSignatureDeformatter As New RSAPKCS1SignatureDeformatter(key)
		' The deformatter must have its hash algorithm set before VerifySignature is called;
		' SHA256 matches the DigestAlgorithm named in the constructor.
		asymmetricSignatureDeformatter.SetHashAlgorithm("SHA256")
		Return asymmetricSignatureDeformatter
	End Function


	Public Overrides Function CreateFormatter(ByVal key As AsymmetricAlgorithm) As AsymmetricSignatureFormatter
		If key Is Nothing Then
			Throw New ArgumentNullException("key")
		End If
		Dim asymmetricSignatureFormatter As New RSAPKCS1SignatureFormatter(key)
		' The signing side has the same requirement, so produced signatures carry a SHA-256 digest
		' identifier.
		asymmetricSignatureFormatter.SetHashAlgorithm("SHA256")
		Return asymmetricSignatureFormatter
	End Function

End Class
End Namespace
