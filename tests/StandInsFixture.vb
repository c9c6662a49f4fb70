Imports Xunit

''' <summary>
''' Starts the EET, VIES and chart stand-ins once and points the library's settings at them, as a host
''' program's .config does (Mono's test host reads no .config for application settings).
''' </summary>
Public Class StandInsFixture
    Implements IDisposable

    Public Shared ReadOnly EetUrl As String = "https://127.0.0.1:" & StandIns.Program.EetPort & "/eet/services/EETServiceSOAP/v3"
    Public Shared ReadOnly LogPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "eet-tests.log")
    Private ReadOnly _servers As StandIns.HttpServer()

    Public Sub New()
        IO.File.Delete(LogPath)
        With My.MySettings.Default
            .Item("EET_cz_etrzby_www_EETService") = EetUrl
            .Item("AcceptAllRequests") = True
            .Item("AcceptAllAnswers") = True
            .Item("LogOn") = True
            .Item("LogPath") = LogPath
            .Item("QRChartUrl") = "http://127.0.0.1:" & StandIns.Program.ChartPort & "/chart"
        End With
        GARMERIA.Properties.Settings.Default.Item("eu_europa_ec_checkVatService") = "http://127.0.0.1:" & StandIns.Program.ViesPort & "/taxation_customs/vies/services/checkVatService"
        _servers = StandIns.Program.StartAll()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each server In _servers
            server.Stop()
        Next
    End Sub
End Class

<CollectionDefinition("stand-ins")>
Public Class StandInsCollection
    Implements ICollectionFixture(Of StandInsFixture)
End Class
