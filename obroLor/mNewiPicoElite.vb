' Drives a network timing reader of the Elite type. It fetches log files and file sizes over FTP,
' and sends short text commands (get date, set date, clear history) over a TCP control connection
' on port 9999. A command is prepared by storing its text in SyncMessage and then starting
' bgwControl; DoWork connects and begins the write, SendDataToPelviria ends it and begins the
' read, and ParseTimeSyncResponse interprets the reply. The reply either logs that the history was
' cleared or compares the reader's clock with SendTime to set TimeSyncOk, which in turn drives the
' icon and tooltip. Work done off the UI thread reaches the bound properties through the
' application dispatcher. A small Lite reader class at the end only fixes its ReaderType.
Imports System.ComponentModel
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Partial Public Class mNewiPicoElite
    Inherits mNewiPicoBase

#Region "Vars"

    ''' <summary>
    ''' One worker serves every control command. Each caller checks IsBusy, so a command issued
    ''' while the worker runs is not sent. The worker finishes as soon as the write has started, not
    ''' when the reply arrives.
    ''' </summary>
    Private bgwControl As BackgroundWorker
    ''' <summary>
    ''' Upper limit on reply bytes taken in a single read; nothing beyond the first read is
    ''' collected.
    ''' </summary>
    Const BYTES_TO_READ = 1024
    Dim ClientControl As System.Net.Sockets.TcpClient
    ''' <summary>
    ''' Moment the command went out. SyncTime sets it, DoWork resets it right after connecting, and
    ''' ParseTimeSyncResponse compares the reader's date against it.
    ''' </summary>
    Private SendTime As Date
    ''' <summary>
    ''' Text of the next control command, ending in CRLF. DoWork sends it as ASCII.
    ''' </summary>
    Private SyncMessage As String = ""

    Private _TimeSyncOk As Boolean = False

#End Region

#Region "Props"

    Public Property TimeSyncOk() As Boolean
        Get
            Return _TimeSyncOk
        End Get
        Set(ByVal Value As Boolean)
            ' Besides notifying its own binding, the setter refreshes the tooltip and the icon, so
            ' the sync state shows up straight away as a green or yellow icon.
            _TimeSyncOk = Value
            OnPropertyChanged("TimeSyncOk")
            OnPropertyChanged("ToolTip") 'changing also the ToolTip
            SetIcon()
        End Set
    End Property
    Private _ReaderTimeDifference As String
    Public Property ReaderTimeDifference() As String
        Get
            Return _ReaderTimeDifference
        End Get
        Set(ByVal Value As String)
            _ReaderTimeDifference = Value
            OnPropertyChanged("ReaderTimeDifference")
            OnPropertyChanged("ToolTip") 'changing also the ToolTip
        End Set
    End Property
    ''' <summary>
    ''' Starts hidden and becomes visible only in AfterPing.
    ''' </summary>
    Private _AfterPingVisibility As Windows.Visibility = Windows.Visibility.Hidden
    Public Property AfterPingVisibility() As Windows.Visibility
        Get
            Return _AfterPingVisibility
        End Get
        Set(ByVal Value As Windows.Visibility)
            _AfterPingVisibility = Value
            OnPropertyChanged("AfterPingVisibility")
        End Set
    End Property

    ''' <summary>
    ''' Holds text such as "2,000 Kb", or "- Kb" when the size query failed. GetTTYLogInfoProc sets
    ''' it through the dispatcher.
    ''' </summary>
    Private _ttyS0Size As String
    Public Property ttyS0Size() As String
        Get
            Return _ttyS0Size
        End Get
        Set(ByVal Value As String)
            _ttyS0Size = Value
            OnPropertyChanged("ttyS0Size")
        End Set
    End Property

    Private _ttyS1Size As String
    Public Property ttyS1Size() As String
        Get
            Return _ttyS1Size
        End Get
        Set(ByVal Value As String)
            _ttyS1Size = Value
            OnPropertyChanged("ttyS1Size")
        End Set
    End Property

    Private _ResponseMessage As String
    Public Property ResponseMessage() As String
        Get
            Return _ResponseMessage
        End Get
        Set(ByVal Value As String)
            _ResponseMessage = Value
            OnPropertyChanged("ResponseMessage")
        End Set
    End Property

    ''' <summary>
    ''' The constructor fills this list with the four modes a user can pick.
    ''' </summary>
    Private _ReaderModesList As New List(Of ReaderModes)
    Public Property ReaderModesList() As List(Of ReaderModes)
        Get
            Return _ReaderModesList
        End Get
        Set(ByVal Value As List(Of ReaderModes))
            _ReaderModesList = Value
            OnPropertyChanged("ReaderModesList")
        End Set
    End Property

