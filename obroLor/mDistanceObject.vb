' Models one race distance for a WPF view. It holds the name, gun time, status, lap limits and
' checkpoints as change-notifying properties, and most setters save all distances through
' MyData.Distances unless MyData.FLAG_ISLOADING is set. IncreaseNoPassed counts contestants
' passing each checkpoint and also feeds a per-minute series of pass counts. GeneratePlot builds
' an OxyPlot model from that series, ExportGraph writes the model to PNG, and SaveStatData writes
' the series to a text file. Status drives the icon, the visible running clock and the shared
' update timer.
Imports System.IO
Imports System.Collections.ObjectModel
Imports System.Windows
Imports Valvorix.DispBoard.Manager
Imports OxyPlot
Imports OxyPlot.Series
Imports OxyPlot.Axes
Imports Microsoft.Win32



Partial Public Class mDistanceObject
    Inherits mBase


    ''' <summary>
    ''' Icon paths are pack URIs into the obroLor assembly; StatusIcon picks one of them from
    ''' Status.
    ''' </summary>
    Private Const iconGreen As String = "/obroLor;component/Images/OrbGreen.png"
    Private Const iconYellow As String = "/obroLor;component/Images/OrbYellow.png"
    Private Const iconRed As String = "/obroLor;component/Images/OrbRed.png"
    Private Const iconFinished As String = "/obroLor;component/Images/OrbFinished.png"


    ''' <summary>
    ''' Back reference given to the constructor. It supplies settings, contestants, resources, the
    ''' owner window, the update timer and the distance list that does the saving.
    ''' </summary>
    Property MyData As vmMainWindow
    ''' <summary>
    ''' Per-minute pass counts for the whole distance: X is the hour.minute value from
    ''' ChartAddPoint, and Y is the number of passes in that minute.
    ''' </summary>
    Private _ChartPointsOveral As New ObservableCollection(Of DataPoint)
    Private ChartCurr As Integer = 0
    Private ChartUpdateInterval As Integer = 120
    Private ChartUpdateIntervalStart As Integer = 120

    Public Property MyPlotView As PlotModel

    Public Property AllStatuses As New List(Of DistanceState)


#Region "Fields"

    Private _LastPointTime As Double
    Private _DistanceName As String = "New Distance"
    Private _GunTime As Date
    Private _Status As DistanceState = DistanceState.Inactive
    Private _NoContestants As Integer = 0
    Private _NoStarted As Integer = 0
    Private _NoFinished As Integer = 0
    Private _LapType As LapTypes
    Private _CheckPoints As New ObservableCollection(Of mCheckpointObject)

    Private _ExpandVisibility As Visibility = Visibility.Visible
    Private _CollapseVisibility As Visibility = Visibility.Collapsed
    Private _RunninTimeVisibility As Visibility = Visibility.Collapsed

    Private _CollapseButtonState As CollpaseState
    Private _RunninTime As String
    Private _TimeBeenSelected As Boolean = False

    Private _MyVisibility As Visibility = Visibility.Collapsed
    Private _WarningVisibility As Visibility = Visibility.Collapsed

    Private _SelectedStartTime As mBaseTag
    Private _StartTimeOutCounter As Integer = 0

    Private _StartTimeOutVisibility As Visibility = Visibility.Collapsed
    Private _StartTimePlusButtonVisibility As Visibility = Visibility.Collapsed


#End Region

