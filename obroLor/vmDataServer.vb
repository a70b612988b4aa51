' Takes contestant updates, keeps a bib-keyed table of service-shaped copies and a chip-code
' lookup, and pushes the updates to an XML web service, connected JSON display clients, SMS,
' e-mail, a live-view web service and UDP broadcasts. NewUpdateContestant can clone an update into
' MessageQueue and start bgwQueue. bgwQueue_DoWork drains that queue in batches and hands each
' batch to every enabled channel. SMS, e-mail and UDP each have their own queue, drained by one
' worker until it is empty. A dispatcher-timer beacon broadcasts the server's addresses and pings
' the web service. A full reload runs as NewStartFullUpdate, then NewAddContestant for each
' contestant, then NewDoneFullUpdate.
Imports System.Collections.Concurrent
Imports System.Net

Partial Public Class vmDataServer
    Inherits mBase

    ''' <summary>
    ''' Set by the constructor and read by nearly every method for settings, logging and the UI
    ''' dispatcher; being Shared, the most recently constructed instance sets it for all.
    ''' </summary>
    Public Shared Property MyData As vmMainWindow
    ''' <summary>
    ''' Keyed by bib number cast to Long; filled by NewAddContestant during a full update, then
    ''' overwritten field by field in NewUpdateContestant when DDEnable is set.
    ''' </summary>
    Public Shared ContestantDictionary As New Dictionary(Of Long, wcfContestants)
    ''' <summary>
    ''' Maps a chip code to a bib; NewAddChipCode ignores a second add of the same code, so the
    ''' first bib registered for it is kept.
    ''' </summary>
    Public Shared ChipCodeDictionary As New Dictionary(Of String, Long)

    ''' <summary>
    ''' True between NewStartFullUpdate and NewDoneFullUpdate; while set, Beacon_Tick skips the IP
    ''' broadcast and web-service ping, and SendTextToWCFLiveView sends nothing.
    ''' </summary>
    Public Shared FLAG_ISLOADING As Boolean = False
    ''' <summary>
    ''' True while an SMTP client exists and a send chain is running; SendEmail builds a new client
    ''' only while it is False, and SendMailFromQueue or evtSendEmail_Completed clear it when the
    ''' queue runs dry.
    ''' </summary>
    Public Shared FLAG_ISSENDINGEMAIL As Boolean = False

    Dim host As System.ServiceModel.ServiceHost
    ''' <summary>
    ''' Starts at a 5-second interval; Beacon_Tick switches it to 10 seconds. SendXML retries also
    ''' wait one of these intervals.
    ''' </summary>
    Dim MyBeacon As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Drains MessageQueue; NewUpdateContestant starts it only when it is idle.
    ''' </summary>
    Dim bgwQueue As System.ComponentModel.BackgroundWorker
    Dim MySMTPClient As System.Net.Mail.SmtpClient
    Dim threadPingWS As Threading.Thread
    Dim MyJSONServer As TcpServer
    ''' <summary>
    ''' Used only once to probe the local display server after ServerUp; KillTCPReader then sets it
    ''' to Nothing.
    ''' </summary>
    Dim MyTCPClient As New TCPDataReader
    ''' <summary>
    ''' Appended after an "=" to every UDP broadcast payload, so receivers can tell which machine
    ''' sent it.
    ''' </summary>
    Public MachineName As String = ""
    Public Shared Raceprogression As New List(Of wcfRaceProgressionObject)

    ''' <summary>
    ''' The caller's list becomes the shared list itself rather than a copy, so later changes the
    ''' caller makes to cs show through Raceprogression.
    ''' </summary>
    Sub UpdateRaceprogression(cs As List(Of wcfRaceProgressionObject))
        SyncLock Raceprogression
            Raceprogression = cs
        End SyncLock
    End Sub

    Private _TRSMSService As New vmSMSGateway
    Public Property TRSMSService() As vmSMSGateway
        Get
            Return _TRSMSService
        End Get
        Set(ByVal value As vmSMSGateway)
            _TRSMSService = value
        End Set
    End Property

    ''' <summary>
    ''' Holds clones of updated contestants; filled by NewUpdateContestant and by failed SendXML
    ''' uploads, emptied by bgwQueue_DoWork.
    ''' </summary>
    Private _MessageQueue As New BlockingCollection(Of mContestantObject)
    Public Property MessageQueue() As BlockingCollection(Of mContestantObject)
        Get
            Return _MessageQueue
        End Get
        Set(ByVal value As BlockingCollection(Of mContestantObject))
            _MessageQueue = value
        End Set
    End Property

    ''' <summary>
    ''' Messages are sent one at a time: SendMailFromQueue starts one send, and
    ''' evtSendEmail_Completed starts the next.
    ''' </summary>
    Private _EmailQueue As New BlockingCollection(Of System.Net.Mail.MailMessage)
    Public Property EmailQueue() As BlockingCollection(Of System.Net.Mail.MailMessage)
        Get
            Return _EmailQueue
        End Get
        Set(ByVal value As BlockingCollection(Of System.Net.Mail.MailMessage))
            _EmailQueue = value
        End Set
    End Property

    ''' <summary>
    ''' One message per recipient, with a fixed sender and subject; the body is the EMailMessage
    ''' template with its tokens filled by ParseMessageToSend.
    ''' </summary>
    Private Function GenerateMailMessage(cs As mContestantObject, EmailTo As String) As System.Net.Mail.MailMessage
        Dim MyMessage As New System.Net.Mail.MailMessage("Mailedaemon@raceresults.example", EmailTo, "Your race results!", ParseMessageToSend(MyData.Settings.EMailMessage, cs))
        Return MyMessage
    End Function

    ''' <summary>
    ''' Each pair carries the message text in KeyName and the phone number in KeyValue, as
    ''' SendSMSThreadProc reads them.
    ''' </summary>
    Public SMSMessageQueueu As New Collections.Concurrent.BlockingCollection(Of mKeyPair)
    ''' <summary>
    ''' AddSMSAndStartThread starts a worker only while this is False; SendSMSThreadProc clears it
    ''' once the queue is empty.
    ''' </summary>
    Private SMSMessageThreadRunning As Boolean = False

    ''' <summary>
    ''' Fills ##-tokens in a template using case-insensitive replaces (CompareMethod.Text), so
    ''' ##fullname also matches. ##DISTANCE never matches inside ##TOTALDISTANCE, because "##" must
    ''' come right before DISTANCE.
    ''' </summary>
    Private Function ParseMessageToSend(sIn As String, cs As mContestantObject) As String
        Dim sOut As String = sIn
        sOut = Replace(sOut, "##FULLNAME", cs.FullName, , , CompareMethod.Text)
        sOut = Replace(sOut, "##FIRSTNAME", cs.FirstName, , , CompareMethod.Text)
        sOut = Replace(sOut, "##MIDDLENAME", cs.MiddelName, , , CompareMethod.Text)
        sOut = Replace(sOut, "##LASTNAME", cs.LastName, , , CompareMethod.Text)
        sOut = Replace(sOut, "##DISTANCE", cs.Distance, , , CompareMethod.Text)
        sOut = Replace(sOut, "##PHONE", cs.Phone, , , CompareMethod.Text)
        Dim sEvent As String = ""
        Try
            ' The event name is the last folder of EventFolder, for example "CityRun" from a path
            ' ending in \Events\CityRun; an invalid path leaves it empty, so ##EVENTNAME is
            ' blanked.
            sEvent = New IO.DirectoryInfo(MyData.Settings.EventFolder).Name
        Catch ex As Exception

        End Try
        sOut = Replace(sOut, "##EVENTNAME", sEvent, , , CompareMethod.Text)

        Dim LapNo As Integer = 0
        ' A positive gun time means the contestant has finished. The lap tokens then take final
        ' values, and ##LAPNAME becomes "Finish". LapNo stays 0, so ##LAPNO renders "0".
        If cs.GunResultTimespan.Ticks > 0 Then
            'Finished the race, just add gun and net
            sOut = Replace(sOut, "##GUNTIME", cs.GunResult, , , CompareMethod.Text)
            sOut = Replace(sOut, "##NETTOTIME", cs.Result, , , CompareMethod.Text)
            sOut = Replace(sOut, "##LAPNAME", "Finish", , , CompareMethod.Text)
            sOut = Replace(sOut, "##SPEED", cs.AvtSpeed, , , CompareMethod.Text)


        Else
            'Try to Replace last lap time
            'Brute force calculate lapno
            Dim sLastGunTime As String = ""

            Dim sLastNetTime As String = ""
            Dim sLastCPName As String = ""

            Dim LastSpeed As String = "- km/h"
            ' Walks checkpoints in order and stops at the first one with a zero lap time; the last
            ' one passed supplies the values. For example, [Start 0:00:05, 10K 0:45:00, 21K
            ' 0:00:00] gives LapNo 2 and lap name "10K". If the first checkpoint is zero,
            ' everything stays empty and the speed stays "- km/h".
            For Each CP As mCheckpointTimeObject In cs.CheckPoints
                If CP.LapTimespan.Ticks = 0 Then
                    Exit For
                Else
                    LastSpeed = CP.LapSpeed
                    sLastCPName = CP.CheckpointName
                    sLastNetTime = CP.LapTimeString
                    sLastGunTime = CP.CummulativeString
                    LapNo += 1
                End If

            Next
            ' When the last reached checkpoint is START (in any case), the lap tokens are left
            ' untouched in the text. When no checkpoint was reached, the name is empty, so the
            ' tokens are replaced with empty strings.
            If Not sLastCPName.ToUpper = "START" Then
                sOut = Replace(sOut, "##GUNTIME", sLastGunTime, , , CompareMethod.Text)
                sOut = Replace(sOut, "##NETTOTIME", sLastNetTime, , , CompareMethod.Text)
                sOut = Replace(sOut, "##LAPNAME", sLastCPName, , , CompareMethod.Text)
                sOut = Replace(sOut, "##SPEED", LastSpeed, , , CompareMethod.Text)

            End If
        End If

        ' Filled after both branches, from the count made in the checkpoint loop above; finishers
        ' therefore get 0.
        sOut = Replace(sOut, "##LAPNO", CType(LapNo, String), , , CompareMethod.Text)
        sOut = Replace(sOut, "##TOTALDISTANCE", cs.TotalDistance, , , CompareMethod.Text)
        sOut = Replace(sOut, "##DISTANCE", cs.TotalDistance, , , CompareMethod.Text)
        ' Unless useSplitTimeSMS is set, the whole text is trimmed. It is not URL-escaped here,
        ' since the e-mail body (GenerateMailMessage) and the live-view text (SendToWCF) are built
        ' through this same function; SendSMSThreadProc escapes it where it puts it into SMSURL.
        If Not MyData.Settings.useSplitTimeSMS Then
            sOut = Trim(sOut)
        End If
            Return sOut
    End Function

    ''' <summary>
    ''' Only ##PHONE is filled here; SendSMSThreadProc fills ##TEXT itself after escaping the
    ''' message.
    ''' </summary>
    Private Function ParseURLToSend(sIn As String, cs As mContestantObject) As String
        Dim sOut As String = sIn
        sOut = Replace(sOut, "##PHONE", cs.Phone, , , CompareMethod.Text)
        Return sOut
    End Function

    Private Function ParseURLToSend(sIn As String, PhoneNo As String) As String
        Dim sOut As String = sIn
        sOut = Replace(sOut, "##PHONE", PhoneNo, , , CompareMethod.Text)
        Return sOut
    End Function


    ''' <summary>
    ''' Starts a full reload: sets the loading flag and empties the contestant table. The chip-code
    ''' table is cleared separately, by ClearChipCodeDict.
    ''' </summary>
    Public Sub NewStartFullUpdate()
        FLAG_ISLOADING = True
        ContestantDictionary.Clear()
    End Sub

    Public Sub NewAddContestant(cs As mContestantObject)
        Try
            ' A duplicate bib makes Dictionary.Add throw, and the exception is swallowed, so the
            ' first contestant loaded for a bib is kept. A conversion failure is swallowed the
            ' same way.
            ContestantDictionary.Add(CType(cs.BibNumber, Long), ConvertToWCF(cs))
        Catch ex As Exception

        End Try


    End Sub

    Public Sub ClearChipCodeDict()
        ChipCodeDictionary.Clear()
    End Sub

    Public Sub NewAddChipCode(Chipcode As String, iBib As Long)
        Try
            ChipCodeDictionary.Add(Chipcode, iBib)
        Catch ex As Exception
        End Try
    End Sub


    Public Sub NewDoneFullUpdate()
        FLAG_ISLOADING = False
    End Sub

    ''' <summary>
    ''' Two separate jobs: with bPingUpdate set, a snapshot is queued for the outbound channels;
    ''' with DDEnable set, the table entry for the bib is refreshed.
    ''' </summary>
    Public Sub NewUpdateContestant(csUpdate As mContestantObject, bPingUpdate As Boolean)
        If bPingUpdate Then

            Try
                ' The clone keeps later edits to csUpdate out of the queued snapshot. The lap and
                ' final flags are copied explicitly because bgwQueue_DoWork and SendToWCF decide
                ' what to send from them.
                Dim csMessaged As mContestantObject = csUpdate.Clone
                csMessaged.DataServerUpdateFinalResult = csUpdate.DataServerUpdateFinalResult
                csMessaged.DataServerUpdateLapResult = csUpdate.DataServerUpdateLapResult
                MessageQueue.Add(csMessaged)
            Catch ex As Exception

            End Try
        End If


        If MyData.Settings.DDEnable Then
            'Get To WCF update ready!

            Dim cs As wcfContestants
            Try
                ' Only bibs already loaded by the full update are refreshed; an update for an
                ' unknown bib adds nothing.
                If ContestantDictionary.TryGetValue(CType(csUpdate.BibNumber, Long), cs) Then
                    cs.Affiliation = csUpdate.Affiliation
                    cs.Category = csUpdate.Categorie
                    cs.ContState = csUpdate.State
                    cs.Distance = csUpdate.Distance
                    cs.FirstName = csUpdate.FirstName
                    cs.GunResult = csUpdate.GunResultTimespan
                    cs.LapCorrection = csUpdate.LapCorrection
                    cs.LapDistance = csUpdate.LapDistance
                    cs.LastName = csUpdate.LastName
                    cs.MiddelName = csUpdate.MiddelName
                    cs.FullName = csUpdate.FullName
                    cs.NetResult = csUpdate.ResultTimespan
                    ' Checkpoints and extra data are rebuilt from scratch. Extra data is flattened
                    ' to "key;value" strings, in the same form ConvertToWCF produces.
                    cs.Checkpoints.Clear()
                    For Each CP As mCheckpointTimeObject In csUpdate.CheckPoints
                        cs.Checkpoints.Add(New wcfCheckpoint(CP.CheckpointName, CP.LapTimespan, CP.CummulativeTimespan, CP.LapSpeed))
                    Next

                    cs.ExtraData.Clear()
                    For Each kp As mKeyPair In csUpdate.ExtraData
                        cs.ExtraData.Add(kp.KeyName & ";" & kp.KeyValue)
                    Next

                    cs.LastUpdate = Now.Ticks

                End If
            Catch ex As Exception

            End Try

        End If

        Try
            ' The worker starts only if something is queued and it is idle; a worker that is
            ' already running sees the new items because its loop checks Count again.
            If Not MessageQueue.Count = 0 Then
                If Not bgwQueue.IsBusy Then
                    bgwQueue.RunWorkerAsync()
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' PingUpdate defaults to False, so a plain call refreshes the table but queues nothing for
    ''' sending.
    ''' </summary>
    Public Sub NewUpdateContestants(csUpdateList As List(Of mContestantObject), Optional PingUpdate As Boolean = False)
        For Each cs As mContestantObject In csUpdateList
            NewUpdateContestant(cs, PingUpdate)
        Next

    End Sub

    Private Sub SendSMS(cs As mContestantObject)
        ' SMS goes only to contestants whose Distance is exactly "42km" or "Marathon". The finish
        ' template is chosen when the gun time is positive, and the lap template otherwise.
        If cs.Distance = "42km" Or cs.Distance = "Marathon" Then
            Dim sMessage As String
            If cs.GunResultTimespan.Ticks > 0 Then
                'Finish message
                sMessage = ParseMessageToSend(MyData.Settings.SMSMessage, cs)
            Else
                'Lap message
                sMessage = ParseMessageToSend(MyData.Settings.SMSLapMessage, cs)
            End If

            ' Removes only CR LF pairs, so the text is sent as one line; a lone LF is left in
            ' place.
            sMessage = Replace(sMessage, vbCrLf, "", , , CompareMethod.Text)
            AddSMSAndStartThread(sMessage, cs.Phone)


        End If
    End Sub

    ''' <summary>
    ''' Runs until the queue reports empty. A pair with an empty message or phone is dropped without
    ''' being counted. Without useSplitTimeSMS, each message is an HTTP GET built from the SMSURL
    ''' template; with it, the message goes to TRSMSService, and these counters are not touched.
    ''' </summary>
    Private Sub SendSMSThreadProc()
        While SMSMessageQueueu.Count > 0
            Dim sMesage As String = ""
            Dim sPhone As String = ""
            Dim KP As mKeyPair
            SMSMessageQueueu.TryTake(KP)
            If Not KP Is Nothing Then
                sMesage = KP.KeyName
                sPhone = KP.KeyValue
            End If
            If Not sMesage = "" And Not sPhone = "" Then
                If Not MyData.Settings.useSplitTimeSMS Then
                    Dim sURL As String = ParseURLToSend(Trim(MyData.Settings.SMSURL), sPhone)
                    ' The message is escaped only here, where it enters the URL; for example "Lap
                    ' 2" becomes "Lap%202".
                    sURL = Replace(sURL, "##TEXT", Uri.EscapeDataString(sMesage), , , CompareMethod.Text)
                    If (Not Trim(sMesage) = "") And (Not sPhone = "") Then
                        Try
                            Dim MyWC As New Net.WebClient
                            ' DownloadString blocks this worker until the gateway answers. Any
                            ' exception, including an HTTP error status, counts as a failure.
                            Dim sResult As String = MyWC.DownloadString(sURL)
                            MyData.DebugData(sURL, True)
                            MyData.DebugData(sResult, True)
                            MyData.DebugData(sResult, True)
                            Dim MyAction As New System.Action(Sub()
                                                                  cntNoSMSSend += 1
                                                              End Sub)
                            ' The counters raise PropertyChanged for bound UI, so the increments
                            ' run on the dispatcher thread; Invoke waits until they are done.
                            MyData.MyForm.Dispatcher.Invoke(MyAction, System.Windows.Threading.DispatcherPriority.Normal)
                        Catch ex As Exception
                            Dim MyAction As New System.Action(Sub()
                                                                  cntNoSMSFailed += 1
                                                              End Sub)
                            MyData.MyForm.Dispatcher.Invoke(MyAction, System.Windows.Threading.DispatcherPriority.Normal)
                        End Try
                    End If
                Else
                    TRSMSService.SendSMS(sPhone, sMesage)
                End If
            End If
        End While
        SMSMessageThreadRunning = False
    End Sub

    Public Sub AddSMSAndStartThread(sMessage As String, sPhone As String)
        Try
            ' A failed Add is reported in a message box, and the thread start below still runs.
            SMSMessageQueueu.Add(New mKeyPair(sMessage, sPhone))
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        If Not SMSMessageThreadRunning Then
            Dim SMSThread As New Threading.Thread(New Threading.ThreadStart(AddressOf SendSMSThreadProc))
            SMSThread.Start()
        End If
    End Sub

    ''' <summary>
    ''' Copies the queue length into the bound counter on the UI thread; it is refreshed only when a
    ''' send chain starts and after each completion.
    ''' </summary>
    Private Sub UpdateEmailQueueSize()
        Dim MyAction As New System.Action(Sub()
                                              cntNoEMailInQueue = EmailQueue.Count
                                          End Sub)
        MyData.MyForm.Dispatcher.Invoke(MyAction, System.Windows.Threading.DispatcherPriority.Normal)
    End Sub

    Private Sub SendEmail(cs As mContestantObject)
        ' Addresses separated by "&" each get their own message, and empty segments are skipped,
        ' so "a@x&&b@y" queues two. A single address is queued as given.
        If cs.Email.Contains("&") Then
            'Multiple emails, send them all!
            Dim sEmails() As String
            sEmails = cs.Email.Split("&"c)
            For Each sEmail As String In sEmails
                If Not sEmail = "" Then
                    EmailQueue.Add(GenerateMailMessage(cs, sEmail))
                End If
            Next
        Else
            'Blind add!
            EmailQueue.Add(GenerateMailMessage(cs, cs.Email))
        End If
        ' Only a caller that finds no chain running builds the SMTP client; later callers just
        ' enqueue, and the running chain picks their messages up.
        If (EmailQueue.Count > 0) And (Not FLAG_ISSENDINGEMAIL) Then
            FLAG_ISSENDINGEMAIL = True
            UpdateEmailQueueSize()
            Try
                MySMTPClient = New System.Net.Mail.SmtpClient(MyData.Settings.EMailHost, MyData.Settings.EMailPort)
                MySMTPClient.EnableSsl = False
                ' UseDefaultCredentials = False also clears Credentials, so it is set before them.
                MySMTPClient.UseDefaultCredentials = False
                If MyData.Settings.EmailLoginRequired Then
                    MySMTPClient.Credentials = New System.Net.NetworkCredential(MyData.Settings.EmailUserName, MyData.Settings.EmailPassword)
                End If
                ' This replaces the earlier False with the configured SSL setting.
                MySMTPClient.EnableSsl = MyData.Settings.EmailUseSSL
                MySMTPClient.Timeout = MyData.Settings.EmailTimeout
                ' The completion handler drives the rest of the chain: after each send it starts
                ' the next one or ends the chain.
                AddHandler MySMTPClient.SendCompleted, AddressOf evtSendEmail_Completed
                SendMailFromQueue()
            Catch ex As Exception
                MsgBox("unable to create SMTP Mail object:" & vbCrLf & vbCrLf & ex.Message)

            End Try


        End If
    End Sub

    ''' <summary>
    ''' Takes one message and starts an asynchronous send, passing the recipient address as user
    ''' state for evtSendEmail_Completed. Count is checked first, so Take does not wait on an empty
    ''' queue. An empty queue disposes the client and clears the flag.
    ''' </summary>
    Private Sub SendMailFromQueue()
        If EmailQueue.Count > 0 Then
            Dim MyMailMessage As System.Net.Mail.MailMessage = EmailQueue.Take
            Try
                ' If SendAsync throws synchronously, the message already taken is not queued
                ' again; the client is disposed and the chain ends.
                MySMTPClient.SendAsync(MyMailMessage, MyMailMessage.To(0).Address)
            Catch ex As Exception
                MsgBox("Unable to send email to [" & MyMailMessage.To(0).Address & ":" & vbCrLf & vbCrLf & ex.Message)
                MySMTPClient.Dispose()
                FLAG_ISSENDINGEMAIL = False
            End Try
        Else
            'Done, shut down.
            MySMTPClient.Dispose()
            FLAG_ISSENDINGEMAIL = False
        End If
    End Sub

    ''' <summary>
    ''' Uploads one contestant, formatted with the lap type of its distance, or Cumulative if the
    ''' distance index can't be looked up, and with the name first-name-first. The client is closed
    ''' after a successful call and aborted after a failure.
    ''' </summary>
    Private Sub SendXML(cs As mContestantObject)
        Dim bDidCommit As Boolean = False
        Dim MyDPSClient As wsDPS.MyDPSWebserviceClient = Nothing
        Try
            MyDPSClient = New wsDPS.MyDPSWebserviceClient
            Dim CurrentLapName As String = cs.LastLapName
            'Do we need to convert to Cumulative Lap time?
            Dim LapTimeTypeOfCurrentLap As LapTypes = LapTypes.Cumulative
            Try
                LapTimeTypeOfCurrentLap = MyData.Distances.Items(cs.DistanceIndex).LapType
            Catch ex As Exception

            End Try
            Dim DPS As wsDPS.ContestantObject = cs.ToDPSObject(LapTimeTypeOfCurrentLap, FullnameTypes.FirstnameThenLastname)
            MyDPSClient.UpdateContestant(MyData.Settings.XMLKeyToken, MyData.Settings.XMLSelectedEventID, DPS)
            AddToXMLCounter(1)
            bDidCommit = True
            MyDPSClient.Close()
        Catch ex As Exception
            If MyDPSClient IsNot Nothing Then MyDPSClient.Abort()
            MyData.DebugData("SendXML:Unable to update contestant (re-queue-ed): " & vbCrLf & ex.Message, True)
        End Try

        ' A clone is queued again on failure, and the running bgwQueue loop retries it after
        ' one beacon interval.
        If Not bDidCommit Then
            MessageQueue.Add(cs.Clone)
            ' The interval is 5 seconds until the first Beacon_Tick and 10 seconds after it. The
            ' sleep blocks the bgwQueue thread for that long.
            System.Threading.Thread.Sleep(MyBeacon.Interval)
        End If
    End Sub

    ''' <summary>
    ''' Uploads a batch in one call, with names formatted last-name-comma-first-name, unlike the
    ''' single overload. The lap type is looked up only when DistanceIndex changes from the previous
    ''' contestant, so indices [0,0,1] cost two lookups. If a lookup fails, the previous lap type
    ''' carries over.
    ''' </summary>
    Private Sub SendXML(csList As List(Of mContestantObject))
        Dim bDidCommit As Boolean = False
        Dim DPSList As New List(Of wsDPS.ContestantObject)
        Dim LapTimeTypeOfCurrentLap As LapTypes = LapTypes.Cumulative
        Dim ILastIndexDist As Integer = -1
        Dim MyDPSClient As wsDPS.MyDPSWebserviceClient = Nothing
        Try

            For Each cs In csList

                Dim CurrentLapName As String = cs.LastLapName
                'Do we need to convert to Cumulative Lap time?
                If ILastIndexDist <> cs.DistanceIndex Then
                    Try
                        LapTimeTypeOfCurrentLap = MyData.Distances.Items(cs.DistanceIndex).LapType
                    Catch ex As Exception

                    End Try
                    ILastIndexDist = cs.DistanceIndex
                End If

                DPSList.Add(cs.ToDPSObject(LapTimeTypeOfCurrentLap, FullnameTypes.LastnameCommaFirstname))
            Next
            ' The client is created only after every contestant has been converted, so a failed
            ' conversion never leaves a client to abort.
            MyDPSClient = New wsDPS.MyDPSWebserviceClient
            MyDPSClient.UpdateContestants(MyData.Settings.XMLKeyToken, MyData.Settings.XMLSelectedEventID, DPSList.ToArray)
            ' Counts contestants, not calls, so a batch of 10 adds 10.
            AddToXMLCounter(csList.Count)
            bDidCommit = True

            MyDPSClient.Close()
        Catch ex As Exception
            If MyDPSClient IsNot Nothing Then MyDPSClient.Abort()
            MyData.DebugData("SendXML(List):Unable to update contestants (re-queue-ed): " & vbCrLf & "Listsize: " & CType(DPSList.Count, String) & vbCrLf & vbCrLf & ex.Message, True)
        End Try

        ' The batch is uploaded in one call, so on any failure every contestant in it is queued
        ' again, including those already converted, and retried after one beacon interval.
        If Not bDidCommit Then
            Try
                For Each cs In csList

                    MessageQueue.Add(cs.Clone)
                Next
            Catch ex As Exception
                MyData.DebugData("Unable to requeue, data may not have updated to the website." & vbCrLf & vbCrLf & ex.Message, True)
            End Try
            System.Threading.Thread.Sleep(MyBeacon.Interval)
        End If
    End Sub


    ''' <summary>
    ''' Called from the bgwQueue thread, so the bound counter is updated through the dispatcher.
    ''' </summary>
    Private Sub AddToXMLCounter(iNoToAdd As Integer)
        Dim MyUPDater As New System.Action(Sub()
                                               XMLSendCount += iNoToAdd
                                           End Sub)
        MyData.MyForm.Dispatcher.Invoke(MyUPDater, System.Windows.Threading.DispatcherPriority.Normal)

    End Sub

    ''' <summary>
    ''' Sends nothing when the text is blank, when WSEnable is off, or during a full reload. Errors
    ''' raise a message box, which blocks the calling thread until it is dismissed.
    ''' </summary>
    Public Sub SendTextToWCFLiveView(sTextToSend As String)
        If Not Trim(sTextToSend) = "" Then
            If MyData.Settings.WSEnable Then
                If Not FLAG_ISLOADING Then
                    Dim MyDPSClient As wsDPS.MyDPSWebserviceClient = Nothing
                    Try
                        MyDPSClient = New wsDPS.MyDPSWebserviceClient
                        MyDPSClient.SendLiveViewMessage(MyData.Settings.Validator.Webkey, MyData.Settings.EventWebID, sTextToSend)
                        MyDPSClient.Close()
                    Catch ex As Exception
                        If MyDPSClient IsNot Nothing Then MyDPSClient.Abort()
                        MsgBox("SendTextToWCFLiveView:Error:" & vbCrLf & ex.Message)
                    End Try
                End If
            End If
        End If

    End Sub


    ''' <summary>
    ''' The live-stream text uses the final template when DataServerUpdateFinalResult is set, and
    ''' the lap template otherwise. The contestant record is uploaded for every final result, but
    ''' for a lap only when WSSendLaps is on: for example, a lap update with WSSendLaps off uploads
    ''' nothing.
    ''' </summary>
    Private Sub SendToWCF(cs As mContestantObject)
        Dim bSendFinalOrLap As Boolean = False
        If MyData.Settings.WSUseLiveStream Then
            If cs.DataServerUpdateFinalResult Then
                SendTextToWCFLiveView(ParseMessageToSend(MyData.Settings.WSMessage, cs))
            Else
                SendTextToWCFLiveView(ParseMessageToSend(MyData.Settings.WSLapMessage, cs))
            End If
        End If
        If (MyData.Settings.WSSendLaps And (cs.DataServerUpdateLapResult)) Then
            bSendFinalOrLap = True
        Else
            If (cs.DataServerUpdateFinalResult) Then
                bSendFinalOrLap = True
            End If
        End If
        If bSendFinalOrLap Then

            Dim iMyRaceDBiD As Integer
            Dim MyDPSClient As wsDPS.MyDPSWebserviceClient = Nothing
            Try
                MyDPSClient = New wsDPS.MyDPSWebserviceClient
                iMyRaceDBiD = MyData.Settings.RaceDBiD
                ' RaceDBiD is looked up from the event web key the first time it is needed and
                ' stored through the dispatcher, so later sends reuse it.
                If iMyRaceDBiD <= 0 Then
                    iMyRaceDBiD = MyDPSClient.GetEventIDFromWebKey(MyData.Settings.EventWebID)
                    Dim MyAction As New System.Action(Sub()
                                                          MyData.Settings.RaceDBiD = iMyRaceDBiD
                                                      End Sub)
                    MyData.MyForm.Dispatcher.Invoke(MyAction, System.Windows.Threading.DispatcherPriority.Normal)
                End If

                ' This upload always uses Cumulative lap times and the Validator web key, unlike
                ' SendXML, which uses the distance's lap type and XMLKeyToken.
                MyDPSClient.UpdateContestant(MyData.Settings.Validator.Webkey, iMyRaceDBiD, cs.ToDPSObject(LapTypes.Cumulative, FullnameTypes.FirstnameThenLastname))
                MyDPSClient.Close()
            Catch ex As Exception
                If MyDPSClient IsNot Nothing Then MyDPSClient.Abort()
                MsgBox("SendToWCF:Error:" & vbCrLf & ex.Message)
            End Try
        End If


    End Sub

    ''' <summary>
    ''' Runs a tick at once when the timer is stopped; because Beacon_Tick restarts the timer, the
    ''' periodic broadcasts continue from then on.
    ''' </summary>
    Public Sub EnableBroadcast()
        If Not MyBeacon.IsEnabled Then
            Beacon_Tick(Nothing, Nothing)
        End If
    End Sub

    Private _MessageToSend As String = ""
    Public Property MessageToSend() As String
        Get
            Return _MessageToSend
        End Get
        Set(ByVal value As String)
            _MessageToSend = value
            OnPropertyChanged("MessageToSend")
        End Set
    End Property

    Private _MyVisibility As System.Windows.Visibility = System.Windows.Visibility.Visible

    ''' <summary>
    ''' Counts sends that were cancelled or ended with an error, as reported by
    ''' evtSendEmail_Completed.
    ''' </summary>
    Private _cntNoEMailSendFailed As Integer = 0
    Public Property cntNoEMailSendFailed() As Integer
        Get
            Return _cntNoEMailSendFailed
        End Get
        Set(ByVal value As Integer)
            _cntNoEMailSendFailed = value
            OnPropertyChanged("cntNoEMailSendFailed")
        End Set
    End Property

    Private _cntNoEMailSendSuccess As Integer = 0
    Public Property cntNoEMailSendSuccess() As Integer
        Get
            Return _cntNoEMailSendSuccess
        End Get
        Set(ByVal value As Integer)
            _cntNoEMailSendSuccess = value
            OnPropertyChanged("cntNoEMailSendSuccess")
        End Set
    End Property

    Private _cntNoEMailInQueue As Integer = 0

    Public Property cntNoEMailInQueue() As Integer
        Get
            Return _cntNoEMailInQueue
        End Get
        Set(ByVal value As Integer)
            _cntNoEMailInQueue = value
            OnPropertyChanged("cntNoEMailInQueue")
        End Set
    End Property

    ''' <summary>
    ''' Counts only successful HTTP gateway sends; messages sent through TRSMSService are not
    ''' counted.
    ''' </summary>
    Private _cntNoSMSSend As Integer = 0

    Public Property cntNoSMSSend() As Integer
        Get
            Return _cntNoSMSSend
        End Get
        Set(ByVal value As Integer)
            _cntNoSMSSend = value
            OnPropertyChanged("cntNoSMSSend")
        End Set
    End Property

    Private _cntNoSMSFailed As Integer = 0
    Public Property cntNoSMSFailed() As Integer
        Get
            Return _cntNoSMSFailed
        End Get
        Set(ByVal value As Integer)
            _cntNoSMSFailed = value
            OnPropertyChanged("cntNoSMSFailed")
        End Set
    End Property

    Private _WebServiceIP As String
    Public Property WebServiceIP() As String
        Get
            Return _WebServiceIP
        End Get
        Set(ByVal value As String)
            _WebServiceIP = value
            OnPropertyChanged("WebServiceIP")
        End Set
    End Property
    Private _WebServicePort As String
    Public Property WebServicePort() As String
        Get
            Return _WebServicePort
        End Get
        Set(ByVal value As String)
            _WebServicePort = value
            OnPropertyChanged("WebServicePort")
        End Set
    End Property

    ''' <summary>
    ''' The number of contestants uploaded successfully by either SendXML overload.
    ''' </summary>
    Private _XMLSendCount As Long
    Public Property XMLSendCount() As Long
        Get
            Return _XMLSendCount
        End Get
        Set(ByVal value As Long)
            _XMLSendCount = value
            OnPropertyChanged("XMLSendCount")
        End Set
    End Property


    Public Sub SendMessage()
        ' "=" in the text becomes a space because "=" separates fields in the broadcast, whose
        ' payload becomes MESSAGE=text=MachineName. The live view gets the text unaltered.
        BroadcastData("MESSAGE=" & Replace(Trim(MessageToSend), "=", " ", , , CompareMethod.Text))
        If MyData.Settings.WSEnable Then
            SendTextToWCFLiveView(MessageToSend)
        End If

    End Sub

    Public Sub SetClock(ClockTicks As Long)
        ' Sent as SETCLOCK=ticks=MachineName.
        BroadcastData("SETCLOCK=" & ClockTicks)
    End Sub

    ''' <summary>
    ''' Broadcasts every address of this host, joined with ";" (for example "A;B"), as SERVERIP.
    ''' </summary>
    Private Sub PingMyIP()
        If MyData.Settings.DDEnable Then
            Dim x As IPHostEntry = Dns.GetHostByName(Dns.GetHostName)
            Dim sMyIP As String = ""
            For Each ipa As IPAddress In x.AddressList
                If sMyIP = "" Then
                    sMyIP = ipa.ToString
                Else
                    sMyIP = sMyIP & ";" & ipa.ToString
                End If

            Next
            BroadcastData("SERVERIP=" & sMyIP)
        End If
    End Sub



    ''' <summary>
    ''' Runs on its own thread. FLAG_WS_IS_UP is set True only when Ping returns exactly "Pong";
    ''' with no internet, sPong stays empty and the flag goes False. Clearing threadPingWS at the
    ''' end lets PingWS start another ping.
    ''' </summary>
    Private Sub PingWS_DoWork()

        Dim sPong As String = ""
        Dim iRacedBID As Integer
        Dim iNoWebLics As Integer
        If MyData.InternetUp Then
            Dim MyDPSClient As wsDPS.MyDPSWebserviceClient = Nothing
            Try

                MyDPSClient = New wsDPS.MyDPSWebserviceClient
                sPong = MyDPSClient.Ping
                ' The event id and licence-count lookups run only after a good ping, and only
                ' while RaceDBiD is not yet known (0 or less); the licence count is fetched only
                ' while WSNoWebLics is still -1.
                If (MyData.Settings.RaceDBiD <= 0) And (sPong = "Pong") Then
                    'Try to get EventDBID from weKEY
                    If Not MyData.Settings.EventWebID = "" Then
                        iRacedBID = MyDPSClient.GetEventIDFromWebKey(MyData.Settings.EventWebID)
                        Dim MyAction As New System.Action(Sub()
                                                              MyData.Settings.RaceDBiD = iRacedBID
                                                          End Sub)
                        MyData.MyForm.Dispatcher.Invoke(MyAction, System.Windows.Threading.DispatcherPriority.Normal)
                    End If
                    If MyData.Settings.WSNoWebLics = -1 Then
                        iNoWebLics = MyDPSClient.GetNoWebevents(MyData.Settings.Validator.Webkey)
                        If Not iNoWebLics = MyData.Settings.WSNoWebLics Then
                            Dim MyAction As New System.Action(Sub()
                                                                  MyData.Settings.WSNoWebLics = iNoWebLics
                                                              End Sub)
                            MyData.MyForm.Dispatcher.Invoke(MyAction, System.Windows.Threading.DispatcherPriority.Normal)
                        End If
                    End If
                End If
                MyDPSClient.Close()


            Catch ex As Exception
                If MyDPSClient IsNot Nothing Then MyDPSClient.Abort()

            End Try
        End If
        Try
            MyData.MyForm.Dispatcher.Invoke(Sub() MyData.Settings.FLAG_WS_IS_UP = (sPong = "Pong"))
        Catch ex As Exception
        End Try
        threadPingWS = Nothing
    End Sub


    ''' <summary>
    ''' Keeps at most one ping thread: a new one starts only when none exists or the previous one
    ''' has finished.
    ''' </summary>
    Private Sub PingWS()
        Dim bDidStart As Boolean = False
        If threadPingWS Is Nothing Then
            bDidStart = True
        Else
            If Not threadPingWS.IsAlive Then
                bDidStart = True
            End If
        End If
        If bDidStart Then
            threadPingWS = New Threading.Thread(New Threading.ThreadStart(AddressOf PingWS_DoWork))
            threadPingWS.Start()
        End If
    End Sub

    ''' <summary>
    ''' Builds a new service-shaped copy of the contestant, stamped with the current ticks; extra
    ''' data becomes "key;value" strings, in the same form NewUpdateContestant writes.
    ''' </summary>
    Private Function ConvertToWCF(cs As mContestantObject) As wcfContestants
        Dim wcfCs As New wcfContestants

        wcfCs.BibNumber = cs.BibNumber
        wcfCs.FirstName = cs.FirstName

        wcfCs.MiddelName = cs.MiddelName
        wcfCs.LastName = cs.LastName
        wcfCs.FullName = cs.FullName
        wcfCs.Affiliation = cs.Affiliation
        wcfCs.Category = cs.Categorie
        wcfCs.Distance = cs.Distance
        wcfCs.ContState = cs.State
        wcfCs.GunResult = cs.GunResultTimespan
        wcfCs.NetResult = cs.ResultTimespan
        wcfCs.LapCorrection = cs.LapCorrection

        For Each CP As mCheckpointTimeObject In cs.CheckPoints
            wcfCs.Checkpoints.Add(New wcfCheckpoint(CP.CheckpointName, CP.LapTimespan, CP.CummulativeTimespan, CP.LapSpeed))
        Next

        For Each kp As mKeyPair In cs.ExtraData
            wcfCs.ExtraData.Add(kp.KeyName & ";" & kp.KeyValue)
        Next

        wcfCs.LastUpdate = Now.Ticks
        wcfCs.LapDistance = cs.LapDistance

        Return wcfCs
    End Function

    Public Sub PingClearData()
        ' Sent as CLEARALL=MachineName.
        BroadcastData("CLEARALL")
    End Sub

    ''' <summary>
    ''' Each step has its own Try so that one failure does not skip the rest. The handlers are
    ''' removed first because both OnError and OnInfo call KillTCPReader themselves.
    ''' </summary>
    Private Sub KillTCPReader()
        Try
            RemoveHandler MyTCPClient.OnError, AddressOf MyTCPClient_OnError
        Catch ex As Exception

        End Try
        Try
            RemoveHandler MyTCPClient.OnInfo, AddressOf MyTCPClient_OnInfo
        Catch ex As Exception

        End Try

        'Kill Display reader!
        Try
            MyTCPClient.Disconnect()
        Catch ex As Exception

        End Try
        Try
            MyTCPClient = Nothing
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Fills MyIPS with one broadcast address per host address, for threadSendUPDString. An address
    ''' that no adapter lists as IPv4 makes GetSubnetMask throw, and that exception leaves the
    ''' constructor.
    ''' </summary>
    Private Sub GetIPS()
        'Find Alll Broadcast addresses
        Dim x As IPHostEntry = Dns.GetHostByName(Dns.GetHostName)
        For Each ipa As IPAddress In x.AddressList
            MyIPS.Add(GetBroadcastAddress(ipa, GetSubnetMask(ipa)))
        Next
    End Sub

    ''' <summary>
    ''' Scans the IPv4 unicast entries of every adapter and returns the mask of the first one that
    ''' equals address exactly; it throws when none matches.
    ''' </summary>
    Public Shared Function GetSubnetMask(address As IPAddress) As IPAddress
        For Each adapter As System.Net.NetworkInformation.NetworkInterface In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
            For Each unicastIPAddressInformation As System.Net.NetworkInformation.UnicastIPAddressInformation In adapter.GetIPProperties().UnicastAddresses
                If unicastIPAddressInformation.Address.AddressFamily = Sockets.AddressFamily.InterNetwork Then
                    If address.Equals(unicastIPAddressInformation.Address) Then
                        Return unicastIPAddressInformation.IPv4Mask
                    End If
                End If
            Next
        Next
        Throw New ArgumentException(String.Format("Can't find subnetmask for IP address '{0}'", address))
    End Function

    Public Shared Function GetBroadcastAddress(address As IPAddress, subnetMask As IPAddress) As IPAddress
        Dim ipAdressBytes As Byte() = address.GetAddressBytes()
        Dim subnetMaskBytes As Byte() = subnetMask.GetAddressBytes()

        If ipAdressBytes.Length <> subnetMaskBytes.Length Then
            Throw New ArgumentException("Lengths of IP address and subnet mask do not match.")
        End If

        Dim broadcastAddress As Byte() = New Byte(ipAdressBytes.Length - 1) {}
        For i As Integer = 0 To broadcastAddress.Length - 1
            broadcastAddress(i) = CByte(ipAdressBytes(i) Or (subnetMaskBytes(i) Xor 255))
        Next
        Return New IPAddress(broadcastAddress)
    End Function

    ''' <summary>
    ''' Only when DDEnable is on: tries up to five times to queue the payload, then starts the
    ''' sender thread if it is not already running.
    ''' </summary>
    Private Sub BroadcastData(BroadcastData As String)
        'Move to new process!

        Dim bEndTry As Boolean = False
        Dim iTries As Integer = 5
        If MyData.Settings.DDEnable Then
            While (iTries > 0 And Not bEndTry)
                Try
                    UPDSendDataBuffer.Add(BroadcastData)
                    bEndTry = True
                Catch ex As Exception

                End Try
                iTries -= 1
            End While
            If Not UPDThreadisRunning Then
                UPDThreadisRunning = True
                threadUPDSender = New Threading.Thread(New Threading.ThreadStart(AddressOf threadSendUPDString))
                threadUPDSender.Start()
            End If
        End If
    End Sub


    Private UPDSendDataBuffer As New Collections.Concurrent.BlockingCollection(Of String)

    Private threadUPDSender As Threading.Thread

    Private UPDThreadisRunning As Boolean = False
    ''' <summary>
    ''' Drains the buffer and sends each payload as ASCII (non-ASCII characters become "?") with "="
    ''' and MachineName appended, to UDP port 9091 on every broadcast address. A fresh client is
    ''' used for each send, with a 20 ms pause between sends. An exception abandons the remaining
    ''' addresses for that payload only.
    ''' </summary>
    Private Sub threadSendUPDString()
        Dim Port As Integer = 9091

        Dim strBroadcastData As String
        While UPDSendDataBuffer.Count > 0
            strBroadcastData = ""
            UPDSendDataBuffer.TryTake(strBroadcastData)
            If Not (Trim(strBroadcastData) = "") Then
                Try

                    For Each MyIP As IPAddress In MyIPS
                        Dim ipBroadcastEP As New IPEndPoint(MyIP, Port)
                        Dim Client As New Net.Sockets.UdpClient
                        Dim SendBytes As Byte() = Text.Encoding.ASCII.GetBytes(strBroadcastData & "=" & MachineName)
                        Client.EnableBroadcast = True
                        Client.Send(SendBytes, SendBytes.Length, ipBroadcastEP)
                        Client.Close()
                        System.Threading.Thread.Sleep(20)
                    Next
                Catch ex As Exception

                End Try
            End If

        End While
        UPDThreadisRunning = False
    End Sub

    Private MyIPS As New List(Of Net.IPAddress)

    Private Sub Beacon_Tick(sender As Object, e As System.EventArgs)
        ' The timer is stopped while the tick runs so ticks cannot pile up; the interval becomes
        ' 10 seconds from the first tick on.
        MyBeacon.Stop()
        MyBeacon.Interval = New TimeSpan(0, 0, 10)

        If Not FLAG_ISLOADING Then
            If MyData.Settings.DDEnable Then
                PingMyIP()


            End If
            ' Returns quickly, because the ping itself runs on its own thread.
            PingWS()
        End If
        Try
            If Not MyBeacon.IsEnabled Then
                MyBeacon.Start()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Property DoSendClear As DOSendClearCommand
    Public Property DoSendMessage As DoSendMessageCommand

    Private Sub WireUpCommands()
        DoSendClear = New DOSendClearCommand(Me)
        DoSendMessage = New DoSendMessageCommand(Me)
    End Sub

    Public Property MyVisibility() As System.Windows.Visibility
        Get
            Return _MyVisibility
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _MyVisibility = value
            OnPropertyChanged("MyVisibility")
        End Set
    End Property

    ''' <summary>
    ''' MyData is assigned first because everything after it reads settings through it. Handlers are
    ''' attached before StartServer so ServerUp cannot be missed. The beacon is created but not
    ''' started; EnableBroadcast starts it.
    ''' </summary>
    Public Sub New(DF As vmMainWindow)

        MyData = DF
        WireUpCommands()
        MachineName = Environment.MachineName
        MyBeacon = New System.Windows.Threading.DispatcherTimer()

        MyBeacon.Interval = New TimeSpan(0, 0, 5)
        AddHandler MyBeacon.Tick, AddressOf Beacon_Tick

        bgwQueue = New System.ComponentModel.BackgroundWorker
        AddHandler bgwQueue.DoWork, AddressOf bgwQueue_DoWork

        'Init Jsonserver
        MyJSONServer = New TcpServer()
        AddHandler MyJSONServer.ClientConnected, AddressOf evt_TCPConnect
        AddHandler MyJSONServer.ClientDisconnected, AddressOf evt_TCPDisConnect
        AddHandler MyJSONServer.ErrorDetected, AddressOf evt_TCPError
        AddHandler MyJSONServer.ServerUp, AddressOf evt_serverUp

        If MyData.Settings.UseJSONServer Then
            MyJSONServer.StartServer()
        End If
        GetIPS()

    End Sub

    Private Sub evt_TCPError(sSubject As String, sBody As String)
        MyData.LogIt("Error in TCP server, " & sSubject, sBody, MessageState.CriticalError)
    End Sub

    Private Sub evt_TCPDisConnect(ClientIp As String)
        MyData.LogIt("A display client [" & ClientIp & "] has disconnected.", "", MessageState.Info)
    End Sub

    Private Sub evt_TCPConnect(ClientIp As String)
        MyData.LogIt("A display client [" & ClientIp & "] has connected.", "", MessageState.Info)
    End Sub

    ''' <summary>
    ''' Connects a probe client to port 11111 on this machine. Either the "Connected to host." info
    ''' message or an error logs the outcome and tears the probe down through KillTCPReader.
    ''' </summary>
    Private Sub evt_serverUp()
        'Now start own client to listen for changes
        MyTCPClient.Server = "127.0.0.1"
        MyTCPClient.Port = 11111
        AddHandler MyTCPClient.OnError, AddressOf MyTCPClient_OnError
        AddHandler MyTCPClient.OnInfo, AddressOf MyTCPClient_OnInfo
        MyTCPClient.Connect("127.0.0.1", 11111)
    End Sub

    Private Sub MyTCPClient_OnInfo(ByVal Message As String)
        ' Only this exact info text counts as success; any other info message is ignored and the
        ' probe stays connected.
        If Message = "Connected to host." Then
            MyData.LogIt("Local display server is running!", "", MessageState.Info)
            KillTCPReader()
        End If
    End Sub

    Private Sub MyTCPClient_OnReceiveKeepAlive()

    End Sub
    Private Sub MyTCPClient_OnError(ByVal Subject As String, ByVal Body As String)
        MyData.LogIt("Problem with local display server, local displays may not function", Body, MessageState.CriticalError)
        KillTCPReader()
    End Sub

    ''' <summary>
    ''' The user state is the recipient address passed by SendMailFromQueue. A cancelled or failed
    ''' send counts as a failure and is logged; a success goes to the debug file. The handler then
    ''' refreshes the queue counter and either starts the next send or ends the chain.
    ''' </summary>
    Private Sub evtSendEmail_Completed(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        Dim sEMailTo As String = CType(e.UserState, String)
        Try
            If e.Cancelled Then
                cntNoEMailSendFailed += 1
                MyData.DebugData("Unable to send email to [" & sEMailTo & "], SMTP server unresponsive?", True)
            Else
                If Not (e.Error Is Nothing) Then
                    cntNoEMailSendFailed += 1
                    MyData.DebugData("Unable to send email to [" & sEMailTo & "]" & vbCrLf & e.Error.Message, True)
                Else
                    cntNoEMailSendSuccess += 1
                    MyData.DebugToFile("Email to [" & sEMailTo & "] was send successfully")


                End If

            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        UpdateEmailQueueSize()
        If EmailQueue.Count > 0 Then
            SendMailFromQueue()
        Else
            FLAG_ISSENDINGEMAIL = False
        End If

    End Sub

    ''' <summary>
    ''' Repeats until the queue is empty, taking up to XMLMaxMessages items per pass; with a limit
    ''' of 25 and 60 queued, the passes hold 25, 25 and 10. Each pass goes to XML upload, the JSON
    ''' display clients, and then SMS, web service and e-mail per contestant.
    ''' </summary>
    Private Sub bgwQueue_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)


        Dim MyList As New List(Of mContestantObject)
        Dim cs As mContestantObject

        Dim iMAXSMSXML As Integer = MyData.Settings.XMLMaxMessages 'Get Max configured message level.

        'Continue as long as you have messages to send!
        While Not MessageQueue.Count = 0

            Dim iMaxCount As Integer = iMAXSMSXML
            If MyList.Count > 0 Then
                MyList.Clear()
            End If

            'Take up to maxxml messages from queue
            While ((MessageQueue.Count > 0) And (iMaxCount > 0))

                If MessageQueue.TryTake(cs) Then

                    MyList.Add(cs)

                End If
                ' The budget shrinks even when TryTake fails, so a pass never takes more than the
                ' configured number of tries.
                iMaxCount -= 1

            End While


            'MyData.FLAG_ISLOADING then do not send to XML/DDD ...
            If MyData.Settings.XMLEnable And Not (MyData.Settings.XMLSelectedEvent Is Nothing) And Not MyData.FLAG_ISLOADING And MyList.Count > 0 Then
                ' A single contestant uses the single-upload overload, which formats names
                ' differently from the batch overload.
                If MyList.Count = 1 Then
                    SendXML(MyList(0))
                Else
                    SendXML(MyList)
                End If
            End If

            ' JSON clients get every batch, even while MyData.FLAG_ISLOADING is set; each
            ' contestant carries its distance's lap type, and a fixed DistIndex of -99 is passed.
            If MyData.Settings.UseJSONServer Then
                Dim ConListToConvert As New List(Of ContestantObject)
                Dim DistIndex As Integer = -99
                For Each Contestant As mContestantObject In MyList
                    Dim LapTimeOfCurrentLap As LapTypes = LapTypes.Cumulative

                    Try
                        LapTimeOfCurrentLap = MyData.Distances.Items(Contestant.DistanceIndex).LapType
                    Catch ex As Exception

                    End Try

                    ConListToConvert.Add(New ContestantObject(Contestant, DistIndex, LapTimeOfCurrentLap))
                Next
                Dim MessageToDistribute As New StreamUpdateContestantObject(ConListToConvert, DistIndex)

                MyJSONServer.SendDataToAll(MessageToDistribute)

            End If

            If MyData.Settings.SMSEnable Or MyData.Settings.WSEnable Or MyData.Settings.EmailEnable Then
                For Each cs In MyList
                    ' SMS goes to finishers with a phone number, or to lap updates with a phone
                    ' number when SMSSendLaps is on; SendSMS then applies its distance check.
                    If (MyData.Settings.SMSEnable And Not MyData.FLAG_ISLOADING) Then
                        'SMS finals PLZ
                        If cs.GunResultTimespan.Ticks > 0 And Not cs.Phone = "" Then
                            SendSMS(cs)

                        Else
                            'Send laps?
                            If cs.DataServerUpdateLapResult And Not cs.Phone = "" And MyData.Settings.SMSSendLaps Then
                                SendSMS(cs)

                            End If
                        End If
                    End If


                    If MyData.Settings.WSEnable And Not MyData.FLAG_ISLOADING Then

                        ' FLAG_WS_IS_UP comes from the most recent beacon ping, so sends stop
                        ' until a later ping succeeds.
                        If MyData.Settings.FLAG_WS_IS_UP Then

                            If MyData.Settings.isInWCFFilter(cs.BibNumber) Then
                                SendToWCF(cs)
                            End If
                        End If
                    End If


                    If MyData.Settings.EmailEnable Then
                        'EMAIL to Contestant
                        If (cs.DataServerUpdateFinalResult) And (Not cs.Email = "") And Not MyData.FLAG_ISLOADING Then
                            SendEMail(cs)

                        End If
                    End If
                Next

            End If
            ' Cleared here as well as at the top of the loop, so the list never holds contestants
            ' once the queue has been drained.
            MyList.Clear()

        End While

    End Sub
End Class
