' Stand-in for Rebex's HTTPS request creator: hands the work on to .NET's own HttpWebRequest.
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

Namespace Rebex.Net

    ''' <summary>TLS versions a connection may use; the values are those of SecurityProtocolType.</summary>
    <Flags>
    Public Enum TlsVersion
        TLS12 = 3072
        TLS13 = 12288
    End Enum

    Public Enum ProxyType
        HttpConnect
    End Enum

    Public Class HttpRequestCreatorSettings
        Public Property SslAllowedVersions As TlsVersion = TlsVersion.TLS12 Or TlsVersion.TLS13
        Public Property SslAcceptAllCertificates As Boolean
    End Class

    Public Class HttpProxySettings
        Public Property Host As String
        Public Property Port As Integer = 80
        Public Property ProxyType As ProxyType
        Public Property UserName As String
        Public Property Password As String
    End Class

    Public Class ValidatingCertificateEventArgs
        Inherits EventArgs

        Public Sub New(certificate As X509Certificate2)
            Me.Certificate = certificate
        End Sub

        Public ReadOnly Property Certificate As X509Certificate2
        Friend Property Accepted As Boolean

        Public Sub Accept()
            Accepted = True
        End Sub

        Public Sub Reject()
            Accepted = False
        End Sub
    End Class

    Public Class HttpRequestCreator
        Implements IWebRequestCreate

        ' .NET's own creator of HttpWebRequest, kept apart because Register takes its place.
        Private Shared ReadOnly HttpCreator As IWebRequestCreate =
            CType(Activator.CreateInstance(GetType(HttpWebRequest).Assembly.GetType("System.Net.HttpRequestCreator"), True), IWebRequestCreate)

        Public ReadOnly Property Settings As New HttpRequestCreatorSettings
        Public ReadOnly Property Proxy As New HttpProxySettings
        Public Property LogWriter As FileLogWriter

        ''' <summary>Raised for the server's certificate unless SslAcceptAllCertificates is set; the
        ''' connection goes on only when a handler accepts it.</summary>
        Public Event ValidatingCertificate As EventHandler(Of ValidatingCertificateEventArgs)

        Private Shared _registered As HttpRequestCreator

        ''' <summary>Makes this the creator of every http and https request in the process.</summary>
        Public Sub Register()
            _registered = Me
            ' The first call puts a forwarder in .NET's registry; later calls change where it forwards.
            WebRequest.RegisterPrefix("http", Forwarder.Instance)
            WebRequest.RegisterPrefix("https", Forwarder.Instance)
        End Sub

        Private Class Forwarder
            Implements IWebRequestCreate
            Public Shared ReadOnly Instance As New Forwarder

            Public Function Create(uri As Uri) As WebRequest Implements IWebRequestCreate.Create
                Return _registered.Create(uri)
            End Function
        End Class

        Public Function Create(uri As Uri) As WebRequest Implements IWebRequestCreate.Create
            ' Mono's TLS stops at 1.2, so there a connection that allows only 1.3 cannot be made.
            If Settings.SslAllowedVersions = TlsVersion.TLS13 AndAlso Type.GetType("Mono.Runtime") IsNot Nothing Then
                Throw New NotSupportedException("TLS 1.3 is not supported by this runtime.")
            End If
            Dim request = CType(HttpCreator.Create(uri), HttpWebRequest)
            ' A new connection for every request, so each one is made with the current settings.
            request.KeepAlive = False
            ServicePointManager.SecurityProtocol = CType(Settings.SslAllowedVersions, SecurityProtocolType)
            request.Proxy = Nothing
            If Not String.IsNullOrEmpty(Proxy.Host) Then
                request.Proxy = New LoopbackWebProxy(Proxy.Host, Proxy.Port)
                If Not String.IsNullOrEmpty(Proxy.UserName) Then
                    request.Proxy.Credentials = New NetworkCredential(Proxy.UserName, Proxy.Password)
                End If
            End If
            request.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate
            Return request
        End Function

        ''' <summary>A WebProxy that carries requests to this machine too, which .NET's own bypasses.</summary>
        Private Class LoopbackWebProxy
            Inherits WebProxy
            Implements IWebProxy

            Public Sub New(host As String, port As Integer)
                MyBase.New(host, port)
            End Sub

            Public Shadows Function IsBypassed(destination As Uri) As Boolean Implements IWebProxy.IsBypassed
                Return False
            End Function

            Public Shadows Function GetProxy(destination As Uri) As Uri Implements IWebProxy.GetProxy
                Return Address
            End Function
        End Class

        Private Function ValidateServerCertificate(sender As Object, certificate As X509Certificate, chain As X509Chain, errors As SslPolicyErrors) As Boolean
            If Settings.SslAcceptAllCertificates Then Return True
            Dim e As New ValidatingCertificateEventArgs(New X509Certificate2(certificate))
            RaiseEvent ValidatingCertificate(Me, e)
            Return e.Accepted
        End Function
    End Class

End Namespace
