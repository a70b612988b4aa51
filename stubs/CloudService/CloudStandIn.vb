' Stand-in for the maker's cloud server, which cannot be had here: the web services that obroLor calls as wsDPS
' (cloud / XML server), wsFiles (remote station files), wsWebsiteImageService (logo and event images) and wsSMSTR (SMS
' gateway). SOAP 1.1 over HTTP on 127.0.0.1 (any path), answered by SOAPAction, for the operations 003's code calls,
' and RemoteServices_SaveRemoteData, by which remote stations post the tags that GetRemoteData hands on.
' wsDPS (http://tempuri.org/IMyDPSWebservice/...) keeps what it is sent in memory, per web key:
'   events: UpdateEvent (answers the event's id) and RemoteServices_SaveEvent keep them (the same EventGUID is the same
'     event); RemoteServices_Login lists them, GetEventIDFromWebKey finds an id by EventGUID
'   stations (by StationGUID) and readers (by ReaderName): RemoteServices_SaveRemoteStations / SaveReaders,
'     GetRemoteStations / GetReaders, RemoveRemoteStation / RemoveReader
'   tags and station states: RemoteServices_SaveRemoteData keeps them; GetRemoteData answers the event's tags after the
'     id asked for (a tag's id is its place in the key's list) and the states; GetRemoteStationState the states
'   UpdateContestant(s), UpdateRaceProgression, SendLiveViewMessage and RemoteServices_GiveCommand are printed
'   Ping -> "Pong"; RemoteServices_Login answers with the licence as the web key.
'   It holds no licences: LicID, NoWebEvents, GetNoWebevents and WebWiz_GetLicIDFromLicence are 0, and
'   RemoteServices_AddCheckpointsFromLicnce adds none (0).
' Files, under the folder given:
'   Logos/<licence>/: UploadLogo keeps the licence's one logo, DownloadLogo serves it back
'   EventImages/<event GUID>/: UploadEventImage keeps the event's image (003 shows it from the website)
'   Stations/<station GUID>/: files the remote stations left; wsFiles GetFileNames lists them, DownloadFile serves them
' SMS: SendSms prints the number and text and answers RESULT_STATUS 56 (waiting for confirmation) with a
'   TRANSACTION_STATUS id; ConfirmSmsTransaction prints them again as sent.
' Any other action, or a failing one (e.g. a file it does not have), gets a SOAP fault.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading

Public Class CloudStandIn
    Implements IDisposable

    Private Shared ReadOnly SoapNs As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    Private Shared ReadOnly TempUri As XNamespace = "http://tempuri.org/"
    Private Shared ReadOnly Dps As XNamespace = "http://schemas.datacontract.org/2004/07/pelviRiaDPS"
    Private Shared ReadOnly ArraysNs As XNamespace = "http://schemas.microsoft.com/2003/10/Serialization/Arrays"
    Private Shared ReadOnly XsiNs As XNamespace = "http://www.w3.org/2001/XMLSchema-instance"
    Private Const AwaitingConfirmation As String = "56"

    Private ReadOnly Listener As New HttpListener
    Private ReadOnly Folder As String
    Private ReadOnly Kept As New Dictionary(Of String, List(Of XElement))
    Private ReadOnly SmsSent As New Dictionary(Of String, String)
    Private NextEventID As Integer = 1

    Public Sub New(ByVal Port As Integer, ByVal SmsPort As Integer, ByVal FilesFolder As String)
        Listener.Prefixes.Add("http://127.0.0.1:" & Port & "/")
        Listener.Prefixes.Add("http://127.0.0.1:" & SmsPort & "/")
        Folder = FilesFolder
    End Sub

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
                Dim action As String = If(ctx.Request.Headers("SOAPAction"), "").Trim(""""c)
                Dim request As XElement
                Using sr As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                    request = XDocument.Parse(sr.ReadToEnd).Root
                End Using
                Dim status As Integer = 200
                Dim headers As New List(Of XElement)
                Dim reply As XElement
                Dim fault As String = "Action not supported: " & action
                Try
                    reply = Answer(action, request, headers)
                Catch ex As Exception
                    reply = Nothing
                    fault = ex.Message
                End Try
                If reply Is Nothing Then
                    status = 500
                    headers.Clear()
                    reply = New XElement(SoapNs + "Fault",
                                         New XElement("faultcode", "s:Client"),
                                         New XElement("faultstring", fault))
                End If
                Dim env As New XElement(SoapNs + "Envelope", New XAttribute(XNamespace.Xmlns + "s", SoapNs),
                                        New XElement(SoapNs + "Header", headers), New XElement(SoapNs + "Body", reply))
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

    ''' <summary>Builds the response body element for an action (reply headers go to ReplyHeaders), or Nothing for an unknown action.</summary>
    Public Function Answer(ByVal Action As String, ByVal Envelope As XElement, ByVal ReplyHeaders As List(Of XElement)) As XElement
        Dim op As String = Action.Substring(Action.LastIndexOf("/"c) + 1)
        Dim contract As String = Action.Substring(0, Math.Max(0, Action.LastIndexOf("/"c)))
        Dim req As XElement = Envelope.Element(SoapNs + "Body").Elements.First
        Dim header As XElement = Envelope.Element(SoapNs + "Header")
        Select Case contract
            Case "http://tempuri.org/IMyDPSWebservice"
                Dim key As String = Arg(req, "WebKey")
                Select Case op
                    Case "Ping"
                        Return Result(op, "Pong")
                    Case "UpdateEvent", "RemoteServices_SaveEvent"
                        Dim ev As New XElement(Dps + "EventObject", req.Elements.Last.Elements)
                        Dim old As XElement = Items("Events", key).Find(Function(e) Member(e, "EventGUID") = Member(ev, "EventGUID"))
                        If old Is Nothing Then
                            ev.SetElementValue(Dps + "EventID", NextEventID)
                            NextEventID += 1
                        Else
                            ev.SetElementValue(Dps + "EventID", Member(old, "EventID"))
                        End If
                        Keep("Events", key, ev, "EventGUID")
                        Return Result(op, If(op = "UpdateEvent", Member(ev, "EventID"), "true"))
                    Case "GetEventIDFromWebKey"
                        Dim ev As XElement = Kept.Where(Function(k) k.Key.StartsWith("Events" & vbTab)).SelectMany(Function(k) k.Value).FirstOrDefault(Function(e) Member(e, "EventGUID") = key)
                        Return Result(op, If(ev Is Nothing, "0", Member(ev, "EventID")))
                    Case "RemoteServices_Login"
                        Dim licence As String = Arg(req, "LicenceKey")
                        Return Result(op, New XElement(Dps + "CurrentEvents", Items("Events", licence)),
                                      New XElement(Dps + "NoWebEvents", 0),
                                      New XElement(Dps + "YourKey", New XElement(Dps + "LicID", 0), New XElement(Dps + "Licence", licence), New XElement(Dps + "Webkey", licence)))
                    Case "GetNoWebevents", "WebWiz_GetLicIDFromLicence", "RemoteServices_AddCheckpointsFromLicnce"
                        Return Result(op, "0")
                    Case "RemoteServices_SaveRemoteStations", "RemoteServices_SaveReaders"
                        Dim stations As Boolean = (op = "RemoteServices_SaveRemoteStations")
                        For Each item In req.Elements.Last.Elements
                            Keep(If(stations, "Stations", "Readers"), key, New XElement(item), If(stations, "StationGUID", "ReaderName"))
                        Next
                        Return Result(op, "true")
                    Case "RemoteServices_GetRemoteStations"
                        Return Result(op, Items("Stations", key))
                    Case "RemoteServices_GetReaders"
                        Return Result(op, Items("Readers", key))
                    Case "RemoteServices_RemoveRemoteStation"
                        Dim guid As String = Member(req.Elements.Last, "StationGUID")
                        Return Result(op, If(Items("Stations", key).RemoveAll(Function(e) Member(e, "StationGUID") = guid) > 0, "true", "false"))
                    Case "RemoteServices_RemoveReader"
                        Dim name As String = Member(req.Elements.Last, "ReaderName")
                        Return Result(op, If(Items("Readers", key).RemoveAll(Function(e) Member(e, "ReaderName") = name) > 0, "true", "false"))
                    Case "RemoteServices_SaveRemoteData"
                        Items("Tags", key).AddRange(Part(req, "Tags").Elements.Select(Function(t) New XElement(t)))
                        Keep("States", key, New XElement(Dps + "RemoteStationStateObject", Part(req, "MyState").Elements), "StationGUID")
                        Return Result(op, "true")
                    Case "RemoteServices_GetRemoteData"
                        Dim tags As List(Of XElement) = Items("Tags", key)
                        Dim eventID As String = Arg(req, "EventID")
                        Return Result(op, New XElement(Dps + "LastID", tags.Count),
                                      New XElement(Dps + "RemoteStationStates", Items("States", key)),
                                      New XElement(Dps + "Tags", tags.Skip(CInt(Arg(req, "FromID"))).Where(Function(t) Member(t, "EventID") = eventID)))
                    Case "RemoteServices_GetRemoteStationState"
                        Return Result(op, Items("States", key))
                    Case "UpdateContestant", "UpdateContestants"
                        For Each c In req.Descendants(Dps + "BibNumber").Select(Function(b) b.Parent)
                            Console.WriteLine(op & " " & key & " race " & Arg(req, "RaceId") & ": " & Member(c, "BibNumber") & " " & Member(c, "FullName") & " " & Member(c, "LastCheckpointName") & " " & Member(c, "LastCheckpointTime"))
                        Next
                        Return Result(op, "true")
                    Case "UpdateRaceProgression"
                        For Each rp In req.Descendants(Dps + "RaceProgressionObject")
                            Console.WriteLine(op & " " & key & " event " & Arg(req, "EventID") & ": " & Member(rp, "Distance") & " " & String.Join(", ", rp.Descendants(Dps + "KeyPairObject").Select(Function(k) Member(k, "KeyName") & "=" & Member(k, "KeyValue"))))
                        Next
                        Return Result(op)
                    Case "SendLiveViewMessage", "RemoteServices_GiveCommand"
                        Console.WriteLine(op & ": " & String.Join(", ", req.Elements.Select(Function(e) e.Name.LocalName & "=" & e.Value)))
                        If op = "SendLiveViewMessage" Then Return Result(op)
                        Return Result(op, "true")
                End Select
            Case "http://tempuri.org/IMyDoorControlFileService"
                Dim station As String = Path.Combine(Folder, "Stations", Arg(req, "RemoteStation"))
                If op = "GetFileNames" Then
                    Dim names() As String = If(Directory.Exists(station), Directory.GetFiles(station).Select(Function(f) Path.GetFileName(f)).ToArray, {})
                    Return Result(op, names.Select(Function(n) New XElement(ArraysNs + "string", n)))
                ElseIf op = "DownloadFile" Then
                    Return FileReply(Path.Combine(station, Arg(req, "FileName")), ReplyHeaders)
                End If
            Case "http://tempuri.org/IMyImageFileService"
                If op = "UploadLogo" Or op = "UploadEventImage" Then
                    Dim dir As String = Path.Combine(Folder, If(op = "UploadLogo", "Logos", "EventImages"), Arg(header, "Licence"))
                    If Directory.Exists(dir) Then Directory.Delete(dir, True)
                    Directory.CreateDirectory(dir)
                    Dim name As String = Arg(header, "FileName")
                    File.WriteAllBytes(Path.Combine(dir, name.Substring(name.LastIndexOfAny({"\"c, "/"c}) + 1)), Convert.FromBase64String(Arg(req, "FileByteStream")))
                    Return Result(op)
                ElseIf op = "DownloadLogo" Then
                    Return FileReply(Directory.GetFiles(Path.Combine(Folder, "Logos", Arg(req, "Licence"))).First, ReplyHeaders)
                End If
            Case Else
                ' The SMS gateway: its response elements are in the namespace of its actions. The client hands on the one
                ' node inside the ...Result element, whose children vmSMSGateway reads.
                Dim ns As XNamespace = contract & "/"
                If op = "SendSms" Then
                    Dim id As String = CStr(SmsSent.Count + 1)
                    SmsSent(id) = Arg(req, "GsmNumbers") & " " & Arg(req, "TemplateText")
                    Console.WriteLine("SMS " & id & " to confirm: " & SmsSent(id))
                    Return New XElement(ns + "SendSmsResponse", New XElement(ns + "SendSmsResult", New XElement(ns + "RESULT",
                                        New XElement(ns + "RESULT_STATUS", New XElement(ns + "CODE", AwaitingConfirmation), New XElement(ns + "DESCRIPTION", "Waiting for confirmation")),
                                        New XElement(ns + "TRANSACTION_STATUS", New XElement(ns + "ID", id)))))
                ElseIf op = "ConfirmSmsTransaction" Then
                    Dim id As String = Arg(req, "TransactionID")
                    Console.WriteLine("SMS " & id & " sent: " & SmsSent(id))
                    Return New XElement(ns + "ConfirmSmsTransactionResponse", New XElement(ns + "ConfirmSmsTransactionResult", New XElement(ns + "RESULT",
                                        New XElement(ns + "RESULT_STATUS", New XElement(ns + "CODE", "0"), New XElement(ns + "DESCRIPTION", "Sent to " & SmsSent(id))))))
                End If
        End Select
        Return Nothing
    End Function

    ''' <summary>What is kept of one kind (Events, Stations, Readers, Tags, States) for one web key.</summary>
    Private Function Items(ByVal Kind As String, ByVal Key As String) As List(Of XElement)
        Dim list As List(Of XElement) = Nothing
        If Not Kept.TryGetValue(Kind & vbTab & Key, list) Then
            list = New List(Of XElement)
            Kept(Kind & vbTab & Key) = list
        End If
        Return list
    End Function

    ''' <summary>Keeps Item, in place of the kept item whose member Match has the same value.</summary>
    Private Sub Keep(ByVal Kind As String, ByVal Key As String, ByVal Item As XElement, ByVal Match As String)
        Dim list As List(Of XElement) = Items(Kind, Key)
        Dim at As Integer = list.FindIndex(Function(e) Member(e, Match) = Member(Item, Match))
        If at < 0 Then list.Add(Item) Else list(at) = Item
    End Sub

    ''' <summary>The file as the streamed RemoteFileInfo reply: name and length in the headers, the bytes in the body.</summary>
    Private Shared Function FileReply(ByVal FilePath As String, ByVal ReplyHeaders As List(Of XElement)) As XElement
        Dim data() As Byte = File.ReadAllBytes(FilePath)
        ReplyHeaders.Add(New XElement(TempUri + "FileName", Path.GetFileName(FilePath)))
        ReplyHeaders.Add(New XElement(TempUri + "Length", data.Length))
        Return New XElement(TempUri + "RemoteFileInfo", New XElement(TempUri + "FileByteStream", Convert.ToBase64String(data)))
    End Function

    ''' <summary>The child element of that name, whatever its namespace and case (the contracts spell Webkey three ways).</summary>
    Private Shared Function Part(ByVal Parent As XElement, ByVal Name As String) As XElement
        If Parent Is Nothing Then Return Nothing
        Return Parent.Elements.FirstOrDefault(Function(e) String.Equals(e.Name.LocalName, Name, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Shared Function Arg(ByVal Parent As XElement, ByVal Name As String) As String
        Dim e As XElement = Part(Parent, Name)
        Return If(e Is Nothing, "", e.Value)
    End Function

    Private Shared Function Member(ByVal Item As XElement, ByVal Name As String) As String
        Dim e As XElement = Item.Element(Dps + Name)
        Return If(e Is Nothing, "", e.Value)
    End Function

    ''' <summary>The response element of a tempuri.org operation: no result (a Sub), one plain value, or data-contract content.</summary>
    Private Shared Function Result(ByVal Op As String, ParamArray Content() As Object) As XElement
        Dim res As New XElement(TempUri + (Op & "Response"))
        If Content.Length = 0 Then
            Return res
        ElseIf Content.Length = 1 AndAlso TypeOf Content(0) Is String Then
            res.Add(New XElement(TempUri + (Op & "Result"), Content(0)))
        Else
            res.Add(New XElement(TempUri + (Op & "Result"), New XAttribute(XNamespace.Xmlns + "a", Dps), New XAttribute(XNamespace.Xmlns + "i", XsiNs), Content))
        End If
        Return res
    End Function

End Class