#Region "Properties"


    Public Property DistanceName As String
        Get
            Return _DistanceName
        End Get
        Set(value As String)

            ' Contestants are matched to a distance by this name, and the statistics file is named
            ' after it, so a rename changes both.
            _DistanceName = value
            OnPropertyChanged("DistanceName")

            ' Saving is skipped while loading, so reading distances in does not write them back
            ' once per property.
            If Not MyData.FLAG_ISLOADING Then evtSaveDistances()
        End Set
    End Property

    Public Property GunTime As Date
        Get
            Return _GunTime
        End Get
        Set(value As Date)
            _GunTime = value
            OnPropertyChanged("GunTime")
            ' The header race clock runs from the gun time a distance got last.
            MyData.Distances.SelectedRunningTimeDate = value
            MyData.Distances.HasStartTime = True

            If Not MyData.FLAG_ISLOADING Then evtSaveDistances()
        End Set
    End Property

    Public Property Status As DistanceState
        Get
            Return _Status
        End Get
        Set(value As DistanceState)

            ' Setting the same value does nothing: no notification, no visibility change and no
            ' save.
            If value <> _Status Then
                _Status = value
                OnPropertyChanged("Status")
                OnPropertyChanged("StatusIcon")

                Select Case Status
                    Case DistanceState.Finished, DistanceState.Inactive
                        RunninTimeVisibility = Visibility.Collapsed
                    Case DistanceState.ReadyToStart
                        ' A ready distance shows a zeroed clock. Once it is Started, the getter
                        ' computes the time and ignores this stored text.
                        RunninTime = "00:00"
                        RunninTimeVisibility = Visibility.Visible
                    Case DistanceState.Started
                        RunninTimeVisibility = Visibility.Visible
                        ' Starting any distance starts the shared timer if it is stopped. Nothing
                        ' in this class stops it again.
                        If Not MyData.tmrUpdater.IsEnabled Then MyData.tmrUpdater.Start()
                    Case Else
                        RunninTimeVisibility = Visibility.Collapsed
                End Select

                If Not MyData.FLAG_ISLOADING Then evtSaveDistances()
            End If

        End Set
    End Property
    Public Property NoContestants As Integer
        Get
            Return _NoContestants
        End Get
        Set(value As Integer)
            _NoContestants = value
            OnPropertyChanged("NoContestants")

            ' Zero or a negative count collapses MyVisibility.
            If _NoContestants > 0 Then
                MyVisibility = Visibility.Visible
            Else
                MyVisibility = Visibility.Collapsed
            End If

        End Set
    End Property
    Public Property NoStarted As Integer
        Get
            Return _NoStarted
        End Get
        Set(value As Integer)
            _NoStarted = value
            OnPropertyChanged("NoStarted")
        End Set
    End Property
    Public Property NoFinished As Integer
        Get
            Return _NoFinished
        End Get
        Set(value As Integer)
            _NoFinished = value
            OnPropertyChanged("NoFinished")
        End Set
    End Property

    Public Property LapType As LapTypes
        Get
            Return _LapType
        End Get
        Set(value As LapTypes)
            _LapType = value
            OnPropertyChanged("LapType")

            ' The constructor's own LapType assignment also runs through here. When the flag is
            ' clear, constructing a distance therefore saves and shows the warning.
            If Not MyData.FLAG_ISLOADING Then
                evtSaveDistances()
                WarningVisibility = Visibility.Visible
            End If
        End Set
    End Property

    Public Property CheckPoints As ObservableCollection(Of mCheckpointObject)
        Get
            Return _CheckPoints
        End Get
        Set(value As ObservableCollection(Of mCheckpointObject))
            _CheckPoints = value
            OnPropertyChanged("CheckPoints")
        End Set
    End Property

    Public Property RunninTime As String
        Get
            ' Only a started distance computes its time live from Now - GunTime. Other states
            ' return the text last stored through the setter.
            If Status = DistanceState.Started Then
                Dim idif As TimeSpan = Now - GunTime
                Dim MyD As String = ""
                If idif.Days > 20 Then
                    'Over 20 dage siden start.. Ikke starttid...
                    MyD = "--:--"
                Else
                    ' For 1 day 2 h 5 min 3 s this gives "1d 2:05:03", for 2 h 5 min 3 s
                    ' "2:05:03", and under an hour "05:03". Hours are not padded; minutes and
                    ' seconds are.
                    If idif.Days > 0 Then
                        MyD = CStr(idif.Days) & "d " & CStr(idif.Hours) & ":"
                    Else
                        If idif.Hours > 0 Then
                            MyD = CStr(idif.Hours) & ":"
                        End If
                    End If
                    MyD = MyD & Make2(CStr(idif.Minutes)) & ":" & Make2(CStr(idif.Seconds))
                End If
                Return MyD
            Else
                Return _RunninTime
            End If

        End Get
        Set(value As String)
            _RunninTime = value
            OnPropertyChanged("RunninTime")
        End Set
    End Property

    Public Property TimeBeenSelected As Boolean
        Get
            Return _TimeBeenSelected
        End Get
        Set(value As Boolean)
            _TimeBeenSelected = value
            OnPropertyChanged("TimeBeenSelected")
            OnPropertyChanged("TimeBeenSelectedVisibility")

        End Set
    End Property

    ''' <summary>
    ''' Hidden rather than Collapsed keeps the element's layout space while nothing is selected.
    ''' </summary>
    Public ReadOnly Property TimeBeenSelectedVisibility As Visibility
        Get
            If TimeBeenSelected Then
                Return Visibility.Visible
            Else
                Return Visibility.Hidden
            End If

        End Get

    End Property

    Public Property SelectedStartTime As mBaseTag
        Get
            Return _SelectedStartTime
        End Get
        Set(value As mBaseTag)
            _SelectedStartTime = value
            OnPropertyChanged("SelectedStartTime")
        End Set
    End Property


    Private _MaxLapTime As TimeSpan
    Private _MinLapTime As TimeSpan
    Public Property MaxLapTime As TimeSpan
        Get
            Return _MaxLapTime
        End Get
        Set(value As TimeSpan)
            _MaxLapTime = value
            OnPropertyChanged("MaxLapTime")

            If Not MyData.FLAG_ISLOADING Then Me.evtSaveDistances

        End Set
    End Property


    Public Property MinLapTime As TimeSpan
        Get
            Return _MinLapTime
        End Get
        Set(value As TimeSpan)
            _MinLapTime = value
            OnPropertyChanged("MinLapTime")

            If Not MyData.FLAG_ISLOADING Then Me.evtSaveDistances

        End Set
    End Property

    Private _LapDistance As Integer
    Public Property LapDistance As Integer
        Get
            Return _LapDistance
        End Get
        Set(value As Integer)
            _LapDistance = value
            OnPropertyChanged("LapDistance")

            If Not MyData.FLAG_ISLOADING Then Me.evtSaveDistances


        End Set
    End Property


    Public Sub IncreaseNoPassed(indexCheckPoint As Integer)
        ' The index must lie within CheckPoints, or the collection throws
        ' ArgumentOutOfRangeException. The pass count grows even while loading; only the chart
        ' point and the chart counters are skipped then.
        CheckPoints(indexCheckPoint).NoContestantsPassed += 1

        If Not MyData.FLAG_ISLOADING Then
            ChartAddPoint()

            CheckPoints(indexCheckPoint).ChartCurr += 1
            ChartCurr += 1
        End If

    End Sub

    Public Sub DisplayCheckPointChangedWarning()
        MyData.DistanceCheckpointHaveChanged(Me)
    End Sub

    Public Sub SetStartTimeManually()
        ' SelectedStartTime must be set first. The GunTime setter updates the header clock and
        ' saves unless loading, and the next line saves regardless of the loading flag.
        GunTime = SelectedStartTime.TagTime
        MyData.Distances.SaveDistances()

        ' Counts are kept, as a started contestant's replay does not count again. Contestants are
        ' matched to this distance by name, so they only receive the time if they carry the current
        ' DistanceName.
        For Each l As mContestantObject In (From x As mContestantObject In MyData.Contestants.Items Where x.Distance = DistanceName)
            l.AddGunTime(SelectedStartTime.TagTime)
        Next

    End Sub

#End Region 'Properties

    Public Property ChartPointsOveral As ObservableCollection(Of DataPoint)
        Get
            Return _ChartPointsOveral
        End Get
        Set(value As ObservableCollection(Of DataPoint))
            _ChartPointsOveral = value
            OnPropertyChanged("ChartPointsOveral")
        End Set
    End Property


    Public Property LastPointTime As Double
        Get
            Return _LastPointTime
        End Get
        Set(value As Double)
            _LastPointTime = value
        End Set
    End Property


    Public Sub ChartAddPoint()
        ' The clock is encoded as hour plus minute/100, so 14:07 becomes 14.07. Seconds are
        ' dropped, so all passes within one minute share a point.
        Dim CurrHour As Double = Now.Hour + Now.Minute / 100

        ' The Count = 0 test lets the very first point be added even at 00:00, when CurrHour
        ' equals the initial LastPointTime of 0.
        If CurrHour <> LastPointTime OrElse ChartPointsOveral.Count = 0 Then
            'New entry.. Add from last time..
            If LastPointTime <> 0 Then
                ' The number of fillers is the gap in minutes, so going from 14.07 to 14.10
                ' adds three zero points. Each filler carries the current X, not the skipped
                ' minute.
                For l As Integer = 1 To (EncodedToMinutes(CurrHour) - EncodedToMinutes(LastPointTime))
                    ChartPointsOveral.Add(New DataPoint(CurrHour, 0))
                Next
            End If
            LastPointTime = CurrHour
            ' A new minute starts with one pass.
            ChartPointsOveral.Add(New DataPoint(CurrHour, 1))

        Else
            ' DataPoint is a value type that cannot be changed, so the last point is replaced by one
            ' with Y one higher. Assigning the item also raises a replace notification for bound views.
            Dim DP As DataPoint = ChartPointsOveral.Item(ChartPointsOveral.Count - 1)
            DP = New DataPoint(DP.X, DP.Y + 1)
            ChartPointsOveral.Item(ChartPointsOveral.Count - 1) = DP

        End If


    End Sub


    Public Sub GeneratePlot()

        ' A new frame and a new PlotModel are made on every call. The frame reads the model
        ' through InitData(Me), so MyPlotView is assigned before that call.
        Dim myframe As New frmChartLine

        MyPlotView = New PlotModel With {.Title = DistanceName}

        Dim x1 = New CategoryAxis With {.TickStyle = Axes.TickStyle.None}
        ' Adds one category label per stored point, in stored order, taken from the X values.
        For Each Value In (From x As DataPoint In ChartPointsOveral Select x.X)
            x1.Labels.Add(Value)
        Next
        x1.Position = OxyPlot.Axes.AxisPosition.Bottom
        x1.StringFormat = "#.00"
        MyPlotView.Axes.Add(x1)


        ' The count axis starts at 0.
        Dim x2 = New LinearAxis With {.Position = OxyPlot.Axes.AxisPosition.Left, .AxislineStyle = OxyPlot.LineStyle.Solid, .Minimum = 0}
        MyPlotView.Axes.Add(x2)

        ' With this setting off, the model has axes but no series.
        If MyData.Settings.ShowOverallDataInPlot Then
            ' The series reads the Y of each DataPoint in ChartPointsOveral.
            Dim series1 As ColumnSeries = New ColumnSeries With {.Title = DistanceName, .ItemsSource = ChartPointsOveral, .ValueField = "Y"}

            MyPlotView.Series.Add(series1)
        End If

        myframe.InitData(Me)
        ' The window is owned by the main form. Show returns at once rather than blocking.
        myframe.Owner = MyData.MyForm
        myframe.Show()

    End Sub


    Public Sub UpdateRunningTime()
        OnPropertyChanged("RunninTime")
    End Sub

    ''' <summary>
    ''' Left-pads a one-character string to two, so "5" becomes "05". Longer input is returned
    ''' unchanged.
    ''' </summary>
    Private Function Make2(ByVal sIn As String) As String
        Dim sOut As String = sIn
        If Len(sOut) < 2 Then sOut = "0" & sOut
        Return sOut
    End Function

    ''' <summary>
    ''' Turns an hour.minute value back into minutes since midnight: 14.07 gives 14*60 + 7 = 847.
    ''' Rounding is needed because (14.07 - 14) * 100 is not exactly 7 in floating point.
    ''' </summary>
    Private Function EncodedToMinutes(ByVal encoded As Double) As Integer
        Dim h As Integer = CInt(Math.Floor(encoded))
        Return h * 60 + CInt(Math.Round((encoded - h) * 100))
    End Function

    Public Sub SaveStatData()

        ' The path is built from EventFolder and DistanceName, so each distance has its own file
        ' and a renamed distance writes a new one.
        Dim sPath As String = Me.MyData.Settings.EventFolder & "\Statistics"
        Dim sFile As String = sPath & "\" & DistanceName & ".txt"
        Dim sData As String = "'Statistical file, make sure you know what you are doing!" & vbCrLf
        sData = sData & "Overall="
        ' Each value starts with ';', so the points (14.07,1) and (14.08,3) give
        ' "Overall=;14.07:1;14.08:3". The numbers are turned to text with the current culture.
        For Each c As DataPoint In ChartPointsOveral
            sData = sData & ";" & c.X & ":" & c.Y
        Next
        sData = sData & vbCrLf
        ' Writes one line per checkpoint, keyed by CheckpointName, in the same layout.
        For Each c As mCheckpointObject In CheckPoints
            sData = sData & c.CheckpointName & "="
            For Each ci As DataPoint In c.ChartPointsOveral
                sData = sData & ";" & ci.X & ":" & ci.Y
            Next
            sData = sData & vbCrLf
        Next

        If Not Directory.Exists(sPath) Then Directory.CreateDirectory(sPath)

        ' Failures in deleting or writing are swallowed, so callers get no sign that the save
        ' failed.
        If System.IO.File.Exists(sFile) Then
            Try
                Kill(sFile)
            Catch ex As Exception

            End Try

        End If

        Try
            Using sw As System.IO.StreamWriter = New System.IO.StreamWriter(sFile)
                sw.Write(sData)
                sw.Flush()
                sw.Close()
            End Using
        Catch ex As System.Exception

        End Try
    End Sub

    Public Sub ExportGraph()
        Dim mys As New SaveFileDialog
        mys.DefaultExt = ".png"
        mys.Filter = "PNG Files|*.png"


        mys.ShowDialog()
        Dim mFile As String = mys.FileName
        ' A cancelled dialog leaves FileName empty, so nothing is written.
        If mFile <> "" Then
            Dim stream As Stream = Nothing
            Try
                stream = System.IO.File.Create(mFile)
                Dim exporter As New OxyPlot.Wpf.PngExporter()
                ' Exports whatever MyPlotView holds, as set by GeneratePlot, at 600 x 400 pixels
                ' on white at 96 dpi.
                OxyPlot.Wpf.PngExporter.Export(MyPlotView, stream, 600, 400, OxyColors.White, 96)
                stream.Close()
                stream = Nothing
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                ' Closes the stream when Create succeeded but the export threw. On success it was
                ' already closed and set to Nothing.
                If stream IsNot Nothing Then stream.Close()
            End Try
        End If


    End Sub


    Public Sub evtRemoveCheckPoint(MyName As String)

        ' itemIndex counts the checkpoints passed before the match, so it ends as the match's
        ' position.
        Dim itemIndex As Integer
        Dim bFlagFound As Boolean
        For Each D As mCheckpointObject In CheckPoints
            If D.CheckpointName = MyName Then
                bFlagFound = True
                Exit For
            End If
            itemIndex += 1
        Next
        ' Only the first checkpoint with that name is removed. With no match, nothing changes and
        ' nothing is saved.
        If bFlagFound Then
            CheckPoints.RemoveAt(itemIndex)
            WarningVisibility = Visibility.Visible
            ' This save ignores the loading flag.
            MyData.Distances.SaveDistances()
        End If

    End Sub

    Public Sub evtSaveDistances()
        MyData.Distances.SaveDistances()
    End Sub


#Region "Commands"
    Public Property DoExpand As DoExpandCommand
    Public Property DoCollapse As DoCollapseCommand
    Public Property DoSetStateIdle As DoSetStateIdleCommand
    Public Property DoSetStateReady As DoSetStateReadyCommand
    Public Property DoSetStateActive As DoSetStateActiveCommand
    Public Property DoSetStateFinished As dosetstatefinishedcommand
    Public Property DoSetSelectedTime As DoSetSelectedTimecommand
    Public Property DoEdit As DoEditCommand
    Public Property DoAddStart As DoAddStartCommand
    Public Property DoAddCheckPoint As DoAddCheckPointCommand
    Public Property DoSetStartTime As DoSetStartTimeCommand

    Public Property DoGeneratePlot As DoGeneratePlotCommand
    Public Property DoCopy2Clip As DoCopy2ClipCommand


    ''' <summary>
    ''' Each command gets this distance as its target. The constructor calls this once.
    ''' </summary>
    Private Sub WireUpCommands()
        DoExpand = New DoExpandCommand(Me)
        DoCollapse = New DoCollapseCommand(Me)
        DoSetStateIdle = New DoSetStateIdleCommand(Me)
        DoSetStateReady = New DoSetStateReadyCommand(Me)
        DoSetStateActive = New DoSetStateActiveCommand(Me)
        DoSetStateFinished = New dosetstatefinishedcommand(Me)
        DoSetSelectedTime = New DoSetSelectedTimecommand(Me)
        DoEdit = New DoEditCommand(Me)
        DoAddStart = New DoAddStartCommand(Me)
        DoAddCheckPoint = New DoAddCheckPointCommand(Me)
        DoSetStartTime = New DoSetStartTimeCommand(Me)
        DoGeneratePlot = New DoGeneratePlotCommand(Me)
        DoCopy2Clip = New DoCopy2ClipCommand(Me)

    End Sub


