' Adds display state and commands to a reader connector view model: a status orb, connect and
' disconnect button visibility, an expand/collapse state, a periodic ping, and an FTP download of
' two serial logs. The constructor wires the commands, hooks the base class's connection-state and
' time-sync events to ChangePicture and CheckTimeSync, and starts a DispatcherTimer that drives
' the ping loop. Each tick stops the timer and sends one asynchronous ping, and Ping_Completed
' records the result and restarts the timer. The icon depends on the connection state, the
' time-sync flag and the last ping status together.
Imports DalleNix.Connector
Imports DalleNix
Imports System.Net.Mail
Imports System.Net
Imports System.IO
Imports System.Windows
Imports System.Windows.Threading
Imports System.Net.NetworkInformation
Imports Microsoft.Win32
Partial Public Class vmiPico
    Inherits vmConnectoriPico

#Region "Events from This Class"
    ''' <summary>
    ''' Carries this instance so a handler knows which reader to remove.
    ''' </summary>
    Public Event RemoveMe(ToRemove As vmiPico)
#End Region

#Region "Const"
    ''' <summary>
    ''' Pack URIs of the orb images bound through StatusIcon. Green means connected; yellow means
    ''' reconnecting, or connected with the clock out of sync; red means not connected but answering
    ''' pings; gray covers every other case.
    ''' </summary>
    Const iconGreen As String = "/obroLor;component/Images/OrbGreen.png"
    Const iconYellow As String = "/obroLor;component/Images/OrbYellow.png"
    Const iconRed As String = "/obroLor;component/Images/OrbRed.png"
    Const iconGray As String = "/obroLor;component/Images/OrbGray.png"
#End Region

