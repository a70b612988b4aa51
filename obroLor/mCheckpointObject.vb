' View-model for one course point: holds its name and type, picks an icon and two visibility
' values from the type, and keeps a time series of passing counts for an OxyPlot chart. Other code
' adds to ChartCurr, and each ParseStatistics call turns that count into a chart point and resets
' it to zero. The RemoveMe and SaveDistances events leave removal and saving to whoever
' subscribes. Creating the object wires up the DoDelete command.
Imports System.Windows
Imports OxyPlot
Imports OxyPlot.Axes

Partial Public Class mCheckpointObject
    Inherits mBase
#Region "Properties"

    ''' <summary>
    ''' Raised by DoRemove with the current name; the subscriber decides what to remove.
    ''' </summary>
    Event RemoveMe(ByVal MyName As String)
    ''' <summary>
    ''' Raised on every CheckpointName assignment, even the same value; the constructor sets the
    ''' field directly, so it does not fire during construction.
    ''' </summary>
    Event SaveDistances()


    ''' <summary>
    ''' Count gathered since the last ParseStatistics call; as a plain field it raises no
    ''' notification.
    ''' </summary>
    Public ChartCurr As Integer = 0

    Public Property CheckpointName() As String
        Get
            Return _CheckpointName
        End Get
        Set(ByVal value As String)
            _CheckpointName = value
            OnPropertyChanged("CheckpointName")
            RaiseEvent SaveDistances()
        End Set
    End Property
    Private _CheckpointName As String = "Checkpoint"

    Public Property NoContestantsPassed() As Integer
        Get
            Return _NoContestantsPassed
        End Get
        Set(ByVal value As Integer)
            _NoContestantsPassed = value
            OnPropertyChanged("NoContestantsPassed")
        End Set
    End Property
    Private _NoContestantsPassed As Integer = 0

    Public Property Type() As CheckPointType
        Get
            Return _Type
        End Get
        Set(ByVal value As CheckPointType)
            ' Only the icon follows a later type change; CanDeleteVisibility and
            ' ShowTextBoxVisibility keep the values the constructor chose.
            _Type = value
            OnPropertyChanged("Type")
            Select Case _Type
                Case CheckPointType.Checkpoint
                    Icon = iconCheckPoint
                Case CheckPointType.Finish
                    Icon = iconFinish
                Case CheckPointType.Start
                    Icon = iconStart
            End Select
        End Set
    End Property
    Private _Type As CheckPointType


    Public Property ChartPointsOveral() As ObjectModel.ObservableCollection(Of Global.OxyPlot.DataPoint)
        Get
            Return _ChartPointsOveral
        End Get
        Set(value As ObjectModel.ObservableCollection(Of Global.OxyPlot.DataPoint))
            _ChartPointsOveral = value
            OnPropertyChanged("ChartPointsOveral")
        End Set
    End Property
    Private _ChartPointsOveral As New ObjectModel.ObservableCollection(Of DataPoint)

    Public Sub ParseStatistics()
        'Horrible way of doing this crap. Messy.

        Dim BoolAdd As Boolean = False

        ' A point is added when the series is empty, when the last point is non-zero, or when
        ' there is a new count, so a run of idle calls adds only one zero point.
        If ChartPointsOveral.Count = 0 Then
            BoolAdd = True
        ElseIf (ChartPointsOveral(ChartPointsOveral.Count - 1).Y <> 0) Or (ChartCurr <> 0) Then
            BoolAdd = True
        End If

        If BoolAdd Then
            If ChartPointsOveral.Count <> 0 Then
                Dim dValue As Double = ChartPointsOveral(ChartPointsOveral.Count - 1).X
                ' When the last point is more than 1 minute 10 seconds old, a zero is placed 30
                ' seconds ago so the line drops to zero rather than slanting from a stale value;
                ' for example, last point 5 minutes ago and ChartCurr 3 gives (now-30s, 0) then
                ' (now, 3).
                If dValue < DateTimeAxis.ToDouble(DateAndTime.Now.AddMinutes(-1).AddSeconds(-10)) Then
                    'Add a zero to the series
                    ChartPointsOveral.Add(New DataPoint(DateTimeAxis.ToDouble(DateAndTime.Now.AddSeconds(-30)), 0))
                End If
            End If

            ChartPointsOveral.Add(
                                        New DataPoint(DateTimeAxis.ToDouble(DateAndTime.Now), ChartCurr))

        End If

        'Do this everytime
        ChartCurr = 0
    End Sub

#End Region


    Public Overloads Function Clone() As mCheckpointObject
        ' Copies only the name and type; chart points, ChartCurr and event subscribers are not
        ' carried over.
        Return New mCheckpointObject(Me.CheckpointName, Me.Type)
    End Function

    ''' <summary>
    ''' Writes backing fields directly so construction raises no SaveDistances event or change
    ''' notification. A finish point hides its delete control while keeping its layout space, and
    ''' only a plain checkpoint shows the text box.
    ''' </summary>
    Public Sub New(ByVal CheckName As String, ByVal csType As CheckPointType)
        _CheckpointName = CheckName
        _Type = csType
        Select Case _Type
            Case CheckPointType.Checkpoint
                _icon = iconCheckPoint
                _CanDeleteVisibility = Visibility.Visible
                _ShowTextBoxVisibility = Visibility.Visible
            Case CheckPointType.Finish
                _icon = iconFinish
                _CanDeleteVisibility = Visibility.Hidden
                _ShowTextBoxVisibility = Visibility.Collapsed
            Case CheckPointType.Start
                _icon = iconStart
                _CanDeleteVisibility = Visibility.Visible
                _ShowTextBoxVisibility = Visibility.Collapsed
        End Select
        WireUpCommands()
    End Sub

    Public Overrides Function toString() As String
        Return CheckpointName
    End Function

    Public Sub DoRemove()
        RaiseEvent RemoveMe(CheckpointName)
    End Sub

    Public Property DoDelete() As DoDeleteCommand

    Private Sub WireUpCommands()
        ' The command is given this instance.
        DoDelete = New DoDeleteCommand(Me)
    End Sub

