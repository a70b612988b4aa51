Imports System.Windows
Imports System.Windows.Threading

Partial Public Class vmMain
    Inherits mBase
    ''' <summary>
    ''' File name, without ".exe", of the program this launcher starts. The launcher looks for it as
    ''' bin\&lt;build&gt;\obroLor.exe under MyPath.
    ''' </summary>
    Private Const ExecutableName As String = "obroLor"
    ''' <summary>
    ''' Name of the working folder under the common application data folder. The constructor, LogIt
    ''' and StartApp also use it to build the path of Debug.log and the build folders.
    ''' </summary>
    Public Const ApplicationName As String = "fenveNix"
    Public Property MyForm As MainWindow
    ''' <summary>
    ''' Build number of the launcher itself. It only appears in the first log line written by the
    ''' constructor.
    ''' </summary>
    Public Property iBuildNo As Integer = 1
    ''' <summary>
    ''' Backing field for Log. It holds the whole on-screen log text that LogIt keeps appending to.
    ''' </summary>
    Private _Log As String
    ''' <summary>
    ''' The order matters. MyPath is set before xThread.Start because threadProc_Launcher reads it.
    ''' MyEndTimer is created before the thread starts because the thread calls MyEndTimer.Start
    ''' when it finishes its work. xThread itself already exists here, since VB runs field
    ''' initializers before the constructor body.
    ''' </summary>
    Public Sub New(Df As MainWindow)
        MyForm = Df
        WireupCommands()

        ' Working folder, e.g. the common application data folder followed by "\fenveNix". The
        ' bin, temp and Debug.log paths below are all built under it.
        MyPath = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & ApplicationName
        If Not IO.Directory.Exists(MyPath) Then
            Try
                IO.Directory.CreateDirectory(MyPath)
            Catch ex As Exception
                ' Only a message is shown and construction continues. threadProc_Launcher checks
                ' the same folder again and creates it if it is still missing.
                MsgBox("Unable to create working directory, shutting down..." & vbCrLf & ex.Message)
            End Try
        End If
        ' Removes the previous run's Debug.log so that LogIt's appended lines start fresh. If the
        ' delete fails, the error is ignored and new lines are appended to the old file.
        If IO.File.Exists(System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & ApplicationName & "\Debug.log") Then
            Try
                Kill(System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & ApplicationName & "\Debug.log")
            Catch ex As Exception

            End Try
        End If
        ' This line is assigned to Log directly instead of going through LogIt. It therefore
        ' appears in the bound log text but is not written to Debug.log.
        Log = Now.ToLongTimeString & " Starting pelviRia Remote Client Launcher build " & iBuildNo
        ' One-second timer that drives the launch countdown in MyEndTimer_Tick. It is created here
        ' so that its Tick events are raised on the dispatcher of the thread running the
        ' constructor.
        MyEndTimer = New DispatcherTimer
        MyEndTimer.Interval = New TimeSpan(0, 0, 1)
        AddHandler MyEndTimer.Tick, AddressOf MyEndTimer_Tick
        ' Runs threadProc_Launcher on a separate thread, so that checks and downloads don't block
        ' the window. Every screen change made from there goes through Dispatcher.Invoke.
        xThread.Start()
    End Sub
    ' Threads
    Dim xThread As New System.Threading.Thread(AddressOf threadProc_Launcher)
    ''' <summary>
    ''' Started by threadProc_Launcher once the update step has finished. It is stopped in
    ''' MyEndTimer_Tick when the countdown reaches zero.
    ''' </summary>
    Dim MyEndTimer As DispatcherTimer
    ''' <summary>
    ''' Countdown value shown and decremented by each tick. Starting at 3, the ticks show "Start in
    ''' 3 sec.", then 2, then 1, and the third tick brings it to 0 and launches, about three seconds
    ''' after the timer starts.
    ''' </summary>
    Dim MyEndCounter As Integer = 3
    ' Paths
    Public MyPath As String = ""

    ''' <summary>
    ''' Bound log text. Every setter call raises change notification, so LogIt's "&amp;=" appends
    ''' show up at once. LogIt only does this inside Dispatcher.Invoke, i.e. on the UI thread.
    ''' </summary>
    Public Property Log As String
        Get
            Return _Log
        End Get
        Set(ByVal value As String)
            _Log = value
            OnPropertyChanged("Log")
        End Set
    End Property

    ''' <summary>
    ''' Set to True in threadProc_Launcher just before a newer build is downloaded, and back to
    ''' False after the download/extract branch ends.
    ''' </summary>
    Private isUpdating As Boolean = False
    ''' <summary>
    ''' Command object exposed for binding. WireupCommands fills it during construction, passing
    ''' this view model to DoLaunchCommand.
    ''' </summary>
    Public Property DoLaunch As Object
    Private Sub WireupCommands()
        DoLaunch = New DoLaunchCommand(Me)
    End Sub

    ''' <summary>
    ''' Build numbers are kept as strings for display. They are assigned from Integers, so 12 is
    ''' stored as "12". StartApp and MyEndTimer_Tick later convert HighestBuildLocal back to a
    ''' number for paths, arithmetic and RestoreFolders.
    ''' </summary>
    Private _HighestBuildLocal As String = ""
    Private _HighestBuildWeb As String = ""

    ''' <summary>
    ''' Progress indicators for the four steps. All start Hidden, and StartFolderCheck through
    ''' StartUpdate show exactly one at a time as the worker advances.
    ''' </summary>
    Private _pwStep1Visibility As System.Windows.Visibility = Windows.Visibility.Hidden
    Private _pwStep2Visibility As System.Windows.Visibility = Windows.Visibility.Hidden
    Private _pwStep3Visibility As System.Windows.Visibility = Windows.Visibility.Hidden
    Private _pwStep4Visibility As System.Windows.Visibility = Windows.Visibility.Hidden
    ''' <summary>
    ''' Result icons per step, shown as each step completes. Step 4 has an extra failure icon used
    ''' by UpdateFailed. MyEndTimer_Tick hides all of them again before a retry.
    ''' </summary>
    Private _OkIconStep4Visibility As System.Windows.Visibility = Windows.Visibility.Hidden
    Private _OkIconStep3Visibility As System.Windows.Visibility = Windows.Visibility.Hidden
    Private _OkIconStep2Visibility As System.Windows.Visibility = Windows.Visibility.Hidden
    Private _OkIconStep1Visibility As System.Windows.Visibility = Windows.Visibility.Hidden
    Private _NotOkIconStep4Visibility As System.Windows.Visibility = Windows.Visibility.Hidden

    ''' <summary>
    ''' Default step captions. MyEndTimer_Tick resets the captions to these same literal strings
    ''' before rerunning the launcher, so a change here must be repeated there.
    ''' </summary>
    Private _TextStep1 As String = "Checking local resources..."
    Private _TextStep2 As String = "Local build..."
    Private _TextStep3 As String = "Server build..."
    Private _TextStep4 As String = "Update..."

    Public Property HighestBuildLocal As String
        Get
            Return _HighestBuildLocal
        End Get
        Set(ByVal value As String)
            _HighestBuildLocal = value
            OnPropertyChanged("HighestBuildLocal")
        End Set
    End Property
    Public Property HighestBuildWeb As String
        Get
            Return _HighestBuildWeb
        End Get
        Set(ByVal value As String)
            _HighestBuildWeb = value
            OnPropertyChanged("HighestBuildWeb")
        End Set
    End Property

    ''' <summary>
    ''' Each visibility setter raises change notification with its own property name. The worker
    ''' reaches these setters only through Dispatcher.Invoke, which keeps binding updates on the UI
    ''' thread.
    ''' </summary>
    Public Property pwStep1Visibility As System.Windows.Visibility
        Get
            Return _pwStep1Visibility
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _pwStep1Visibility = value
            OnPropertyChanged("pwStep1Visibility")
        End Set
    End Property
    Public Property pwStep2Visibility As System.Windows.Visibility
        Get
            Return _pwStep2Visibility
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _pwStep2Visibility = value
            OnPropertyChanged("pwStep2Visibility")
        End Set
    End Property
    Public Property pwStep3Visibility As System.Windows.Visibility
        Get
            Return _pwStep3Visibility
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _pwStep3Visibility = value
            OnPropertyChanged("pwStep3Visibility")
        End Set
    End Property
    Public Property pwStep4Visibility As System.Windows.Visibility
        Get
            Return _pwStep4Visibility
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _pwStep4Visibility = value
            OnPropertyChanged("pwStep4Visibility")
        End Set
    End Property
    Public Property OkIconStep1Visibility As System.Windows.Visibility
        Get
            Return _OkIconStep1Visibility
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _OkIconStep1Visibility = value
            OnPropertyChanged("OkIconStep1Visibility")
        End Set
    End Property
    Public Property OkIconStep2Visibility As System.Windows.Visibility
        Get
            Return _OkIconStep2Visibility
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _OkIconStep2Visibility = value
            OnPropertyChanged("OkIconStep2Visibility")
        End Set
    End Property
    Public Property OkIconStep3Visibility As System.Windows.Visibility
        Get
            Return _OkIconStep3Visibility
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _OkIconStep3Visibility = value
            OnPropertyChanged("OkIconStep3Visibility")
        End Set
    End Property
    Public Property OkIconStep4Visibility As System.Windows.Visibility
        Get
            Return _OkIconStep4Visibility
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _OkIconStep4Visibility = value
            OnPropertyChanged("OkIconStep4Visibility")
        End Set
    End Property
    Public Property NotOkIconStep4Visibility As System.Windows.Visibility
        Get
            Return _NotOkIconStep4Visibility
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _NotOkIconStep4Visibility = value
            OnPropertyChanged("NotOkIconStep4Visibility")
        End Set
    End Property

    Public Property TextStep1 As String
        Get
            Return _TextStep1
        End Get
        Set(ByVal value As String)
            _TextStep1 = value
            OnPropertyChanged("TextStep1")
        End Set
    End Property
    Public Property TextStep2 As String
        Get
            Return _TextStep2
        End Get
        Set(ByVal value As String)
            _TextStep2 = value
            OnPropertyChanged("TextStep2")
        End Set
    End Property
    Public Property TextStep3 As String
        Get
            Return _TextStep3
        End Get
        Set(ByVal value As String)
            _TextStep3 = value
            OnPropertyChanged("TextStep3")
        End Set
    End Property
    Public Property TextStep4 As String
        Get
            Return _TextStep4
        End Get
        Set(ByVal value As String)
            _TextStep4 = value
            OnPropertyChanged("TextStep4")
        End Set
    End Property
    ''' <summary>
    ''' Deletes bin\&lt;iWebBuildNo&gt;. First the Images, Languages and Skins subfolders are
    ''' emptied file by file, with per-file errors ignored, and then removed. Next the build
    ''' folder's own files are deleted, and finally the folder itself. Directory.Delete is called
    ''' without the recursive flag, so it fails if anything is left inside, including any other
    ''' subfolder, and that failure is only logged.
    ''' </summary>
    Private Sub RestoreFolders(iWebBuildNo As Integer)
        If IO.Directory.Exists(Me.MyPath & "\bin\" & iWebBuildNo & "\Images") Then
            For Each sImageFile In IO.Directory.GetFiles(Me.MyPath & "\bin\" & iWebBuildNo & "\Images")
                LogIt("removing file [" & sImageFile & "].")
                Try
                    Kill(sImageFile)
                Catch ex As Exception

                End Try
            Next
            Try
                IO.Directory.Delete(Me.MyPath & "\bin\" & iWebBuildNo & "\Images")
            Catch ex As Exception
                LogIt("Unable to remove directory [" & MyPath & "\bin\" & iWebBuildNo & "\Images].")
            End Try
        End If
        If IO.Directory.Exists(Me.MyPath & "\bin\" & iWebBuildNo & "\Languages") Then
            For Each sImageFile In IO.Directory.GetFiles(Me.MyPath & "\bin\" & iWebBuildNo & "\Languages")
                LogIt("removing file [" & sImageFile & "].")
                Try
                    Kill(sImageFile)
                Catch ex As Exception

                End Try
            Next
            Try
                IO.Directory.Delete(Me.MyPath & "\bin\" & iWebBuildNo & "\Languages")
            Catch ex As Exception
                LogIt("Unable to remove directory [" & MyPath & "\bin\" & iWebBuildNo & "\Languages].")
            End Try
        End If
        If IO.Directory.Exists(Me.MyPath & "\bin\" & iWebBuildNo & "\Skins") Then
            For Each sImageFile In IO.Directory.GetFiles(Me.MyPath & "\bin\" & iWebBuildNo & "\Skins")
                LogIt("removing file [" & sImageFile & "].")
                Try
                    Kill(sImageFile)
                Catch ex As Exception

                End Try
            Next
            Try
                IO.Directory.Delete(Me.MyPath & "\bin\" & iWebBuildNo & "\Skins")
            Catch ex As Exception
                LogIt("Unable to remove directory [" & MyPath & "\bin\" & iWebBuildNo & "\Skins].")
            End Try
        End If
        ' Deletes only top-level files. Subfolders other than the three handled above are not
        ' touched here.
        If IO.Directory.Exists(Me.MyPath & "\bin\" & iWebBuildNo) Then
            For Each sImageFile In IO.Directory.GetFiles(Me.MyPath & "\bin\" & iWebBuildNo)
                LogIt("removing file [" & sImageFile & "].")
                Try
                    Kill(sImageFile)
                Catch ex As Exception

                End Try
            Next
        End If
        ' Runs even if the build folder never existed. In that case Directory.Delete throws, and
        ' the failure is logged like any other.
        Try
            IO.Directory.Delete(Me.MyPath & "\bin\" & iWebBuildNo)
        Catch ex As Exception
            LogIt("Unable to remove directory [" & MyPath & "\bin\" & iWebBuildNo & "].")
        End Try
    End Sub
    ''' <summary>
    ''' Step 1 begins. Dispatcher.Invoke blocks the calling worker until the UI thread has run the
    ''' lambda, so the screen changes in the same order as the worker's calls.
    ''' </summary>
    Public Sub StartFolderCheck()
        My.Application.Dispatcher.Invoke(Sub()
                                             pwStep1Visibility = Windows.Visibility.Visible
                                         End Sub, System.Windows.Threading.DispatcherPriority.Normal)
    End Sub
    ''' <summary>
    ''' Marks step 1 as done and shows step 2 running. The worker calls it after the folder setup
    ''' and before scanning bin for build folders.
    ''' </summary>
    Public Sub StartVersionCheckLocal()
        My.Application.Dispatcher.Invoke(Sub()
                                             pwStep1Visibility = Windows.Visibility.Hidden
                                             pwStep2Visibility = Windows.Visibility.Visible
                                             OkIconStep1Visibility = Windows.Visibility.Visible
                                             TextStep1 = "Local resources are ok"

                                         End Sub, System.Windows.Threading.DispatcherPriority.Normal)
    End Sub
    ''' <summary>
    ''' Closes step 2. It is called right after the worker has stored the scanned value in
    ''' HighestBuildLocal, so the caption shows the highest local build, e.g. "Local version is 12".
    ''' </summary>
    Public Sub StartVersionCheckWeb()
        My.Application.Dispatcher.Invoke(Sub()
                                             pwStep2Visibility = Windows.Visibility.Hidden
                                             pwStep3Visibility = Windows.Visibility.Visible
                                             OkIconStep2Visibility = Windows.Visibility.Visible
                                             TextStep2 = "Local version is " & HighestBuildLocal

                                         End Sub, System.Windows.Threading.DispatcherPriority.Normal)
    End Sub
    ''' <summary>
    ''' Closes step 3. If the server reply was not numeric, HighestBuildWeb keeps its initial empty
    ''' value and the caption reads "Server version is " with nothing after it.
    ''' </summary>
    Public Sub StartUpdate()
        My.Application.Dispatcher.Invoke(Sub()
                                             pwStep3Visibility = Windows.Visibility.Hidden
                                             pwStep4Visibility = Windows.Visibility.Visible
                                             OkIconStep3Visibility = Windows.Visibility.Visible
                                             TextStep3 = "Server version is " & HighestBuildWeb
                                         End Sub, System.Windows.Threading.DispatcherPriority.Normal)
    End Sub
    ''' <summary>
    ''' Shows the step 4 failure icon. Inside the same Invoke it calls RestoreFolders to remove the
    ''' target build folder, so the deletion runs on the UI thread before this method returns.
    ''' HighestBuildLocal is left at the older build.
    ''' </summary>
    Public Sub UpdateFailed(iLocalBuildNo As Integer, iWebBuildNo As Integer)
        My.Application.Dispatcher.Invoke(Sub()
                                             pwStep4Visibility = Windows.Visibility.Hidden
                                             NotOkIconStep4Visibility = Windows.Visibility.Visible
                                             RestoreFolders(iWebBuildNo)
                                             TextStep4 = "Update failed"
                                         End Sub, System.Windows.Threading.DispatcherPriority.Normal)
    End Sub
    ''' <summary>
    ''' Shows the step 4 OK icon with the given caption. The worker passes "Update completed" or "No
    ''' update was needed.".
    ''' </summary>
    Public Sub UpdateOk(sMessage As String)
        My.Application.Dispatcher.Invoke(Sub()
                                             pwStep4Visibility = Windows.Visibility.Hidden
                                             OkIconStep4Visibility = Windows.Visibility.Visible
                                             TextStep4 = sMessage
                                         End Sub, System.Windows.Threading.DispatcherPriority.Normal)
    End Sub

    ''' <summary>
    ''' Walks down from HighestBuildLocal and starts the first build folder that contains the
    ''' executable, then ends the process. HighestBuildLocal must hold a number for CDbl. For
    ''' example, with "5" and no executables it checks bin\5, bin\4, bin\3 and bin\2, then stops
    ''' once the value reaches "1", so bin\1 is not tried.
    ''' </summary>
    Private Sub StartApp()
        Dim bStarted As Boolean = False
        MyPath = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & ApplicationName
        Try
            xThread.Abort()
        Catch ex As Exception

        End Try
        While CDbl(HighestBuildLocal) > 1 And Not bStarted
            Try
                If IO.File.Exists(MyPath & "\bin\" & HighestBuildLocal & "\" & ExecutableName & ".exe") Then
                    Process.Start(MyPath & "\bin\" & HighestBuildLocal & "\" & ExecutableName & ".exe")
                    bStarted = True
                End If
            Catch ex As Exception
                LogIt("Unable to start pelviRia Wiz Remote Client" & vbCrLf & ex.Message)
            End Try
            ' String-to-number arithmetic: "5" becomes "4". This also runs after a successful
            ' start, but bStarted then ends the loop.
            HighestBuildLocal -= 1
        End While
        End
    End Sub
    Public Async Sub threadProc_Launcher()
        ' Both numbers start at the baseline build 1. If the scan finds nothing higher and the
        ' server query fails, both stay 1, and no download happens because 1 > 1 is False.
        Dim iWebBuildNo As Integer = 1
        Dim iLocalBuildNo As Integer = 1
        LogIt("Checking folders...")
        StartFolderCheck()
        ' Covers the case where the constructor could not create the folder or it was removed
        ' since.
        If Not IO.Directory.Exists(MyPath) Then
            LogIt("Creating base folder [" & MyPath & "]...")
            IO.Directory.CreateDirectory(MyPath)
        End If
        ' The temp folder holds the downloaded archive. Its files are deleted on each run so
        ' archives from earlier runs don't remain; subfolders are not touched.
        If Not IO.Directory.Exists(MyPath & "\temp") Then
            LogIt("Creating temp folder...")

            IO.Directory.CreateDirectory(MyPath & "\temp")
        Else
            LogIt("Cleaning up temp folder...")

            For Each sImageFile In IO.Directory.GetFiles(MyPath & "\temp")
                LogIt("removing file [" & sImageFile & "].")
                Try
                    Kill(sImageFile)
                Catch ex As Exception

                End Try
            Next
        End If
        If Not IO.Directory.Exists(MyPath & "\bin") Then
            LogIt("Creating bin folder...")
            IO.Directory.CreateDirectory(MyPath & "\bin")
        End If
        ' bin\1 is created if missing, so the build scan below has at least the baseline folder.
        If Not IO.Directory.Exists(MyPath & "\bin\1") Then
            LogIt("Creating primary version folder...")
            IO.Directory.CreateDirectory(MyPath & "\bin\1")
        End If
        LogIt("Determining highest installed version...")
        StartVersionCheckLocal()
        ' Only folder names that are numeric count as builds. For example, bin\1, bin\3, bin\12
        ' and bin\old give 12; "old" is skipped.
        For Each sDirectory In IO.Directory.GetDirectories(MyPath & "\bin")
            ' Takes the text after the last backslash, so "...\bin\12" gives "12".
            Dim sFolderName As String = Mid(sDirectory, InStrRev(sDirectory, "\", , CompareMethod.Text) + 1)
            LogIt("Located build [" & sFolderName & "]")
            If IsNumeric(sFolderName) Then
                Dim iTempBuildNo As Integer = CInt(sFolderName)
                If iTempBuildNo > iLocalBuildNo Then
                    iLocalBuildNo = iTempBuildNo
                End If
            End If
        Next
        LogIt("Highest local build is " & iLocalBuildNo & ".")
        ' The Integer is converted to a string on assignment, e.g. 12 becomes "12".
        ' StartVersionCheckWeb then reads it for its caption.
        My.Application.Dispatcher.Invoke(Sub()
                                             HighestBuildLocal = iLocalBuildNo
                                         End Sub, System.Windows.Threading.DispatcherPriority.Normal)

        LogIt("Checking online for highest build...")
        StartVersionCheckWeb()

        Dim sResponse As String = ""
        ' The cache is bypassed and the current tick count is added as a query value, so each
        ' request asks the server afresh instead of reusing a stored reply.
        Dim MyDownloader As New System.Net.WebClient
        MyDownloader.CachePolicy = New System.Net.Cache.RequestCachePolicy(Net.Cache.RequestCacheLevel.BypassCache)
        ' A failed request falls back to "1", which can never be newer than the local build, so
        ' the launcher goes on with what is installed.
        Try
            sResponse = Await MyDownloader.DownloadStringTaskAsync("http://updates.example/alraRixBin/GetLastBuildNo.html?TimeIs=" & Now.Ticks.ToString)
        Catch ex As Exception
            LogIt("Error downloading web build number:" & vbCrLf & ex.Message)
            sResponse = "1"
        End Try
        ' A non-numeric reply leaves iWebBuildNo at 1 and HighestBuildWeb unset, and the flow
        ' continues without an update.
        If IsNumeric(sResponse) Then
            iWebBuildNo = CInt(sResponse)
            LogIt("Highest build online is [" & iWebBuildNo & "].")
            My.Application.Dispatcher.Invoke(Sub()
                                                 HighestBuildWeb = iWebBuildNo
                                             End Sub, System.Windows.Threading.DispatcherPriority.Normal)
        Else
            LogIt("Unknown response, unable to determine new version, starting most current version of pelviRia Wiz Display")
        End If
        StartUpdate()
        ' Downloads only when the server build is strictly higher. Local 12 and server 13
        ' downloads build 13. Server 12 or lower takes the Else branch with "No update was
        ' needed.".
        If iWebBuildNo > iLocalBuildNo Then
            isUpdating = True
            LogIt("Downloading build " & iWebBuildNo & " of the pelviRia Wiz Display software...")
            Try
                ' The archive is saved as temp\Build<n>.zip. A failed download is only logged
                ' here; the file-existence check below decides what happens next.
                Await MyDownloader.DownloadFileTaskAsync("http://updates.example/alraRixBin/" & iWebBuildNo & "/Build" & iWebBuildNo & ".zip", MyPath & "\Temp\Build" & iWebBuildNo & ".zip")
                LogIt("File was downloaded successfully")
            Catch ex As Exception
                LogIt("Error downloading file:" & vbCrLf & ex.Message)
            End Try
            ' The same WebClient served both requests. It is disposed once on each branch of the
            ' build comparison.
            MyDownloader.Dispose()
            If IO.File.Exists(MyPath & "\Temp\Build" & iWebBuildNo & ".zip") Then
                If Not IO.Directory.Exists(MyPath & "\bin\" & iWebBuildNo) Then
                    Try
                        IO.Directory.CreateDirectory(MyPath & "\bin\" & iWebBuildNo)
                    Catch ex As Exception
                        LogIt("Unable to create bin directory for build " & iWebBuildNo & ":" & vbCrLf & ex.Message)

                    End Try
                End If
                ' The target folder's top-level files are deleted before extracting, because
                ' ZipFile.ExtractToDirectory throws if a file it has to write already exists.
                If IO.Directory.Exists(MyPath & "\bin\" & iWebBuildNo) Then
                    For Each sImageFile In IO.Directory.GetFiles(MyPath & "\bin\" & iWebBuildNo)
                        LogIt("Cleaning up bin folder, removing file [" & sImageFile & "].")
                        Try
                            Kill(sImageFile)
                        Catch ex As Exception

                        End Try
                    Next
                    Try
                        LogIt("Extracting new version...")
                        ' If extraction succeeds, HighestBuildLocal switches to the new build, so
                        ' the countdown launches it. If it fails, UpdateFailed removes the partial
                        ' folder and the countdown launches the older build.
                        System.IO.Compression.ZipFile.ExtractToDirectory(MyPath & "\Temp\Build" & iWebBuildNo & ".zip", MyPath & "\bin\" & iWebBuildNo)
                        UpdateOk("Update completed")
                        My.Application.Dispatcher.Invoke(Sub()
                                                             HighestBuildLocal = iWebBuildNo
                                                         End Sub, System.Windows.Threading.DispatcherPriority.Normal)
                        LogIt("Upgrade is successful!")
                    Catch ex As Exception
                        LogIt("Error extracting archive:" & vbCrLf & ex.Message)
                        Call UpdateFailed(iLocalBuildNo, iWebBuildNo)
                    End Try
                    ' The countdown is started in each of the outcome branches, so after any
                    ' update attempt the launcher moves on to starting a build.
                    MyEndTimer.Start()
                Else
                    LogIt("Unable to create bin folder, upgrade cannot continue...")
                    Call UpdateFailed(iLocalBuildNo, iWebBuildNo)
                    MyEndTimer.Start()
                End If
            Else
                LogIt("Downloaded archive not found, upgrade cannot continue...")
                Call UpdateFailed(iLocalBuildNo, iWebBuildNo)
                MyEndTimer.Start()
            End If
            isUpdating = False
        Else
            MyDownloader.Dispose()
            LogIt("Upgrade not needed!")
            UpdateOk("No update was needed.")
            MyEndTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Appends a timestamped line to both the bound Log text and Debug.log. Everything runs inside
    ''' Dispatcher.Invoke, so the worker can call it safely. Writes made through LogIt run one at a
    ''' time on the UI thread and never overlap each other.
    ''' </summary>
    Public Sub LogIt(sMessage As String)
        My.Application.Dispatcher.Invoke(Sub()
                                             Log &= vbCrLf & Now.ToLongTimeString & " " & sMessage
                                             Try
                                                 Dim sFile As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & ApplicationName & "\Debug.log"
                                                 ' Opened in append mode, which creates the file if
                                                 ' it is missing. Using closes it even when Write
                                                 ' throws. A failed write shows one message box for
                                                 ' that line.
                                                 Using fs As New System.IO.StreamWriter(sFile, True)
                                                     fs.Write(Now.ToLongTimeString & " " & sMessage & vbCrLf)
                                                     fs.Flush()
                                                     fs.Close()
                                                 End Using
                                             Catch ex As Exception
                                                 MsgBox(ex.Message)
                                             End Try
                                         End Sub, System.Windows.Threading.DispatcherPriority.Normal)

    End Sub

    ''' <summary>
    ''' Countdown text shown before launch, set on each tick of MyEndTimer.
    ''' </summary>
    Private _StartingIn As String
    Public Property StartingIn As String
        Get
            Return _StartingIn
        End Get
        Set(ByVal value As String)
            _StartingIn = value
            OnPropertyChanged("StartingIn")
        End Set
    End Property

    ''' <summary>
    ''' When the countdown reaches 0, starts bin\&lt;HighestBuildLocal&gt;\obroLor.exe and ends the
    ''' launcher. If that file is missing and the user chooses Yes, the build folder is deleted, the
    ''' screen is reset and the worker runs again. For example, with "13" missing its executable,
    ''' bin\13 is removed, the rescan finds 12, and a server reporting 13 triggers a fresh download.
    ''' </summary>
    Private Sub MyEndTimer_Tick(sender As Object, e As EventArgs)
        StartingIn = "Start in " & MyEndCounter & " sec."
        MyEndCounter -= 1
        If MyEndCounter <= 0 Then
            MyEndTimer.Stop()
            If IO.File.Exists(MyPath & "\bin\" & HighestBuildLocal & "\" & ExecutableName & ".exe") Then
                Process.Start(MyPath & "\bin\" & HighestBuildLocal & "\" & ExecutableName & ".exe")
                End
            Else
                If MsgBox("Unable to launch application, would you like to download again?", MsgBoxStyle.YesNo + MsgBoxStyle.Critical, "Update failed") = MsgBoxResult.Yes Then
                    RestoreFolders(HighestBuildLocal)
                    ' Reset so the next countdown again lasts three ticks.
                    MyEndCounter = 3
                    OkIconStep1Visibility = Windows.Visibility.Hidden
                    OkIconStep2Visibility = Windows.Visibility.Hidden
                    OkIconStep3Visibility = Windows.Visibility.Hidden
                    OkIconStep4Visibility = Windows.Visibility.Hidden
                    NotOkIconStep4Visibility = Windows.Visibility.Hidden
                    TextStep1 = "Checking local resources..."
                    TextStep2 = "Local build..."
                    TextStep3 = "Server build..."
                    TextStep4 = "Update..."
                    Try
                        xThread = Nothing
                    Catch ex As Exception

                    End Try
                    Try
                        ' A Thread object cannot be started twice, so the rerun needs a new Thread
                        ' for threadProc_Launcher, and xThread is replaced with it.
                        xThread = New System.Threading.Thread(AddressOf threadProc_Launcher)
                        xThread.Start()
                    Catch ex As Exception

                    End Try
                Else
                    End
                End If
            End If
        End If

    End Sub
End Class
