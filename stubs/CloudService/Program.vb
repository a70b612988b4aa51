' Console entry of the cloud-server stand-in (see CloudStandIn.vb).
' Usage: mono CloudService.exe [port=8732] [smsPort=8733] [folder=<temp>/CloudFiles]
'   (serves http://127.0.0.1:port/ and http://127.0.0.1:smsPort/, keeps files under folder, stops on Enter; at end of input it serves on until killed)
Module Program
    Sub Main(ByVal args() As String)
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 8732)
        Dim smsPort As Integer = If(args.Length > 1, CInt(args(1)), 8733)
        Dim folder As String = If(args.Length > 2, args(2), IO.Path.Combine(IO.Path.GetTempPath, "CloudFiles"))
        Dim service As New CloudStandIn(port, smsPort, folder)
        service.Start()
        Console.WriteLine("Cloud server stand-in on http://127.0.0.1:" & port & "/ and :" & smsPort & "/, files in " & IO.Path.GetFullPath(folder))
        If Console.ReadLine() Is Nothing Then System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite)
        service.Stop()
    End Sub
End Module