#Region "Icons And Such Like"


    Public Property Icon() As String
        Get
            Return _icon
        End Get
        Set(ByVal value As String)
            _icon = value
            OnPropertyChanged("Icon")
        End Set
    End Property
    Private _icon As String

    ''' <summary>
    ''' Component resource paths inside the obroLor assembly, used as image sources.
    ''' </summary>
    Private Const iconStart As String = "/obroLor;component/Images/StartGun.png"

    Private Const iconCheckPoint As String = "/obroLor;component/Images/Stopwatch.png"

    Private Const iconFinish As String = "/obroLor;component/Images/OrbFinished.png"


#End Region

    Public Property CanDeleteVisibility() As Visibility
        Get
            Return _CanDeleteVisibility
        End Get
        Set(ByVal value As Visibility)
            _CanDeleteVisibility = value
            OnPropertyChanged("CanDeleteVisibility")
        End Set
    End Property
    Private _CanDeleteVisibility As Visibility

    Public Property ShowTextBoxVisibility() As Visibility
        Get
            Return _ShowTextBoxVisibility
        End Get
        Set(ByVal value As Visibility)
            _ShowTextBoxVisibility = value
            OnPropertyChanged("ShowTextBoxVisibility")
            OnPropertyChanged("ShowTextBlockVisibility")
        End Set
    End Property
    Private _ShowTextBoxVisibility As Visibility

    ''' <summary>
    ''' Always the opposite of ShowTextBoxVisibility, so exactly one of the text box and text block
    ''' is visible; it is notified from that property's setter, and assigning to it has no effect.
    ''' </summary>
    Public Property ShowTextBlockVisibility() As Visibility
        Get
            If ShowTextBoxVisibility = Windows.Visibility.Visible Then
                Return Windows.Visibility.Collapsed
            Else
                Return Windows.Visibility.Visible
            End If
        End Get
        Set(value As Visibility)
            'Do nothing, just needed to stop design from complaining until I know how to fix it.
        End Set
    End Property

End Class
