Imports System.ComponentModel

Namespace Comport
    ''' <summary>
    ''' Reads lines from a serial port on a BackgroundWorker and sends results back through
    ''' ReportProgress, where the progress value acts as a message code: 1 carries a tag code, 0
    ''' marks a read timeout, 98 means the port opened and 99 carries an error text.
    ''' </summary>
    Public Class ComportConnector
        Implements System.ComponentModel.INotifyPropertyChanged

        Dim MyComportWorker As New System.ComponentModel.BackgroundWorker
        ''' <summary>
        ''' Loop flag read by the worker thread; Disconnect clears it and Connect sets it again.
        ''' </summary>
        Dim bGoOn As Boolean = True
        ''' <summary>
        ''' Held for the whole port session, so a worker started by a new Connect waits until the
        ''' previous worker has left its Using block and closed the port.
        ''' </summary>
        Dim PortLock As New Object

        'Delegates and events
        Public Delegate Sub DataReceivedEventHandler(ByVal ComData As String)
        Public Event DataReceived As DataReceivedEventHandler
        Public Delegate Sub ConnectionStateChangedEventHandler(ByVal ComState As Global.SplitTimeLib.Comport.ComConnState)
        Public Event ConnectionStateChanged As ConnectionStateChangedEventHandler


        'Properties
        Private _Comport As String = "COM1"
        Public Property Comport() As String
            Get
                Return _Comport
            End Get
            Set(ByVal value As String)
                _Comport = value
                OnPropertyChanged("Comport")
            End Set
        End Property

        ''' <summary>
        ''' Sums the progress codes rather than counting lines: each tag adds 1, a timeout adds 0, a
        ''' successful open adds 98 and an error adds 99.
        ''' </summary>
        Private _PortReceived As Long = 0
        Public Property PortReceived() As Long
            Get
                Return _PortReceived
            End Get
            Set(ByVal value As Long)
                _PortReceived = value
                OnPropertyChanged("PortReceived")
            End Set
        End Property

        Private _Connected As Boolean = False
        Public Property Connected() As Boolean
            Get
                Return _Connected
            End Get
            Set(ByVal value As Boolean)
                _Connected = value
                OnPropertyChanged("Connected")
            End Set
        End Property

        Private _ComError As String = ""
        Public Property ComError() As String
            Get
                Return _ComError
            End Get
            Set(ByVal value As String)
                _ComError = value
                OnPropertyChanged("ComError")
            End Set
        End Property

        Private _Heartbeat As Integer = 0
        Public Property Heartbeat() As Integer
            Get
                Return _Heartbeat
            End Get
            Set(ByVal value As Integer)
                _Heartbeat = value
                ' Wraps at 20000, so the value stays between 0 and 19999.
                If _Heartbeat = 20000 Then _Heartbeat = 0
                OnPropertyChanged("Heartbeat")
            End Set
        End Property


        Public Sub Connect(ByVal TheComport As String)
            Me.Comport = TheComport
            Connect()
        End Sub
        Public Sub Connect()
            Try
                ' The worker created with the field has cancellation turned off, so CancelAsync
                ' throws on the first call; the empty Catch absorbs that. An older worker is only
                ' asked to stop and is not waited for.
                MyComportWorker.CancelAsync()
                MyComportWorker = Nothing
            Catch ex As Exception

            End Try
            ' Raised on the caller's thread before the new worker exists.
            RaiseEvent ConnectionStateChanged(ComConnState.Connecting)
            PortReceived = 0
            MyComportWorker = New System.ComponentModel.BackgroundWorker
            MyComportWorker.WorkerReportsProgress = True
            MyComportWorker.WorkerSupportsCancellation = True
            AddHandler MyComportWorker.DoWork, AddressOf MyComportWorker_DoWork
            AddHandler MyComportWorker.ProgressChanged, AddressOf MyComportWorker_ProgressChanged
            AddHandler MyComportWorker.RunWorkerCompleted, AddressOf MyComportWorker_RunWorkerCompleted
            ComError = ""
            bGoOn = True
            ' The worker was created two lines above, so it is never busy here and always starts.
            If MyComportWorker.IsBusy <> True Then
                MyComportWorker.RunWorkerAsync()
            End If
        End Sub

        Public Sub Disconnect()
            ' Only clears the flag; the worker leaves its loop at the next check, up to one read
            ' timeout later, and RunWorkerCompleted then reports Disconnected.
            bGoOn = False
        End Sub

        ''' <summary>
        ''' Opens Com port and establishes data connection.
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub MyComportWorker_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
            Dim bw As BackgroundWorker = CType(sender, BackgroundWorker)
            Dim strLastReadout As String = ""
            Try
                SyncLock PortLock
                    ' 9600 baud, 8 data bits, no parity, one stop bit; a failure to open is
                    ' reported as code 99 by the outer Catch.
                    Using theCom As System.IO.Ports.SerialPort = My.Computer.Ports.OpenSerialPort(Comport, 9600, IO.Ports.Parity.None, 8, IO.Ports.StopBits.One)
                        ' ReadLine throws a TimeoutException after one second without data, which
                        ' lets the loop recheck bGoOn and cancellation.
                        theCom.ReadTimeout = 1000
                        bw.ReportProgress(98, "Connected." & vbNewLine)
                        ' Raised directly on the worker thread, not through ReportProgress like
                        ' the other notifications.
                        RaiseEvent ConnectionStateChanged(ComConnState.Connected)

                        Do While bGoOn AndAlso Not bw.CancellationPending
                            Try
                                Dim indata As String = theCom.ReadLine
                                Dim strTrimmed As String = Replace(Trim(indata), vbNewLine, "", 1, -1, CompareMethod.Text)
                                ' Takes characters 5 to 16 of the trimmed line as the tag code;
                                ' lines shorter than 36 characters are ignored, and a code equal
                                ' to the previous one is suppressed.
                                Dim strCode As String = Mid(strTrimmed, 5, 12)
                                If Len(Trim(strTrimmed)) >= 36 And strLastReadout <> strCode Then
                                    bw.ReportProgress(1, strCode)
                                    strLastReadout = strCode
                                End If
                            Catch ex As TimeoutException
                                bw.ReportProgress(0, ".")
                                ' Clearing the last code after a one-second gap lets the same tag
                                ' be reported again when it is read later.
                                strLastReadout = ""
                            Catch ex As Exception
                                bw.ReportProgress(99, "MyComportWorker_DoWork:InnerRing" & vbNewLine & ex.Message & vbNewLine)
                                ' Any other read error ends the loop, which closes the port and
                                ' completes the worker.
                                Exit Do
                            End Try
                        Loop
                    End Using
                End SyncLock
            Catch ex As Exception
                bw.ReportProgress(99, "MyComportWorker_DoWork:OuterRing" & vbNewLine & ex.Message & vbNewLine)
            End Try
        End Sub

        ''' <summary>
        ''' Report progress to GUI
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub MyComportWorker_ProgressChanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
            Dim strDummy As String
            ' Runs for every report, so each code value is added before the Select handles it.
            PortReceived += e.ProgressPercentage

            Select Case e.ProgressPercentage
                Case 1
                    strDummy = e.UserState
                    RaiseEvent DataReceived(strDummy)
                    Exit Select
                Case 99
                    Connected = False
                    ' This text lasts only until RunWorkerCompleted, which sets ComError back to
                    ' an empty string.
                    ComError = "Com port error" & vbNewLine & CStr(e.UserState)
                    RaiseEvent ConnectionStateChanged(ComConnState.HasError)
                    Exit Select
                Case 98
                    Connected = True
                    Exit Select
                Case 0
                    Heartbeat += 1
                    Exit Select
            End Select

        End Sub

        ''' <summary>
        ''' Worker is closed
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub MyComportWorker_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
            ' Runs after every worker exit, whether it was caused by Disconnect, cancellation or
            ' an error.
            Connected = False
            RaiseEvent ConnectionStateChanged(ComConnState.Disconnected)
            ComError = ""
        End Sub

#Region "NotifyPropertyChanged"
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        Public Sub OnPropertyChanged(PropertyName As String)
            ' Raised on whichever thread set the property: the caller's thread for Connect, and
            ' the ProgressChanged and RunWorkerCompleted handlers for the rest.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
        End Sub
#End Region

    End Class
End Namespace
