' Drives an Ethernet-connected display board as a lap counter. UpdateContestant receives one
' contestant at a time, counts that contestant's completed non-start checkpoints, builds a text
' with ParseTab or ParseGraph according to ModelType and SelectedDisplayFormat, and writes it
' through a DisplayBoardManager. Each board operation runs the same sequence: create the manager,
' set address and port, open, reset, write, close and dispose. isWritingToDisplay is a shared busy
' flag that UpdateContestant and SetMessage check before writing, and that UpdateContestant and
' SetBrightness hold while writing. A "#" in a formatted text separates display rows, and
' UpdateTimeToClock pushes the running clock or a waiting screen on a background worker.
Imports System.IO
Imports System.Reflection
Imports System.Windows.Input
Imports Valvorix.DispBoard.Manager

Partial Public Class mClockLapCounter
    Inherits mClockObject

#Region "Properties"

    ''' <summary>
    ''' Decides both the text layout and the write method. PG1 uses ParseGraph and positioned rows
    ''' with a scrolling history, and TAB uses ParseTab and a single WriteString call.
    ''' UpdateContestant treats any other model like PG1 for writing but formats it with ParseTab.
    ''' </summary>
    Private _ModelType As Model = Model.TAB
    Public Property ModelType() As Model
        Get
            Return _ModelType
        End Get
        Set(value As Model)
            _ModelType = value
            onPropertyChanged("ModelType")
        End Set
    End Property

    ''' <summary>
    ''' True from the moment UpdateTimeToClock starts its background worker until SetTime_Completed
    ''' runs.
    ''' </summary>
    Private _SettingsTime As Boolean = False
    Private Property SettingsTime() As Boolean
        Get
            Return _SettingsTime
        End Get
        Set(value As Boolean)
            _SettingsTime = value
        End Set
    End Property
    ''' <summary>
    ''' One-shot trigger. UpdateTimeToClock does nothing unless this is True, and it clears the flag
    ''' before starting the worker, so each time it is set True it causes at most one time refresh.
    ''' </summary>
    Private _EnableTimeUpdate As Boolean = False
    Public Property EnableTimeUpdate() As Boolean
        Get
            Return _EnableTimeUpdate
        End Get
        Set(value As Boolean)
            _EnableTimeUpdate = value
        End Set
    End Property

    ''' <summary>
    ''' Text of the most recent formatted entry. It is cleared before each UpdateContestant parse,
    ''' so an empty value means the contestant was filtered out or the format produced nothing, and
    ''' no write is attempted.
    ''' </summary>
    Private _LastRunner As String
    Public Property LastRunner() As String
        Get
            Return _LastRunner
        End Get
        Set(value As String)
            _LastRunner = value
            onPropertyChanged("LastRunner")
        End Set
    End Property

    ''' <summary>
    ''' Busy flag for the board connection. UpdateContestant skips its write and SetMessage only
    ''' logs while it is True, so overlapping updates are dropped rather than queued.
    ''' </summary>
    Private _isWritingToDisplay As Boolean = False
    Public Property isWritingToDisplay() As Boolean
        Get
            Return _isWritingToDisplay
        End Get
        Set(value As Boolean)
            _isWritingToDisplay = value
        End Set
    End Property

    Private _DisplayFormats As New List(Of enumLapDisplayFormat)
    Public Property DisplayFormats() As List(Of enumLapDisplayFormat)
        Get
            Return _DisplayFormats
        End Get
        Set(value As List(Of enumLapDisplayFormat))
            _DisplayFormats = value
            onPropertyChanged("DisplayFormats")
        End Set
    End Property
    Private _SelectedDisplayFormat As enumLapDisplayFormat = enumLapDisplayFormat.XofYAndStartNumber
    Public Property SelectedDisplayFormat() As enumLapDisplayFormat
        Get
            Return _SelectedDisplayFormat
        End Get
        Set(value As enumLapDisplayFormat)
            ' Every format change of a listed clock is persisted at once; while LoadExternalClocks
            ' builds a clock it is not listed yet, so loading does not save a partial list.
            _SelectedDisplayFormat = value
            onPropertyChanged("SelectedDisplayFormat")
            If MyData.ExternalClocks.Contains(Me) Then MyData.SaveExternalClocks()
        End Set
    End Property

    ''' <summary>
    ''' Minimum width for bib numbers. Make4Space pads them on the left to this width but never
    ''' truncates them, and BibLastNameTime also derives the name width from it as 9 - BibSize.
    ''' </summary>
    Private _BibSize As Integer = 3
    Public Property BibSize() As Integer
        Get
            Return _BibSize
        End Get
        Set(value As Integer)
            _BibSize = value
            onPropertyChanged("BibSize")
        End Set
    End Property
    ''' <summary>
    ''' Number of rows kept in the graphic-model history. An entry with more "#" segments than this
    ''' keeps all of its segments.
    ''' </summary>
    Private _NoLines As Integer = 1
    Public Property NoLines() As Integer
        Get
            Return _NoLines
        End Get
        Set(value As Integer)
            _NoLines = value
            onPropertyChanged("NoLines")
        End Set
    End Property
    Private _TextMessage As String
    Public Property TextMessage() As String
        Get
            Return _TextMessage
        End Get
        Set(value As String)
            _TextMessage = value
            onPropertyChanged("TextMessage")
        End Set
    End Property
    ''' <summary>
    ''' An empty filter accepts every contestant. Otherwise only contestants whose LastLapName
    ''' equals the filter are parsed and shown.
    ''' </summary>
    Private _CheckpointFilter As String = ""
    Public Property CheckpointFilter() As String
        Get
            Return _CheckpointFilter
        End Get
        Set(value As String)
            _CheckpointFilter = value
            onPropertyChanged("CheckpointFilter")
        End Set
    End Property

    Private Property Brightness As Integer = 100
    ''' <summary>
    ''' Newest-first history of rows written to non-TAB boards. It persists across UpdateContestant
    ''' calls, so each write redraws the whole visible stack.
    ''' </summary>
    Private Property MyDisplayLines As New List(Of String)

    Private _ClockName As String = "LapCounter1"
    Private _ClockStartTime As DateTime
    Private _isRunning As Boolean = False
    Private _IPAdress As String = ""
    Private _Port As String = "21967"
    Private _SelectedDistance As mDistanceObject
    Private _SendLockout As DateTime = Now.AddHours(-1)

