Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml

Namespace GARMERIA
''' <summary>
''' SOAP XML signer
''' </summary>
Public Module XmlSigner
    ''' <summary>
    ''' SOAP 1.1 envelope namespace, bound to the soap prefix for the Header and Body lookups and
    ''' for the mustUnderstand attribute.
    ''' </summary>
    Private Const STR_SOAP_NS As String = "http://schemas.xmlsoap.org/soap/envelope/"
    ''' <summary>
    ''' WS-Security extension namespace under which the Security header holding the signature is
    ''' created.
    ''' </summary>
    Private Const STR_SOAPSEC_NS As String = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd"

    ''' <summary>
    ''' Removes Header element from SOAP XML
    ''' </summary>
    ''' <param name="xml">SOAP XML document</param>
    Friend Function RemoveHeader(ByVal xml As String) As String
        Dim doc As New XmlDocument()
        doc.XmlResolver = Nothing
        doc.LoadXml(xml)
        Dim nsmgr As New XmlNamespaceManager(doc.NameTable)
        nsmgr.AddNamespace("soap", STR_SOAP_NS)
        ' The descendant search matches a Header at any depth, and only the first one found is
        ' removed.
        Dim header As XmlNode = doc.DocumentElement.SelectSingleNode("//soap:Header", nsmgr)
        If header Is Nothing Then
            ' With no Header the input string comes back untouched; otherwise the reserialized
            ' document is returned.
            Return xml
        End If
        header.ParentNode.RemoveChild(header)
        Return doc.OuterXml
    End Function

    ''' <summary>
    ''' Signs the SOAP Body with the certificate's RSA key using RSA-SHA256 and exclusive
    ''' canonicalization. It then places the Signature inside a wss:Security element in the
    ''' soap:Header, creating the Header if needed.
    ''' </summary>
    Public Function SignXml(ByVal xml As String, ByVal cert As X509Certificate2) As String
        'add rsa-sha256
        CryptoConfig.AddAlgorithm(GetType(RSAPKCS1SHA256SignatureDescription), "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256")

        ' The certificate must carry an RSA private key whose parameters can be exported, because
        ' ExportParameters(True) copies the private part into the new provider.
        Dim provider As RSACryptoServiceProvider = TryCast(cert.PrivateKey, RSACryptoServiceProvider)
        'fix private key for sha256
        Dim newProvider As New RSACryptoServiceProvider()
        newProvider.ImportParameters(provider.ExportParameters(True))

        'Add OASIS ID
        Dim doc As New XmlDocument()
        doc.LoadXml(xml)

        Dim nsmgr As New XmlNamespaceManager(doc.NameTable)
        nsmgr.AddNamespace("soap", STR_SOAP_NS)
        nsmgr.AddNamespace("wss", STR_SOAPSEC_NS)

        Dim body As XmlElement = TryCast(doc.DocumentElement.SelectSingleNode("//soap:Body", nsmgr), XmlElement)
        If body Is Nothing Then
            Throw New XmlException("No body tag found.")
        End If
        ' The "#Body" reference resolves through this attribute, since the default SignedXml
        ' lookup matches id attributes.
        body.SetAttribute("id", "Body")

        Dim signedXml As New SignedXml(doc)

        'ADDRESSING
        Dim keyinfo = New KeyInfo()
        ' EndCertOnly embeds just the signing certificate, not its chain.
        keyinfo.AddClause(New KeyInfoX509Data(cert, X509IncludeOption.EndCertOnly))
        signedXml.KeyInfo = keyinfo

        signedXml.SigningKey = newProvider

        signedXml.SignedInfo.CanonicalizationMethod = "http://www.w3.org/2001/10/xml-exc-c14n#"
        signedXml.SignedInfo.SignatureMethod = "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256"

        Dim reference As New Reference()
        reference.Uri = "#Body"

        reference.AddTransform(New XmlDsigExcC14NTransform())

        reference.DigestMethod = "http://www.w3.org/2001/04/xmlenc#sha256"
        signedXml.AddReference(reference)

        ' The digest covers only the Body, so adding the Security header afterwards leaves the
        ' signature valid.
        signedXml.ComputeSignature()
        Dim xmlSignature As XmlElement = signedXml.GetXml()

        'Add security header
        Dim security As XmlElement = doc.CreateElement("wss", "Security", STR_SOAPSEC_NS)
        security.SetAttribute("mustUnderstand", STR_SOAP_NS, "1")
        security.AppendChild(xmlSignature)

        Dim header As XmlElement = TryCast(doc.DocumentElement.SelectSingleNode("//soap:Header", nsmgr), XmlElement)

        If header Is Nothing Then
            header = doc.CreateElement("soap", "Header", STR_SOAP_NS)
        End If

        header.AppendChild(security)
        ' A newly created Header has no parent yet and becomes the Envelope's first child; an
        ' existing one stays where it is.
        If header.ParentNode Is Nothing Then doc.DocumentElement.PrependChild(header)
        ' The declaration is dropped because SigningXmlTextWriter writes this text raw into an
        ' already open writer.
        If TypeOf doc.FirstChild Is XmlDeclaration Then
            doc.RemoveChild(doc.FirstChild)
        End If

        Return doc.OuterXml
    End Function

    ''' <summary>
    ''' Reads certificate from SOAP XML
    ''' </summary>
    ''' <param name="doc">SOAP XML</param>
    Public Function GetCertificate(ByVal doc As XmlDocument) As X509Certificate2
        ' Matching on local-name accepts the token in any namespace; only the first match is read.
        Dim binaryNode As XmlNode = doc.SelectSingleNode("//*[local-name()='BinarySecurityToken']")
        If binaryNode Is Nothing Then
            Return Nothing
        End If
        Dim b64 = binaryNode.InnerText
        If String.IsNullOrEmpty(b64) Then
            Return Nothing
        End If
        Try
            ' Only malformed base64 returns Nothing; errors from the certificate constructor
            ' itself propagate.
            Return New X509Certificate2(Convert.FromBase64String(b64))
        Catch ex As FormatException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Checks the first Signature element in the document against the given certificate's public
    ''' key, not against any key in KeyInfo. It returns False when the document has no Signature.
    ''' </summary>
    Public Function VerifyXml(ByVal doc As XmlDocument, ByVal cert As X509Certificate2) As Boolean
        CryptoConfig.AddAlgorithm(GetType(RSAPKCS1SHA256SignatureDescription), "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256")
        ' SignedXmlWithId lets references point at elements marked with wsu:Id as well as at plain
        ' id attributes.
        Dim signed As New SignedXmlWithId(doc)
        Dim sigNode As XmlNode = doc.SelectSingleNode("//*[local-name()='Signature']")
        If sigNode Is Nothing Then
            Return False
        End If
        signed.LoadXml(CType(sigNode, XmlElement))
        Return signed.CheckSignature(cert.PublicKey.Key)
    End Function

End Module

''' <summary>
''' XML Verifier
''' </summary>
Friend Class SignedXmlWithId
    Inherits SignedXml
    Private Const WsuNs As String = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd"

    Public Sub New(ByVal xml As XmlDocument)
        MyBase.New(xml)
    End Sub

    Public Sub New(ByVal xmlElement As XmlElement)
        MyBase.New(xmlElement)
    End Sub

    ''' <summary>
    ''' Falls back to a wsu:Id search only when the base lookup finds nothing, so matches on an id
    ''' attribute take precedence.
    ''' </summary>
    Public Overrides Function GetIdElement(ByVal doc As XmlDocument, ByVal id As String) As XmlElement
        Dim idElem As XmlElement = MyBase.GetIdElement(doc, id)

        If idElem Is Nothing Then
            Dim nsmgr As New XmlNamespaceManager(doc.NameTable)
            nsmgr.AddNamespace("wsu", WsuNs)
            idElem = TryCast(doc.SelectSingleNode("//*[@wsu:Id=""" & id & """]", nsmgr), XmlElement)
        End If
        Return idElem
    End Function
End Class
End Namespace