#Region "Properties"
    ''' <summary>
    ''' Shows the checkpoint name, falling back to the server address while no checkpoint is set.
    ''' </summary>
    Public ReadOnly Property SubHeader As String
        Get
            If Checkpoint = "" Then
                Return ServerIP
            Else
                Return Checkpoint
            End If
        End Get
    End Property

    Private _CollapseButtonState As CollpaseState

    ''' <summary>
    ''' Setting the state also swaps the two button visibilities, so exactly one of expand and
    ''' collapse is shown. Collapsed shows expand, and any other value shows collapse.
    ''' </summary>
    Public Property CollapseButtonState As CollpaseState
        Get
            Return _CollapseButtonState
        End Get
        Set(value As CollpaseState)
            _CollapseButtonState = value
            MyBase.OnPropertyChanged("CollapseButtonState")
            If _CollapseButtonState = CollpaseState.Collapsed Then
                ExpandVisibility = Visibility.Visible
                CollapseVisibility = Visibility.Collapsed
            Else
                ExpandVisibility = Visibility.Collapsed
                CollapseVisibility = Visibility.Visible
            End If
        End Set
    End Property

#End Region

#Region "Control Properties"

    Public Sub RemoveMeExecute()
        RaiseEvent RemoveMe(Me)
    End Sub

#End Region

#Region "TimeSync"


#End Region

#Region " Constructors and Destructors "

#Region "TTY Download"
    ''' <summary>
    ''' Asks for a base file name, then fetches ttyS0.log and ttyS1.log from the reader over FTP
    ''' into two sibling files. Example: choosing Reader.log writes Reader-1.log and Reader-2.log in
    ''' the same folder. Any failure, including a failed download, ends up as the message in
    ''' ErrorLog, and success puts a confirmation there.
    ''' </summary>
    Public Sub DowloadTTY()
        Try

            Dim Sd As Microsoft.Win32.SaveFileDialog = New Microsoft.Win32.SaveFileDialog
            Sd.FileName = ServerLabel 'Default file name
            Sd.DefaultExt = ".log" 'Default file extension
            Sd.Filter = "Tag file (.log)|*.log" 'Filter files by extension
            ' Cancelling or closing the dialog gives Nothing or False, and either one ends the
            ' method before any file is touched.
            If Not Sd.ShowDialog().GetValueOrDefault() Then Exit Sub

            If Sd.FileName = "" Then Exit Sub

            ' Splits at the last dot: fn is everything before it, and ext includes the dot.
            Dim fn As String = Mid(Sd.FileName, 1, InStrRev(Sd.FileName, ".", -1, CompareMethod.Text) - 1)
            Dim ext As String = Mid(Sd.FileName, InStrRev(Sd.FileName, ".", -1, CompareMethod.Text))

            ' Old copies are deleted first, and a failed delete is ignored here.
            If File.Exists(fn & "-1" & ext) Then
                Try
                    Kill(fn & "-1" & ext)
                Catch ex As Exception

                End Try
            End If
            If File.Exists(fn & "-2" & ext) Then
                Try
                    Kill(fn & "-2" & ext)
                Catch ex As Exception

                End Try
            End If

            ' Both downloads run in sequence on one WebClient. If the first throws, the second is
            ' not attempted.
            Using downloader As New WebClient()
                downloader.DownloadFile("ftp://" & ServerIP & "/ttyS0.log", fn & "-1" & ext)
                downloader.DownloadFile("ftp://" & ServerIP & "/ttyS1.log", fn & "-2" & ext)
            End Using

            ErrorLog = "Files were downloaded"
        Catch ex As Exception
            ErrorLog = ex.Message
        End Try
    End Sub


#End Region


#End Region

#Region "Color on Connection"

    Private MyPing As Ping
    Private PingTimer As DispatcherTimer

    ''' <summary>
    ''' ServerIP doubles as the user token. Any exception from SendAsync is swallowed and the
    ''' timer is restarted so the ping cycle continues.
    ''' </summary>
    Private Sub DoPing()
        Try
            MyPing.SendAsync(ServerIP, ServerIP)
        Catch ex As Exception
            PingTimer.Start()
        End Try
    End Sub

    ''' <summary>
    ''' Connected with the clock out of sync takes priority and shows yellow. For Unavailable and
    ''' Down, the icon is red only when the last ping status is Success and gray for every other
    ''' status, including the starting NotPinged. Both of those states show the connect button.
    ''' </summary>
    Private Sub ChangePicture(State As ReaderConnectionStates)
        If State = ReaderConnectionStates.Connected And TimeOutOfSync Then
            StatusIcon = iconYellow
            ConnectButtonVisibility = Visibility.Collapsed
            DisconnectButtonVisibility = Visibility.Visible
            Exit Sub
        End If
        Select Case State
            Case ReaderConnectionStates.Connected
                StatusIcon = iconGreen
                ConnectButtonVisibility = Visibility.Collapsed
                DisconnectButtonVisibility = Visibility.Visible
            Case ReaderConnectionStates.Reconnecting
                StatusIcon = iconYellow
                ConnectButtonVisibility = Visibility.Collapsed
                DisconnectButtonVisibility = Visibility.Visible
            Case ReaderConnectionStates.Unavailable
                If PingState <> "Success" Then
                    StatusIcon = iconGray
                Else
                    If PingState = "NotPinged" Then
                        StatusIcon = iconGray
                    Else
                        StatusIcon = iconRed
                    End If
                End If
                ConnectButtonVisibility = Visibility.Visible
                DisconnectButtonVisibility = Visibility.Collapsed
            Case ReaderConnectionStates.Down
                If PingState <> "Success" Then
                    StatusIcon = iconGray
                Else
                    If PingState = "NotPinged" Then
                        StatusIcon = iconGray
                    Else
                        StatusIcon = iconRed
                    End If
                End If
                ConnectButtonVisibility = Visibility.Visible
                DisconnectButtonVisibility = Visibility.Collapsed
        End Select

    End Sub

    ''' <summary>
    ''' Runs on each time-sync result. It recomputes the icon from the current connection state and
    ''' makes bindings re-read TimeDiffVisibility, whose getter depends on TimeOutOfSync.
    ''' </summary>
    Private Sub CheckTimeSync(isOk As Boolean)
        ChangePicture(ReaderConnectionState)
        OnPropertyChanged("TimeDiffVisibility")
    End Sub


    ''' <summary>
    ''' The timer stops on every tick and is restarted in Ping_Completed, or in DoPing when the
    ''' ping cannot start, so one ping at a
    ''' time is in flight. The first tick comes after 2 s; every later gap is 10 s plus the ping
    ''' time.
    ''' </summary>
    Private Sub PingTimer_Tick(sender As Object, e As EventArgs)
        If PingTimer.IsEnabled Then PingTimer.Stop()
        PingTimer.Interval = New TimeSpan(0, 0, 10)
        DoPing()
    End Sub

    Private Sub Ping_Completed(sender As Object, e As System.Net.NetworkInformation.PingCompletedEventArgs)
        Try
            ' PingState holds the IPStatus name, e.g. "Success" or "TimedOut", and ChangePicture
            ' compares it with the "Success" text.
            PingState = e.Reply.Status.ToString
            If e.Reply.Status = System.Net.NetworkInformation.IPStatus.Success Then
                Me.PingResponseTime = e.Reply.RoundtripTime
                PingStateString = PingResponseTime & "ms"
                ' Only the Down state is recoloured here; other states keep the icon that
                ' ChangePicture set.
                If ReaderConnectionState = ReaderConnectionStates.Down Then
                    StatusIcon = iconRed
                End If
            Else
                Me.PingResponseTime = 0
                PingStateString = "Err"
                ErrorLog = "PingError: " & e.Reply.Status.ToString
                If ReaderConnectionState = ReaderConnectionStates.Down Then
                    StatusIcon = iconGray
                End If
            End If
        Catch ex As Exception
            ErrorLog = ex.Message
        End Try
        ' Placed after the Try so the ping loop resumes even when the reply could not be read.
        PingTimer.Start()
    End Sub