#End Region

#Region "Functions"
    ''' <summary>
    ''' Writes a free-text message to the board. Line breaks are removed and "#" starts a new row,
    ''' so "HELLO#WORLD" puts HELLO at vertical offset 0 and WORLD at 11. Failures and the busy case
    ''' are only logged.
    ''' </summary>
    Public Sub SetMessage()
        Dim iCounter As Integer
        Dim aCr As String() = Trim(Replace(TextMessage, vbCrLf, "", 1, -1, CompareMethod.Text)).Split(New [Char]() {"#"c})

        Try
            If isWritingToDisplay = False Then
                Dim MG As New DisplayBoardManager(Technology.Valvorix, ModelType, CommunicationProtocol.Ethernet)
                Try
                    MG.EthIPAddress = IPAdress
                    MG.EthPortNumber = port
                    MG.OpenConnection()
                    MG.WeakReset()
                    For Each sLine In aCr
                        ' Rows are spaced 11 units apart: row 0 at 0, row 1 at 11, row 2 at 22.
                        Dim iLineN As UShort = iCounter * 11
                        MG.WriteString(0, iLineN, sLine)
                        iCounter += 1

                    Next
                    MG.CloseConnection()
                    MG.Dispose()
                Catch ex As Exception
                    MG.Dispose()
                    MyData.DebugData("Unable to write to MicroGraph.", True)
                End Try


            Else
                MyData.DebugData("Unable to write to MicroGraph.", True)
            End If
        Catch ex As Exception
            MyData.DebugData("Unable to write to MicroGraph.", True)
        End Try

    End Sub

    ''' <summary>
    ''' Formats and shows one contestant's lap state. It does nothing until post-loading is done or
    ''' when the checkpoint filter rejects the contestant.
    ''' </summary>
    Public Sub UpdateContestant(csCont As mContestantObject)

        Dim iCount As Integer
        Dim iBunch As Integer
        Dim iCountChecksDone As Integer = 0
        Dim iCountChecksToDo As Integer = 0

        If MyData.FLAG_POSTLOADINGDONE = True And (CheckpointFilter = "" _
                                            Or csCont.LastLapName = CheckpointFilter) Then

            ' Example: checkpoints Start, L1 Passed, L2 LapTooFast, L3 pending give done = 2 and
            ' to-do = 3. With no correction iCurr is 2, which equals iTotal - 1, so the formatters
            ' choose their "final lap" text.
            For Each cCPoint As mCheckpointTimeObject In csCont.CheckPoints
                If cCPoint.CheckpointName <> "Start" Then
                    ' Only count finished checkpoints (Do not count start)
                    If cCPoint.State = ResultState.Passed Or cCPoint.State = ResultState.LapTooSlow Or cCPoint.State = ResultState.LapTooFast Then
                        iCountChecksDone += 1
                    End If

                    iCountChecksToDo += 1
                End If
            Next

            ' LapCorrection shifts the shown lap number without changing the checkpoint data. A
            ' correction of +1 in the example above would give 3 of 3, the finished case.
            iBunch = iCountChecksDone + csCont.LapCorrection ' Count correction from Webinterface
            LastRunner = ""
            If ModelType = Model.PG1 Then
                LastRunner = ParseGraph(csCont, iBunch, iCountChecksToDo)
            Else
                LastRunner = ParseTab(csCont, iBunch, iCountChecksToDo)
            End If

            ' Skips the write when another write is running or the formatted text is empty. The
            ' flag is cleared after the Try block, so it is released even when the board write
            ' throws.
            If isWritingToDisplay = False And LastRunner <> "" Then
                isWritingToDisplay = True
                CommandManager.InvalidateRequerySuggested()
                Dim MG As DisplayBoardManager = Nothing
                Try
                    MG = New DisplayBoardManager(Technology.Valvorix, ModelType, CommunicationProtocol.Ethernet)
                    MG.EthIPAddress = IPAdress
                    MG.EthPortNumber = port
                    MG.OpenConnection()
                    MG.WeakReset()
                    ' The TAB model takes the whole text in one call, so a "#" in a dual-row
                    ' format reaches it unchanged.
                    If ModelType = Model.TAB Then
                        MG.WriteString(LastRunner)
                    Else
                        iCount = 0
                        ' The font is set only when the history is empty, which happens on the
                        ' first write since this object was created. The pause gives the board
                        ' time after the font change and reset.
                        If MyDisplayLines.Count = 0 Then
                            MG.SetEmulationTextFont(Valvorix.DispBoard.Manager.GraphFont.DisplayTextFont_Font2)
                            MG.WeakReset()
                            Threading.Thread.Sleep(200)
                        End If
                        ' CR/LF pairs and "#" both become row breaks, so "0:12:34 5.0km#042 Ann
                        ' Lee" becomes two segments.
                        Dim aCr As String() = Replace(LastRunner, vbCrLf, "#", 1, -1, CompareMethod.Text).Split(New [Char]() {"#"c})

                        ' Each segment goes in at the top and the oldest is dropped past NoLines,
                        ' but never a row of this entry. A two-row entry "A#B" inserts A, then B,
                        ' so B ends above A. Example: NoLines 3, history [X, Y], entry "A#B" gives
                        ' [B, A, X]; NoLines 1 gives [B, A].
                        For Each sLine In aCr
                            MyDisplayLines.Insert(0, sLine)
                            If MyDisplayLines.Count > Math.Max(NoLines, aCr.Length) Then MyDisplayLines.RemoveAt(MyDisplayLines.Count - 1)
                        Next
                        For Each sLine In MyDisplayLines
                            ' Rows are redrawn top-down from the newest entry, 11 units apart, so
                            ' a history of three rows occupies offsets 0, 11 and 22.
                            Dim iLineN As UShort = iCount * 11
                            MG.WriteString(0, iLineN, sLine)
                            iCount += 1
                        Next
                        ' Draws two one-unit-high, 128-unit-wide areas at vertical offsets 20 and
                        ' 42, which lie between the text rows placed at 11-unit steps.
                        MG.DrawArea(0, 20, 128, 1)
                        MG.DrawArea(0, 42, 128, 1)

                    End If
                    MG.CloseConnection()
                    MG.Dispose()
                Catch ex As Exception
                    ' Errors are swallowed after disposing the manager, and nothing is logged.
                    If MG IsNot Nothing Then MG.Dispose()
                End Try
                isWritingToDisplay = False
                CommandManager.InvalidateRequerySuggested()

            End If

        End If
    End Sub

    ''' <summary>
    ''' Builds the TAB-model text for one contestant. It returns an empty string when the filter
    ''' rejects the contestant or when SelectedDisplayFormat has no case here.
    ''' </summary>
    Private Function ParseTab(csCont As mContestantObject, iCurr As Integer, iTotal As Integer)
        Dim sRet As String = ""
        Dim sName As String
        Dim sTime As String = ""
        Dim tSpan As TimeSpan

        ' When LastName is empty after trimming, the full name is used in the "X and last name"
        ' formats.
        sName = Trim(csCont.LastName)

        If CheckpointFilter = "" Or csCont.LastLapName = CheckpointFilter Then

            If sName = "" Then sName = csCont.FullName

            ' A gun result time greater than zero means the contestant has finished, and that time
            ' is shown. Otherwise the walk below keeps the last non-zero lap time before the first
            ' zero one. For laps 5:10, 5:02, 0 it shows 5:02; if the first lap is zero, tSpan
            ' stays at zero.
            If csCont.GunResultTimespan.Ticks > 0 Then
                sTime = FormatTime(csCont.GunResultTimespan)
            Else
                For Each cCp2 As mCheckpointTimeObject In csCont.CheckPoints
                    If cCp2.LapTimespan.Ticks = 0 Then
                        Exit For
                    Else
                        tSpan = cCp2.LapTimespan
                    End If
                Next
                If SelectedDisplayFormat = enumLapDisplayFormat.DualRowWithTotalDistance Then
                    sTime = FormatTimeWeird(tSpan)
                Else
                    sTime = FormatTime(tSpan)
                End If

            End If


            Select Case SelectedDisplayFormat
                Case enumLapDisplayFormat.BibFTimeLTime
                    sRet = Make4Space(csCont.BibNumber, BibSize, " ") & " " & csCont.FastestLap & "  " & csCont.LastTimeString
                Case enumLapDisplayFormat.BibAndNettTime
                    sRet = Make4Space(csCont.BibNumber, BibSize, " ") & " " & FormatTime(csCont.ResultTimespan)
                Case enumLapDisplayFormat.XAndBibAndLastname
                    sRet = CStr(iCurr) & " " & Make4Space(csCont.BibNumber, BibSize, " ") & " " & sName
                Case enumLapDisplayFormat.XAndBibAndFullname
                    sRet = iCurr & " " & Make4Space(csCont.BibNumber, BibSize, " ") & " " & csCont.FullName
                Case enumLapDisplayFormat.XAndLastName
                    sRet = iCurr & " " & sName
                Case enumLapDisplayFormat.XAndFullName
                    sRet = iCurr & " " & csCont.FullName
                Case enumLapDisplayFormat.DistanceAndFullName
                    sRet = Make4Space(csCont.TotalDistance, 2, " ") & " " & csCont.FullName
                ' Example with bib 42 and iTotal 10: iCurr 3 gives " 3/10   42". iCurr 9 gives
                ' "FINAL" followed by 42 padded to width 4 ("  42"). iCurr 10 gives the bib and
                ' gun time. The bib pad width is 6 minus its own length, so shorter bibs get more
                ' padding.
                Case enumLapDisplayFormat.XofYAndStartNumber
                    If iCurr = iTotal Then
                        sRet = Make4Space(csCont.BibNumber, BibSize, " ") & " " & FormatTime(csCont.GunResultTimespan)
                    ElseIf iCurr = iTotal - 1 Then
                        sRet = "FINAL" & Make4Space(csCont.BibNumber, 6 - Len(csCont.BibNumber.ToString), " ")
                    Else
                        sRet = Make4Space(iCurr, 2, " ") & "/" & Make4Space(iTotal, 2, " ") & " " & Make4Space(csCont.BibNumber, 6 - Len(csCont.BibNumber.ToString), " ")
                    End If
                Case enumLapDisplayFormat.DualRowWithDistance
                    sRet = sTime & " " & csCont.Distance & "#" & Make4Space(csCont.BibNumber, BibSize, " ") & " " & csCont.FullName

                Case enumLapDisplayFormat.DualRowWithLapcounter

                    If iCurr = iTotal Then
                        sRet = sTime & " " & "FINISHED#" & Make4Space(csCont.BibNumber, BibSize, " ") & " " & csCont.FullName
                    ElseIf iCurr = iTotal - 1 Then
                        sRet = sTime & " " & "FINAL LAP#" & Make4Space(csCont.BibNumber, BibSize, " ") & " " & csCont.FullName
                    Else
                        sRet = sTime & " " & Make4Space(iCurr, 2, " ") & "/" & Make4Space(iTotal, 2, " ") & "#" & Make4Space(csCont.BibNumber, BibSize, " ") & " " & csCont.FullName
                    End If
                Case enumLapDisplayFormat.DualRowWithCategory
                    sRet = sTime & " " & csCont.Categorie & "#" & Make4Space(csCont.BibNumber, BibSize, " ") & " " & csCont.FullName
                Case enumLapDisplayFormat.DualRowWithTotalDistance
                    ' Example: time " 45:07", LapCount 12 right-aligned to " 12", TotalDistanceInt
                    ' 12345 formatted as "12.3km" and left-fitted to "12.3km ", then a second row
                    ' with the bib zero-padded and the full name.
                    sRet = sTime & " " & MakeFitLeft(csCont.LapCount, 3, " ") & " " & MakeFit(FormatDistance(csCont.TotalDistanceInt), 7, " ") & "#" & Make4Space(csCont.BibNumber, BibSize, "0") & " " & csCont.FullName

                Case enumLapDisplayFormat.BibLastNameTime
                    ' Example with BibSize 3: bib 7 and "Johansson" give "007 Johans 0:12:34". The
                    ' name is cut or padded to exactly 9 - BibSize characters, so a larger BibSize
                    ' leaves less room for the name.
                    sRet = Make4Space(csCont.BibNumber, BibSize, "0") & " " & MakeFit(csCont.LastName, 9 - BibSize, " ") & " " & sTime
                Case enumLapDisplayFormat.NettTimeAndLastName
                    Dim sLn As String = csCont.LastName
                    Dim tStart As New TimeSpan(0)
                    Dim tLast As TimeSpan
                    If sLn = "" Then sLn = csCont.FullName

                    ' Uses the net result when there is one. Otherwise it uses the cumulative time
                    ' at the last checkpoint with a non-zero lap, minus the cumulative time
                    ' recorded at the "Start" checkpoint.
                    If csCont.ResultTimespan.Ticks > 0 Then
                        sTime = FormatTime(csCont.ResultTimespan)
                        sRet = sTime & " " & sLn
                    Else
                        For Each cCp2 As mCheckpointTimeObject In csCont.CheckPoints
                            If cCp2.CheckpointName = "Start" Then tStart = cCp2.CummulativeTimespan
                            If cCp2.LapTimespan.Ticks = 0 Then
                                Exit For
                            Else
                                tLast = cCp2.CummulativeTimespan
                            End If
                        Next
                        sRet = FormatTime(tLast - tStart) & " " & sLn
                    End If

                Case enumLapDisplayFormat.TimeLastName
                    sRet = sTime & " " & csCont.LastName
                Case enumLapDisplayFormat.TimeBibLastName
                    sRet = sTime & " " & Make4Space(csCont.BibNumber, BibSize, "0") & " " & csCont.LastName

            End Select

        End If

        Return sRet
    End Function


    ''' <summary>
    ''' Builds the PG1-model text. It follows ParseTab's filter and time rules, but lap numbers go
    ''' through Make2, dual-row times are fitted to exactly 8 characters with no separating space,
    ''' and bibs in dual-row formats are zero-padded. NettTimeAndLastName has no case here, so it
    ''' yields an empty string.
    ''' </summary>
    Private Function ParseGraph(csCont As mContestantObject, iCurr As Integer, iTotal As Integer)
        Dim sRet As String = ""
        Dim sName As String
        Dim sTime2 As String = ""
        Dim tSpan As TimeSpan


        sName = Trim(csCont.LastName)
        If CheckpointFilter = "" Or csCont.LastLapName = CheckpointFilter Then

            If sName = "" Then sName = csCont.FullName

            If csCont.GunResultTimespan.Ticks > 0 Then
                sTime2 = FormatTime(csCont.GunResultTimespan)
            Else
                For Each cCp2 As mCheckpointTimeObject In csCont.CheckPoints
                    If cCp2.LapTimespan.Ticks = 0 Then
                        Exit For
                    Else
                        tSpan = cCp2.LapTimespan
                    End If
                Next
                If SelectedDisplayFormat = enumLapDisplayFormat.DualRowWithTotalDistance Then
                    sTime2 = FormatTimeWeird(tSpan)
                Else
                    sTime2 = FormatTime(tSpan)
                End If
            End If

            Select Case SelectedDisplayFormat
                Case enumLapDisplayFormat.BibFTimeLTime
                    sRet = Make4Space(csCont.BibNumber, BibSize, " ") & " " & csCont.FastestLap & "  L" & csCont.LastTimeString
                Case enumLapDisplayFormat.BibAndNettTime
                    sRet = Make4Space(csCont.BibNumber, BibSize, " ") & " " & FormatTime(csCont.ResultTimespan)
                Case enumLapDisplayFormat.XAndBibAndLastname
                    sRet = Make2(iCurr) & " " & Make4Space(csCont.BibNumber, BibSize, " ") & " " & sName
                Case enumLapDisplayFormat.XAndBibAndFullname
                    sRet = Make2(iCurr) & " " & Make4Space(csCont.BibNumber, BibSize, " ") & " " & csCont.FullName
                Case enumLapDisplayFormat.XAndLastName
                    sRet = Make2(iCurr) & " " & sName
                Case enumLapDisplayFormat.XAndFullName
                    sRet = Make2(iCurr) & " " & csCont.FullName
                Case enumLapDisplayFormat.DistanceAndFullName
                    sRet = Make4Space(csCont.TotalDistance, 2, " ") & " " & csCont.FullName
                Case enumLapDisplayFormat.XofYAndStartNumber
                    ' Unlike the TAB variant, every row here ends with the name. The middle case
                    ' reads, for example, " 42  3/10   Lee".
                    If iCurr = iTotal Then
                        sRet = Make4Space(csCont.BibNumber, BibSize, " ") & " " & FormatTime(csCont.GunResultTimespan) & " " & sName

                    ElseIf iCurr = iTotal - 1 Then
                        sRet = Make4Space(csCont.BibNumber, BibSize, " ") & " " & "FINAL   " & sName
                    Else
                        sRet = Make4Space(csCont.BibNumber, BibSize, " ") & " " & Make4Space(iCurr, 2, " ") & "/" & Make4Space(iTotal, 2, " ") & "   " & sName
                    End If
                Case enumLapDisplayFormat.DualRowWithDistance
                    sRet = MakeFit(sTime2, 8, " ") & csCont.Distance & "#" & Make4Space(csCont.BibNumber, BibSize, "0") & " " & csCont.FullName
                Case enumLapDisplayFormat.DualRowWithLapcounter

                    If iCurr = iTotal Then
                        sRet = MakeFit(sTime2, 8, " ") & "FINISHED#" & Make4Space(csCont.BibNumber, BibSize, "0") & " " & csCont.FullName
                    ElseIf iCurr = iTotal - 1 Then
                        sRet = MakeFit(sTime2, 8, " ") & "FINAL LAP#" & Make4Space(csCont.BibNumber, BibSize, "0") & " " & csCont.FullName
                    Else
                        ' The lap number is zero-padded to the digit count of the total, so iTotal
                        ' 12 with iCurr 5 gives "05/12", while iTotal 9 with iCurr 5 gives "5/9".
                        Dim iL As Integer = Len(CStr(iTotal))
                        sRet = MakeFit(sTime2, 8, " ") & Make4Space(iCurr, iL, "0") & "/" & Make4Space(iTotal, iL, " ") & "#" & Make4Space(csCont.BibNumber, BibSize, "0") & " " & csCont.FullName
                    End If
                Case enumLapDisplayFormat.DualRowWithCategory
                    sRet = MakeFit(sTime2, 8, " ") & csCont.Categorie & "#" & Make4Space(csCont.BibNumber, BibSize, "0") & " " & csCont.FullName

                Case enumLapDisplayFormat.DualRowWithTotalDistance
                    sRet = sTime2 & " " & MakeFitLeft(csCont.LapCount, 3, " ") & " " & MakeFit(FormatDistance(csCont.TotalDistanceInt), 7, " ") & "#" & Make4Space(csCont.BibNumber, BibSize, "0") & " " & csCont.FullName
                Case enumLapDisplayFormat.BibLastNameTime
                    sRet = Make4Space(csCont.BibNumber, BibSize, "0") & " " & MakeFit(csCont.LastName, 9 - BibSize, " ") & " " & sTime2

                Case enumLapDisplayFormat.TimeLastName
                    sRet = sTime2 & " " & csCont.LastName

                Case enumLapDisplayFormat.TimeBibLastName
                    sRet = sTime2 & " " & Make4Space(csCont.BibNumber, BibSize, "0") & " " & csCont.LastName

            End Select

        End If

        Return sRet
    End Function

    ''' <summary>
    ''' Starts the clock or waiting-screen refresh on a BackgroundWorker, so the board I/O runs off
    ''' the calling thread. A failure to start the worker is ignored.
    ''' </summary>
    Public Overrides Sub UpdateTimeToClock()

        If EnableTimeUpdate = True Then
            EnableTimeUpdate = False

            Dim worker As New System.ComponentModel.BackgroundWorker()

            AddHandler worker.DoWork, AddressOf SetTime_DoWork
            AddHandler worker.RunWorkerCompleted, AddressOf SetTime_Completed
            SettingsTime = True
            Try
                worker.RunWorkerAsync()
            Catch ex As Exception


            End Try
        End If
    End Sub

    ''' <summary>
    ''' Maps a level to a percentage: 4 gives 100, 3 gives 75, 2 gives 50, and any other value (1,
    ''' 0, 5, negative) gives 25. It switches the board to manual brightness first and marks the
    ''' board busy for the duration. Errors only dispose the manager.
    ''' </summary>
    Public Overrides Sub SetBrightness(iBrightness As Integer)
        isWritingToDisplay = True
        CommandManager.InvalidateRequerySuggested()
        Dim MG As DisplayBoardManager = Nothing
        Try
            MG = New DisplayBoardManager(Technology.Valvorix, ModelType, CommunicationProtocol.Ethernet)
            MG.EthIPAddress = IPAdress
            MG.EthPortNumber = port
            MG.OpenConnection()
            MG.SetBrightnessType(BrightnessType.ManuallyBrightness)
            Select Case iBrightness
                Case 4
                    MG.SetBrightness(100)
                    Brightness = 100
                Case 3
                    MG.SetBrightness(75)
                    Brightness = 75
                Case 2
                    MG.SetBrightness(50)
                    Brightness = 50
                Case Else
                    MG.SetBrightness(25)
                    Brightness = 25
            End Select
            MG.CloseConnection()
            MG.Dispose()
        Catch ex As Exception
            If MG IsNot Nothing Then MG.Dispose()
        End Try
        isWritingToDisplay = False
        CommandManager.InvalidateRequerySuggested()
    End Sub
