' Loads an event's distances from EventData.txt in the event folder, writes them back in the same
' semicolon-separated layout, and reads the chart statistics of each distance from the Statistics
' folder. LoadDistances turns each data line into an mDistanceObject with its checkpoints and adds
' it to Items through the window's dispatcher. It records each checkpoint name once in
' AllCheckpoints, then calls LoadStatData and reports the count to the main window. SaveDistances
' rebuilds the whole file text from Items and replaces the file. SelectedRunningTime gives either
' a stored text or, while HasStartTime is set, a live clock measured from SelectedRunningTimeDate.
' The constructor wires a worker whose handler parses the file the same way, with small
' differences.
Imports System.ComponentModel

Public Class vmDistances
    Inherits mBase
    ''' <summary>
    ''' Main window model: source of Settings.EventFolder, resource texts, logging, the form's
    ''' dispatcher and the loading-status object.
    ''' </summary>
    Private MyData As vmMainWindow
    Private bgwLoad As BackgroundWorker
    ''' <summary>
    ''' Path of the file read by the last LoadDistances. SaveStatData compares it with the current
    ''' EventFolder path to tell whether the folder has changed since then.
    ''' </summary>
    Dim LoadFilename As String

    Private _Items As New System.Collections.ObjectModel.ObservableCollection(Of mDistanceObject)
    ''' <summary>
    ''' Raised once for every non-comment line LoadDistances reads, even when parsing that line
    ''' failed. It is never reset here, so it keeps growing across repeated loads.
    ''' </summary>
    Private _iLoadCounter As Integer = 0
    Private _SelectedRunningTime As String
    Private _SelectedRunningTimeDate As DateTime
    Private _HasStartTime As Boolean = False
    Public Property Items() As System.Collections.ObjectModel.ObservableCollection(Of mDistanceObject)
        Get
            Return _Items
        End Get
        Set(ByVal value As System.Collections.ObjectModel.ObservableCollection(Of mDistanceObject))
            _Items = value
            OnPropertyChanged("Items")
        End Set
    End Property


    Public Property iLoadCounter() As Integer
        Get
            Return _iLoadCounter
        End Get
        Set(ByVal value As Integer)
            _iLoadCounter = value
            OnPropertyChanged("iLoadCounter")
        End Set
    End Property
    Public Property HasStartTime() As Boolean
        Get
            Return _HasStartTime
        End Get
        Set(ByVal value As Boolean)
            ' When the flag drops from True to False, SelectedRunningTime is notified as well, so
            ' bound views switch from the live clock back to the stored text.
            If _HasStartTime And Not value Then
                _HasStartTime = value
                OnPropertyChanged("HasStartTime")
                OnPropertyChanged("SelectedRunningTime")
            Else
                _HasStartTime = value
                OnPropertyChanged("HasStartTime")
            End If

        End Set
    End Property

    Public Property SelectedRunningTimeDate() As DateTime
        Get
            Return _SelectedRunningTimeDate
        End Get
        Set(ByVal value As DateTime)
            _SelectedRunningTimeDate = value
            OnPropertyChanged("SelectedRunningTimeDate")
        End Set
    End Property
    ''' <summary>
    ''' While HasStartTime is set, the getter computes elapsed time from SelectedRunningTimeDate to
    ''' Now on each read. Only minutes and seconds are padded. For example, 1 day 2 h 5 m 7 s gives
    ''' "1d 2:05:07", 3 h 4 m 9 s gives "3:04:09", and 12 m 3 s gives "12:03". The setter only
    ''' stores the text that is shown while the flag is off.
    ''' </summary>
    Public Property SelectedRunningTime() As String
        Get
            If HasStartTime Then
                Dim CurrentTime As TimeSpan = (Now - _SelectedRunningTimeDate)
                Dim sRetvalue As String = ""
                ' More than 20 days shows "--:--". This covers an unset SelectedRunningTimeDate,
                ' because the default DateTime lies centuries in the past.
                If CurrentTime.Days > 20 Then
                    sRetvalue = "--:--"
                Else
                    If CurrentTime.Days > 0 Then
                        sRetvalue = CurrentTime.Days & "d " & CurrentTime.Hours & ":"
                    ElseIf CurrentTime.Hours > 0 Then
                        sRetvalue = CurrentTime.Hours & ":"
                    End If
                    sRetvalue = sRetvalue & Make2(CStr(CurrentTime.Minutes)) & ":" & Make2(CStr(CurrentTime.Seconds))
                End If
                Return sRetvalue
            Else
                Return _SelectedRunningTime
            End If

        End Get
        Set(ByVal value As String)
            _SelectedRunningTime = value
            OnPropertyChanged("SelectedRunningTime")
        End Set
    End Property


    Public ReadOnly Property AllCheckpoints() As System.Collections.ObjectModel.ObservableCollection(Of String)
        Get
            Return _AllCheckpoints
        End Get
    End Property

    Private _AllCheckpoints As New System.Collections.ObjectModel.ObservableCollection(Of String)

    Public Sub LoadDistances()
        ' The path is kept in the field so that SaveStatData can later check it is still the
        ' folder the data came from.
        LoadFilename = MyData.Settings.EventFolder & "\EventData.txt"
        Dim trCount As Integer
        ' Items is cleared first, so a missing file leaves an empty list and a count of zero. The
        ' header race clock stops until a distance of this event gets its gun time.
        Items.Clear()
        HasStartTime = False

        If IO.File.Exists(LoadFilename) Then
            Try

                Dim TR As New IO.StreamReader(LoadFilename)
                Dim sLine As String = ""
                Dim dist As mDistanceObject
                ' The loop body runs once more for the Nothing that ReadLine returns at end of
                ' file. VB treats Nothing as equal to "", so that pass is skipped like a blank
                ' line.
                Do
                    sLine = TR.ReadLine
                    Dim sFirstLetter As String = ""
                    Try
                        sFirstLetter = Strings.Mid(sLine, 1, 1)
                    Catch ex As Exception

                    End Try
                    ' Lines beginning with ', # or / are treated as comments, and blank lines are
                    ' ignored.
                    If sFirstLetter <> "'" And sFirstLetter <> "#" And sFirstLetter <> "/" And sFirstLetter <> "" Then
                        Try
                            ' Fields: 0 name, 1 status number, 2 "minTicks,maxTicks,lapDistance",
                            ' 3 has-Start flag, 4 intermediate checkpoint count, 5 lap type, 6 gun
                            ' time ticks, 7 checkpoint names joined by '#'. An example is
                            ' "5K;1;0,0,400;True;1;Laptimes;;Start#Lap 1#Finish". A short line
                            ' throws on a missing index; the inner Catch logs it and that line
                            ' adds nothing.
                            Dim lp() As String = sLine.Split(CChar(";"))
                            dist = New mDistanceObject(MyData)
                            dist.DistanceName = lp(0)
                            Dim laptimingparts() As String = lp(2).Split(CChar(","))
                            ' Lap timing is applied only when there are exactly three parts. If a
                            ' conversion fails partway, the values set before it are kept and the
                            ' rest stay at their defaults.
                            If laptimingparts.Length = 3 Then
                                Try
                                    dist.MinLapTime = New TimeSpan(CLng(laptimingparts(0)))
                                    dist.MaxLapTime = New TimeSpan(CLng(laptimingparts(1)))
                                    dist.LapDistance = CInt(laptimingparts(2))
                                Catch ex As Exception

                                End Try
                            End If
                            Try
                                ' An empty field 6 is not numeric and leaves GunTime unchanged.
                                ' SaveDistances writes it empty when the gun time is older than
                                ' two years.
                                If lp.Length > 5 AndAlso IsNumeric(lp(6)) Then dist.GunTime = New DateTime(CLng(lp(6)))
                            Catch ex As Exception

                            End Try
                            ' When field 7 exists, its names alone define the checkpoints, in file
                            ' order. "Start" and "Finish" get their own types, and Finish is not
                            ' given the RemoveMe and SaveDistances handlers. An empty field 7
                            ' yields no checkpoints.
                            If lp.Length > 7 Then
                                Dim cParts() As String = lp(7).Split(CChar("#"))
                                For Each cpn As String In cParts
                                    If Trim(cpn) <> "" Then
                                        Select Case Trim(cpn)
                                            Case "Start"
                                                Dim newcpo As New mCheckpointObject(Trim(cpn), CheckPointType.Start)
                                                AddHandler newcpo.RemoveMe, AddressOf dist.evtRemoveCheckPoint
                                                AddHandler newcpo.SaveDistances, AddressOf dist.evtSaveDistances
                                                dist.CheckPoints.Add(newcpo)
                                                CheckAndAddCheckpoint("Start")
                                            Case "Finish"
                                                dist.CheckPoints.Add(New mCheckpointObject(Trim(cpn), CheckPointType.Finish))
                                                CheckAndAddCheckpoint("Finish")
                                            Case Else
                                                Dim newcpo As New mCheckpointObject(Trim(cpn), CheckPointType.CheckPoint)
                                                AddHandler newcpo.RemoveMe, AddressOf dist.evtRemoveCheckPoint
                                                AddHandler newcpo.SaveDistances, AddressOf dist.evtSaveDistances
                                                dist.CheckPoints.Add(newcpo)
                                                CheckAndAddCheckpoint(newcpo.CheckpointName)
                                        End Select
                                    End If
                                Next
                            Else
                                ' Layout without field 7: a True in field 3 adds a Start, and
                                ' field 4 adds "Lap 1" to "Lap n". For example, "True;3" gives
                                ' Start, Lap 1, Lap 2, Lap 3, and no Finish is created on this
                                ' path. A non-numeric field 4 yields no checkpoints at all.
                                If IsNumeric(lp(4)) Then
                                    'old systems
                                    If CBool(lp(3)) Then
                                        Dim newcpo As New mCheckpointObject("Start", CheckPointType.Start)
                                        AddHandler newcpo.RemoveMe, AddressOf dist.evtRemoveCheckPoint
                                        AddHandler newcpo.SaveDistances, AddressOf dist.evtSaveDistances
                                        dist.CheckPoints.Add(newcpo)
                                        CheckAndAddCheckpoint("Start")
                                    End If

                                    For TT = 1 To CInt(lp(4)) Step 1
                                        Dim newcpo As New mCheckpointObject("Lap " & TT, CheckPointType.CheckPoint)
                                        AddHandler newcpo.RemoveMe, AddressOf dist.evtRemoveCheckPoint
                                        AddHandler newcpo.SaveDistances, AddressOf dist.evtSaveDistances
                                        dist.CheckPoints.Add(newcpo)
                                        CheckAndAddCheckpoint(newcpo.CheckpointName)
                                    Next


                                End If

                            End If
                            ' The stored status 3 is loaded as Started. Every other value is cast
                            ' straight from its number.
                            If lp(1) = "3" Then
                                dist.Status = DistanceState.Started
                            Else
                                dist.Status = CType(CInt(lp(1)), DistanceState)
                            End If
                            Try
                                ' Both the numeric codes and the names written by SaveDistances
                                ' are accepted, and "Splittimes" is read as Cumulative. An unknown
                                ' text, or a missing field that throws on the index, falls back to
                                ' Laptimes.
                                Select Case lp(5)
                                    Case "0"
                                        dist.LapType = LapTypes.Laptimes
                                    Case "1"
                                        dist.LapType = LapTypes.Cumulative
                                    Case "Laptimes"
                                        dist.LapType = LapTypes.Laptimes
                                    Case "Splittimes"
                                        dist.LapType = LapTypes.Cumulative
                                    Case "Cumulative"
                                        dist.LapType = LapTypes.Cumulative
                                    Case Else
                                        dist.LapType = LapTypes.Laptimes
                                End Select
                            Catch ex As Exception
                                dist.LapType = LapTypes.Laptimes
                            End Try
                            Try
                                ' Dispatcher.Invoke runs the Add synchronously on the form's
                                ' thread, so distances keep file order even when this method is
                                ' called from another thread.
                                Dim addItem As New Action(Sub() Items.Add(dist))
                                MyData.MyForm.Dispatcher.Invoke(addItem, System.Windows.Threading.DispatcherPriority.Normal)
                            Catch ex As Exception
                                MyData.LogIt("LoadDistances:DispatcherError", ex.Message, MessageState.Warning)
                            End Try
                        Catch ex As Exception
                            MyData.LogIt("LoadDistances:InnerError", ex.Message, MessageState.Warning)
                        End Try
                        ' These counts rise for every non-comment line, so iLoadCounter can exceed
                        ' Items.Count when lines fail to parse.
                        trCount += 1
                        iLoadCounter = iLoadCounter + 1
                    End If

                Loop Until sLine Is Nothing
                TR.Close()
            Catch ex As Exception
                MyData.LogIt("LoadDistances:OuterError", ex.Message, MessageState.Warning)
            End Try
        End If
        ' LoadStatData runs even when the file is missing. With Items empty, it reads nothing.
        LoadStatData()
        MyData.FLAG_DISTANCESDONE = True

        ' The reported number is the count of distances actually added, not the count of lines
        ' read.
        MyData.LoadingDataObject.NoDistances = Items.Count
    End Sub

    Public Sub SaveDistances()
        ' The file starts with three header lines taken from resources. Each distance line is then
        ' appended after a line break.
        Dim sSave As String = MyData.GetResource("prmptTXTHeader1", "") & vbCrLf & MyData.GetResource("prmptTXTHeader2", "") & vbCrLf &
                       MyData.GetResource("prmptTXTDistance", "")
        For Each dist As mDistanceObject In Items
            If sSave <> "" Then sSave = sSave & vbCrLf
            ' Status is concatenated as its number, which the loader reads back with CInt. Any
            ' comma in the text of LapDistance becomes a dot, so it cannot collide with the comma
            ' separators of field 2.
            sSave = sSave & dist.DistanceName & ";" & dist.Status & ";" & dist.MinLapTime.Ticks & "," & dist.MaxLapTime.Ticks & "," & Replace(CStr(dist.LapDistance), ",", ".", 1, -1, CompareMethod.Text) & ";"
            ' A distance with no checkpoints gets a Finish first. This changes the live object,
            ' and it ensures CheckPoints(0) exists on the next line.
            If dist.CheckPoints.Count = 0 Then
                dist.CheckPoints.Add(New mCheckpointObject("Finish", CheckPointType.Finish))
            End If
            ' The count excludes Start and Finish: Start, Lap 1, Lap 2, Finish gives "True;2", and
            ' a lone Finish gives "False;0". This assumes the last checkpoint is the Finish.
            ' LapType is written by name, which the loader's name cases accept.
            If dist.CheckPoints(0).Type = CheckPointType.Start Then
                sSave = sSave & "True;" & (dist.CheckPoints.Count - 2) & ";" & dist.LapType.ToString & ";" 'datetime later
            Else
                sSave = sSave & "False;" & (dist.CheckPoints.Count - 1) & ";" & dist.LapType.ToString & ";"
            End If
            ' A gun time from the last two years is written as ticks. Otherwise field 6 stays
            ' empty and the loader leaves GunTime at its default.
            If dist.GunTime > Now.AddYears(-2) Then sSave = sSave & dist.GunTime.Ticks
            Dim sCheckpoints As String = ""
            ' Names are trimmed and joined with '#', and blank names are dropped. Field 7 is
            ' always written, so the loader always takes the named-checkpoint path for files saved
            ' here.
            For Each cp As mCheckpointObject In dist.CheckPoints
                If Trim(cp.CheckpointName) <> "" Then
                    If sCheckpoints = "" Then
                        sCheckpoints = Trim(cp.CheckpointName)
                    Else
                        sCheckpoints = sCheckpoints & "#" & Trim(cp.CheckpointName)
                    End If
                End If
            Next
            sSave = sSave & ";" & sCheckpoints
        Next
        If IO.File.Exists(MyData.Settings.EventFolder & "\EventData.txt") Then
            Try
                ' If deleting fails, the writer below still overwrites the file because append is
                ' False. A failed delete is not reported; a failed write is logged below.
                Kill(MyData.Settings.EventFolder & "\EventData.txt")
            Catch ex As Exception

            End Try

        End If
        Try
            ' With append False, the writer replaces any content. Using disposes the writer even
            ' if Write throws.
            Using SW As New IO.StreamWriter(MyData.Settings.EventFolder & "\EventData.txt", False)

                SW.Write(sSave)
                SW.Flush()
                SW.Close()
            End Using

        Catch ex As Exception
            MyData.LogIt("SaveDistances:WriteError", ex.Message, MessageState.CriticalError)
        End Try

    End Sub

    ''' <summary>
    ''' Raising the change notice makes bindings read the getter again, so the live clock advances
    ''' only when this is called.
    ''' </summary>
    Public Sub UpdateSelectedTime()
        OnPropertyChanged("SelectedRunningTime")
    End Sub

    ''' <summary>
    ''' Only the counters are zeroed. Distances, checkpoints and chart points stay as they are.
    ''' </summary>
    Public Sub ResetCounters()
        For Each dist As mDistanceObject In Items
            dist.NoContestants = 0
            dist.NoFinished = 0
            dist.NoStarted = 0
            If Not dist.CheckPoints Is Nothing Then
                For Each cpt As mCheckpointObject In dist.CheckPoints
                    cpt.NoContestantsPassed = 0
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each distance writes its chart data to Statistics\&lt;name&gt;.txt. Only for the event the
    ''' distances were loaded from: Open event and New event call this before they change
    ''' EventFolder, and the main window calls it on closing.
    ''' </summary>
    Public Sub SaveStatData()
        ' Before any LoadDistances, LoadFilename is Nothing, which differs from any real path, so
        ' nothing is written.
        If LoadFilename <> MyData.Settings.EventFolder & "\EventData.txt" Then Exit Sub
        For Each dist As mDistanceObject In Items
            dist.SaveStatData()
        Next
    End Sub

    ''' <summary>
    ''' Reads back what mDistanceObject.SaveStatData wrote: the line after the header into the
    ''' distance's chart, each further "name=;x:y;..." line into the checkpoint of that name. The
    ''' last overall X becomes LastPointTime, so new passings go on from there.
    ''' </summary>
    Public Sub LoadStatData()
        For Each dist As mDistanceObject In Items
            ' The file is found by the distance's name. A distance without a file is skipped and
            ' keeps its current points.
            Dim sFile As String = MyData.Settings.EventFolder & "\Statistics\" & dist.DistanceName & ".txt"
            If Not IO.File.Exists(sFile) Then Continue For
            Try
                Dim Lines() As String = IO.File.ReadAllLines(sFile)
                For i As Integer = 1 To Lines.Length - 1
                    ' LastIndexOf lets a name contain "=". A line with no "=" gives -1, so
                    ' Substring throws, and the Catch logs it and skips the rest of that file.
                    Dim iEq As Integer = Lines(i).LastIndexOf("=")
                    Dim sName As String = Lines(i).Substring(0, iEq)
                    Dim Points As System.Collections.ObjectModel.ObservableCollection(Of Global.OxyPlot.DataPoint) = dist.ChartPointsOveral
                    ' The first checkpoint with that exact name receives the points. A name with
                    ' no matching checkpoint skips the line.
                    If i > 1 Then Points = (From c In dist.CheckPoints Where c.CheckpointName = sName Select c.ChartPointsOveral).FirstOrDefault
                    If Points Is Nothing Then Continue For
                    For Each sPair As String In Lines(i).Substring(iEq + 1).Split(CChar(";"))
                        ' Each piece must be "x:y". A trailing ';' leaves an empty piece, which
                        ' splits into one part and is ignored.
                        Dim xy() As String = sPair.Split(CChar(":"))
                        If xy.Length = 2 Then Points.Add(New Global.OxyPlot.DataPoint(CDbl(xy(0)), CDbl(xy(1))))
                    Next
                Next
                ' For points (10,1) and (25,3), LastPointTime becomes 25.
                If dist.ChartPointsOveral.Count > 0 Then dist.LastPointTime = dist.ChartPointsOveral(dist.ChartPointsOveral.Count - 1).X
            Catch ex As Exception
                MyData.LogIt("LoadStatData:Error " & dist.DistanceName, ex.Message, MessageState.Warning)
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Adds a name to AllCheckpoints only if no equal name is there yet, so each name appears once
    ''' across all distances. The add runs synchronously on the application's dispatcher, so it also
    ''' works when loading runs on another thread.
    ''' </summary>
    Private Sub CheckAndAddCheckpoint(CheckpointName As String)
        Dim bFound As Boolean = False
        For Each sInList As String In AllCheckpoints
            If sInList = CheckpointName Then
                bFound = True
                Exit For
            End If
        Next
        If bFound = False Then
            Dim firstupd As New Action(Sub()
                                           AllCheckpoints.Add(CheckpointName)
                                           OnPropertyChanged("AllCheckpoints")
                                       End Sub)
            My.Application.Dispatcher.Invoke(firstupd, System.Windows.Threading.DispatcherPriority.Normal)
        End If
    End Sub

    ''' <summary>
    ''' Creates an Inactive distance whose only checkpoint is a Finish and registers "Finish" in
    ''' AllCheckpoints. It is added to Items directly, without the dispatcher, and reaches the file
    ''' only at the next SaveDistances.
    ''' </summary>
    Public Sub AddDistance(DistName As String)
        Dim newdist As New mDistanceObject(MyData)
        newdist.DistanceName = DistName
        newdist.CheckPoints.Add(New mCheckpointObject("Finish", CheckPointType.Finish))
        newdist.Status = DistanceState.Inactive
        Items.Add(newdist)
        CheckAndAddCheckpoint("Finish")
    End Sub

    ''' <summary>
    ''' Left-pads a one-character text with "0": "7" becomes "07", while "12" and longer texts stay
    ''' unchanged.
    ''' </summary>
    Private Function Make2(ByVal sIn As String) As String
        Dim sRet As String
        sRet = sIn
        If Len(sRet) < 2 Then sRet = "0" & sRet
        Return sRet
    End Function

    ''' <summary>
    ''' Parses the same layout as LoadDistances, with these differences: Items is not cleared,
    ''' status 3 is cast like any other number, and field 2 lap timing is not read. With six or
    ''' fewer fields, a date in field 2 becomes the gun time. It also leaves AllCheckpoints and
    ''' iLoadCounter untouched and logs errors as CriticalError.
    ''' </summary>
    Private Sub bgw_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Dim bgw As BackgroundWorker = CType(sender, BackgroundWorker)
        If IO.File.Exists(LoadFilename) Then
            Try

                Dim TR As New IO.StreamReader(LoadFilename)
                Dim sLine As String = ""
                Dim dist As mDistanceObject
                Dim trCount As Integer
                Do
                    sLine = TR.ReadLine
                    Dim sFirstLetter As String = ""
                    Try
                        sFirstLetter = Strings.Mid(sLine, 1, 1)
                    Catch ex As Exception

                    End Try
                    If sFirstLetter <> "'" And sFirstLetter <> "#" And sFirstLetter <> "/" And sFirstLetter <> "" Then
                        Try
                            Dim lp() As String = sLine.Split(CChar(";"))
                            dist = New mDistanceObject(MyData)
                            dist.DistanceName = lp(0)
                            dist.Status = CType(CInt(lp(1)), DistanceState)
                            Try
                                If lp.Length > 5 Then
                                    If IsNumeric(lp(6)) Then
                                        dist.GunTime = New DateTime(CLng(lp(6)))
                                    End If
                                Else
                                    If IsDate(lp(2)) Then
                                        dist.GunTime = CDate(lp(2))
                                    End If
                                End If

                            Catch ex As Exception

                            End Try
                            If lp.Length > 7 Then
                                Dim cParts() As String = lp(7).Split(CChar("#"))
                                For Each cpn As String In cParts
                                    If Trim(cpn) <> "" Then
                                        Select Case Trim(cpn)
                                            Case "Start"
                                                Dim newcpo As New mCheckpointObject(Trim(cpn), CheckPointType.Start)
                                                AddHandler newcpo.RemoveMe, AddressOf dist.evtRemoveCheckPoint
                                                AddHandler newcpo.SaveDistances, AddressOf dist.evtSaveDistances
                                                dist.CheckPoints.Add(newcpo)
                                            Case "Finish"
                                                dist.CheckPoints.Add(New mCheckpointObject(Trim(cpn), CheckPointType.Finish))
                                            Case Else
                                                Dim newcpo As New mCheckpointObject(Trim(cpn), CheckPointType.CheckPoint)
                                                AddHandler newcpo.RemoveMe, AddressOf dist.evtRemoveCheckPoint
                                                AddHandler newcpo.SaveDistances, AddressOf dist.evtSaveDistances
                                                dist.CheckPoints.Add(newcpo)
                                        End Select
                                    End If
                                Next
                            Else
                                If IsNumeric(lp(4)) Then
                                    'old systems
                                    If CBool(lp(3)) Then
                                        Dim newcpo As New mCheckpointObject("Start", CheckPointType.Start)
                                        AddHandler newcpo.RemoveMe, AddressOf dist.evtRemoveCheckPoint
                                        AddHandler newcpo.SaveDistances, AddressOf dist.evtSaveDistances
                                        dist.CheckPoints.Add(newcpo)
                                    End If

                                    For TT = 1 To CInt(lp(4)) Step 1
                                        Dim newcpo As New mCheckpointObject("Lap " & TT, CheckPointType.CheckPoint)
                                        AddHandler newcpo.RemoveMe, AddressOf dist.evtRemoveCheckPoint
                                        AddHandler newcpo.SaveDistances, AddressOf dist.evtSaveDistances
                                        dist.CheckPoints.Add(newcpo)
                                    Next


                                End If

                            End If
                            Try
                                Select Case lp(5)
                                    Case "0"
                                        dist.LapType = LapTypes.Laptimes
                                    Case "1"
                                        dist.LapType = LapTypes.Cumulative
                                    Case "Laptimes"
                                        dist.LapType = LapTypes.Laptimes
                                    Case "Splittimes"
                                        dist.LapType = LapTypes.Cumulative
                                    Case "Cumulative"
                                        dist.LapType = LapTypes.Cumulative
                                    Case Else
                                        dist.LapType = LapTypes.Laptimes
                                End Select
                            Catch ex As Exception
                                dist.LapType = LapTypes.Laptimes
                            End Try
                            Try
                                Dim addItem As New Action(Sub() Items.Add(dist))
                                MyData.MyForm.Dispatcher.Invoke(addItem, System.Windows.Threading.DispatcherPriority.Normal)
                            Catch ex As Exception
                                MyData.LogIt("LoadDistances:DispatcherError", ex.Message, MessageState.CriticalError)
                            End Try
                        Catch ex As Exception
                            MyData.LogIt("LoadDistances:InnerError", ex.Message, MessageState.CriticalError)
                        End Try
                        trCount += 1
                    End If


                Loop Until sLine Is Nothing
                TR.Close()
            Catch ex As Exception
                MyData.LogIt("LoadDistances:OuterError", ex.Message, MessageState.CriticalError)
            End Try
        End If


    End Sub

    Private Sub bgw_LoadCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
    End Sub

    ''' <summary>
    ''' Only stores the main window model and wires the worker's handlers. The worker is not started
    ''' here.
    ''' </summary>
    Public Sub New(ByVal DF As vmMainWindow)
        MyData = DF
        bgwLoad = New BackgroundWorker
        AddHandler bgwLoad.RunWorkerCompleted, AddressOf bgw_LoadCompleted
        AddHandler bgwLoad.DoWork, AddressOf bgw_DoWork
    End Sub
End Class
