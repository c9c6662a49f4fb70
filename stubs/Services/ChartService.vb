' Stand-in for the chart service that QRFile asks for the QR image of a sale: answers
' /chart?cht=qr&chs=WxH&chl=TEXT with a PNG of the QR code of TEXT, scaled to fit W by H pixels,
' rendered by the QRCoder package.
Imports QRCoder

Namespace StandIns

    Public Class ChartService
        Public Shared Function Handle(target As String, body As String, ByRef status As Integer, ByRef contentType As String) As Byte()
            Dim query As New Dictionary(Of String, String)
            For Each pair In target.Substring(target.IndexOf("?"c) + 1).Split("&"c)
                Dim parts = pair.Split({"="c}, 2)
                query(parts(0)) = Uri.UnescapeDataString(If(parts.Length = 2, parts(1), ""))
            Next
            Dim size = query("chs").Split("x"c)
            Using generator As New QRCodeGenerator, code = generator.CreateQrCode(query("chl"), QRCodeGenerator.ECCLevel.L)
                contentType = "image/png"
                Return New PngByteQRCode(code).GetGraphic(Math.Max(1, Math.Min(CInt(size(0)), CInt(size(1))) \ code.ModuleMatrix.Count))
            End Using
        End Function
    End Class

End Namespace
