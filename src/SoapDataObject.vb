' Holds the data for one SOAP exchange: a signing certificate, the request, signed request and
' response XML, the response certificate and a trust flag. Clear resets all of them except
' SigningCertificate, which therefore outlasts each call.
Imports System.Security.Cryptography.X509Certificates

Namespace GARMERIA
Class SoapDataObject
            Public SigningCertificate As X509Certificate2
            Public RequestXml As String = ""
            Public RequestXmlSigned As String = ""
            Public ResponseXml As String = ""
            Public ResponseCertificate As X509Certificate2
            Public ResponseTrusted As Boolean
            Friend Sub Clear()
                RequestXml = ""
                RequestXmlSigned = ""
                ResponseXml = ""
                ResponseCertificate = Nothing
                ResponseTrusted = False
            End Sub
        End Class
End Namespace