#End Region

#Region "Normal Properties"
    ''' <summary>
    ''' The defaults show expand and hide collapse.
    ''' </summary>
    Private _ExpandVisibility As Visibility = Visibility.Visible

    Public Property ExpandVisibility As Visibility
        Get
            Return _ExpandVisibility
        End Get
        Set(value As Visibility)
            _ExpandVisibility = value
            MyBase.OnPropertyChanged("ExpandVisibility")
        End Set
    End Property

    Private _CollapseVisibility As Visibility = Visibility.Collapsed

    Public Property CollapseVisibility As Visibility
        Get
            Return _CollapseVisibility
        End Get
        Set(value As Visibility)
            _CollapseVisibility = value
            MyBase.OnPropertyChanged("CollapseVisibility")
            ' TimeDiffVisibility is announced too because its getter falls back to
            ' CollapseVisibility.
            MyBase.OnPropertyChanged("TimeDiffVisibility")
        End Set
    End Property

    ''' <summary>
    ''' Starts gray, the look before any connection or ping result.
    ''' </summary>
    Private _StatusIcon As String = iconGray

    Public Property StatusIcon As String
        Get
            Return _StatusIcon
        End Get
        Set(value As String)
            _StatusIcon = value
            MyBase.OnPropertyChanged("StatusIcon")
        End Set
    End Property

    Private _ConnectButtonVisibility As Visibility = Visibility.Visible

    Public Property ConnectButtonVisibility As Visibility
        Get
            Return _ConnectButtonVisibility
        End Get
        Set(value As Visibility)
            _ConnectButtonVisibility = value
            MyBase.OnPropertyChanged("ConnectButtonVisibility")
        End Set
    End Property

    Private _DisconnectButtonVisibility As Visibility = Visibility.Collapsed

    Public Property DisconnectButtonVisibility As Visibility
        Get
            Return _DisconnectButtonVisibility
        End Get
        Set(value As Visibility)
            _DisconnectButtonVisibility = value
            MyBase.OnPropertyChanged("DisconnectButtonVisibility")
        End Set
    End Property
    Private _PingResponseTime As Long = 0

    Public Property PingResponseTime As Long
        Get
            Return _PingResponseTime
        End Get
        Set(value As Long)
            _PingResponseTime = value
            MyBase.OnPropertyChanged("PingResponseTime")
        End Set
    End Property
    ''' <summary>
    ''' The starting value NotPinged is not Success, so ChangePicture shows gray for it, as for a
    ''' failed ping.
    ''' </summary>
    Private _PingState As String = "NotPinged"

    Public Property PingState As String
        Get
            Return _PingState
        End Get
        Set(value As String)
            _PingState = value
            MyBase.OnPropertyChanged("PingState")
        End Set
    End Property

    Private _PingStateString As String = ""

    Public Property PingStateString As String
        Get
            Return _PingStateString
        End Get
        Set(value As String)
            _PingStateString = value
            MyBase.OnPropertyChanged("PingStateString")
        End Set
    End Property
