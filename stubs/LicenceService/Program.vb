' Console entry of the licence web-service stand-in (see LicenceStandIn.vb).
' Usage: mono LicenceService.exe [port=8731]   (serves http://127.0.0.1:port/, stops on Enter; at end of input it serves on until killed)
Module Program
    Sub Main(ByVal args() As String)
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 8731)
        Dim service As New LicenceStandIn(port)
        service.Start()
        Console.WriteLine("Licence service stand-in (always refuses) on http://127.0.0.1:" & port & "/")
        If Console.ReadLine() Is Nothing Then System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite)
        service.Stop()
    End Sub
End Module
