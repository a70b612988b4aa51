''' <summary>
''' Holds the live status of one remote reader station for binding in the main window, and sends
''' that station remote commands through web services. Property setters raise change notifications,
''' and the setters whose values appear in the tooltip also raise "ToolTip", which is rebuilt from
''' current values on each read. Most of the nested command classes wrap private methods that send
''' one named command to the station identified by StationGUID and log the outcome through the
''' parent view model. Downloaded files go to the event folder's tmp subfolder and can be copied to
''' ReaderData and parsed into tags on a separate thread, which reports progress through the
''' dispatcher.
''' </summary>
Public Class mXMLReaderStateObject : Inherits mBase
    ''' <summary>
    ''' Parent view model that supplies the settings (key token, selected event, event folder), the
    ''' tag handler, logging and the pop-out; either constructor sets it once.
    ''' </summary>
    Private _MyParent As vmMainWindow
    Private Property MyParent As vmMainWindow
        Get
            Return _MyParent
        End Get
        Set(value As vmMainWindow)
            _MyParent = value
        End Set
    End Property
    ''' <summary>
    ''' Identifies this station in every remote command and in the file listing and download
    ''' requests.
    ''' </summary>
    Public Property StationGUID As String = ""
    Public Property WebKey As String = ""
    Private NextCommand As String = ""
    Private NextCommandArgs As String = "null"
    ''' <summary>
    ''' Path of the downloaded tmp file that the parsing thread reads; DownloadFile sets it before
    ''' starting that thread.
    ''' </summary>
    Private FileToParse As String = ""
    Private _StationConnected As Boolean = False
    Public Property StationConnected As Boolean
        Get
            Return _StationConnected
        End Get
        Set(value As Boolean)
            _StationConnected = value
            OnPropertyChanged("StationConnected")
        End Set
    End Property
    Private _ReaderState As ReaderConnectionStates = ReaderConnectionStates.Disconnected
    ''' <summary>
    ''' Reports ConnectionError whenever StationConnected is False, whatever state is stored. For
    ''' example, a reader built from the state "Connected" still reads ConnectionError until
    ''' StationConnected is set True.
    ''' </summary>
    Public Property ReaderState As ReaderConnectionStates
        Get
            If Me.StationConnected Then Return _ReaderState Else Return ReaderConnectionStates.ConnectionError
        End Get
        Set(value As ReaderConnectionStates)
            _ReaderState = value
            OnPropertyChanged("ReaderState")
            ' The extra ToolTip notification, repeated in the setters for mode, type, TxA, TxB,
            ' battery, charger, temperature and time difference, makes bindings re-read the
            ' computed tooltip.
            OnPropertyChanged("ToolTip")
        End Set
    End Property
    Private _ReaderMode As ReaderModes = ReaderModes.All
    Public Property ReaderMode As ReaderModes
        Get
            Return _ReaderMode
        End Get
        Set(value As ReaderModes)
            _ReaderMode = value
            OnPropertyChanged("ReaderMode")
            OnPropertyChanged("ToolTip")
        End Set
    End Property
    Private _ReaderType As ReaderTypes = ReaderTypes.Elite
    Public Property ReaderType As ReaderTypes
        Get
            Return _ReaderType
        End Get
        Set(value As ReaderTypes)
            _ReaderType = value
            OnPropertyChanged("ReaderType")
            OnPropertyChanged("ToolTip")
        End Set
    End Property
    Private _ReaderCheckpoint As String
    Public Property ReaderCheckpoint As String
        Get
            Return _ReaderCheckpoint
        End Get
        Set(value As String)
            _ReaderCheckpoint = value
            OnPropertyChanged("ReaderCheckpoint")
        End Set
    End Property
    Private _ReaderName As String
    Public Property ReaderName As String
        Get
            Return _ReaderName
        End Get
        Set(value As String)
            _ReaderName = value
            OnPropertyChanged("ReaderName")
        End Set
    End Property
    Private _IPAddress As String
    Public Property IPAddress As String
        Get
            Return _IPAddress
        End Get
        Set(value As String)
            _IPAddress = value
            OnPropertyChanged("IPAddress")
        End Set
    End Property
    Private _TagCount As Integer
    Public Property TagCount As Integer
        Get
            Return _TagCount
        End Get
        Set(value As Integer)
            _TagCount = value
            OnPropertyChanged("TagCount")
        End Set
    End Property
    Private _TxA As Double = 0.0
    Public Property TxA As Double
        Get
            Return _TxA
        End Get
        Set(value As Double)
            _TxA = value
            OnPropertyChanged("TxA")
            OnPropertyChanged("ToolTip")
        End Set
    End Property
    Private _TxB As Double = 0.0
    Public Property TxB As Double
        Get
            Return _TxB
        End Get
        Set(value As Double)
            _TxB = value
            OnPropertyChanged("TxB")
            OnPropertyChanged("ToolTip")
        End Set
    End Property
    Private _BattVoltage As Double = 0.0
    Public Property BattVoltage As Double
        Get
            Return _BattVoltage
        End Get
        Set(value As Double)
            _BattVoltage = value
            OnPropertyChanged("BattVoltage")
            OnPropertyChanged("ToolTip")
        End Set
    End Property
    Private _IsOnCharger As Boolean
    Public Property IsOnCharger As Boolean
        Get
            Return _IsOnCharger
        End Get
        Set(value As Boolean)
            _IsOnCharger = value
            OnPropertyChanged("IsOnCharger")
            OnPropertyChanged("ToolTip")
        End Set
    End Property
    Private _TempCPU As Double = 0.0
    Public Property TempCPU As Double
        Get
            Return _TempCPU
        End Get
        Set(value As Double)
            _TempCPU = value
            OnPropertyChanged("TempCPU")
            OnPropertyChanged("ToolTip")
        End Set
    End Property
    Private _ReaderLaptopTimeDiff As TimeSpan = New TimeSpan(0)
    Public Property ReaderLaptopTimeDiff As TimeSpan
        Get
            Return _ReaderLaptopTimeDiff
        End Get
        Set(value As TimeSpan)
            _ReaderLaptopTimeDiff = value
            OnPropertyChanged("ReaderLaptopTimeDiff")
            OnPropertyChanged("ToolTip")
        End Set
    End Property
    ''' <summary>
    ''' GetFiles fills this collection with the names the file service returns, clearing it in place
    ''' first rather than replacing it.
    ''' </summary>
    Private _StationFiles As New ObjectModel.ObservableCollection(Of String)
    Public Property StationFiles As ObjectModel.ObservableCollection(Of String)
        Get
            Return _StationFiles
        End Get
        Set(value As ObjectModel.ObservableCollection(Of String))
            _StationFiles = value
            OnPropertyChanged("StationFiles")
        End Set
    End Property
    Private _SelectedFile As String
    Public Property SelectedFile As String
        Get
            Return _SelectedFile
        End Get
        Set(value As String)
            _SelectedFile = value
            OnPropertyChanged("SelectedFile")
        End Set
    End Property
    Private _bJustDL As Boolean = True
    Public Property bJustDL As Boolean
        Get
            Return _bJustDL
        End Get
        Set(value As Boolean)
            _bJustDL = value
            OnPropertyChanged("bJustDL")
        End Set
    End Property
    ''' <summary>
    ''' DownloadFile checks this flag first: when it is True the file is copied to ReaderData and
    ''' parsed, and bDLToReaderData is not consulted.
    ''' </summary>
    Private _bDLAndParse As Boolean = False
    Public Property bDLAndParse As Boolean
        Get
            Return _bDLAndParse
        End Get
        Set(value As Boolean)
            _bDLAndParse = value
            OnPropertyChanged("bDLAndParse")
        End Set
    End Property
    ''' <summary>
    ''' Used only when bDLAndParse is False; the download is then copied into ReaderData instead of
    ''' being left only in tmp.
    ''' </summary>
    Private _bDLToReaderData As Boolean = False
    Public Property bDLToReaderData As Boolean
        Get
            Return _bDLToReaderData
        End Get
        Set(value As Boolean)
            _bDLToReaderData = value
            OnPropertyChanged("bDLToReaderData")
        End Set
    End Property
    ''' <summary>
    ''' Holds only the most recent message, prefixed by LogIt with the short time; each log replaces
    ''' the previous text.
    ''' </summary>
    Private _LogString As String
    Public Property LogString As String
        Get
            Return _LogString
        End Get
        Set(value As String)
            _LogString = value
            OnPropertyChanged("LogString")
        End Set
    End Property
    ''' <summary>
    ''' Computed on every read, so it has no backing field; its change notifications come from the
    ''' setters of the values it shows.
    ''' </summary>
    Public ReadOnly Property ToolTip As String
        Get
            Return CreateTooltip()
        End Get
    End Property
    ''' <summary>
    ''' Builds tab-aligned lines: name, IP and mode always, then each optional value only when it is
    ''' positive. For example, with TxA 0, BattVoltage 12.4 and TempCPU 0, the result has lines for
    ''' name, IP, mode, Battery 12.4V and Charg. A zero or negative time difference is left out, and
    ''' Charg appears only together with a positive battery voltage.
    ''' </summary>
    Private Function CreateTooltip()
        Dim sTT As String = "Name:" & vbTab & Me.ReaderName & vbCrLf
        sTT = sTT & "IP: " & vbTab & Me.IPAddress & vbCrLf
        sTT = sTT & "Mode: " & vbTab & Me.ReaderMode.ToString & vbCrLf
        If Me.ReaderLaptopTimeDiff.Ticks > 0 Then
            sTT = sTT & "Sync: " & vbTab & Me.ReaderLaptopTimeDiff.ToString & vbCrLf
        End If
        If Me.TxA > 0 Then
            sTT = sTT & "TxA: " & vbTab & Me.TxA & "A" & vbCrLf
        End If
        If Me.TxB > 0 Then
            sTT = sTT & "TxB: " & vbTab & Me.TxB & "A" & vbCrLf
        End If
        If Me.BattVoltage > 0 Then
            sTT = sTT & "Battery: " & vbTab & Me.BattVoltage & "V" & vbCrLf
            sTT = sTT & "Charg: " & vbTab & Me.IsOnCharger.ToString & vbCrLf
        End If
        If Me.TempCPU > 0 Then
            sTT = sTT & "Temp: " & vbTab & Me.TempCPU & "°C" & vbCrLf
        End If
        Return sTT
    End Function
    ''' <summary>
    ''' Sets LogString on the UI dispatcher because the parsing thread calls this method too. Invoke
    ''' blocks the caller until the property has been set, so messages are applied in call order.
    ''' </summary>
    Private Sub LogIt(sMessage As String)
        With Me
            My.Application.Dispatcher.Invoke(DirectCast(Sub()

                                                            Me.LogString = Now.ToShortTimeString & vbTab & sMessage

                                                        End Sub, Action), Windows.Threading.DispatcherPriority.Normal)
        End With
    End Sub
    ''' <summary>
    ''' Resolves both paths to absolute form so that "..\" segments are applied before comparing,
    ''' and appends one backslash to the base so that a sibling folder such as tmp2 does not pass as
    ''' inside tmp. For example, base EventFolder\tmp and path EventFolder\tmp\..\x.txt resolve to
    ''' EventFolder\x.txt, which lacks the EventFolder\tmp\ prefix, so the result is False. Any path
    ''' that GetFullPath rejects also gives False, and the comparison ignores case.
    ''' </summary>
    Private Function IsInsideFolder(sFolder As String, sPath As String) As Boolean
        Try
            Dim sBase As String = System.IO.Path.GetFullPath(sFolder).TrimEnd("\"c, "/"c) & "\"
            Dim sFull As String = System.IO.Path.GetFullPath(sPath)
            Return sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs on its own thread and reads FileToParse one line at a time, turning each data line into
    ''' a tag. The text before the first semicolon is the tag, and the second field, when present
    ''' and not blank, is passed as its time. Tags reach the parent's TagHandler in batches through
    ''' the dispatcher, and whatever is left is sent after the file ends.
    ''' </summary>
    Private Sub ThreadProcPardeTags()
        'to parse checkpoint tags...
        Dim TagsToSend As New List(Of DalleNix.Common.mBaseTag)
        ' Counts down once per accepted line, and a batch is sent when a line arrives with the
        ' counter at zero or below. Starting at 300, the first 300 lines bring it to 0, so the
        ' 301st line triggers a send of 301 tags; the counter is then reset, and each later full
        ' batch is again 301.
        Dim ParseIntervall As Integer = 300
        Dim i As Integer
        Try
            Dim objReader As New System.IO.StreamReader(Me.FileToParse)
            Dim sLine As String = ""
            Do
                sLine = objReader.ReadLine()
                Dim sFirstChar As String = ""
                Try
                    ' At end of file ReadLine returns Nothing, which gives no first character;
                    ' since Nothing compares equal to "" in Visual Basic, the test below skips
                    ' that pass.
                    sFirstChar = Mid(sLine, 1, 1)
                Catch Ex As Exception
                End Try
                ' Lines starting with an apostrophe, # or / are treated as comments, and blank or
                ' whitespace-only lines are skipped too; skipped lines count neither toward i nor
                ' toward the batch.
                If sFirstChar <> "'" And sFirstChar <> "#" And sFirstChar <> "/" And sFirstChar <> "" AndAlso Trim(sLine) <> "" Then
                    Try
                        ' A line without a semicolon has one field and becomes a tag with no time;
                        ' "A;" also gets no time because its second field trims to empty, and
                        ' fields after the second are ignored.
                        Dim sTagFields() As String = sLine.Split(";")
                        If sTagFields.Length > 1 Then
                            If Trim(sTagFields(1)) = "" Then
                                'no time number...record time...
                                TagsToSend.Add(New DalleNix.Common.mBaseTag(Trim(sTagFields(0))))
                            Else
                                'time defined in file...use it...
                                TagsToSend.Add(New DalleNix.Common.mBaseTag(Trim(sTagFields(0)), Trim(sTagFields(1))))
                            End If
                        Else
                            'no time number...record time...
                            TagsToSend.Add(New DalleNix.Common.mBaseTag(Trim(sTagFields(0))))
                        End If
                        If ParseIntervall <= 0 Then
                            'send to tag handler
                            Try
                                ' Invoke runs AddTags on the UI thread and waits for it to return
                                ' before the list is cleared and reused below.
                                My.Application.Dispatcher.Invoke(DirectCast(Sub()

                                                                                 MyParent.TagHandler.AddTags(TagsToSend)

                                                                             End Sub, Action), Windows.Threading.DispatcherPriority.Normal)
                            Catch ex As Exception
                                LogIt("Error loading tags:" & vbCrLf & ex.Message)
                            End Try
                            TagsToSend.Clear()
                            ParseIntervall = 300
                            System.Threading.Thread.Sleep(100)
                            ' Progress goes through LogIt, which marshals to the UI thread, so
                            ' calling it from this thread is allowed.
                            LogIt("Parsed " & i & " tags...")
                        Else
                            ParseIntervall = ParseIntervall - 1
                        End If
                        i = i + 1
                    Catch ex As Exception
                        ' A failure on one line is logged with the running count, and parsing
                        ' continues with the next line.
                        LogIt("Loading tags:" & vbCrLf & i & vbCrLf & ex.Message)
                    End Try
                End If
            Loop While sLine IsNot Nothing
            Try
                objReader.Close()
            Catch ex As Exception
                'something wrong closing filestream??
            End Try
        Catch ex As Exception
            ' Reached when the file cannot be opened or reading fails; the tags collected so far
            ' are still sent below.
            LogIt("General error:" & vbCrLf & i & vbCrLf & ex.Message)
        End Try
        ' Sends the final partial batch, or every tag when the file is shorter than one batch.
        If TagsToSend.Count > 0 Then
            i = i + TagsToSend.Count
            Try
                My.Application.Dispatcher.Invoke(DirectCast(Sub()

                                                                MyParent.TagHandler.AddTags(TagsToSend)

                                                            End Sub, Action), Windows.Threading.DispatcherPriority.Normal)
            Catch ex As Exception
                LogIt("Error loading tags:" & vbCrLf & ex.Message)
            End Try
        End If
        LogIt("Done parsing, send " & i & " tags to taghandler.")
    End Sub
    Public Property DoConnectReader As DoConnectReaderCommand
    Public Property DoDisconnectReader As DoDisconnectReaderCommand
    Public Property DoSyncTime As DoSyncTimeCommand
    Public Property DoDownloadFSLS As DoDownloadFSLSCommand
    Public Property DoSendMessage As DoSendMessageCommand
    Public Property DoPopOut As DoPopOutCommand
    Public Property DoGetFiles As DoGetFilesCommand
    Public Property DoDownloadFile As DoDownloadFileCommand
    ''' <summary>
    ''' Each command keeps a reference back to this instance; both constructors call this, so every
    ''' command property is set before the object is returned.
    ''' </summary>
    Private Sub WireupCommands()
        Me.DoConnectReader = New DoConnectReaderCommand(Me)
        Me.DoDisconnectReader = New DoDisconnectReaderCommand(Me)
        Me.DoSyncTime = New DoSyncTimeCommand(Me)
        Me.DoDownloadFSLS = New DoDownloadFSLSCommand(Me)
        Me.DoSendMessage = New DoSendMessageCommand(Me)
        Me.DoPopOut = New DoPopOutCommand(Me)
        Me.DoGetFiles = New DoGetFilesCommand(Me)
        Me.DoDownloadFile = New DoDownloadFileCommand(Me)
    End Sub
    Public Sub New(DF As vmMainWindow)
        MyParent = DF
        WireupCommands
    End Sub
    ''' <summary>
    ''' Builds the object from text values. A state of "Connected" or any casing of "true" maps to
    ''' Connected, "Connecting" and "ConnectionError" map to themselves, and anything else maps to
    ''' Disconnected. Type "1"/"Elite" and "2"/"Octal" select those types and any other value
    ''' selects Lite; port "10200" selects FSorLS and any other port selects All.
    ''' </summary>
    Public Sub New(DF As vmMainWindow, sIP As String, sState As String, sName As String, sType As String, sPort As String)
        MyParent = DF
        WireupCommands()
        ' Backing fields are written directly, so no change notifications fire for them;
        ' ReaderMode below goes through its setter and raises ReaderMode and ToolTip.
        Me._IPAddress = sIP
        Me._ReaderName = sName
        If sState = "Connected" Then
            Me._ReaderState = ReaderConnectionStates.Connected
        ElseIf sState.ToUpper = "TRUE" Then
            Me._ReaderState = ReaderConnectionStates.Connected
        ElseIf sState = "Connecting" Then
            Me._ReaderState = ReaderConnectionStates.Connecting
        ElseIf sState = "ConnectionError" Then
            Me._ReaderState = ReaderConnectionStates.ConnectionError
        Else
            Me._ReaderState = ReaderConnectionStates.Disconnected
        End If
        Select Case sType
            Case "1", "Elite"
                Me._ReaderType = ReaderTypes.Elite
            Case "2", "Octal"
                Me._ReaderType = ReaderTypes.Octal
            Case Else
                Me._ReaderType = ReaderTypes.Lite
        End Select
        Select Case sPort
            Case "10200"
                Me.ReaderMode = ReaderModes.FSorLS
            Case Else
                Me.ReaderMode = ReaderModes.All
        End Select
    End Sub
    ''' <summary>
    ''' Asks the user for text and sends it to this station as a PopupMessage command, unless the
    ''' text is blank or the dialog was cancelled (InputBox then returns ""). As an Async Sub it
    ''' cannot be awaited by its command, so every failure is caught here and reported through the
    ''' parent's log.
    ''' </summary>
    Private Async Sub SendMessage()
        Dim sMessage As String = InputBox("Enter you message:", "Message to " & Me.ReaderName, "")
        If Trim(sMessage) <> "" Then
            'update action table for that station...
            Dim clientS As wsDPS.MyDPSWebserviceClient = Nothing
            Try
                clientS = New wsDPS.MyDPSWebserviceClient
                ' Arguments in order: key token, event GUID, station GUID, command name, reader
                ' name, command text. A False result is logged as an error.
                Dim bResult As Boolean = Await clientS.RemoteServices_GiveCommandAsync(Me.MyParent.Settings.XMLKeyToken, Me.MyParent.Settings.XMLSelectedEvent.EventGUID, Me.StationGUID, "PopupMessage", Me.ReaderName, sMessage)
                'now close...
                clientS.Close()
                If bResult Then
                    'we are good...
                    Me.MyParent.LogIt("Message command was send to remote station " & Me.ReaderName, "", MessageState.Info)
                Else
                    Me.MyParent.LogIt("Unable to send command to to remote station " & Me.ReaderName, "", MessageState.NormalError)
                End If
                Try
                    ' Close was already called above; this check closes again only if the client
                    ' still reports Opened, and any error from it is ignored.
                    If clientS.State = ServiceModel.CommunicationState.Opened Then
                        clientS.Close()
                    End If
                Catch ex As Exception
                End Try
            Catch ex As Exception
                ' Abort is used rather than Close, because a channel left faulted by the failed
                ' call cannot be closed normally.
                If clientS IsNot Nothing Then clientS.Abort()
                Me.MyParent.LogIt("Unable to send command to to remote station " & Me.ReaderName, ex.Message, MessageState.NormalError)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Follows the same request, close and log sequence as SendMessage, with the command name
    ''' SyncTime and empty command text; a False reply and an exception both log an error naming the
    ''' reader.
    ''' </summary>
    Private Async Sub SyncTime()
        'update action table for that station...
        Dim clientS As wsDPS.MyDPSWebserviceClient = Nothing
        Try
            clientS = New wsDPS.MyDPSWebserviceClient
            Dim bResult As Boolean = Await clientS.RemoteServices_GiveCommandAsync(Me.MyParent.Settings.XMLKeyToken, Me.MyParent.Settings.XMLSelectedEvent.EventGUID, Me.StationGUID, "SyncTime", Me.ReaderName, "")
            'now close...
            clientS.Close()
            If bResult Then
                'we are good...
                Me.MyParent.LogIt("SyncTime command was send to remote station " & Me.ReaderName, "", MessageState.Info)
            Else
                Me.MyParent.LogIt("Unable to send command to to remote station " & Me.ReaderName, "", MessageState.NormalError)
            End If
            Try
                If clientS.State = ServiceModel.CommunicationState.Opened Then
                    clientS.Close()
                End If
            Catch ex As Exception
            End Try
        Catch ex As Exception
            If clientS IsNot Nothing Then clientS.Abort()
            Me.MyParent.LogIt("Unable to send command to to remote station " & Me.ReaderName, ex.Message, MessageState.NormalError)
        End Try
    End Sub
    ''' <summary>
    ''' Sends the DownloadFSLS command with empty text, using the same request, close and log
    ''' sequence as SyncTime.
    ''' </summary>
    Private Async Sub DownloadFSLS()
        'update action table for that station...
        Dim clientS As wsDPS.MyDPSWebserviceClient = Nothing
        Try
            clientS = New wsDPS.MyDPSWebserviceClient
            Dim bResult As Boolean = Await clientS.RemoteServices_GiveCommandAsync(Me.MyParent.Settings.XMLKeyToken, Me.MyParent.Settings.XMLSelectedEvent.EventGUID, Me.StationGUID, "DownloadFSLS", Me.ReaderName, "")
            'now close...
            clientS.Close()
            If bResult Then
                'we are good...
                Me.MyParent.LogIt("DownloadFSLS command was send to remote station " & Me.ReaderName, "", MessageState.Info)
            Else
                Me.MyParent.LogIt("Unable to send command to to remote station " & Me.ReaderName, "", MessageState.NormalError)
            End If
            Try
                If clientS.State = ServiceModel.CommunicationState.Opened Then
                    clientS.Close()
                End If
            Catch ex As Exception
            End Try
        Catch ex As Exception
            If clientS IsNot Nothing Then clientS.Abort()
            Me.MyParent.LogIt("Unable to send command to to remote station " & Me.ReaderName, ex.Message, MessageState.NormalError)
        End Try
    End Sub
    ''' <summary>
    ''' Sends the Connect command; it does not touch ReaderState, which DoConnectReaderCommand sets
    ''' to Connecting just before calling it.
    ''' </summary>
    Private Async Sub ConnectReader()
        'update action table for that station...
        Dim clientS As wsDPS.MyDPSWebserviceClient = Nothing
        Try
            clientS = New wsDPS.MyDPSWebserviceClient
            Dim bResult As Boolean = Await clientS.RemoteServices_GiveCommandAsync(Me.MyParent.Settings.XMLKeyToken, Me.MyParent.Settings.XMLSelectedEvent.EventGUID, Me.StationGUID, "Connect", Me.ReaderName, "")
            'now close...
            clientS.Close()
            If bResult Then
                'we are good...
                Me.MyParent.LogIt("Connect command was send to remote station " & Me.ReaderName, "", MessageState.Info)
            Else
                Me.MyParent.LogIt("Unable to send command to to remote station " & Me.ReaderName, "", MessageState.NormalError)
            End If
            Try
                If clientS.State = ServiceModel.CommunicationState.Opened Then
                    clientS.Close()
                End If
            Catch ex As Exception
            End Try
        Catch ex As Exception
            If clientS IsNot Nothing Then clientS.Abort()
            Me.MyParent.LogIt("Unable to send command to to remote station " & Me.ReaderName, ex.Message, MessageState.NormalError)
        End Try
    End Sub
    ''' <summary>
    ''' Sends the Disconnect command the same way; unlike connecting, its command sets no
    ''' intermediate ReaderState first.
    ''' </summary>
    Private Async Sub DisconnectReader()
        'update action table for that station...
        Dim clientS As wsDPS.MyDPSWebserviceClient = Nothing
        Try
            clientS = New wsDPS.MyDPSWebserviceClient
            Dim bResult As Boolean = Await clientS.RemoteServices_GiveCommandAsync(Me.MyParent.Settings.XMLKeyToken, Me.MyParent.Settings.XMLSelectedEvent.EventGUID, Me.StationGUID, "Disconnect", Me.ReaderName, "")
            'now close...
            clientS.Close()
            If bResult Then
                'we are good...
                Me.MyParent.LogIt("Disconnect command was send to remote station " & Me.ReaderName, "", MessageState.Info)
            Else
                Me.MyParent.LogIt("Unable to send command to to remote station " & Me.ReaderName, "", MessageState.NormalError)
            End If
            Try
                If clientS.State = ServiceModel.CommunicationState.Opened Then
                    clientS.Close()
                End If
            Catch ex As Exception
            End Try
        Catch ex As Exception
            If clientS IsNot Nothing Then clientS.Abort()
            Me.MyParent.LogIt("Unable to send command to to remote station " & Me.ReaderName, ex.Message, MessageState.NormalError)
        End Try
    End Sub
    ''' <summary>
    ''' Clears the list before asking, so a failed request leaves it empty rather than showing the
    ''' previous station's names. On an exception aFiles stays Nothing, so only the error is logged;
    ''' an empty array logs "0 files were found." When started from the UI thread, the code after
    ''' Await resumes there, which keeps changes to the bound collection on that thread.
    ''' </summary>
    Private Async Sub GetFiles()
        Dim aFiles() As String
        Dim clientS As wsFiles.MyDoorControlFileServiceClient
        Dim iCounter As Integer
        clientS = New wsFiles.MyDoorControlFileServiceClient
        iCounter = 0
        Me.StationFiles.Clear()
        Try
            aFiles = Await clientS.GetFileNamesAsync(Me.MyParent.Settings.XMLKeyToken, Me.StationGUID)
        Catch ex As Exception
            Me.LogIt("Unable to download file information:" & vbCrLf & ex.Message)
        End Try
        If Not aFiles Is Nothing Then
            For Each sFile As String In aFiles
                Me.StationFiles.Add(sFile)
                iCounter = iCounter + 1
            Next
            Me.LogIt(iCounter & " files were found.")
        End If
        ' Close is attempted in every case; if it throws, Abort releases the channel instead.
        Try
            clientS.Close()
        Catch ex As Exception
            clientS.Abort()
        End Try
    End Sub
    ''' <summary>
    ''' Fetches SelectedFile from the file service into EventFolder\tmp, then, depending on
    ''' bDLAndParse and bDLToReaderData, copies it into EventFolder\ReaderData and parses it, only
    ''' copies it, or leaves it in tmp. The name is checked first, and a name that resolves outside
    ''' tmp or ReaderData ends the method before anything is written.
    ''' </summary>
    Private Async Sub DownloadFile()
        Dim clientS As wsFiles.MyDoorControlFileServiceClient
        Dim sTemp As String
        Dim sSavedFileName As String
        clientS = New wsFiles.MyDoorControlFileServiceClient
        sTemp = Me.MyParent.Settings.EventFolder & "\tmp"
        sSavedFileName = ""
        ' Creation errors are ignored; a missing folder then shows up as an error logged when the
        ' file is created below.
        If Not System.IO.Directory.Exists(sTemp) Then
            'try creating...
            Try
                System.IO.Directory.CreateDirectory(sTemp)
            Catch ex As Exception
            End Try
        End If
        sSavedFileName = sTemp & "\" & Me.SelectedFile
        ' Both locations are checked because the same name is later copied into ReaderData. For
        ' example, "..\x.txt" resolves to EventFolder\x.txt, outside tmp, so it is logged as
        ' invalid and the client is closed before returning.
        If Not IsInsideFolder(sTemp, sSavedFileName) OrElse Not IsInsideFolder(Me.MyParent.Settings.EventFolder & "\ReaderData", Me.MyParent.Settings.EventFolder & "\ReaderData\" & Me.SelectedFile) Then
            Me.LogIt("Invalid file name:" & vbCrLf & Me.SelectedFile)
            Try
                clientS.Close()
            Catch ex As Exception
            End Try
            Exit Sub
        End If
        Try
            ' An older file with the same name is deleted first; a delete failure is ignored, and
            ' File.Create below overwrites an existing file anyway.
            If System.IO.File.Exists(sSavedFileName) Then
                Kill(sSavedFileName)
            End If
        Catch ex As Exception
        End Try
        Try
            Dim request As New wsFiles.DownloadRequest(Me.SelectedFile, Me.StationGUID)
            Dim result As wsFiles.RemoteFileInfo = Await clientS.DownloadFileAsync(request)
            ' A failure while copying the stream is logged separately from a failure of the
            ' request itself; either way the Using block closes the target file, which may be left
            ' partly written.
            Using targetStream As System.IO.FileStream = System.IO.File.Create(sSavedFileName)
                Try
                    result.FileByteStream.CopyTo(targetStream)
                Catch ex As Exception
                    Me.LogIt("Unable to save file to folder:" & vbCrLf & ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Me.LogIt("Error downloading file:" & vbCrLf & ex.Message)
        End Try
        Try
            clientS.Close()
        Catch ex As Exception
            clientS.Abort()
        End Try
        ' On this path, parsing reads the tmp copy rather than the ReaderData copy, and errors
        ' copying into ReaderData are ignored.
        If Me.bDLAndParse Then
            'now also parse into database directly...
            Try
                FileCopy(sSavedFileName, Me.MyParent.Settings.EventFolder & "\ReaderData\" & Me.SelectedFile)
            Catch ex As Exception
            End Try
            ' Set before the thread starts because ThreadProcPardeTags opens this path; the thread
            ' runs on its own, so this method returns without waiting for parsing to finish.
            Me.FileToParse = sSavedFileName
            Dim ParseFile As Threading.Thread =
                New Threading.Thread(
                    AddressOf Me.ThreadProcPardeTags)
            ParseFile.Start()
        Else
            ' The copy is placed in ReaderData under the same name; on failure the file remains in
            ' tmp, as the log message says.
            If Me.bDLToReaderData Then
                Try
                    FileCopy(sSavedFileName, Me.MyParent.Settings.EventFolder & "\ReaderData\" & Me.SelectedFile)
                    Me.LogIt("Downloaded file to [" & Me.MyParent.Settings.EventFolder & "\ReaderData\" & Me.SelectedFile & "].")
                Catch ex As Exception
                    Me.LogIt("Unable to copy file (should still be in the tmp folder):" & vbCrLf & ex.Message)
                End Try
            Else
                Me.LogIt("Downloaded file to [" & sSavedFileName & "].")
            End If
        End If
    End Sub
#Region "commands"
    ''' <summary>
    ''' Nested classes can call private members of the containing class, which is how each command
    ''' reaches its private action; none of the commands here uses the Execute parameter.
    ''' </summary>
    Public Class DoConnectReaderCommand
        Inherits MVVM.MyCommandBase
        Private Property MyReaderStateHolder As mXMLReaderStateObject
        Public Sub New(ByVal RSH As mXMLReaderStateObject)
            MyReaderStateHolder = RSH
        End Sub
        ''' <summary>
        ''' Sets Connecting first so bound views change before the request is sent; while
        ''' StationConnected is False, the ReaderState getter still reports ConnectionError.
        ''' </summary>
        Public Overrides Sub Execute(parameter As Object)
            'update gui
            Me.MyReaderStateHolder.ReaderState = ReaderConnectionStates.Connecting
            ' ConnectReader is an Async Sub, so Execute returns at its first Await without waiting
            ' for the service reply.
            Me.MyReaderStateHolder.ConnectReader()
        End Sub
    End Class
    Public Class DoDisconnectReaderCommand
        Inherits MVVM.MyCommandBase
        Private Property MyReaderStateHolder As mXMLReaderStateObject
        Public Sub New(ByVal RSH As mXMLReaderStateObject)
            MyReaderStateHolder = RSH
        End Sub
        Public Overrides Sub Execute(parameter As Object)
            Me.MyReaderStateHolder.DisconnectReader()
        End Sub
    End Class
    Public Class DoSyncTimeCommand
        Inherits MVVM.MyCommandBase
        Private Property MyReaderStateHolder As mXMLReaderStateObject
        Public Sub New(ByVal RSH As mXMLReaderStateObject)
            MyReaderStateHolder = RSH
        End Sub
        Public Overrides Sub Execute(parameter As Object)
            Me.MyReaderStateHolder.SyncTime()
        End Sub
    End Class
    Public Class DoDownloadFSLSCommand
        Inherits MVVM.MyCommandBase
        Private Property MyReaderStateHolder As mXMLReaderStateObject
        Public Sub New(ByVal RSH As mXMLReaderStateObject)
            MyReaderStateHolder = RSH
        End Sub
        Public Overrides Sub Execute(parameter As Object)
            Me.MyReaderStateHolder.DownloadFSLS()
        End Sub
    End Class
    Public Class DoSendMessageCommand
        Inherits MVVM.MyCommandBase
        Private Property MyReaderStateHolder As mXMLReaderStateObject
        Public Sub New(ByVal RSH As mXMLReaderStateObject)
            MyReaderStateHolder = RSH
        End Sub
        ''' <summary>
        ''' Execute blocks while the InputBox is open, because SendMessage shows the dialog before
        ''' its first Await.
        ''' </summary>
        Public Overrides Sub Execute(parameter As Object)
            Me.MyReaderStateHolder.SendMessage()
        End Sub
    End Class
    Public Class DoPopOutCommand
        Inherits MVVM.MyCommandBase
        Private Property MyReaderStateHolder As mXMLReaderStateObject
        Public Sub New(ByVal RSH As mXMLReaderStateObject)
            MyReaderStateHolder = RSH
        End Sub
        Public Overrides Sub Execute(parameter As Object)
            ' Hands this reader object to the parent, which performs the pop-out; no service call
            ' is made.
            Me.MyReaderStateHolder.MyParent.PopUpReadersToolTips(Me.MyReaderStateHolder)
        End Sub
    End Class
    Public Class DoGetFilesCommand
        Inherits MVVM.MyCommandBase
        Private Property MyReaderStateHolder As mXMLReaderStateObject
        Public Sub New(ByVal RSH As mXMLReaderStateObject)
            MyReaderStateHolder = RSH
        End Sub
        Public Overrides Sub Execute(parameter As Object)
            MyReaderStateHolder.GetFiles()
        End Sub
    End Class
    Public Class DoDownloadFileCommand
        Inherits MVVM.MyCommandBase
        Private Property MyReaderStateHolder As mXMLReaderStateObject
        Public Sub New(ByVal RSH As mXMLReaderStateObject)
            MyReaderStateHolder = RSH
        End Sub
        Public Overrides Sub Execute(parameter As Object)
            ' Acts on whatever SelectedFile holds at the moment of execution, together with the
            ' download flags as they are then set.
            MyReaderStateHolder.DownloadFile
        End Sub
    End Class
#End Region
End Class
