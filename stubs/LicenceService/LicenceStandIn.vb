' Stand-in for the licence web services, which cannot be had here. SOAP 1.1 over HTTP on 127.0.0.1 (any path).
' It holds no licences, so it ALWAYS refuses: every licence asked about is unknown to it.
' Actions answered (by SOAPAction):
'   http://tempuri.org/ISplitTimeValidator/ValidateLicense, ValidateLicenseV2 -> 97 (CustomerNotFound)
'   http://tempuri.org/ISplitTimeValidator/GetDetails -> "No licence found for <key>."
'   http://tempuri.org/ISplitTimeValidator/CheckBuild -> "OK" (no newer build known)
'   http://tempuri.org/Validator/ValidateLicence (005 wsAmazon) -> mLicenceResponse, LicenceState LicenceNotOk
'   http://tempuri.org/IValidatorService/ValidateLicence (006 wsValidator) -> mValidateReturnObject, State NotFound,
'     ExtraLicences empty
'   http://tempuri.org/IValidatorService/Ping -> "pong"
' Any other action gets a SOAP fault. Requests are counted in RequestCount.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading

''' <summary>
''' Answers SOAP 1.1 requests on a loopback HttpListener from one background thread that Start
''' launches. Stop closes the listener, which makes the waiting GetContext throw and ends that loop.
''' Each request is counted, and its SOAPAction has its quotes stripped and is split at the last
''' slash into contract and operation. Answer maps these to a fixed reply that Result builds, and
''' Arg reads the request fields. An unmatched action gets a 500 fault, and any exception while
''' handling the request, such as an unreadable body, gets a bare 400.
''' </summary>
Public Class LicenceStandIn
    Implements IDisposable

    Private Shared ReadOnly SoapNs As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    Private Shared ReadOnly TempUri As XNamespace = "http://tempuri.org/"
    Private Shared ReadOnly XsiNs As XNamespace = "http://www.w3.org/2001/XMLSchema-instance"
    Private Const CustomerNotFound As Integer = 97

    Private ReadOnly Listener As New HttpListener
    Private _RequestCount As Integer

    Public Sub New(ByVal Port As Integer)
        Listener.Prefixes.Add("http://127.0.0.1:" & Port & "/")
    End Sub

    Public ReadOnly Property RequestCount As Integer
        Get
            Return _RequestCount
        End Get
    End Property

    Public Sub Start()
        Listener.Start()
        Dim th As New Thread(AddressOf Serve)
        th.IsBackground = True
        th.Start()
    End Sub

    Public Sub [Stop]()
        Try
            Listener.Close()
        Catch ex As Exception
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub

    Private Sub Serve()
        Do
            Dim ctx As HttpListenerContext
            Try
                ctx = Listener.GetContext
            Catch ex As Exception
                Exit Do
            End Try
            Try
                Interlocked.Increment(_RequestCount)
                Dim action As String = If(ctx.Request.Headers("SOAPAction"), "").Trim(""""c)
                Dim body As XElement
                Using sr As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                    body = XDocument.Parse(sr.ReadToEnd).Root.Element(SoapNs + "Body").Elements.First
                End Using
                Dim status As Integer = 200
                Dim reply As XElement = Answer(action, body)
                If reply Is Nothing Then
                    status = 500
                    reply = New XElement(SoapNs + "Fault",
                                         New XElement("faultcode", "s:Client"),
                                         New XElement("faultstring", "Action not supported: " & action))
                End If
                Dim env As New XElement(SoapNs + "Envelope", New XAttribute(XNamespace.Xmlns + "s", SoapNs), New XElement(SoapNs + "Body", reply))
                Dim data() As Byte = Encoding.UTF8.GetBytes(env.ToString(SaveOptions.DisableFormatting))
                ctx.Response.StatusCode = status
                ctx.Response.KeepAlive = False
                ctx.Response.ContentType = "text/xml; charset=utf-8"
                ctx.Response.ContentLength64 = data.Length
                ctx.Response.OutputStream.Write(data, 0, data.Length)
                ctx.Response.Close()
            Catch ex As Exception
                Try
                    ctx.Response.StatusCode = 400
                    ctx.Response.Close()
                Catch ex2 As Exception
                End Try
            End Try
        Loop
    End Sub

    ''' <summary>Builds the response element for an action, or Nothing for an unknown action.</summary>
    Public Function Answer(ByVal Action As String, ByVal Request As XElement) As XElement
        Dim op As String = Action.Substring(Action.LastIndexOf("/"c) + 1)
        Dim contract As String = Action.Substring(0, Math.Max(0, Action.LastIndexOf("/"c)))
        Select Case contract
            Case "http://tempuri.org/ISplitTimeValidator"
                Select Case op
                    Case "ValidateLicense", "ValidateLicenseV2"
                        Return Result(op, CustomerNotFound, Nothing)
                    Case "GetDetails"
                        Return Result(op, "No licence found for " & Arg(Request, "LicenceString") & ".", Nothing)
                    Case "CheckBuild"
                        Return Result(op, "OK", Nothing)
                End Select
            Case "http://tempuri.org/Validator"
                If op = "ValidateLicence" Then
                    Dim a As XNamespace = "http://schemas.datacontract.org/2004/07/SplitTimeLibWebService"
                    Return Result(op, Nothing, a,
                                  New XElement(a + "BuildNo", 0),
                                  New XElement(a + "LicenceState", "LicenceNotOk"),
                                  New XElement(a + "WarningText", "No licence found for " & Arg(Request, "LicenseString") & " on " & Arg(Request, "ComputerName") & "."))
                End If
            Case "http://tempuri.org/IValidatorService"
                If op = "ValidateLicence" Then
                    Dim a As XNamespace = "http://schemas.datacontract.org/2004/07/Validator"
                    Return Result(op, Nothing, a,
                                  New XElement(a + "ExtraLicences"),
                                  New XElement(a + "State", "NotFound"),
                                  New XElement(a + "WarningText", "No licence found for " & Arg(Request, "Licence") & " on " & Arg(Request, "ComputerName") & "."))
                ElseIf op = "Ping" Then
                    Return Result(op, "pong", Nothing)
                End If
        End Select
        Return Nothing
    End Function

    Private Shared Function Arg(ByVal Request As XElement, ByVal Name As String) As String
        Dim e As XElement = Request.Element(TempUri + Name)
        Return If(e Is Nothing, "", e.Value)
    End Function

    Private Shared Function Result(ByVal Op As String, ByVal Value As Object, ByVal DataNs As XNamespace, ParamArray Members() As XElement) As XElement
        Dim res As New XElement(TempUri + (Op & "Result"))
        If DataNs IsNot Nothing Then
            res.Add(New XAttribute(XNamespace.Xmlns + "a", DataNs), New XAttribute(XNamespace.Xmlns + "i", XsiNs))
            res.Add(Members)
        Else
            res.Value = CStr(Value)
        End If
        Return New XElement(TempUri + (Op & "Response"), res)
    End Function

End Class