#End Region

#Region "Private functions and subs"
    ''' <summary>
    ''' Left-pads to at least iMin characters and never truncates, so ("123", 5, "0") gives "00123"
    ''' and ("12345", 3) stays "12345". Numeric arguments are converted to strings implicitly.
    ''' </summary>
    Private Function Make4Space(sIn As String, Optional iMin As Integer = 2, Optional FillChar As String = " ") As String
        Dim sRet As String = sIn
        Do While Len(sRet) < iMin
            sRet = FillChar & sRet
        Loop


        Return sRet
    End Function
    ''' <summary>
    ''' Left-pads with spaces to at least iMin characters, five by default, and never truncates.
    ''' </summary>
    Private Function Make5Space(sIn As String, Optional iMin As Integer = 5) As String
        Dim sRet As String = sIn
        Do While Len(sRet) < iMin
            sRet = " " & sRet
        Loop


        Return sRet
    End Function

    ''' <summary>
    ''' Returns exactly Lengh characters: ("Smith", 6) gives "Smith " and ("Johansson", 6) gives
    ''' "Johans".
    ''' </summary>
    Private Function MakeFit(sIn As String, Lengh As Integer, Optional FillChar As String = " ") As String
        Dim sRet As String = sIn
        If Len(sRet) > Lengh Then
            sRet = Mid(sRet, 1, Lengh)
        Else
            Do While Len(sRet) < Lengh
                sRet = sRet & FillChar
            Loop

        End If
        Return sRet
    End Function

    ''' <summary>
    ''' Right-aligns by padding on the left, but when the text is too long it keeps the leading
    ''' characters: ("7", 3) gives "  7" and ("1234", 3) gives "123".
    ''' </summary>
    Private Function MakeFitLeft(sIn As String, Lengh As Integer, Optional FillChar As String = " ") As String
        Dim sRet As String = sIn
        If Len(sRet) > Lengh Then
            sRet = Mid(sRet, 1, Lengh)
        Else
            Do While Len(sRet) < Lengh
                sRet = FillChar & sRet
            Loop

        End If
        Return sRet
    End Function

    ''' <summary>
    ''' Rounds up to the next second when the milliseconds exceed 99, so 1:02:03.450 shows as
    ''' 1:02:04 while 1:02:03.050 stays 1:02:03. The hours are written without padding.
    ''' </summary>
    Private Function FormatTime(tsIn As TimeSpan) As String
        Dim iSecs As Integer


        If tsIn.Milliseconds > 99 Then tsIn = tsIn.Add(New TimeSpan(0, 0, 1))
        iSecs = tsIn.Seconds

        Return tsIn.Hours & ":" & Make2(tsIn.Minutes) & ":" & Make2(iSecs)

    End Function

    ''' <summary>
    ''' Shows total minutes instead of hours. For example, 1:45:07.200 rounds up to 1:45:08 and
    ''' gives "105:08". Values of 99 minutes or less get a leading space, as in " 12:07", so short
    ''' and long times line up in the same column.
    ''' </summary>
    Private Function FormatTimeWeird(tsIn As TimeSpan) As String
        Dim iSecs As Integer
        Dim iMins As Integer
        If tsIn.Milliseconds > 99 Then
            tsIn = tsIn.Add(New TimeSpan(0, 0, 1))
            iSecs = tsIn.Seconds
        End If

        iSecs = tsIn.Seconds
        iMins = 60 * tsIn.Hours + tsIn.Minutes
        If iMins > 99 Then
            Return iMins & ":" & Make2(iSecs)
        End If

        Return " " & Make2(iMins) & ":" & Make2(iSecs)
    End Function

    ''' <summary>
    ''' Below 10000 it shows whole metres, as in "9,500 m". From 10000 it shows kilometres with one
    ''' decimal and no space, as in 12345 giving "12.3km". Separators follow the current culture.
    ''' </summary>
    Private Function FormatDistance(iIn As Integer) As String
        If iIn < 10000 Then
            Return Format(iIn, "#,##0") & " m"
        Else
            Return Format(iIn / 1000, "#,##0.0") & "km"
        End If

    End Function

    ''' <summary>
    ''' Runs on the worker thread. For PG1 it picks font 4 while the clock runs and font 2
    ''' otherwise, then closes, reopens and resets the connection before drawing. Any exception
    ''' disposes the manager and shows its message in a message box.
    ''' </summary>
    Private Sub SetTime_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Dim MG As DisplayBoardManager = Nothing
        Try
            MG = New DisplayBoardManager(Technology.Valvorix, ModelType, CommunicationProtocol.Ethernet)
            MG.EthIPAddress = IPAdress
            MG.EthPortNumber = port
            MG.OpenConnection()
            MG.WeakReset()
            If ModelType = Model.PG1 Then
                If isRunning Then
                    MG.SetEmulationTextFont(Valvorix.DispBoard.Manager.GraphFont.DisplayTextFont_Font4)
                Else
                    MG.SetEmulationTextFont(Valvorix.DispBoard.Manager.GraphFont.DisplayTextFont_Font2)
                End If
                MG.CloseConnection()
                MG.OpenConnection()
                MG.WeakReset()
            End If

            If isRunning Then
                ' The elapsed time is sent as hours, minutes, seconds and tenths: 750 ms gives
                ' Int(7.5) = 7. The current date is also set on the board.
                Dim tsRunning As TimeSpan = (Now - ClockStartTime)
                MG.SetDate(Now)
                If ModelType = Model.PG1 Then
                    MG.SetEmulationTextFont(Valvorix.DispBoard.Manager.GraphFont.DisplayTextFont_Font4)
                    MG.SetClock1(tsRunning.Hours, tsRunning.Minutes, tsRunning.Seconds, Int(tsRunning.Milliseconds / 100))
                    MG.ShowClock1(0, TimeFormat.TimeOnly)
                Else
                    MG.SetClock1(tsRunning.Hours, tsRunning.Minutes, tsRunning.Seconds, Int(tsRunning.Milliseconds / 100))
                    MG.ShowClock1(1, TimeFormat.TimeOnly)
                End If

            Else
                Select Case ModelType
                    ' When stopped, PG1 draws the bitmap from the executable's folder when that
                    ' file exists and otherwise writes "-Waiting-" at offset 11. TAB writes
                    ' "-Waiting-", and other models get nothing beyond the reset.
                    Case Model.PG1

                        MG.SetEmulationTextFont(Valvorix.DispBoard.Manager.GraphFont.DisplayTextFont_Font2)
                        If File.Exists(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) & "\MicroGraphLogo.bmp") Then
                            MG.DrawImage(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) & "\MicroGraphLogo.bmp")
                        Else
                            MG.WriteString(0, 11, "-Waiting-")

                        End If

                    Case Model.TAB
                        MG.WriteString("-Waiting-")
                End Select

            End If
            MG.CloseConnection()
            MG.Dispose()
        Catch ex As Exception
            If MG IsNot Nothing Then MG.Dispose()
            MsgBox("Error updating MicroTab:" & vbCrLf & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Raised once the worker finishes, whether it succeeded or failed, so SettingsTime is always
    ''' released here.
    ''' </summary>
    Private Sub SetTime_Completed(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
        SettingsTime = False
    End Sub
#End Region

#Region "Commands"

    Public Property DoDelete As DoDeleteCommand
    Public Property DoReset As DoResetCommand
    Public Property DoTOD As DoTODCommand
    Public Property DoSetMessage As DoSetMessageCommand
    Public Property DoSetBrightness As DoSetBrightnessCommand

    ''' <summary>
    ''' Creates each command with this clock as its target. It must run before any bound command is
    ''' used, because the command properties start as Nothing.
    ''' </summary>
    Public Overrides Sub WireUpCommands()
        DoSetBrightness = New DoSetBrightnessCommand(Me)

        DoDelete = New DoDeleteCommand(Me)
        DoReset = New DoResetCommand(Me)
        DoTOD = New DoTODCommand(Me)
        DoSetMessage = New DoSetMessageCommand(Me)
    End Sub

#End Region

#Region "New"
    ''' <summary>
    ''' Fills the format choices in the order they are offered. DisplayFormats starts empty, so this
    ''' list is the only source of options for a new clock.
    ''' </summary>
    Public Sub New(ByVal Name As String, ByVal IPAddr As String, ByVal IPPort As Integer, ByVal DF As vmMainWindow)
        MyBase.New(Name, IPAddr, IPPort, DF)


        DisplayFormats.Add(enumLapDisplayFormat.BibAndNettTime)
        DisplayFormats.Add(enumLapDisplayFormat.BibLastNameTime)
        DisplayFormats.Add(enumLapDisplayFormat.XofYAndStartNumber)
        DisplayFormats.Add(enumLapDisplayFormat.XAndLastName)
        DisplayFormats.Add(enumLapDisplayFormat.XAndFullName)
        DisplayFormats.Add(enumLapDisplayFormat.XAndBibAndLastname)
        DisplayFormats.Add(enumLapDisplayFormat.XAndBibAndFullname)
        DisplayFormats.Add(enumLapDisplayFormat.DistanceAndFullName)
        DisplayFormats.Add(enumLapDisplayFormat.DualRowWithDistance)
        DisplayFormats.Add(enumLapDisplayFormat.DualRowWithLapcounter)
        DisplayFormats.Add(enumLapDisplayFormat.DualRowWithCategory)
        DisplayFormats.Add(enumLapDisplayFormat.DualRowWithTotalDistance)
        DisplayFormats.Add(enumLapDisplayFormat.TimeLastName)
        DisplayFormats.Add(enumLapDisplayFormat.TimeBibLastName)
        DisplayFormats.Add(enumLapDisplayFormat.BibFTimeLTime)


    End Sub

#End Region

    ''' <summary>
    ''' Returns the clock name, so list controls that display the object through ToString show that
    ''' name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return ClockName
    End Function

End Class