#End Region

#Region "Public methods & functions"

#Region "Commands"

    ''' <summary>
    ''' Uses the checkpoint name, or a prompted one, or a timestamp when both are empty. It
    ''' downloads FS_LS.log to a temporary file, strips each line at its FS/LS marker and can add
    ''' ";checkpoint", writes the result to "&lt;name&gt;-FSLS.txt", deletes the temporary file and
    ''' finally offers a data reload.
    ''' </summary>
    Public Sub DownloadFSLS()
        'Download actual FS and LS data files 
        'if CheckPoint then add those to the FS/LS data 
        Dim ReplaceCheckPoint As String = "" 'new checkpoint name
        Dim Discard As String = "" 'temp var to store data if necessary
        Dim OutString As String = ""

        ' Fourteen digits: a four-digit year, then month, day, hour, minute and second, each
        ' padded by Make2 (month 3 becomes "03").
        Dim dateString As String = Now.Year & Make2(Now.Month) & Make2(Now.Day) & Make2(Now.Hour) & Make2(Now.Minute) & Make2(Now.Second)
        If CheckPoint = "" Then
            ReplaceCheckPoint = Trim(InputBox("Do you want to convert the FS/LS data to a specific checkpoint?" & vbCrLf & "If Yes then enter the checkpoint name below." & vbCrLf & "If not then leave this empty.", "Download FS/LS Data"))
        Else
            ReplaceCheckPoint = Trim(CheckPoint)
        End If

        ' When the timestamp stands in for the checkpoint, the comparison in the loop below leaves
        ' out the ";checkpoint" suffix.
        If ReplaceCheckPoint = "" Then
            'Change the checkpoint to datetime
            ReplaceCheckPoint = dateString
        End If

        ' The temporary file sits in LogPath and is named after the checkpoint, so two downloads
        ' for the same checkpoint share it.
        Dim fn As String = LogPath & "\" & ReplaceCheckPoint & ".tmp"


        Try
            If System.IO.File.Exists(fn) Then Kill(fn)
        Catch ex As Exception

        End Try

        Try
            Using myWebClient As New System.Net.WebClient()

                ' Any FTP failure is logged and the method returns at once: nothing is written and
                ' no reload is offered.
                myWebClient.DownloadFile("ftp://" & IPAddress & "/FS_LS.log", fn)
            End Using
            ResponseMessage = "Files were downloaded"
        Catch ex As Exception
            LogIt(ex.Message)
            Exit Sub
        End Try

        Try
            If System.IO.File.Exists(fn) Then
                Dim sr As System.IO.StreamReader = New System.IO.StreamReader(fn, System.Text.Encoding.UTF8)
                Dim sIn As String
                Do
                    sIn = sr.ReadLine()
                    If sIn IsNot Nothing Then
                        sIn = Trim(sIn)
                        If sIn <> "" Then
                            Dim sAppend As String
                            If ReplaceCheckPoint = dateString Then
                                sAppend = ""
                            Else
                                sAppend = ";" & ReplaceCheckPoint
                            End If
                            ' Lines beginning with ' or / are skipped. Trimming above guarantees
                            ' the first character is not blank for a non-empty line.
                            If Mid(sIn, 1, 1) <> "'" And Mid(sIn, 1, 1) <> "/" And Trim(Mid(sIn, 1, 1)) <> "" Then
                                ' FS is tested before LS, so a line holding both is cut at FS.
                                ' Contains is case-sensitive, but InStr with Text compare is not.
                                ' Example: "ABC FS" with checkpoint "CP1" becomes "ABC ;CP1".
                                ' Lines containing neither marker are kept whole, with no suffix.
                                If sIn.Contains("FS") Then
                                    sIn = Mid(sIn, 1, InStr(sIn, "FS", CompareMethod.Text) - 1) & sAppend
                                ElseIf sIn.Contains("LS") Then
                                    sIn = Mid(sIn, 1, InStr(sIn, "LS", CompareMethod.Text) - 1) & sAppend
                                End If
                                OutString = OutString & sIn & vbCrLf
                            End If
                        End If
                    End If
                Loop Until sIn Is Nothing
                sr.Close()
            End If

        Catch ex As Exception
        End Try

        ' Keeps an earlier export from being overwritten. If "CP1-FSLS.txt" already exists, the
        ' output becomes "CP1-<timestamp>-FSLS.txt".
        If System.IO.File.Exists(LogPath & "\" & ReplaceCheckPoint & "-FSLS.txt") Then ReplaceCheckPoint = ReplaceCheckPoint & "-" & dateString

        Try
            ' An empty result writes no file, yet the reload question is still asked.
            If OutString <> "" Then
                Using writer As New System.IO.StreamWriter(LogPath & "\" & ReplaceCheckPoint & "-FSLS.txt", False)
                    writer.Write(OutString)
                    writer.Flush()
                    writer.Close()
                End Using
            End If
        Catch ex As Exception
            LogIt(ex.Message)
            Exit Sub
        End Try

        Try
            ' Reached only when writing did not fail, because the Exit Sub in the write handler
            ' skips this cleanup.
            If System.IO.File.Exists(fn) Then Kill(fn)
        Catch ex As Exception

        End Try


        ' Answering Yes asks the parent view model to reload all data.
        If MsgBox("Download completed, would you like to refresh the data?", vbQuestion + vbYesNo, "Refresh data?") = vbYes Then
            MyParent.ReloadData()
        End If

    End Sub


    ''' <summary>
    ''' Command objects for UI binding. Each one holds this reader and is created by WireUpCommands.
    ''' </summary>
    Private _DoSyncTime As DoSyncTimeCommand
    Private _DoClearReader As DoClearReaderCommand
    Private _DoDownloadTTY As DoDownloadTTYCommand
    Private _DoDownloadFSLS As DoDownloadFSLSCommand
    Public Property DoSyncTime() As DoSyncTimeCommand
        Get
            Return _DoSyncTime
        End Get
        Set(value As DoSyncTimeCommand)
            _DoSyncTime = value
        End Set
    End Property
    Public Property DoClearReader() As DoClearReaderCommand
        Get
            Return _DoClearReader
        End Get
        Set(value As DoClearReaderCommand)
            _DoClearReader = value
        End Set
    End Property
    Public Property DoDownloadTTY() As DoDownloadTTYCommand
        Get
            Return _DoDownloadTTY
        End Get
        Set(value As DoDownloadTTYCommand)
            _DoDownloadTTY = value
        End Set
    End Property
    Public Property DoDownloadFSLS() As DoDownloadFSLSCommand
        Get
            Return _DoDownloadFSLS
        End Get
        Set(value As DoDownloadFSLSCommand)
            _DoDownloadFSLS = value
        End Set
    End Property

    ''' <summary>
    ''' Called from the constructor, so the commands exist before any binding reads them.
    ''' </summary>
    Private Sub WireUpCommands()
        DoSyncTime = New DoSyncTimeCommand(Me)
        DoClearReader = New DoClearReaderCommand(Me)
        DoDownloadTTY = New DoDownloadTTYCommand(Me)
        DoDownloadFSLS = New DoDownloadFSLSCommand(Me)
    End Sub

#End Region


    ''' <summary>
    ''' Saves ttyS0.log and ttyS1.log next to the chosen name, with "-1" and "-2" inserted before
    ''' the extension. For example, "r1.log" becomes "r1-1.log" and "r1-2.log".
    ''' </summary>
    Public Sub DownLoadTTY()
        Try
            Dim filename As String
            Dim sfd As New Microsoft.Win32.SaveFileDialog

            ' The dialog opens with the reader's name as the suggested file name; an empty result
            ' skips the download.
            sfd.FileName = Name
            sfd.DefaultExt = ".log"
            sfd.Filter = "Tag file (.log)|*.log"
            sfd.ShowDialog()

            filename = sfd.FileName

            If filename <> "" Then
                Dim fname As String = Mid(filename, 1, InStrRev(filename, ".", -1, CompareMethod.Text) - 1)
                Dim fext As String = Mid(filename, InStrRev(filename, ".", -1, CompareMethod.Text))
                ' Existing targets are removed first; a failed delete is ignored.
                If System.IO.File.Exists(fname & "-1" & fext) Then
                    Try
                        Kill(fname & "-1" & fext)
                    Catch ex As Exception

                    End Try
                End If
                If System.IO.File.Exists(fname & "-2" & fext) Then
                    Try
                        Kill(fname & "-2" & fext)
                    Catch ex As Exception

                    End Try
                End If

                Using myWebClient As New System.Net.WebClient()
                    ' The two downloads run in sequence, so if the first fails the second is never
                    ' tried and the error is logged.
                    myWebClient.DownloadFile("ftp://" & IPAddress & "/ttyS0.log", fname & "-1" & fext)
                    myWebClient.DownloadFile("ftp://" & IPAddress & "/ttyS1.log", fname & "-2" & fext)
                End Using
                ResponseMessage = "Files were downloaded"
            End If

        Catch ex As Exception
            LogIt(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sends clear_history. A reply containing "history_cleared" is logged and triggers a refresh
    ''' of the TTY sizes.
    ''' </summary>
    Public Sub ClearReader()
        If bgwControl.IsBusy <> True Then
            SyncMessage = "clear_history" + vbCrLf
            ' Start the asynchronous operation.
            Try
                ' Checked again because RunWorkerAsync throws when the worker is already busy.
                If bgwControl.IsBusy <> True Then
                    bgwControl.RunWorkerAsync()
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Builds a setdate command from the local clock and sends it. The reply is then compared like
    ''' a getdate reply.
    ''' </summary>
    Public Sub SyncTime()
        If bgwControl.IsBusy <> True Then
            SendTime = Now
            Dim NowDate As DateTime
            'make sure we don't sync with ms > 500
            NowDate = SendTime
            ' Rounds to the nearest second so the reader is off by at most half a second. For
            ' example, 10:15:30.700 is sent as 10:15:31.
            If NowDate.Millisecond > 500 Then NowDate = NowDate.AddSeconds(1.0)
            ' Produces "setdate." followed by the year minus 2000, month, day, then HH:MM:SS, with
            ' Make2 padding each field. Hour 9, minute 5, second 7 become "09:05:07".
            SyncMessage = "setdate." & NowDate.Year - 2000 & Make2(NowDate.Month) & Make2(NowDate.Day) & Make2(NowDate.Hour) & ":" & Make2(NowDate.Minute) & ":" & Make2(NowDate.Second) & vbCrLf
            ' Start the asynchronous operation.
            Try
                If bgwControl.IsBusy <> True Then
                    bgwControl.RunWorkerAsync()
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs on its own thread so the two FTP size queries, each with a one-second timeout, do not
    ''' block the UI.
    ''' </summary>
    Public Sub GetTTYLogInfo()
        Dim tLogInfo As New Threading.Thread(AddressOf GetTTYLogInfoProc)
        tLogInfo.Start()
    End Sub

    Private Sub GetTTYLogInfoProc()
        Try

            ' Each file is queried in its own Try, so a failure on ttyS0 shows "- Kb" for that
            ' file only and still lets ttyS1 be queried.
            Dim req As System.Net.FtpWebRequest = WebRequest.Create(New Uri("ftp://" & IPAddress & "/ttyS0.log"))
            req.Method = System.Net.WebRequestMethods.Ftp.GetFileSize
            req.Timeout = 1000
            Dim resp As System.Net.FtpWebResponse = req.GetResponse
            Dim lSize As Long = resp.ContentLength
            resp.Close()

            Dim d As Action = Sub()
                                  ' Bytes are divided by 1024 and formatted with thousands
                                  ' separators. For example, 2,048,000 bytes gives "2,000 Kb".
                                  ttyS0Size = Format(lSize / 1024, "#,##0") & " Kb"
                              End Sub
            ' The property is set on the UI thread because its change notification feeds bindings.
            My.Application.Dispatcher.Invoke(d, System.Windows.Threading.DispatcherPriority.Normal)


        Catch ex As Exception

            Dim d As Action = Sub()
                                  ttyS0Size = "- Kb"
                              End Sub
            My.Application.Dispatcher.Invoke(d, System.Windows.Threading.DispatcherPriority.Normal)

        End Try

        Try
            Dim req As System.Net.FtpWebRequest = WebRequest.Create(New Uri("ftp://" & IPAddress & "/ttyS1.log"))
            req.Method = System.Net.WebRequestMethods.Ftp.GetFileSize
            req.Timeout = 1000
            Dim resp As System.Net.FtpWebResponse = req.GetResponse
            Dim lSize As Long = resp.ContentLength
            resp.Close()


            Dim d As Action = Sub()
                                  ttyS1Size = Format(lSize / 1024, "#,##0") & " Kb"
                              End Sub
            My.Application.Dispatcher.Invoke(d, System.Windows.Threading.DispatcherPriority.Normal)

        Catch ex As Exception

            Dim d As Action = Sub()
                                  ttyS1Size = "- Kb"
                              End Sub
            My.Application.Dispatcher.Invoke(d, System.Windows.Threading.DispatcherPriority.Normal)

        End Try


    End Sub

    ''' <summary>
    ''' Once the base connection work has completed, asks the reader for its date so the sync state
    ''' is known right away.
    ''' </summary>
    Public Overrides Sub bgwConnect_Completed(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
        MyBase.bgwConnect_Completed(sender, e)
        'try to get the server time
        SyncMessage = "getdate" + vbCrLf
        If bgwControl.IsBusy <> True Then
            bgwControl.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Accepts a 30-character line as it is. In FS, LS or FS_LS mode, a 38-character line
    ''' containing the chosen marker is cut to its first 36 characters. In any other mode, lines of
    ''' 36 or 30 characters pass unchanged. Everything else returns "".
    ''' </summary>
    Public Overrides Function ParseString(sIn As String) As String
        Dim sReturn As String = ""
        If Len(sIn) = 30 Then
            sReturn = sIn
        ElseIf ReaderMode = ReaderModes.FS Or ReaderMode = ReaderModes.LS Or ReaderMode = ReaderModes.FS_LS Then
            ' In the FS/LS modes a 36-character line falls through to "", and so does a
            ' 38-character line without the expected marker.
            If Len(sIn) = 38 Then
                If ReaderMode = ReaderModes.FS Or ReaderMode = ReaderModes.FS_LS Then
                    'read all until "FS"
                    If InStr(sIn, "FS", CompareMethod.Text) Then
                        sReturn = Mid(sIn, 1, 36)
                    End If
                End If
                If ReaderMode = ReaderModes.LS Or ReaderMode = ReaderModes.FS_LS Then
                    'read all until "LS"
                    If InStr(sIn, "LS", CompareMethod.Text) Then
                        sReturn = Mid(sIn, 1, 36)
                    End If
                End If
            End If
        ElseIf Len(sIn) = 36 Or Len(sIn) = 30 Then
            sReturn = sIn
        End If
        Return sReturn
    End Function

    ''' <summary>
    ''' A connected reader shows green only when its clock is in sync; otherwise it shows
    ''' iconYellow, which the constructor sets to a clock-warning image.
    ''' </summary>
    Public Overrides Sub SetIcon()
        Select Case ConnectionState
            Case ReaderConnectionStates.Connected
                If TimeSyncOk = True Then
                    Icon = iconGreen
                Else
                    Icon = iconYellow
                End If
            Case ReaderConnectionStates.Connecting
                Icon = iconYellow
            Case ReaderConnectionStates.ConnectionError
                Icon = iconRed
            Case ReaderConnectionStates.Disconnected
                Icon = iconGrey
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Copies configuration only. Tag count, log text and sync state start fresh in the copy.
    ''' </summary>
    Public Overrides Function Clone() As mNewiPicoBase
        Return New mNewiPicoElite(LogPath, MyParent) With {.Name = Name, .IPAddress = IPAddress, .ReaderMode = ReaderMode, .Port = Port, .CheckPoint = CheckPoint, .ReaderType = ReaderType, .pelviRiaGUID = pelviRiaGUID, .LogFileName = LogFileName, .LogPath = LogPath}
    End Function

    ''' <summary>
    ''' Disconnects first, then takes over the other reader's settings and clears TagCount and Log.
    ''' A source that is not an Elite leaves LogFileName, LogPath and ReaderMode unchanged.
    ''' </summary>
    Public Overrides Sub Merge(cs As mNewiPicoBase)
        Dim cElite As mNewiPicoElite = TryCast(cs, mNewiPicoElite)
        If IsConnected Then
            Disconnect()
        End If
        Name = cs.Name
        IPAddress = cs.IPAddress
        Port = cs.Port
        CheckPoint = cs.CheckPoint
        ReaderType = cs.ReaderType
        TagCount = 0
        Log = ""
        ' ReaderMode is copied only from another Elite. Its setter resets Port, so Port follows.
        If cElite IsNot Nothing Then
            LogFileName = cElite.LogFileName
            LogPath = cElite.LogPath
            ReaderMode = cElite.ReaderMode
        End If
        Port = cs.Port

    End Sub

#End Region

    ''' <summary>
    ''' Only a DoWork handler is attached to the worker; replies are handled by the socket
    ''' callbacks, not by worker events.
    ''' </summary>
    Public Sub New(sLogPath As String, DF As vmMainWindow)
        MyBase.New(sLogPath, DF)
        WireUpCommands()
        ReaderModesList.Add(ReaderModes.All)
        ReaderModesList.Add(ReaderModes.FS)
        ReaderModesList.Add(ReaderModes.LS)
        ReaderModesList.Add(ReaderModes.FS_LS)
        ' Replaces the yellow icon with a clock-warning image, which SetIcon shows while the time
        ' is not in sync.
        iconYellow = "/obroLor;component/Images/IconClockWarning.png"
        ReaderType = ReaderTypes.Elite
        bgwControl = New BackgroundWorker()
        AddHandler bgwControl.DoWork, AddressOf bgwControl_DoWork
    End Sub

    ''' <summary>
    ''' After a successful ping, queries the reader's date, refreshes the TTY file sizes and reveals
    ''' the controls that depend on the reader.
    ''' </summary>
    Public Overrides Sub AfterPing()
        SyncMessage = "getdate" + vbCrLf
        If bgwControl.IsBusy <> True Then
            bgwControl.RunWorkerAsync()
        End If
        GetTTYLogInfo()
        AfterPingVisibility = Windows.Visibility.Visible
    End Sub

    Public Overrides Function ToSaveString() As String
        ' Semicolon-separated fields: type, name, IP, port, checkpoint, and the integer value of
        ' the mode enum.
        Return ReaderType.ToString() & ";" & Name & ";" & IPAddress & ";" & Port & ";" & CheckPoint & ";" & CInt(ReaderMode)
    End Function

    ''' <summary>
    ''' The checkpoint name wins over the reader name, and the mode is appended for FS, LS and
    ''' FS_LS. For example, "CP1" in FS mode shows as "CP1 - FS"; mode All adds nothing.
    ''' </summary>
    Public Overrides Function GetDisplayName() As String
        Dim DisplayName As String = ""
        If Trim(CheckPoint) = "" Then
            DisplayName = Name
        Else
            DisplayName = CheckPoint
        End If
        Select Case ReaderMode
            Case ReaderModes.FS
                DisplayName = DisplayName & " - FS"
            Case ReaderModes.FS_LS
                DisplayName = DisplayName & " - FS_LS"
            Case ReaderModes.LS
                DisplayName = DisplayName & " - LS"
        End Select
        Return DisplayName
    End Function

    Public Overrides Function GenerateTT() As String
        Dim tooltip As String = ""

        tooltip = "Reader:" & vbTab & vbTab & Name & vbCrLf
        tooltip = tooltip & "Type:" & vbTab & vbTab & ReaderType.ToString & vbCrLf
        tooltip = tooltip & "IP:" & vbTab & vbTab & IPAddress & vbCrLf
        tooltip = tooltip & "Checkpoint:" & vbTab & CheckPoint & vbCrLf
        tooltip = tooltip & "State:" & vbTab & vbTab & ConnectionState.ToString & vbCrLf
        tooltip = tooltip & "Tags:" & vbTab & vbTab & TagCount & vbCrLf
        ' The time difference and the out-of-sync warning appear only while connected.
        If IsConnected = True Then
            tooltip = tooltip & "TimeDiff:" & vbTab & vbTab & ReaderTimeDifference
            If TimeSyncOk = False Then tooltip = tooltip & vbCrLf & "-- TIME NOT IN SYNC! --"
        End If
        Return tooltip
    End Function

    ''' <summary>
    ''' Callback for the write started in DoWork. It then reads up to BYTES_TO_READ bytes of the
    ''' reply into a buffer of its own.
    ''' </summary>
    Private Sub SendDataToPelviria(ByVal ar As IAsyncResult)
        ' Retrieve the original state object.
        Dim stream As NetworkStream = Nothing
        ' Any failure ends the exchange by closing the stream, so no reply is parsed.
        Try
            stream = CType(ar.AsyncState, NetworkStream)

            ' End the asynchronous call to send.
            stream.EndWrite(ar)
            ' VB array bounds make this 1025 elements, but at most BYTES_TO_READ are read. The
            ' buffer travels with the stream in a tuple so the next callback decodes these same
            ' bytes.
            Dim buffer(BYTES_TO_READ) As Byte
            stream.BeginRead(buffer, 0, BYTES_TO_READ, New AsyncCallback(AddressOf ParseTimeSyncResponse), Tuple.Create(stream, buffer))
        Catch ex As Exception
            If stream IsNot Nothing Then stream.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Decodes the reply as UTF-8. A reply containing "history_cleared" is logged; any other reply,
    ''' including answers to setdate, is parsed as the reader's date and compared with SendTime.
    ''' </summary>
    Private Sub ParseTimeSyncResponse(ByVal ar As IAsyncResult)
        Dim read As Integer
        Dim stream As NetworkStream = Nothing
        Dim buffer As Byte() = Nothing
        ' Retrieve the original state object.
        Try
            Dim state As Tuple(Of NetworkStream, Byte()) = CType(ar.AsyncState, Tuple(Of NetworkStream, Byte()))
            stream = state.Item1
            buffer = state.Item2

            ' End the asynchronous call to read.
            read = stream.EndRead(ar)
        Catch ex As Exception

        End Try

        ' read stays 0 when EndRead failed or the reader closed the connection, so nothing is
        ' parsed.
        If read > 0 Then
            Try
                Dim newdate As Date
                Dim sOut As String = System.Text.Encoding.UTF8.GetString(buffer, 0, read)
                If InStr(sOut.ToLower, "history_cleared", CompareMethod.Text) Then
                    Dim d As Action = Sub()
                                          LogIt("History cleared")
                                          GetTTYLogInfo()
                                      End Sub
                    My.Application.Dispatcher.Invoke(d, System.Windows.Threading.DispatcherPriority.Normal)

                Else
                    ' Parsing failures land in the surrounding empty Catch, which leaves the sync
                    ' state unchanged.
                    newdate = ConvertiPicoDateToDate(sOut)
                    Dim TimeSpan As TimeSpan

                    ' Takes the absolute difference. For example, sent at 10:00:00.0 with the
                    ' reader reporting 10:00:03.5 gives 3.5 s, which exceeds the 2 s limit and
                    ' sets TimeSyncOk to False; exactly 2 s still counts as in sync.
                    If SendTime > newdate Then
                        TimeSpan = SendTime - newdate
                    Else
                        TimeSpan = newdate - SendTime
                    End If

                    Try
                        Dim d As Action = Sub()
                                              ' Shown in the tooltip in TimeSpan's default text
                                              ' form, such as "00:00:03.5000000".
                                              ReaderTimeDifference = TimeSpan.ToString
                                              If TimeSpan.Duration > New TimeSpan(0, 0, 2) Then
                                                  'not in sync
                                                  TimeSyncOk = False
                                              Else
                                                  'in sync
                                                  TimeSyncOk = True
                                              End If
                                          End Sub
                        My.Application.Dispatcher.Invoke(d, System.Windows.Threading.DispatcherPriority.Normal)
                    Catch ex As Exception
                        LogIt(ex.Message)
                    End Try
                End If
                stream.Close()
            Catch ex As Exception

            End Try
        End If
        If stream IsNot Nothing Then stream.Close()
    End Sub

    ''' <summary>
    ''' Pads a one-character value with a leading zero: 7 becomes "07", while 12 is unchanged.
    ''' Integer arguments are converted to text implicitly.
    ''' </summary>
    Private Function Make2(strIn As String) As String
        Dim sTemp As String = strIn
        If Len(sTemp) < 2 Then
            sTemp = "0" & sTemp
        End If
        Return sTemp
    End Function

    ''' <summary>
    ''' Opens a new TCP connection to port 9999 for every command and only starts the write. The
    ''' callbacks finish the exchange after this handler has already returned.
    ''' </summary>
    Private Sub bgwControl_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim Data(1024) As [Byte]
        Try
            ' A failed connection is logged, and no callback runs.
            ClientControl = New System.Net.Sockets.TcpClient(IPAddress, 9999)
            SendTime = Now

            Data = System.Text.Encoding.ASCII.GetBytes(SyncMessage)
            ClientControl.GetStream().BeginWrite(Data, 0, Data.Length, New AsyncCallback(AddressOf SendDataToPelviria), ClientControl.GetStream())


        Catch ex As Exception
            LogIt("Unable to connect to control port of the pelviRia reader:" & vbCrLf & ex.Message)
        End Try
    End Sub


End Class

''' <summary>
''' A reader type that adds nothing beyond the base class except setting its ReaderType.
''' </summary>
Public Class mNewiPicoLite
    Inherits mNewiPicoBase


    Sub New(sLogPath As String, DF As vmMainWindow)
        MyBase.New(sLogPath, DF)
        ReaderType = ReaderTypes.Lite
    End Sub

End Class