#End Region


    Public Property CollapseButtonState As CollpaseState
        Get
            Return _CollapseButtonState
        End Get
        Set(value As CollpaseState)
            _CollapseButtonState = value
            OnPropertyChanged("CollapseButtonState")

            ' ViewExpanded shows the expand element and hides the collapse one; any other value
            ' swaps them. After a set, the two are always opposite.
            If CollapseButtonState = CollpaseState.ViewExpanded Then
                ExpandVisibility = Visibility.Visible
                CollapseVisibility = Visibility.Collapsed
            Else
                ExpandVisibility = Visibility.Collapsed
                CollapseVisibility = Visibility.Visible
            End If
        End Set
    End Property

    Public Property ExpandVisibility As Visibility
        Get
            Return _ExpandVisibility
        End Get
        Set(value As Visibility)
            _ExpandVisibility = value
            OnPropertyChanged("ExpandVisibility")
        End Set
    End Property

    Public Property CollapseVisibility As Visibility
        Get
            Return _CollapseVisibility
        End Get
        Set(value As Visibility)
            _CollapseVisibility = value
            OnPropertyChanged("CollapseVisibility")
        End Set
    End Property

    Public Property RunninTimeVisibility As Visibility
        Get
            Return _RunninTimeVisibility
        End Get
        Set(value As Visibility)
            _RunninTimeVisibility = value
            OnPropertyChanged("RunninTimeVisibility")
        End Set
    End Property

    Public Property MyVisibility As Visibility
        Get
            Return _MyVisibility
        End Get
        Set(value As Visibility)
            _MyVisibility = value
            OnPropertyChanged("MyVisibility")

        End Set
    End Property

    Public Property WarningVisibility As Visibility
        Get
            Return _WarningVisibility
        End Get
        Set(value As Visibility)
            _WarningVisibility = value
            OnPropertyChanged("WarningVisibility")

        End Set
    End Property

    Public ReadOnly Property StatusIcon As String
        Get
            ' Inactive, and any state not listed, falls to the red icon.
            Select Case Status
                Case DistanceState.Finished
                    Return iconFinished
                Case DistanceState.ReadyToStart
                    Return iconYellow
                Case DistanceState.Started
                    Return iconGreen
                Case Else
                    Return iconRed
            End Select
        End Get
    End Property

    Public Sub New(ByVal DF As vmMainWindow)
        ' MyData is assigned first because the LapType setter on the next line reads
        ' MyData.FLAG_ISLOADING and may call the save.
        MyData = DF
        LapType = MyData.Settings.DefaultLapTimeType
        WireUpCommands()


        ' The name goes straight to the field, so no notification or save happens. The resource
        ' text replaces the "New Distance" field default.
        _DistanceName = MyData.GetResource("lblNewDistance", "")
        ' AllStatuses lists the four states in this order.
        AllStatuses.Add(DistanceState.Inactive)
        AllStatuses.Add(DistanceState.ReadyToStart)
        AllStatuses.Add(DistanceState.Started)
        AllStatuses.Add(DistanceState.Finished)


    End Sub

    ''' <summary>
    ''' Converting the distance to text yields its name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return DistanceName
    End Function

End Class
