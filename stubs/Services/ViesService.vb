' Stand-in for the EU's VIES service (SOAP 1.1): answers checkVat from the registered numbers in
' vies-data.txt (country code|number|name|address on each line).
Imports System.IO
Imports System.Security
Imports System.Text.RegularExpressions
Imports System.Xml

Namespace StandIns

    Public Class ViesService
        Private Const TypesNs = "urn:ec.europa.eu:taxud:vies:services:checkVat:types"
        Private Shared ReadOnly MemberStates As String() = {"AT", "BE", "BG", "CY", "CZ", "DE", "DK", "EE", "EL", "ES", "FI", "FR", "HR", "HU",
            "IE", "IT", "LT", "LU", "LV", "MT", "NL", "PL", "PT", "RO", "SE", "SI", "SK", "XI"}

        Private ReadOnly _registered As New Dictionary(Of String, String())

        Public Sub New(dataFile As String)
            For Each line In File.ReadAllLines(dataFile)
                Dim fields = line.Split("|"c)
                If fields.Length = 4 Then _registered(fields(0) & fields(1)) = fields
            Next
        End Sub

        Public Function Handle(body As String, ByRef status As Integer) As String
            Dim doc As New XmlDocument With {.XmlResolver = Nothing}
            doc.LoadXml(body)
            Dim countryCode = doc.GetElementsByTagName("countryCode", TypesNs)(0).InnerText
            Dim vatNumber = doc.GetElementsByTagName("vatNumber", TypesNs)(0).InnerText
            Dim answer As String
            If Not MemberStates.Contains(countryCode) OrElse Not Regex.IsMatch(vatNumber, "^[0-9A-Za-z]{2,12}$") Then
                status = 500
                answer = "<soap:Fault><faultcode>soap:Server</faultcode><faultstring>INVALID_INPUT</faultstring></soap:Fault>"
            Else
                Dim entry As String() = Nothing
                Dim valid = _registered.TryGetValue(countryCode & vatNumber, entry)
                answer = String.Format("<checkVatResponse xmlns=""{0}""><countryCode>{1}</countryCode><vatNumber>{2}</vatNumber>" &
                    "<requestDate>{3:yyyy-MM-dd}</requestDate><valid>{4}</valid><name>{5}</name><address>{6}</address></checkVatResponse>",
                    TypesNs, SecurityElement.Escape(countryCode), SecurityElement.Escape(vatNumber), Date.Today, If(valid, "true", "false"),
                    SecurityElement.Escape(If(valid, entry(2), "---")), SecurityElement.Escape(If(valid, entry(3), "---")))
            End If
            Return "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" & answer & "</soap:Body></soap:Envelope>"
        End Function
    End Class

End Namespace
