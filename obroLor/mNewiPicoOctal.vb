' Manages one reader of the Octal type through three channels: short command connections on TCP
' port 9999 that read or set the reader clock and clear its history, a long-lived status
' connection on TCP port 9997 read on its own thread, and FTP for log sizes and downloads. A
' command is queued by setting SyncMessage and starting bgwControl, whose worker connects and
' starts the write. SendDataToPelviria and ParseTimeSyncResponse then finish the exchange on I/O
' callbacks. Status lines become voltage, current, storage and transmitter readings, which are
' smoothed, charted through OxyPlot collections and turned into a battery-empty estimate. Results
' from callbacks and the status thread are applied through the application dispatcher.
Imports System.IO
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Text
Imports System.Windows
Imports Valvorix.SplittimeLibrary
Imports Valvorix.SplittimeLibrary.General
Imports OxyPlot
Imports OxyPlot.Wpf
Imports IO = System.IO
Imports System.Threading

Partial Public Class mNewiPicoOctal
    Inherits mNewiPicoBase


    ''' <summary>
    ''' Pack URIs of the battery images. SetVoltage picks one by percentage band, and BatteryOff
    ''' marks that no percentage is known yet.
    ''' </summary>
    Const iconBat100 As String = "/obroLor;component/Images/Battery100.png"
    Const iconBat75 As String = "/obroLor;component/Images/Battery75.png"
    Const iconBat50 As String = "/obroLor;component/Images/Battery50.png"
    Const iconBat25 As String = "/obroLor;component/Images/Battery25.png"
    Const iconBat0 As String = "/obroLor;component/Images/Battery0.png"
    Const iconBatOff As String = "/obroLor;component/Images/BatteryOff.png"

    ''' <summary>
    ''' Runs one control-port command per start. While it is busy, ClearReader, SyncTime, AfterPing
    ''' and bgwConnect_Completed skip their request instead of queueing it.
    ''' </summary>
    Private bgwControl As System.ComponentModel.BackgroundWorker

    ''' <summary>
    ''' Size of the reply read on the control port; a longer reply is cut at this many bytes.
    ''' </summary>
    Const BYTES_TO_READ As Integer = 1024
    ''' <summary>
    ''' Opened anew by each control command in bgwControl_DoWork, replacing the previous client.
    ''' </summary>
    Private ClientControl As TcpClient
    ''' <summary>
    ''' Status connection to port 9997, used by ClientStateThreadProc. DisConnectStateClient closes
    ''' it, as does ConnectStateClient when it finds the thread has ended.
    ''' </summary>
    Private ClientState As TcpClient
    Private ClientStateNetworkStream As NetworkStream
    Private ClientStateThread As System.Threading.Thread
    ''' <summary>
    ''' Set by DisConnectStateClient and cleared by ConnectStateClient; the status thread checks it
    ''' between reads to leave its loop.
    ''' </summary>
    Private bDisconnectClientState As Boolean = False
    ''' <summary>
    ''' Moment the current control command was sent; ParseTimeSyncResponse compares the reader's
    ''' reported time against it.
    ''' </summary>
    Private SendTime As DateTime
    ''' <summary>
    ''' Command text, with its trailing newline, that the next bgwControl run sends; callers set it
    ''' just before RunWorkerAsync.
    ''' </summary>
    Private SyncMessage As String = ""

