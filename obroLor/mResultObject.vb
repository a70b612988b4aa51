''' <summary>
''' Tracks one timed result. Setting StartTime moves a fresh result from NotPassed to Started, and
''' setting EndTime marks it Passed. Reading Result either returns a status code or computes the
''' elapsed time from the two timestamps. The elapsed span is recomputed and stored during that
''' read, so ResultTimeSpan reflects EndTime minus StartTime only after Result or ToString has been
''' read in a Passed, LapTooSlow or LapTooFast state.
''' </summary>
Public Class mResultObject
    Inherits mBase

    Private _StartTime As DateTime
    Private _EndTime As DateTime
    Private _ResultTimeSpan As TimeSpan = New TimeSpan
    Private _State As ResultState = ResultState.NotPassed

    Public ReadOnly Property Result() As String
        Get
            Select Case State
                Case ResultState.DNF
                    Return "DNF"
                Case ResultState.DNS
                    Return "DNS"
                Case ResultState.DQ
                    Return "DQ"
                Case ResultState.Passed
                    Return FormatResult()
                Case Else
                    Return FormatResult()
            End Select
        End Get
    End Property

    Public Property StartTime() As DateTime
        Get
            Return _StartTime
        End Get
        Set(ByVal value As DateTime)
            _StartTime = value
            OnPropertyChanged("StartTime")
            ' Only the first start changes the state. For a finished or lap state, a new start
            ' time changes the elapsed span, so bindings on Result are told to refresh.
            If State = ResultState.NotPassed Then
                State = ResultState.Started
            Else
                If (State = ResultState.Passed) Or (State = ResultState.LapTooSlow) Or (State = ResultState.LapTooFast) Then OnPropertyChanged("Result")
            End If
        End Set
    End Property
    Public Property EndTime() As DateTime
        Get
            Return _EndTime
        End Get
        Set(ByVal value As DateTime)
            _EndTime = value
            OnPropertyChanged("EndTime")
            ' Any earlier state, including DNF, DNS, DQ or a lap state, is replaced by Passed.
            State = ResultState.Passed
            OnPropertyChanged("Result")
        End Set
    End Property
    Public Property ResultTimeSpan() As TimeSpan
        Get
            Return _ResultTimeSpan
        End Get
        Set(ByVal value As TimeSpan)
            _ResultTimeSpan = value
            OnPropertyChanged("ResultTimeSpan")
        End Set
    End Property
    Public Property State() As ResultState
        Get
            Return _State
        End Get
        Set(ByVal value As ResultState)
            _State = value
            OnPropertyChanged("State")
        End Set
    End Property

    ''' <summary>
    ''' In a Passed, LapTooSlow or LapTooFast state this assigns ResultTimeSpan, which raises its
    ''' own change notification; e.g. 10:00:00 to 10:25:30.5 gives "00:25:30.5000000". Any other
    ''' state, such as NotPassed or Started, shows "--:--:--".
    ''' </summary>
    Private Function FormatResult() As String
        Dim sOut As String = ResultTimeSpan.ToString
        If (State = ResultState.Passed) Or (State = ResultState.LapTooSlow) Or (State = ResultState.LapTooFast) Then
            ResultTimeSpan = EndTime - StartTime
            sOut = ResultTimeSpan.ToString
        Else
            sOut = "--:--:--"
        End If
        Return sOut
    End Function

    Public Sub New()

    End Sub
    Public Overrides Function ToString() As String
        Return Result
    End Function
End Class
