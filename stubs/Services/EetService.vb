' Stand-in for the Czech EET service (schema v3, SOAP 1.1): checks a signed Trzba as the service
' does and answers a signed Odpoved with a new FIK, an error (Chyba) and any warnings (Varovani).
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml

Namespace StandIns

    Public Class EetService
        Private Const SoapNs = "http://schemas.xmlsoap.org/soap/envelope/"
        Private Const EetNs = "http://fs.mfcr.cz/eet/schema/v3"
        Private Const WsseNs = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd"
        Private Const WsuNs = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd"
        Private Const DicPattern = "^CZ[0-9]{8,10}$"

        ''' <summary>The certificate the stand-in serves TLS with and signs every answer with.</summary>
        Public ReadOnly Property Certificate As X509Certificate2

        Public Sub New(certificate As X509Certificate2)
            Me.Certificate = certificate
        End Sub

        Public Function Handle(body As String, ByRef status As Integer) As String
            Dim doc As New XmlDocument With {.PreserveWhitespace = True, .XmlResolver = Nothing}
            doc.LoadXml(body)
            Dim trzba = CType(doc.GetElementsByTagName("Trzba", EetNs)(0), XmlElement)
            Dim hlavicka = trzba("Hlavicka", EetNs), data = trzba("Data", EetNs), kody = trzba("KontrolniKody", EetNs)
            Dim pkp = kody("pkp", EetNs).InnerText, bkp = kody("bkp", EetNs).InnerText
            Dim dic = data.GetAttribute("dic_popl")
            Dim signer = SenderCertificate(doc)

            Dim kod = -1, chyba = ""
            If signer Is Nothing Then
                kod = 4 : chyba = "Neplatny podpis SOAP zpravy"
            ElseIf bkp <> BkpOf(pkp) Then
                kod = 5 : chyba = "Neplatny kontrolni bezpecnostni kod poplatnika (BKP)"
            ElseIf Not Regex.IsMatch(dic, DicPattern) Then
                kod = 6 : chyba = "DIC poplatnika ma chybnou strukturu"
            ElseIf hlavicka.GetAttribute("overeni") = "true" Then
                kod = 0 : chyba = "Datovou zpravu evidovane trzby v overovacim modu se podarilo zpracovat"
            End If

            Dim varovani As New StringBuilder
            If signer IsNot Nothing AndAlso signer.GetNameInfo(X509NameType.SimpleName, False) <> dic Then
                AddWarning(varovani, 1, "DIC poplatnika v datove zprave se neshoduje s DIC v certifikatu")
            End If
            If data.HasAttribute("dic_poverujiciho") AndAlso Not Regex.IsMatch(data.GetAttribute("dic_poverujiciho"), DicPattern) Then
                AddWarning(varovani, 2, "Chybny format DIC poverujiciho poplatnika")
            End If
            If signer IsNot Nothing AndAlso Not PkpValid(signer, data, pkp) Then
                AddWarning(varovani, 3, "Chybna hodnota PKP")
            End If
            If DateTimeOffset.Parse(data.GetAttribute("dat_trzby"), CultureInfo.InvariantCulture) > DateTimeOffset.Now Then
                AddWarning(varovani, 4, "Datum a cas prijeti trzby je novejsi nez datum a cas prijeti zpravy")
            End If

            Dim now = DateTimeOffset.Now.ToString("yyyy-MM-ddTHH:mm:sszzz")
            Dim answer = String.Format("<eet:Hlavicka uuid_zpravy=""{0}"" bkp=""{1}"" {2}=""{3}""/>",
                                       hlavicka.GetAttribute("uuid_zpravy"), bkp, If(kod < 0, "dat_prij", "dat_odmit"), now)
            If kod < 0 Then
                answer &= String.Format("<eet:Potvrzeni fik=""{0}-{1:x2}""/>", Guid.NewGuid(), New Random().Next(256))
            Else
                answer &= String.Format("<eet:Chyba kod=""{0}"">{1}</eet:Chyba>", kod, chyba)
            End If
            Return Sign("<eet:Odpoved xmlns:eet=""" & EetNs & """>" & answer & varovani.ToString() & "</eet:Odpoved>")
        End Function

        ''' <summary>The certificate the message carries, when the message's signature verifies with it.</summary>
        Private Shared Function SenderCertificate(doc As XmlDocument) As X509Certificate2
            Dim signature = CType(doc.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)(0), XmlElement)
            If signature Is Nothing Then Return Nothing
            Dim signed As New SignedXml(doc)
            signed.LoadXml(signature)
            For Each clause In signed.KeyInfo
                Dim x509 = TryCast(clause, KeyInfoX509Data)
                If x509 Is Nothing OrElse x509.Certificates Is Nothing Then Continue For
                Dim cert = CType(x509.Certificates(0), X509Certificate2)
                Return If(signed.CheckSignature(cert.PublicKey.Key), cert, Nothing)
            Next
            Return Nothing
        End Function

        ''' <summary>SHA-1 of the PKP as five dash-joined groups of 8 hex digits.</summary>
        Private Shared Function BkpOf(pkp As String) As String
            Try
                Using sha1 As New SHA1Managed
                    Dim hex = BitConverter.ToString(sha1.ComputeHash(Convert.FromBase64String(pkp))).Replace("-", "").ToLowerInvariant()
                    Return String.Join("-", Enumerable.Range(0, 5).Select(Function(i) hex.Substring(i * 8, 8)))
                End Using
            Catch ex As FormatException
                Return Nothing
            End Try
        End Function

        Private Shared Function PkpValid(cert As X509Certificate2, data As XmlElement, pkp As String) As Boolean
            Dim plain = String.Join("|", {"dic_popl", "id_provoz", "id_pokl", "porad_cis", "dat_trzby", "celk_trzba"}.Select(Function(name) data.GetAttribute(name)))
            Try
                Return CType(cert.PublicKey.Key, RSA).VerifyData(Encoding.UTF8.GetBytes(plain), Convert.FromBase64String(pkp), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            Catch ex As FormatException
                Return False
            End Try
        End Function

        Private Shared Sub AddWarning(varovani As StringBuilder, kod As Integer, text As String)
            varovani.AppendFormat("<eet:Varovani kod_varov=""{0}"">{1}</eet:Varovani>", kod, text)
        End Sub

        ''' <summary>
        ''' Wraps the answer in a SOAP envelope whose Body, referenced by its wsu:Id, is signed with
        ''' rsa-sha256 and exclusive c14n; the certificate goes along as a wsse:BinarySecurityToken.
        ''' </summary>
        Private Function Sign(odpoved As String) As String
            Dim doc As New XmlDocument With {.PreserveWhitespace = True}
            doc.LoadXml(String.Format("<soapenv:Envelope xmlns:soapenv=""{0}""><soapenv:Header><wsse:Security xmlns:wsse=""{1}"" xmlns:wsu=""{2}"" soapenv:mustUnderstand=""1"">" &
                "<wsse:BinarySecurityToken EncodingType=""http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-soap-message-security-1.0#Base64Binary"" " &
                "ValueType=""http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-x509-token-profile-1.0#X509v3"" wsu:Id=""X509-1"">{3}</wsse:BinarySecurityToken>" &
                "</wsse:Security></soapenv:Header><soapenv:Body xmlns:wsu=""{2}"" wsu:Id=""id-1"">{4}</soapenv:Body></soapenv:Envelope>",
                SoapNs, WsseNs, WsuNs, Convert.ToBase64String(Certificate.RawData), odpoved))
            Dim signed As New WsuSignedXml(doc) With {.SigningKey = Certificate.PrivateKey}
            signed.SignedInfo.CanonicalizationMethod = SignedXml.XmlDsigExcC14NTransformUrl
            signed.SignedInfo.SignatureMethod = "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256"
            Dim reference As New Reference("#id-1") With {.DigestMethod = "http://www.w3.org/2001/04/xmlenc#sha256"}
            reference.AddTransform(New XmlDsigExcC14NTransform())
            signed.AddReference(reference)
            signed.ComputeSignature()
            doc.GetElementsByTagName("Security", WsseNs)(0).AppendChild(doc.ImportNode(signed.GetXml(), True))
            Return doc.OuterXml
        End Function

        ''' <summary>Finds the element a reference names by its wsu:Id.</summary>
        Private Class WsuSignedXml
            Inherits SignedXml

            Public Sub New(doc As XmlDocument)
                MyBase.New(doc)
            End Sub

            Public Overrides Function GetIdElement(doc As XmlDocument, id As String) As XmlElement
                Return If(MyBase.GetIdElement(doc, id),
                          doc.SelectNodes("//*").Cast(Of XmlElement)().FirstOrDefault(Function(e) e.GetAttribute("Id", WsuNs) = id))
            End Function
        End Class
    End Class

End Namespace