#Region "Properties"


    ''' <summary>
    ''' The setter also calls SetIcon, so the list icon switches between green and the clock warning
    ''' as soon as the sync state changes.
    ''' </summary>
    Public Property TimeSyncOk As Boolean
        Get
            Return _TimeSyncOk
        End Get
        Set(value As Boolean)
            _TimeSyncOk = value
            OnPropertyChanged("TimeSyncOk")
            OnPropertyChanged("ToolTip")
            SetIcon()
        End Set
    End Property

    ''' <summary>
    ''' Text of the absolute clock gap from ParseTimeSyncResponse, shown in the tooltip while
    ''' connected.
    ''' </summary>
    Public Property ReaderTimeDifference As String
        Get
            Return _ReaderTimeDifference
        End Get
        Set(value As String)
            _ReaderTimeDifference = value
            OnPropertyChanged("ReaderTimeDifference")
            OnPropertyChanged("ToolTip")
        End Set
    End Property

    Public Property ttyS0Size As String
        Get
            Return _ttyS0Size
        End Get
        Set(value As String)
            _ttyS0Size = value
            OnPropertyChanged("ttyS0Size")
        End Set
    End Property

    Public Property ttyS1Size As String
        Get
            Return _ttyS1Size
        End Get
        Set(value As String)
            _ttyS1Size = value
            OnPropertyChanged("ttyS1Size")
        End Set
    End Property

    Public Property ResponseMessage As String
        Get
            Return _ResponseMessage
        End Get
        Set(value As String)
            _ResponseMessage = value
            OnPropertyChanged("ResponseMessage")
        End Set
    End Property

    Public Property ReaderModesList As List(Of ReaderModes)
        Get
            Return _ReaderModesList
        End Get
        Set(value As List(Of ReaderModes))
            _ReaderModesList = value
            OnPropertyChanged("ReaderModesList")
        End Set
    End Property

    ''' <summary>
    ''' Values beyond plus or minus 15 are taken as hundredths and scaled, so 250 becomes 2.5 and
    ''' -180 becomes -1.8, while 3.2 is kept. A negative value means charging, see ChargerConnected.
    ''' </summary>
    Public Property Current As Double
        Get
            Return _Current
        End Get
        Set(value As Double)
            If value > 15 Or value < -15 Then
                _Current = value / 100
            Else
                _Current = value
            End If

            OnPropertyChanged("Current")
            OnPropertyChanged("CurrentString")
            OnPropertyChanged("ChargerConnected")
            OnPropertyChanged("DisplayBattStatus")
            OnPropertyChanged("ToolTip")
        End Set
    End Property

    ''' <summary>
    ''' Values above 1000 are taken as hundredths, so 1240 becomes 12.4. SetVoltage runs here,
    ''' before ParseStateMessage sets the new BatteryPerc, so the icon reflects the previous
    ''' percentage.
    ''' </summary>
    Public Property Voltage As Double
        Get
            Return _Voltage
        End Get
        Set(value As Double)
            If value > 1000 Then
                _Voltage = value / 100
            Else
                _Voltage = value
            End If

            OnPropertyChanged("Voltage")
            OnPropertyChanged("VoltageString")
            OnPropertyChanged("DisplayBattStatus")
            OnPropertyChanged("ToolTip")

            SetVoltage()
        End Set
    End Property

    ''' <summary>
    ''' Above 100 the value is divided by 100, so 8500 becomes 85. Values from CalcVoltagePerc are
    ''' capped at 100 and pass unchanged. The initial -1 means no data, and GenerateTT and
    ''' SetVoltage check for it.
    ''' </summary>
    Public Property BatteryPerc As Double
        Get
            Return _BatteryPerc
        End Get
        Set(value As Double)
            If value > 100 Then
                _BatteryPerc = value / 100
            Else
                _BatteryPerc = value
            End If

            OnPropertyChanged("BatteryPerc")
            OnPropertyChanged("BatteryPercString")
        End Set
    End Property

    ''' <summary>
    ''' Negative current is read as charging; zero, the value after disconnect, counts as not
    ''' charging.
    ''' </summary>
    Public ReadOnly Property ChargerConnected As Boolean
        Get
            If Current < 0 Then Return True
            Return False
        End Get
    End Property

    Public Property SpaceAvailable As Integer
        Get
            Return _SpaceAvailable
        End Get
        Set(value As Integer)
            _SpaceAvailable = value
            OnPropertyChanged("SpaceAvailable")
            OnPropertyChanged("SpaceAvailableString")
            OnPropertyChanged("ToolTip")
        End Set
    End Property

    Public Property SpaceUsed As Integer
        Get
            Return _SpaceUsed
        End Get
        Set(value As Integer)
            _SpaceUsed = value
            OnPropertyChanged("SpaceUsed")
            OnPropertyChanged("SpaceUsedString")
            OnPropertyChanged("ToolTip")
        End Set
    End Property

    ''' <summary>
    ''' Follows the same hundredths rule as BatteryPerc. -1 is the no-data value set at start and on
    ''' disconnect.
    ''' </summary>
    Public Property DeltaBattery As Double
        Get
            Return _DeltaBattery
        End Get
        Set(value As Double)
            If value > 100 Then
                _DeltaBattery = value / 100
            Else
                _DeltaBattery = value
            End If

            OnPropertyChanged("DeltaBattery")
            OnPropertyChanged("DeltaBatteryString")
            OnPropertyChanged("DeltaBattOk")
            OnPropertyChanged("ToolTip")
        End Set
    End Property

    ''' <summary>
    ''' A negative value means no reading and counts as OK. From 0 up to just under 7 is not OK, and
    ''' 7 or more is OK, so 5.2 gives False and 7.5 gives True.
    ''' </summary>
    Public ReadOnly Property DeltaBattOk As Boolean
        Get
            If DeltaBattery < 0 Then
                Return True
            ElseIf DeltaBattery < 7 Then
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' -1 means no transmitter reading; GenerateTT shows both Tx lines only when this is 0 or more.
    ''' </summary>
    Public Property ChannelA As Integer
        Get
            Return _ChannelA
        End Get
        Set(value As Integer)
            _ChannelA = value
            OnPropertyChanged("ChannelA")
            OnPropertyChanged("ChannelAString")
        End Set
    End Property

    Public Property ChannelB As Integer
        Get
            Return _ChannelB
        End Get
        Set(value As Integer)
            _ChannelB = value

            OnPropertyChanged("ChannelB")
            OnPropertyChanged("ChannelBString")
            OnPropertyChanged("ToolTip")
        End Set
    End Property

    Public Property IconBattery As String
        Get
            Return _IconBattery
        End Get
        Set(value As String)
            _IconBattery = value
            OnPropertyChanged("IconBattery")
        End Set
    End Property

    ''' <summary>
    ''' Holds the last five raw voltages, kept by CalcAvgVoltage for the moving average that feeds
    ''' BatteryPerc.
    ''' </summary>
    Private Property ChartVoltageAvg As New List(Of Double)

    Public Property ChartVoltage As ObjectModel.ObservableCollection(Of DataPoint)
        Get
            Return _ChartVoltage
        End Get
        Set(value As ObjectModel.ObservableCollection(Of DataPoint))
            _ChartVoltage = value
            OnPropertyChanged("ChartVoltage")
        End Set
    End Property

    ''' <summary>
    ''' Percentage points over time, bound by GeneratePlot to the left axis. Its count drives the
    ''' graph visibility and the minimum data check in SetBatteryETA.
    ''' </summary>
    Public Property ChartVoltagePerc As ObjectModel.ObservableCollection(Of DataPoint)
        Get
            Return _ChartVoltagePerc
        End Get
        Set(value As ObjectModel.ObservableCollection(Of DataPoint))
            _ChartVoltagePerc = value
            OnPropertyChanged("ChartVoltagePerc")
        End Set
    End Property

    Public Property MyPlotView As OxyPlot.PlotModel

    ''' <summary>
    ''' Raises change notifications only when the text differs, since SetBatteryETA rewrites it on
    ''' every voltage line.
    ''' </summary>
    Public Property EstBattEmpty As String
        Get
            Return _EstBattEmpty
        End Get
        Set(value As String)
            If value <> _EstBattEmpty Then
                _EstBattEmpty = value
                OnPropertyChanged("EstBattEmpty")
                OnPropertyChanged("ToolTip")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Baseline time and percentage for SetBatteryETA. They are set at the first chart point and
    ''' reset when the battery drops below 100 percent.
    ''' </summary>
    Public Property ChartStartDateTime As Date = Now
    Public Property ChartStartPerc As Double = 0

    Public Property ChartTxChannelA As ObjectModel.ObservableCollection(Of DataPoint)
        Get
            Return _ChartTxChannelA
        End Get
        Set(value As ObjectModel.ObservableCollection(Of DataPoint))
            _ChartTxChannelA = value
            OnPropertyChanged("ChartTxChannelA")
        End Set
    End Property

    Public Property ChartTxChannelB As ObjectModel.ObservableCollection(Of DataPoint)
        Get
            Return _ChartTxChannelB
        End Get
        Set(value As ObjectModel.ObservableCollection(Of DataPoint))
            _ChartTxChannelB = value
            OnPropertyChanged("ChartTxChannelB")
        End Set
    End Property

    ''' <summary>
    ''' Separate five-sample windows for the two transmitter channels, passed into CalcTxAvgVoltage.
    ''' </summary>
    Private Property ChartAvgTxA As New List(Of Double)
    Private Property ChartAvgTxB As New List(Of Double)

    ''' <summary>
    ''' Fetches FS_LS.log by FTP into a temporary file in LogPath and keeps only data lines, each
    ''' cut before its FS or LS marker with the checkpoint appended. The result goes to
    ''' &lt;checkpoint&gt;-FSLS.txt, and the user is then offered a reload of the parent's data.
    ''' </summary>
    Public Sub DownloadFSLS()
        Dim sCheckPoint As String = ""
        Dim sTempFile As String = ""
        Dim sOut As String = ""
        ' A yyyyMMddHHmmss stamp built with Make2 padding. It names the files when no checkpoint
        ' is given and makes a clashing output name unique.
        Dim sTimeStamp As String = Now.Year & Make2(Now.Month) & Make2(Now.Day) & Make2(Now.Hour) & Make2(Now.Minute) & Make2(Now.Second)

        ' A checkpoint set on the reader is used directly. Otherwise the user is asked, and an
        ' empty answer falls back to the timestamp.
        If CheckPoint = "" Then
            sCheckPoint = Trim(InputBox("Do you want to convert the FS/LS data to a specific checkpoint?" & vbNewLine _
                & "If Yes then enter the checkpoint name below." & vbNewLine _
                & "If not then leave this empty.", "Download FS/LS Data", ""))
        Else
            sCheckPoint = Trim(CheckPoint)
        End If
        If sCheckPoint = "" Then
            sCheckPoint = sTimeStamp
        End If

        sTempFile = LogPath & "\" & sCheckPoint & ".tmp"

        Try
            ' A left-over temp file from an earlier run is removed first; a failure to delete it
            ' is ignored.
            If IO.File.Exists(sTempFile) Then
                Kill(sTempFile)
            End If
        Catch ex As Exception

        End Try

        Try
            Using wc As New WebClient
                ' No credentials are set on the client. Any failure is logged and ends the method
                ' before anything is written.
                wc.DownloadFile("ftp://" & Me.IPAddress & "/FS_LS.log", sTempFile)
            End Using
            ResponseMessage = "Files were downloaded"
        Catch ex As Exception
            LogIt(ex.Message)
            Exit Sub
        End Try

        Try
            If IO.File.Exists(sTempFile) Then
                Dim sr As New IO.StreamReader(sTempFile, Encoding.UTF8)
                Dim sLine As String
                Do
                    sLine = sr.ReadLine()
                    If sLine IsNot Nothing Then
                        Dim sTrimmed As String = Trim(sLine)
                        If sTrimmed <> "" Then
                            Dim sSuffix As String
                            ' Comparing with sTimeStamp tells whether a real checkpoint was
                            ' chosen; only then is ";checkpoint" appended to each line.
                            If sCheckPoint = sTimeStamp Then
                                sSuffix = ""
                            Else
                                sSuffix = ";" & sCheckPoint
                            End If
                            ' Lines starting with a quote or slash are treated as comments and
                            ' skipped, as is any line whose first character trims to nothing.
                            If Mid(sTrimmed, 1, 1) <> "'" And Mid(sTrimmed, 1, 1) <> "/" And Trim(Mid(sTrimmed, 1, 1)) <> "" Then
                                ' The line is cut just before the first FS, or failing that the
                                ' first LS, so "0023<tab>FS<tab>..." with checkpoint CP1 becomes
                                ' "0023<tab>;CP1".
                                If sTrimmed.Contains("FS") Then
                                    sTrimmed = Mid(sTrimmed, 1, InStr(sTrimmed, "FS", vbTextCompare) - 1) & sSuffix
                                ElseIf sTrimmed.Contains("LS") Then
                                    sTrimmed = Mid(sTrimmed, 1, InStr(sTrimmed, "LS", vbTextCompare) - 1) & sSuffix
                                End If
                                sOut = sOut & sTrimmed & vbNewLine
                            End If
                        End If
                    End If
                Loop While sLine IsNot Nothing
                sr.Close()
            End If
        Catch ex As Exception

        End Try

        ' An existing output for this checkpoint is kept, and the new file gets the timestamp
        ' appended, e.g. CP1-<stamp>-FSLS.txt.
        If IO.File.Exists(LogPath & "\" & sCheckPoint & "-FSLS.txt") Then
            sCheckPoint = sCheckPoint & "-" & sTimeStamp
        End If

        Try
            ' Nothing is written when no line survived the filter.
            If sOut <> "" Then
                Using sw As New IO.StreamWriter(LogPath & "\" & sCheckPoint & "-FSLS.txt", False)
                    sw.Write(sOut)
                    sw.Flush()
                    sw.Close()
                End Using
            End If
        Catch ex As Exception
            LogIt(ex.Message)
            Exit Sub
        End Try

        Try
            If IO.File.Exists(sTempFile) Then
                Kill(sTempFile)
            End If
        Catch ex As Exception

        End Try

        ' ReloadData on the parent runs only if the user answers Yes.
        If MsgBox("Download completed, would you like to refresh the data?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Refresh data?") = MsgBoxResult.Yes Then
            MyParent.ReloadData()
        End If
    End Sub

    ''' <summary>
    ''' Downloads both serial logs to names derived from the chosen file: Reader.log yields
    ''' Reader-1.log for ttyS0 and Reader-2.log for ttyS1.
    ''' </summary>
    Public Sub DownLoadTTY()
        Try
            Dim sfd As New Microsoft.Win32.SaveFileDialog
            sfd.FileName = Me.Name
            sfd.DefaultExt = ".log"
            sfd.Filter = "Tag file (.log)|*.log"
            ' GetValueOrDefault treats a dialog closed without a choice as a cancel.
            If Not sfd.ShowDialog().GetValueOrDefault() Then Exit Sub
            If sfd.FileName <> "" Then
                ' The name is split at the last dot so the suffixes go before the extension. Any
                ' error in this block, including a download failure, is logged by the outer catch.
                Dim sPath As String = Mid(sfd.FileName, 1, InStrRev(sfd.FileName, ".", , vbTextCompare) - 1)
                Dim sExt As String = Mid(sfd.FileName, InStrRev(sfd.FileName, ".", , vbTextCompare))

                ' Existing target files are deleted first. If that fails, the error is swallowed
                ' and the download is still tried.
                If IO.File.Exists(sPath & "-1" & sExt) Then
                    Try
                        Kill(sPath & "-1" & sExt)
                    Catch ex As Exception

                    End Try
                End If

                If IO.File.Exists(sPath & "-2" & sExt) Then
                    Try
                        Kill(sPath & "-2" & sExt)
                    Catch ex As Exception

                    End Try
                End If

                Using wc As New WebClient
                    wc.DownloadFile("ftp://" & Me.IPAddress & "/ttyS0.log", sPath & "-1" & sExt)
                    wc.DownloadFile("ftp://" & Me.IPAddress & "/ttyS1.log", sPath & "-2" & sExt)
                End Using
                ResponseMessage = "Files were downloaded"
            End If
        Catch ex As Exception
            LogIt(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Queues the clear_history command. ParseTimeSyncResponse recognises the history_cleared reply
    ''' and refreshes the log sizes.
    ''' </summary>
    Public Sub ClearReader()
        ' The outer IsBusy check keeps SyncMessage unchanged while a running worker may still read
        ' it.
        If Not bgwControl.IsBusy Then
            SyncMessage = "clear_history" & vbNewLine
            Try
                If Not bgwControl.IsBusy Then bgwControl.RunWorkerAsync()
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Sends the PC clock to the reader as setdate.YYMMDDHH:MM:SS, where YY is the year less 2000
    ''' and is not padded.
    ''' </summary>
    Public Sub SyncTime()
        If Not bgwControl.IsBusy Then
            SendTime = Now
            Dim NewTime = SendTime
            ' Rounds to the nearest second because only whole seconds are sent: 14:05:09.700 is
            ' sent as 14:05:10, and 14:05:09.300 as 14:05:09.
            If NewTime.Millisecond > 500 Then
                NewTime = NewTime.AddSeconds(1)
            End If
            SyncMessage = "setdate." & (NewTime.Year - 2000) & Make2(NewTime.Month) & Make2(NewTime.Day) & Make2(NewTime.Hour) & ":" & Make2(NewTime.Minute) & ":" & Make2(NewTime.Second) & vbNewLine
            Try
                If Not bgwControl.IsBusy Then bgwControl.RunWorkerAsync()
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Asks the FTP server for the byte size of each serial log and shows it in kilobytes. A failed
    ''' request leaves the size at 0, which shows as "0 Kb".
    ''' </summary>
    Public Sub GetTTYLogInfo()
        Dim iSize As Long
        Try
            Dim req As FtpWebRequest = WebRequest.Create(New Uri("ftp://" & Me.IPAddress & "/ttyS0.log"))
            req.Method = WebRequestMethods.Ftp.GetFileSize
            Using resp As WebResponse = req.GetResponse()
                iSize = resp.ContentLength
            End Using
        Catch ex As Exception

        End Try
        ' For example, 1,536,000 bytes divided by 1024 is 1500, formatted as "1,500 Kb".
        Me.ttyS0Size = Format(iSize / 1024, "#,##0") & " Kb"
        ' Reset so a failure on the second request does not repeat the first size.
        iSize = 0


        Try
            Dim req As FtpWebRequest = WebRequest.Create(New Uri("ftp://" & Me.IPAddress & "/ttyS1.log"))
            req.Method = WebRequestMethods.Ftp.GetFileSize
            Using resp As WebResponse = req.GetResponse()
                iSize = resp.ContentLength
            End Using

        Catch ex As Exception

        End Try
        Me.ttyS1Size = Format(iSize / 1024, "#,##0") & " Kb"
    End Sub

    ''' <summary>
    ''' After the base class finishes connecting, a getdate request checks the reader clock so
    ''' TimeSyncOk and the icon are set.
    ''' </summary>
    Public Overrides Sub bgwConnect_Completed(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
        MyBase.bgwConnect_Completed(sender, e)

        SyncMessage = "getdate" & vbNewLine
        If Not bgwControl.IsBusy Then bgwControl.RunWorkerAsync()

    End Sub
    ''' <summary>
    ''' Decides whether a raw tag line is kept: the result is the accepted line, possibly cut, and
    ''' an empty string drops it. Lengths are measured after trimming, but cuts are taken from the
    ''' untrimmed input.
    ''' </summary>
    Public Overrides Function ParseString(sIn As String) As String

        Dim sOut As String = ""
        Dim iLength As Integer = Len(Trim(sIn))

        ' A 30-character line passes in every mode.
        If iLength = 30 Then
            sOut = sIn

        ElseIf Me.ReaderMode = ReaderModes.FS _
            Or Me.ReaderMode = ReaderModes.LS _
            Or Me.ReaderMode = ReaderModes.FS_LS Then

            ' In FS, LS or FS_LS mode, only 44- and 38-character lines carrying the marker for the
            ' current mode are kept, cut to their first 36 characters. A 36-character line in
            ' these modes returns empty.
            If iLength = 44 Then
                'FS/LS event is returned with special characters before and after

                If (Me.ReaderMode = ReaderModes.FS Or Me.ReaderMode = ReaderModes.FS_LS) _
                    AndAlso InStr(sIn, "FS", vbTextCompare) <> 0 Then

                    sOut = Mid(sIn, 1, 36)
                End If
                If (Me.ReaderMode = ReaderModes.LS Or Me.ReaderMode = ReaderModes.FS_LS) _
                    AndAlso InStr(sIn, "LS", vbTextCompare) <> 0 Then

                    sOut = Mid(sIn, 1, 36)
                End If
            ElseIf iLength = 38 Then

                'FS/LS event is returned with an additional sequential number in the middle
                If (Me.ReaderMode = ReaderModes.FS Or Me.ReaderMode = ReaderModes.FS_LS) _
                    AndAlso InStr(sIn, "FS", vbTextCompare) <> 0 Then

                    '0023	FS	20200229-122767-751622

                    sOut = Mid(sIn, 1, 36)
                End If

                If (Me.ReaderMode = ReaderModes.LS Or Me.ReaderMode = ReaderModes.FS_LS) _
                    AndAlso InStr(sIn, "LS", vbTextCompare) <> 0 Then
                    sOut = Mid(sIn, 1, 36)
                End If
            End If
        ElseIf iLength = 36 Or iLength = 30 Then
            ' Outside the FS and LS modes, 36-character lines pass unchanged and any other length
            ' returns empty.
            sOut = sIn
        End If

        Return sOut


    End Function
    ''' <summary>
    ''' Connected shows green only when the clock is in sync; otherwise it shows the clock-warning
    ''' image that the constructor sets as iconYellow.
    ''' </summary>
    Public Overrides Sub SetIcon()
        Select Case Me.ConnectionState
            Case ReaderConnectionStates.Connected
                If Me.TimeSyncOk Then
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
        End Select

    End Sub

    ''' <summary>
    ''' Starts the status thread alongside the base connection; Disconnect stops it after the base
    ''' disconnect.
    ''' </summary>
    Public Overrides Sub Connect()
        MyBase.Connect()
        ConnectStateClient()
    End Sub

    Public Overrides Sub Disconnect()
        MyBase.Disconnect()
        DisConnectStateClient()
    End Sub

    ''' <summary>
    ''' Copies configuration only; readings, charts and connections start fresh in the new instance.
    ''' </summary>
    Public Overrides Function Clone() As mNewiPicoBase
        Dim iOut As New mNewiPicoOctal(Me.LogPath, MyParent) With {
            .Name = Me.Name,
            .IPAddress = Me.IPAddress,
            .ReaderMode = Me.ReaderMode,
            .Port = Me.Port,
            .CheckPoint = Me.CheckPoint,
            .ReaderType = Me.ReaderType,
            .pelviRiaGUID = Me.pelviRiaGUID,
            .LogFileName = Me.LogFileName,
            .LogPath = Me.LogPath
        }
        Return iOut
    End Function


    ''' <summary>
    ''' Disconnects first so the connection settings can change, and clears the tag count and log.
    ''' Reader-specific fields are copied only when cs is also of this type.
    ''' </summary>
    Public Overrides Sub Merge(cs As mNewiPicoBase)

        Dim iM As mNewiPicoOctal = TryCast(cs,
            mNewiPicoOctal)
        If Me.IsConnected Then Me.Disconnect()

        Me.Name = cs.Name
        Me.IPAddress = cs.IPAddress
        Me.Port = cs.Port
        Me.CheckPoint = cs.CheckPoint
        Me.ReaderType = cs.ReaderType

        Me.TagCount = 0
        Me.Log = ""

        If Not iM Is Nothing Then Me.LogFileName = iM.LogFileName
        If Not iM Is Nothing Then Me.LogPath = iM.LogPath

        If Not iM Is Nothing Then Me.ReaderMode = iM.ReaderMode
        Me.Port = cs.Port


    End Sub

    ''' <summary>
    ''' Starts a getdate exchange in the background, then reads the log sizes by FTP on the calling
    ''' thread, which waits until both requests finish.
    ''' </summary>
    Public Overrides Sub AfterPing()
        'Connect to the reader and get the time,
        'Then get the size of ttyS0 and ttyS1
        'Get battery status

        SyncMessage = "getdate" & vbNewLine
        If Not bgwControl.IsBusy Then bgwControl.RunWorkerAsync()

        GetTTYLogInfo()


        Me.AfterPingVisibility = Visibility.Visible


    End Sub

    Public Overrides Function ToSaveString() As String
        ' Semicolon-separated, in the order type, name, IP, port, checkpoint, mode.
        Dim sOut As String = Me.ReaderType.ToString & ";" & Me.Name & ";" & Me.IPAddress & ";" & Me.Port & ";" & Me.CheckPoint & ";" & Me.ReaderMode

        Return sOut
    End Function

    ''' <summary>
    ''' Checkpoint takes precedence over Name. FS, LS and FS_LS add a suffix, and All adds none.
    ''' </summary>
    Public Overrides Function GetDisplayName() As String
        Dim sDisplayName As String = ""
        If Trim(CheckPoint) = "" Then
            sDisplayName = Name
        Else
            sDisplayName = CheckPoint
        End If

        Select Case Me.ReaderMode
            Case ReaderModes.FS
                sDisplayName &= " - FS"
            Case ReaderModes.FS_LS
                sDisplayName &= " - FS_LS"
            Case ReaderModes.LS
                sDisplayName &= " - LS"
        End Select

        Return sDisplayName
    End Function

    ''' <summary>
    ''' Tooltip text in which sentinels hide sections: BatteryPerc below 0, DeltaBattery below 0,
    ''' SpaceAvailable of 0 or less and ChannelA below 0 each suppress their lines.
    ''' </summary>
    Public Overrides Function GenerateTT() As String
        Dim sOut As String = ""

        sOut = "Reader:" & vbTab & vbTab & Me.Name & vbNewLine _
            & "Type:" & vbTab & vbTab & Me.ReaderType.ToString & vbNewLine _
            & "IP:" & vbTab & vbTab & Me.IPAddress & vbNewLine


        If Me.CheckPoint <> "" Then sOut &= "Checkpoint:" & vbTab & Me.CheckPoint & vbNewLine

        sOut &= "State:" & vbTab & vbTab & Me.ConnectionState.ToString & vbNewLine _
            & "Tags:" & vbTab & vbTab & Me.TagCount & vbNewLine
        If Me.IsConnected Then
            sOut &= "TimeDiff:" & vbTab & vbTab & Me.ReaderTimeDifference
            If Me.TimeSyncOk = False Then
                sOut &= vbNewLine & "-- TIME NOT IN SYNC! --"
            End If
        End If

        sOut &= vbNewLine & "--------------------------------" & vbNewLine

        ' BatteryPerc starts at -1, so this reads "Awaiting data..." until the first Voltage line
        ' is parsed.
        If Me.BatteryPerc < 0 Then
            sOut &= "Battery Status:" & vbTab & "Awaiting data..." & vbNewLine
        Else
            sOut &= "Main Battery:" & vbTab & Me.BatteryPercString & " (" & Me.VoltageString & ")" & vbNewLine
            If Me.ChargerConnected Then
                sOut &= "Battery State:" & vbTab & "Charging" & vbNewLine
            Else
                sOut &= "Battery State:" & vbTab & "Discharging" & vbNewLine
            End If
            sOut &= "Current draw:" & vbTab & Me.CurrentString & vbNewLine
        End If

        If Me.DeltaBattery >= 0 Then sOut &= "Delta Battery:" & vbTab & Me.DeltaBatteryString & vbNewLine


        If Me.SpaceAvailable > 0 Then sOut &= "Memory:" & vbTab & vbTab & Me.SpaceUsedString & "/" & Me.SpaceAvailableString & vbNewLine
        If Me.ChannelA >= 0 Then
            sOut &= "Tx A:" & vbTab & vbTab & Me.ChannelAString & vbNewLine
            sOut &= "Tx B:" & vbTab & vbTab & Me.ChannelBString & vbNewLine
        End If
        ' More than three consecutive failed pings gives the stronger warning; otherwise a PingNOK
        ' above 10 gives the milder one.
        If PingMaxFailedInARow > 3 Then
            sOut &= "--------------------------------" & vbNewLine
            sOut &= "Connection to the reader seems unstable." & vbNewLine
            sOut &= "Replace network cable inmediatly." & vbNewLine
        ElseIf PingNOK > 10 Then
            sOut &= "--------------------------------" & vbNewLine
            sOut &= "Connection to the reader seems unstable." & vbNewLine
            sOut &= "Check and replace network cable."
        End If

        Return sOut
    End Function

    ''' <summary>
    ''' Write callback of the control command. It ends the write, then starts reading the reply,
    ''' passing the stream and buffer together to ParseTimeSyncResponse.
    ''' </summary>
    Private Sub SendDataToPelviria(ar As System.IAsyncResult)
        Dim iStream As NetworkStream = Nothing
        Try
            iStream = (CType(ar.AsyncState, NetworkStream))

            iStream.EndWrite(ar)
            ' The reply goes into a buffer of its own. VB sizes it to 1025 bytes, but reads are
            ' limited to BYTES_TO_READ.
            Dim iBuffer(BYTES_TO_READ) As Byte
            iStream.BeginRead(iBuffer, 0, BYTES_TO_READ, New AsyncCallback(AddressOf ParseTimeSyncResponse), Tuple.Create(iStream, iBuffer))


        Catch ex As Exception
            ' On failure the stream is closed and no reply is read, so TimeSyncOk keeps its
            ' previous value.
            If iStream IsNot Nothing Then iStream.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Read callback on an I/O thread. A reply containing history_cleared logs and refreshes log
    ''' sizes; any other reply is parsed as the reader's date and compared with SendTime.
    ''' </summary>
    Private Sub ParseTimeSyncResponse(ar As IAsyncResult)
        Dim iByte As Integer
        Dim iStream As NetworkStream = Nothing
        Dim iBuffer As Byte() = Nothing
        Try
            Dim iState As Tuple(Of NetworkStream, Byte()) = CType(ar.AsyncState, Tuple(Of NetworkStream, Byte()))
            iStream = iState.Item1
            iBuffer = iState.Item2
            ' If EndRead fails, iByte stays 0 and nothing is parsed.
            iByte = iStream.EndRead(ar)
        Catch ex As Exception

        End Try
        If iByte > 0 Then

            Try

                ' Only the bytes of this single read are decoded.
                Dim sResponse As String = System.Text.Encoding.UTF8.GetString(iBuffer, 0, iByte)

                If InStr(sResponse.ToLower, "history_cleared", vbTextCompare) <> 0 Then
                    Dim iAction As New Action(
                        Sub()
                            LogIt("History cleared")
                            GetTTYLogInfo()
                        End Sub)
                    ' Invoke blocks this I/O thread until the action has run, so LogIt and the
                    ' property notifications happen on the UI thread.
                    My.Application.Dispatcher.Invoke(iAction, System.Windows.Threading.DispatcherPriority.Normal)
                Else

                    Dim pelviRiaTime As DateTime = ConvertiPicoDateToDate(sResponse)
                    Dim TimeDif As TimeSpan
                    ' The gap is taken as an absolute value, so a reader that is ahead and one
                    ' that is behind are treated alike.
                    If SendTime > pelviRiaTime Then
                        TimeDif = SendTime - pelviRiaTime
                    Else
                        TimeDif = pelviRiaTime - SendTime
                    End If

                    Try
                        Dim iAction As New Action(
                            Sub()
                                Me.ReaderTimeDifference = TimeDif.ToString
                                ' More than two seconds either way marks the clock as out of sync.
                                ' Sent at 10:00:00.000 and answered with 10:00:03 gives 3 s, so
                                ' TimeSyncOk is False and the warning icon shows.
                                If TimeDif.Duration > New TimeSpan(0, 0, 2) Then
                                    Me.TimeSyncOk = False
                                Else
                                    Me.TimeSyncOk = True
                                End If
                            End Sub)
                        My.Application.Dispatcher.Invoke(iAction, System.Windows.Threading.DispatcherPriority.Normal)
                    Catch iA As Exception
                        LogIt(iA.Message)
                    End Try
                End If

                iStream.Close()

            Catch ex As Exception

            End Try


        End If
        If iStream IsNot Nothing Then iStream.Close()

    End Sub

    ''' <summary>
    ''' Left-pads a one-character value with a zero: 7 becomes "07" and 12 stays "12". Integer
    ''' arguments are converted to text on the call.
    ''' </summary>
    Private Function Make2(strIn As String) As String
        Dim ReturnString As String = strIn
        If Len(ReturnString) < 2 Then ReturnString = "0" & ReturnString
        Return ReturnString
    End Function

    ''' <summary>
    ''' Chooses the battery image by band: above 75 is full, above 50 three quarters, above 25 half,
    ''' above 10 a quarter, and otherwise empty. Both 60 and exactly 75 give Battery75.
    ''' </summary>
    Private Sub SetVoltage()
        If BatteryPerc < 0 Then
            IconBattery = iconBatOff
            Exit Sub
        End If
        If BatteryPerc > 75 Then
            IconBattery = iconBat100
        ElseIf BatteryPerc > 50 Then
            IconBattery = iconBat75
        ElseIf BatteryPerc > 25 Then
            IconBattery = iconBat50
        ElseIf BatteryPerc > 10 Then
            IconBattery = iconBat25
        Else
            IconBattery = iconBat0
        End If


    End Sub

    Private Sub ConnectStateClient()
        Me.bDisconnectClientState = False
        ' A status thread that ended, for example because the reader closed the link, is replaced
        ' with a fresh thread and connection.
        If ClientStateThread IsNot Nothing AndAlso Not ClientStateThread.IsAlive Then
            If ClientState IsNot Nothing Then ClientState.Close()
            ClientState = Nothing
            ClientStateThread = Nothing
        End If
        ' A live thread is kept, so repeated Connect calls do not start a second reader of port
        ' 9997.
        If ClientStateThread Is Nothing Then
            ClientStateThread = New System.Threading.Thread(AddressOf ClientStateThreadProc)
            ClientStateThread.Start()
        End If
    End Sub

    ''' <summary>
    ''' Status link on port 9997. Each chunk read is passed at once to ParseStateMessage on the UI
    ''' thread, with no reassembly across reads. The loop ends when bDisconnectClientState is set,
    ''' the reader closes the link or the stream throws.
    ''' </summary>
    Private Sub ClientStateThreadProc()
        If ClientState Is Nothing Then
            Try
                ' Fixed status port. If the connection fails, ClientState stays Nothing and the
                ' thread ends without logging.
                ClientState = New TcpClient(Me.IPAddress, 9997)

            Catch ex As Exception

            End Try
        End If

        If Not ClientState Is Nothing Then
            If ClientState.GetStream.CanRead Then
                Dim numberOfBytesRead As Integer = 0
                Dim myCompleteMessage As New StringBuilder

                ClientStateNetworkStream = ClientState.GetStream

                Try
                    ' Read blocks until data arrives or the connection ends, so the stop flag is
                    ' checked only between reads.
                    Do While Not Me.bDisconnectClientState

                        Do
                            If ClientState.GetStream.CanRead Then
                                Dim myReadBuffer(1024) As Byte
                                Try
                                    numberOfBytesRead =
                                        ClientStateNetworkStream.Read(myReadBuffer, 0, myReadBuffer.Length)
                                    ' Zero bytes means the reader closed the link. It is logged
                                    ' only when no stop was requested here, and the thread then
                                    ' ends, so a later Connect can replace it.
                                    If numberOfBytesRead = 0 Then
                                        If Not Me.bDisconnectClientState Then Me.Log = Me.Log & vbNewLine & "State Stream: Connection closed by reader."
                                        Exit Sub
                                    End If
                                    myCompleteMessage.AppendFormat("{0}", System.Text.Encoding.ASCII.GetString(myReadBuffer, 0, numberOfBytesRead))
                                    ' Message has successfully been received.
                                    If myCompleteMessage.ToString.Length > 0 Then

                                        Dim sMessage = Trim(myCompleteMessage.ToString)

                                        Dim iaction As New Action(
                                            Sub()

                                                ParseStateMessage(sMessage)
                                            End Sub)
                                        ' Invoke waits for ParseStateMessage to finish on the UI
                                        ' thread before the next read, so status chunks are
                                        ' handled in arrival order.
                                        My.Application.Dispatcher.Invoke(iaction, System.Windows.Threading.DispatcherPriority.Normal)
                                        myCompleteMessage = New System.Text.StringBuilder
                                    End If


                                Catch ex As Exception
                                    ' A read error discards the partial text and the loop
                                    ' continues.
                                    myCompleteMessage = New System.Text.StringBuilder
                                    numberOfBytesRead = 0

                                End Try
                            Else
                                myCompleteMessage = New System.Text.StringBuilder
                                numberOfBytesRead = 0
                            End If
                        Loop While ClientStateNetworkStream.DataAvailable
                        ' Yields the time slice before the next blocking read.
                        System.Threading.Thread.Sleep(0)
                    Loop
                Catch ex As Exception

                End Try

            Else
                Me.Log = Me.Log & vbNewLine & "State Stream: Cannot read from stream."


            End If
        End If

    End Sub

    ''' <summary>
    ''' Splits a status chunk into lines and updates the reading named in each line. A line that
    ''' fails to convert is logged, and the remaining lines are still processed.
    ''' </summary>
    Private Sub ParseStateMessage(sIn As String)
        ' CRLF and bare LF are both turned into CR so one Split handles either line ending.
        Dim sString As String = Replace(Replace(sIn, vbNewLine, vbCr, , , vbTextCompare), Chr(10), vbCr, , , vbTextCompare)
        Dim sStringParts() As String = sString.Split(vbCr)
        Dim sTemp As String
        For Each sLine As String In sStringParts
            Try
                If Trim(sLine) <> "" Then
                    ' The first keyword that matches wins, so each line is handled by one branch
                    ' at most.
                    If InStr(sLine, "Voltage", vbTextCompare) <> 0 Then
                        ' Everything after the first colon is the value, so "Voltage:12.4" gives
                        ' 12.4. The Voltage setter scales values above 1000.
                        sTemp = Mid(sLine, InStr(sLine, ":", vbTextCompare) + 1)
                        Me.Voltage = CDbl(sTemp)

                        ' A five-sample moving average smooths the percentage: 12.0, 12.2 and 12.4
                        ' average to 12.2, which CalcVoltagePerc turns into about 88.9 percent.
                        Dim AvgVoltage As Double = CalcAvgVoltage(Me.Voltage)

                        ' The previous percentage is kept so SetBatteryETA can detect the drop
                        ' from 100.
                        Dim iOldPerc As Double = Me.BatteryPerc
                        Me.BatteryPerc = CalcVoltagePerc(AvgVoltage)

                        Me.ChartVoltagePerc.Add(New DataPoint(Axes.DateTimeAxis.ToDouble(Now), Me.BatteryPerc))
                        ' The first point fixes the baseline for the estimate.
                        If Me.ChartVoltagePerc.Count = 1 Then
                            Me.ChartStartDateTime = Now
                            Me.ChartStartPerc = Me.BatteryPerc
                        End If

                        ' The graph becomes visible from the third point onward.
                        If Me.ChartVoltagePerc.Count > 2 And Me.GraphVisibility = Windows.Visibility.Collapsed Then
                            Me.GraphVisibility = Windows.Visibility.Visible
                        End If
                        SetBatteryETA(iOldPerc)


                    ElseIf InStr(sLine, "Current", vbTextCompare) <> 0 Then
                        sTemp = Mid(sLine, InStr(sLine, ":", vbTextCompare) + 1)
                        Me.Current = CDbl(sTemp)

                    ElseIf InStr(sLine, "SpaceAvailable", vbTextCompare) <> 0 Then
                        sTemp = Mid(sLine, InStr(sLine, ":", vbTextCompare) + 1)
                        ' The last character of the value is dropped before CInt, so a
                        ' five-character value keeps its first four.
                        sTemp = Mid(sTemp, 1, Len(sTemp) - 1)
                        Me.SpaceAvailable = CInt(sTemp)


                    ElseIf InStr(sLine, "SpaceUsed", vbTextCompare) <> 0 Then
                        sTemp = Mid(sLine, InStr(sLine, ":", vbTextCompare) + 1)
                        sTemp = Mid(sTemp, 1, Len(sTemp) - 1)
                        Me.SpaceUsed = CInt(sTemp)


                    ElseIf InStr(sLine, "VBAT_Delta", vbTextCompare) <> 0 Then
                        ' The DeltaBattery setter scales values above 100.
                        sTemp = Mid(sLine, InStr(sLine, ":", vbTextCompare) + 1)
                        Me.DeltaBattery = CDbl(sTemp)
                    ElseIf InStr(sLine, "Tx:TUNERPT", vbTextCompare) <> 0 Then

                        ' The text after the first colon, starting at TUNERPT, is split on commas,
                        ' and zero-based items 5 and 8 become ChannelA and ChannelB through
                        ' implicit conversion. If there are fewer items, the line throws and the
                        ' catch logs it.
                        sTemp = Mid(sLine, InStr(sLine, ":", vbTextCompare) + 1)
                        '5;5,0,0,8;8,0,0,8
                        Dim sTxValues() As String = sTemp.Split(",")
                        Me.ChannelA = sTxValues(5)
                        Me.ChannelB = sTxValues(8)
                        ' Each chart point is the average of the channel's last five readings, not
                        ' the raw value.
                        Me.ChartTxChannelA.Add(New DataPoint(Axes.DateTimeAxis.ToDouble(Now), CalcTxAvgVoltage(Me.ChartAvgTxA, Me.ChannelA)))
                        Me.ChartTxChannelB.Add(New DataPoint(Axes.DateTimeAxis.ToDouble(Now), CalcTxAvgVoltage(Me.ChartAvgTxB, Me.ChannelB)))
                    End If

                End If
            Catch ex As Exception
                Log = Log & vbNewLine & "Unknown State Response:" & vbNewLine & ex.Message
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Builds the chart model with time along the bottom, percentage on the left axis P fixed to
    ''' 0–105, and transmitter voltages on the right axis V from 0 upward. The series read their
    ''' points from the observable collections.
    ''' </summary>
    Public Sub GeneratePlot()
        Dim chartPopUp As frmChartLine = New frmChartLine()

        Me.MyPlotView = New PlotModel()

        Me.MyPlotView.Title = ""
        Me.MyPlotView.TitleFontSize = 8
        Me.MyPlotView.IsLegendVisible = True
        Me.MyPlotView.LegendPosition = LegendPosition.BottomLeft


        Dim TimeAxis As New OxyPlot.Axes.DateTimeAxis
        TimeAxis.Title = "Time"
        TimeAxis.FontSize = 8
        Me.MyPlotView.Axes.Add(TimeAxis)

        Dim LinearAxis As New OxyPlot.Axes.LinearAxis
        LinearAxis.Position = OxyPlot.Axes.AxisPosition.Left
        LinearAxis.Title = "Battery %"
        LinearAxis.TitleFontSize = 8
        LinearAxis.Minimum = 0
        LinearAxis.Maximum = 105
        LinearAxis.Key = "P"
        Me.MyPlotView.Axes.Add(LinearAxis)

        LinearAxis = New OxyPlot.Axes.LinearAxis
        LinearAxis.Position = OxyPlot.Axes.AxisPosition.Right
        LinearAxis.Title = "Voltage"
        LinearAxis.TitleFontSize = 8
        LinearAxis.Minimum = 0
        LinearAxis.Key = "V"
        Me.MyPlotView.Axes.Add(LinearAxis)


        Dim ls As OxyPlot.Series.LineSeries
        ls = New OxyPlot.Series.LineSeries With {
            .Title = "Battery Perc",
            .FontSize = 8,
            .YAxisKey = "P"
            }
        ls.ItemsSource = Me.ChartVoltagePerc
        Me.MyPlotView.Series.Add(ls)

        ls = New OxyPlot.Series.LineSeries With {
            .Title = "Tx A",
            .FontSize = 8
            }
        ls.ItemsSource = Me.ChartTxChannelA
        ls.YAxisKey = "V"
        Me.MyPlotView.Series.Add(ls)

        ls = New OxyPlot.Series.LineSeries With {
            .Title = "Tx B",
            .FontSize = 8
            }
        ls.ItemsSource = Me.ChartTxChannelB
        ls.YAxisKey = "V"

        Me.MyPlotView.Series.Add(ls)


    End Sub

    ''' <summary>
    ''' Worker body that opens a new connection to control port 9999, records SendTime and starts an
    ''' asynchronous ASCII write of SyncMessage. The worker finishes once the write has started, and
    ''' the callbacks handle the reply.
    ''' </summary>
    Private Sub bgwControl_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Try

            Dim bmessage2(BYTES_TO_READ) As Byte


            ClientControl = New TcpClient(Me.IPAddress, 9999)
            ' SendTime is set again just before sending, so the comparison uses the moment of
            ' sending rather than the moment of queueing.
            SendTime = Now
            bmessage2 = Encoding.ASCII.GetBytes(SyncMessage)
            ClientControl.GetStream.BeginWrite(bmessage2, 0, bmessage2.Length, New AsyncCallback(AddressOf SendDataToPelviria), ClientControl.GetStream)

        Catch ex As Exception
            LogIt("Unable to connect to control port of the pelviRia reader:" & vbNewLine & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Maps voltage linearly, with 11 V as 0 percent and 0.0135 V per percent. So 12.35 V gives
    ''' 100, 11.675 V gives 50 and 10.9 V gives about -7.4. Only the upper end is capped, so
    ''' voltages below 11 give negative percentages.
    ''' </summary>
    Private Function CalcVoltagePerc(sIn As Double) As Double
        Dim iReturn As Double = (sIn - 11) / 0.0135
        If iReturn > 100 Then iReturn = 100
        Return iReturn
    End Function


    ''' <summary>
    ''' Moving average over the last five voltages: once five are held the oldest is dropped, so the
    ''' sixth reading replaces the first.
    ''' </summary>
    Private Function CalcAvgVoltage(NewVoltage As Double) As Double
        Dim AvgVoltage As Double = 0
        If Me.ChartVoltageAvg.Count >= 5 Then
            Me.ChartVoltageAvg.RemoveAt(0)
        End If
        Me.ChartVoltageAvg.Add(NewVoltage)
        Dim iCount As Integer
        For Each iVolt As Double In Me.ChartVoltageAvg
            AvgVoltage += iVolt
            iCount += 1
        Next
        If iCount = 0 Then
            AvgVoltage = 0
        Else
            AvgVoltage = AvgVoltage / iCount
        End If

        Return AvgVoltage

    End Function

    ''' <summary>
    ''' The same five-sample average as CalcAvgVoltage, but on the list passed in, so channels A and
    ''' B keep separate windows.
    ''' </summary>
    Private Function CalcTxAvgVoltage(Tx As List(Of Double), NewVoltage As Double) As Double
        Dim AvgVoltage As Double = 0
        If Tx.Count >= 5 Then
            Tx.RemoveAt(0)
        End If
        Tx.Add(NewVoltage)
        Dim iCount As Integer
        For Each iVolt As Double In Tx
            AvgVoltage += iVolt
            iCount += 1
        Next
        If iCount = 0 Then
            AvgVoltage = 0
        Else
            AvgVoltage = AvgVoltage / iCount
        End If

        Return AvgVoltage

    End Function


    ''' <summary>
    ''' Extrapolates the drop rate since ChartStartDateTime to a full 100 points and shows the
    ''' resulting clock time with the remaining duration. The estimate stays empty while charging,
    ''' with fewer than 10 points, within 10 minutes of the baseline, or when the percentage has not
    ''' fallen.
    ''' </summary>
    Private Sub SetBatteryETA(LastBattPerc As Double)
        ' Falling from 100 to below it restarts the baseline, so time spent at full charge does
        ' not dilute the rate.
        If LastBattPerc >= 100 And Me.BatteryPerc < 100 Then
            Me.ChartStartDateTime = Now
            Me.ChartStartPerc = Me.BatteryPerc
            Me.EstBattEmpty = ""
        ElseIf Me.ChartVoltagePerc.Count < 10 Or Me.ChargerConnected Then
            Me.EstBattEmpty = ""
        Else
            'Battery needs to have collected 10 minutes of data
            If Now > Me.ChartStartDateTime.AddMinutes(10) Then

                Dim ElapsedTime As TimeSpan = Now - Me.ChartStartDateTime


                Dim ElapsedTimeInSeconds As Integer = ElapsedTime.TotalSeconds
                Dim PercDif As Double = Me.ChartStartPerc - Me.BatteryPerc
                If PercDif <= 0 Then
                    Me.EstBattEmpty = ""
                Else

                    ' For example, a baseline of 90 percent and 85 percent twenty minutes later
                    ' gives 1200 s / 5 * 100 = 24000 s. This is shown as the baseline time plus
                    ' 6:40:00, followed by "(6:40:00)".
                    Dim TimeLeftSec As Double = (ElapsedTimeInSeconds / PercDif) * 100

                    Dim TimeLeft As New TimeSpan(0, 0, CLng(TimeLeftSec))

                    Me.EstBattEmpty = (Me.ChartStartDateTime.AddSeconds(CLng(TimeLeftSec))).ToShortTimeString _
                        & " (" & Math.Floor(TimeLeft.TotalHours) & ":" & Make2(TimeLeft.Minutes) & ":" & Make2(TimeLeft.Seconds) & ")"

                End If


            Else
                Me.EstBattEmpty = ""
            End If
        End If


    End Sub

    ''' <summary>
    ''' Stops the status thread and resets the readings to their no-data values, which hides the
    ''' memory, delta and Tx lines in the tooltip.
    ''' </summary>
    Private Sub DisConnectStateClient()
        Me.bDisconnectClientState = True

        ' Short pause so the status thread can see the flag before the connection is closed under
        ' it.
        System.Threading.Thread.Sleep(105)

        Try
            ClientState.Close()

        Catch ex As Exception
            MsgBox("Unable to close ClientState:" & vbNewLine & ex.Message)
        End Try
        ClientState = Nothing
        Try
            ClientStateThread = Nothing
        Catch ex As Exception
            MsgBox("Unable to dispose of ClientStateThread:" & vbNewLine & ex.Message)
        End Try
        ' Voltage 0 makes DisplayBattStatus false; BatteryPerc and the chart data are not reset.
        Me.Voltage = 0
        Me.Current = 0
        Me.SpaceAvailable = -1
        Me.SpaceUsed = -1
        Me.DeltaBattery = -1
        Me.ChannelA = -1
        Me.ChannelB = -1
        OnPropertyChanged("ChargerConnected")

    End Sub

    ''' <summary>
    ''' True only when the voltage is nonzero and the battery is not charging.
    ''' </summary>
    Public ReadOnly Property DisplayBattStatus As Boolean
        Get
            If Me.Voltage = 0 Then Return False
            If Me.ChargerConnected Then Return False
            Return True
        End Get
    End Property


    Public Property GraphVisibility As Visibility
        Get
            Return _GraphVisibility
        End Get
        Set(value As Visibility)
            _GraphVisibility = value
            OnPropertyChanged("GraphVisibility")
        End Set
    End Property

    ''' <summary>
    ''' Shows up to two decimals, so 12.4 appears as "12.4V".
    ''' </summary>
    Public ReadOnly Property VoltageString
        Get
            Return Format(Me.Voltage, "0.##") & "V"
        End Get
    End Property

    Public ReadOnly Property BatteryPercString
        Get
            Return Format(Me.BatteryPerc, "0.##") & "%"
        End Get
    End Property

    ''' <summary>
    ''' Uses the absolute value, so a charging current of -1.8 shows as "1.8A".
    ''' </summary>
    Public ReadOnly Property CurrentString
        Get
            Return Format(Math.Abs(Me.Current), "0.##") & "A"
        End Get
    End Property

    ''' <summary>
    ''' -1, the no-data value, gives an empty string.
    ''' </summary>
    Public ReadOnly Property SpaceUsedString As String
        Get
            If Me.SpaceUsed < 0 Then
                Return ""
            Else
                Return Me.SpaceUsed & "Mb"
            End If
        End Get
    End Property

    Public ReadOnly Property SpaceAvailableString As String
        Get
            If Me.SpaceAvailable < 0 Then
                Return ""
            Else
                Return Me.SpaceAvailable & "Mb"
            End If
        End Get
    End Property

    Public ReadOnly Property DeltaBatteryString As String
        Get

            Return Format(Me.DeltaBattery, "0.##") & "V"

        End Get
    End Property

    Public ReadOnly Property ChannelAString As String
        Get
            Return Me.ChannelA & "V"
        End Get
    End Property

    Public ReadOnly Property ChannelBString As String
        Get
            Return Me.ChannelB & "V"
        End Get
    End Property

    Public Property AfterPingVisibility As Visibility
        Get
            Return _AfterPingVisibility
        End Get
        Set(value As Visibility)
            _AfterPingVisibility = value
            OnPropertyChanged("AfterPingVisibility")
        End Set
    End Property

    Private _AfterPingVisibility As Visibility = Visibility.Hidden

