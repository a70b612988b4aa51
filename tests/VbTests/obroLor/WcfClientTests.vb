Imports System.Net
Imports System.Net.Sockets
Imports System.ServiceModel
Imports System.Text
Imports System.Threading.Tasks

Namespace obroLorTests

    ''' <summary>
    ''' obroLor's web-service clients against a one-request SOAP listener on 127.0.0.1.
    ''' </summary>
    Public Class WcfClientTests

        ''' <summary>
        ''' Binding to port 0 lets the operating system choose a free loopback port, which is read
        ''' and then released for the HttpListener to take.
        ''' </summary>
        Private Shared Function FreePort() As Integer
            Dim l As New TcpListener(IPAddress.Loopback, 0)
            l.Start()
            Dim p As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
            l.Stop()
            Return p
        End Function

        ''' <summary>
        ''' Answers one request with the given SOAP body; returns {SOAPAction, request text}.
        ''' </summary>
        Private Shared Function ServeOnce(ByVal Listener As HttpListener, ByVal ResponseBody As String) As Task(Of String())
            ' The listener runs on its own task so the blocking client call on the test thread can
            ' get its answer. It reads the whole request before replying, wraps the given body in
            ' a SOAP 1.1 envelope, and returns the SOAPAction header and the request text.
            Return Task.Run(Function()
                                Dim ctx = Listener.GetContext()
                                Dim req As String = New StreamReader(ctx.Request.InputStream).ReadToEnd()
                                Dim bytes = Encoding.UTF8.GetBytes("<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/""><s:Body>" & ResponseBody & "</s:Body></s:Envelope>")
                                ctx.Response.ContentType = "text/xml; charset=utf-8"
                                ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                                ctx.Response.Close()
                                Return New String() {ctx.Request.Headers("SOAPAction"), req}
                            End Function)
        End Function

        ''' <summary>
        ''' The URL is passed back ByRef because each test adds its own service path to it.
        ''' HttpListener prefixes must end in a slash.
        ''' </summary>
        Private Shared Function Start(ByRef Url As String) As HttpListener
            Url = "http://127.0.0.1:" & FreePort() & "/"
            Dim l As New HttpListener
            l.Prefixes.Add(Url)
            l.Start()
            Return l
        End Function

        <Fact>
        Public Sub DpsClientPingCallsTheServiceOperation()
            Dim url As String = Nothing
            Using l = Start(url)
                Dim served = ServeOnce(l, "<PingResponse xmlns=""http://tempuri.org/""><PingResult>pong</PingResult></PingResponse>")
                ' The binding and endpoint are built in code, so App.config is not involved. The
                ' 10 s SendTimeout keeps a missing answer from hanging the test.
                Dim client As New obroLor.wsDPS.MyDPSWebserviceClient(New BasicHttpBinding With {.SendTimeout = TimeSpan.FromSeconds(10)}, New EndpointAddress(url & "MyDPSWebservice.svc"))
                Assert.Equal("pong", client.Ping())
                Assert.True(served.Wait(10000))
                ' SOAPAction arrives quoted, made of the tempuri namespace, the contract name and
                ' the operation.
                Assert.Equal("""http://tempuri.org/IMyDPSWebservice/Ping""", served.Result(0))
                client.Close()
            End Using
        End Sub

        <Fact>
        Public Sub LogoUploadSendsNamesAsHeadersAndTheFileAsBody()
            Dim url As String = Nothing
            Using l = Start(url)
                Dim served = ServeOnce(l, "<UploadLogoResponse xmlns=""http://tempuri.org/""/>")
                ' In streamed mode, FileName, Licence and Length travel as SOAP headers and only
                ' the stream forms the body.
                Dim client As New obroLor.wsWebsiteImageService.MyImageFileServiceClient(New BasicHttpBinding With {.TransferMode = TransferMode.Streamed, .SendTimeout = TimeSpan.FromSeconds(10)}, New EndpointAddress(url & "MyImageFileService.svc"))
                client.UploadLogo("logo.png", "KEY1", "LIC1", 3, New MemoryStream(New Byte() {1, 2, 3}))
                Assert.True(served.Wait(10000))
                Dim req As String = served.Result(1)
                ' Everything before the first "Body>" is the envelope up to where the body opens,
                ' so the named values must be found there.
                Dim header As String = req.Substring(0, req.IndexOf("Body>"))
                Assert.Contains(">logo.png</FileName>", header)
                Assert.Contains(">LIC1</Licence>", header)
                Assert.Contains(">3</Length>", header)
                ' The bytes 1, 2, 3 encode in base64 as "AQID", which must appear in the body.
                Assert.Contains("AQID", req.Substring(req.IndexOf("Body>")))
                client.Close()
            End Using
        End Sub

    End Class

End Namespace
