Namespace GARMERIA
Class VerifyingXmlTextReader

    ''' <summary>
    ''' Reads one SOAP response element in full and records its XML, signer certificate and trust
    ''' result on soapDO. It then returns a new reader over the same XML with the Header removed.
    ''' </summary>
    Public Shared Function Create(ByVal input As Xml.XmlReader, ByVal soapDO As SoapDataObject) As Xml.XmlReader
        input.MoveToContent()
        Dim xmlString = input.ReadOuterXml()
        If String.IsNullOrWhiteSpace(xmlString) Then
            Throw New Xml.XmlException("XML has no content.")
        End If
        ' After ReadOuterXml the reader sits past the element, so a successful Read means there is
        ' trailing content.
        If input.Read() Then
            Throw New Xml.XmlException("XML contains more data than expected.")
        End If

        Dim doc As New Xml.XmlDocument
        doc.XmlResolver = Nothing
        ' Whitespace must be kept so the digest recomputed over the signed Body matches what the
        ' sender signed.
        doc.PreserveWhitespace = True
        doc.LoadXml(xmlString)

        Dim serverCert = XmlSigner.GetCertificate(doc)

        'Verify certificate
        Dim validCert = If(Config.AcceptAllAnswers, True, serverCert IsNot Nothing AndAlso serverCert.Verify())

        Dim responseTrusted = If(serverCert IsNot Nothing, XmlSigner.VerifyXml(doc, serverCert), False)

        soapDO.ResponseXml = xmlString
        soapDO.ResponseCertificate = serverCert
        ' The response counts as trusted only when the certificate check (or the AcceptAllAnswers
        ' bypass) and the signature check both pass.
        soapDO.ResponseTrusted = validCert AndAlso responseTrusted

        'REMOVE header
        Dim noHeaderXml = XmlSigner.RemoveHeader(xmlString)
        Return New Xml.XmlTextReader(New IO.MemoryStream(Text.Encoding.UTF8.GetBytes(noHeaderXml)))
    End Function
End Class
End Namespace