#End Region

    ''' <summary>
    ''' Sets up the commands, the mode list offered to the user, the clock-warning image as
    ''' iconYellow, the control worker and the chart, and fixes the reader type to Octal.
    ''' </summary>
    Sub New(sLogPath As String, DF As vmMainWindow)
        MyBase.New(sLogPath, DF)
        WireUpCommands()

        Me.ReaderModesList.Add(ReaderModes.All)
        Me.ReaderModesList.Add(ReaderModes.FS)
        Me.ReaderModesList.Add(ReaderModes.LS)
        Me.ReaderModesList.Add(ReaderModes.FS_LS)
        Me.iconYellow = "/obroLor;component/Images/IconClockWarning.png"
        Me.ReaderType = ReaderTypes.Octal

        ' The worker has only a DoWork handler, so completion is not observed.
        Me.bgwControl = New System.ComponentModel.BackgroundWorker
        AddHandler bgwControl.DoWork, AddressOf bgwControl_DoWork

        ' The plot is built once here, bound to the collection instances present at this moment.
        GeneratePlot()
    End Sub

    ''' <summary>
    ''' Each command object receives this instance.
    ''' </summary>
    Private Sub WireUpCommands()
        Me.DoSyncTime = New DoSyncTimeCommand(Me)
        Me.DoClearReader = New DoClearReaderCommand(Me)
        Me.DoDownloadTTY = New DoDownloadTTYCommand(Me)
        Me.DoDownloadFSLS = New DoDownloadFSLSCommand(Me)

    End Sub

    Private _EstBattEmpty As String
    Private _GraphVisibility As Visibility = Visibility.Collapsed
    Private _ChartVoltage As New ObjectModel.ObservableCollection(Of DataPoint)
    Private _ChartVoltagePerc As New ObjectModel.ObservableCollection(Of DataPoint)
    Private _ChartTxChannelA As New ObjectModel.ObservableCollection(Of DataPoint)
    Private _ChartTxChannelB As New ObjectModel.ObservableCollection(Of DataPoint)
    Private _ChannelA As Integer = -1
    Private _ChannelB As Integer = -1
    Private _IconBattery As String = iconBatOff
    Private _Voltage As Double
    ''' <summary>
    ''' -1 marks that no percentage is known yet; SetVoltage and GenerateTT test for negative
    ''' values.
    ''' </summary>
    Private _BatteryPerc As Double = -1
    Private _Current As Double
    Private _ChargerConnected As Boolean
    Private _SpaceUsed As Integer = -1
    Private _SpaceAvailable As Integer = -1
    Private _DeltaBattery As Double = -1
    Private _ReaderModesList As New List(Of ReaderModes)
    Private _ResponseMessage As String
    Private _ttyS0Size As String
    Private _ttyS1Size As String
    Private _ReaderTimeDifference As String
    Private _TimeSyncOk As Boolean = False

    Public Property DoSyncTime As DoSyncTimeCommand

    Public Property DoClearReader As DoClearReaderCommand

    Public Property DoDownloadTTY As DoDownloadTTYCommand

    Public Property DoDownloadFSLS As DoDownloadFSLSCommand


End Class
