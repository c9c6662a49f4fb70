' Starts the stand-ins for the EET service (HTTPS, certificate server.p12), the VIES service
' (HTTP) and the QR chart service (HTTP) on 127.0.0.1 and runs until it is stopped.
Imports System.IO
Imports System.Security.Cryptography.X509Certificates

Namespace StandIns

    Public Module Program
        Public Const EetPort = 18443
        Public Const ViesPort = 18080
        Public Const ChartPort = 18081

        ''' <summary>Starts the stand-ins from the files beside this program and returns them.</summary>
        Public Function StartAll() As HttpServer()
            Dim folder = AppDomain.CurrentDomain.BaseDirectory
            Dim eet As New EetService(New X509Certificate2(Path.Combine(folder, "server.p12"), "eet"))
            Dim vies As New ViesService(Path.Combine(folder, "vies-data.txt"))
            Dim servers = {New HttpServer(EetPort, eet.Certificate, AddressOf eet.Handle), New HttpServer(ViesPort, Nothing, AddressOf vies.Handle),
                           New HttpServer(ChartPort, Nothing, AddressOf ChartService.Handle)}
            For Each server In servers
                server.Start()
            Next
            Return servers
        End Function

        Public Sub Main()
            StartAll()
            Console.WriteLine("EET stand-in on https://127.0.0.1:{0}/, VIES stand-in on http://127.0.0.1:{1}/, chart stand-in on http://127.0.0.1:{2}/chart", EetPort, ViesPort, ChartPort)
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        End Sub
    End Module

End Namespace