#End Region

#Region "Setup of Commands"
    Public Property DoExpand As DoExpandCommand
    Public Property DoCollapse As DoCollapseCommand
    Public Property DoConnect As DoConnectCommand
    Public Property DoDisconnect As DoDisconnectCommand
    Public Property DoDelete As DoDeleteCommand
    Public Property DoTimeSync As DoTimeSyncCommand
    Public Property DoClearReader As DoClearReaderCommand
    Public Property DoResetCount As DoResetCountCommand
    Public Property DoDownloadTTY As DoDownloadTTYCommand

    ''' <summary>
    ''' Each command is given this instance. The constructor calls this before hooking any events.
    ''' </summary>
    Private Sub WireUpCommands()
        DoExpand = New DoExpandCommand(Me)
        DoCollapse = New DoCollapseCommand(Me)
        DoConnect = New DoConnectCommand(Me)
        DoDisconnect = New DoDisconnectCommand(Me)
        DoDelete = New DoDeleteCommand(Me)
        DoTimeSync = New DoTimeSyncCommand(Me)
        DoClearReader = New DoClearReaderCommand(Me)
        DoResetCount = New DoResetCountCommand(Me)
        DoDownloadTTY = New DoDownloadTTYCommand(Me)
    End Sub

#End Region

#Region "TimeDiffVisibility"

    Private _TimeDiffVisibility As Visibility = Visibility.Collapsed

    ''' <summary>
    ''' Visible while connected with the clock out of sync. Otherwise it follows CollapseVisibility,
    ''' so the time difference shows together with the expanded view.
    ''' </summary>
    Public Property TimeDiffVisibility As Visibility
        Get
            If ReaderConnectionState = ReaderConnectionStates.Connected And TimeOutOfSync Then
                Return Visibility.Visible
            Else
                Return CollapseVisibility
            End If
        End Get
        Set(value As Visibility)
            _TimeDiffVisibility = value
            MyBase.OnPropertyChanged("CollapseVisibility")
            MyBase.OnPropertyChanged("TimeDiffVisibility")
        End Set
    End Property


#End Region

    ''' <summary>
    ''' The base class receives the form dispatcher. PingTimer is a DispatcherTimer created on the
    ''' constructing thread, so its ticks run on that thread's dispatcher.
    ''' </summary>
    Public Sub New(FormDispatcher As System.Windows.Threading.Dispatcher)
        MyBase.New(FormDispatcher)
        WireUpCommands()
        ' The handlers are added before the timer starts, so the first ping result and any
        ' connection change already update the icon.
        AddHandler ConnectionStateChanged, AddressOf ChangePicture
        AddHandler TimeSyncOk, AddressOf CheckTimeSync

        MyPing = New Ping()
        AddHandler MyPing.PingCompleted, AddressOf Ping_Completed
        PingTimer = New DispatcherTimer
        PingTimer.Interval = New TimeSpan(0, 0, 2)
        AddHandler PingTimer.Tick, AddressOf PingTimer_Tick
        PingTimer.Start()

    End Sub


End Class
