Imports SplitTimeLib.Common

Namespace RunningTime
''' <summary>
'''  Class for each object containing the clock name and start time for each running clock
''' </summary>
''' <remarks></remarks>
Public Class RunningTimeObject
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Supplies Make2 and Make3 for formatting the time parts.
    ''' </summary>
    Dim tb As New Toolbag

#Region "Variables and Properties"

    Sub New()

    End Sub
    ''' <summary>
    ''' Fields are set directly, so no PropertyChanged is raised and ClockTime stays Nothing until
    ''' UpdateTime runs.
    ''' </summary>
    Sub New(ClockName As String, StartTime As Date)
        _ClockName = ClockName
        _StartTime = StartTime
    End Sub
    Sub New(ClockName As String, StartTime As Date, ShowTenths As Boolean)
        _ClockName = ClockName
        _ShowTenths = ShowTenths
        _StartTime = StartTime
    End Sub

    ''' <summary>
    ''' The time on the clock as a string
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ClockTime As String
        Get
            Return _ClockTime
        End Get
        Set(ByVal value As String)
            _ClockTime = value
            OnPropertyChanged("ClockTime")
        End Set
    End Property
    ''' <summary>
    ''' The Name of the running clock
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ClockName() As String
        Get
            Return _ClockName
        End Get
        Set(ByVal value As String)
            _ClockName = value
            OnPropertyChanged("ClockName")
        End Set
    End Property
    ''' <summary>
    ''' The Start time for the race as a date
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property StartTime() As Date
        Get
            Return _StartTime
        End Get
        Set(ByVal value As Date)
            _StartTime = value
            OnPropertyChanged("StartTime")
            ' Recomputes at once so the shown time follows a new start without waiting for the
            ' next update.
            UpdateTime()
        End Set
    End Property
    ''' <summary>
    ''' Should tenths be shown on the clocks or not
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ShowTenths() As Boolean
        Get
            Return _ShowTenths
        End Get
        Set(ByVal value As Boolean)
            _ShowTenths = value
            OnPropertyChanged("ShowTenths")
        End Set
    End Property
    ' ========================================================================

    ' Public PROPERTIES
#End Region

#Region "methods"
    ''' <summary>
    ''' Update the current Clocktime from current time and return the string 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub UpdateTime()

        Dim STime As String = ""
        ' Uses local clock time. A start later than now gives a negative span, whose days and
        ' hours parts are then left out.
        Dim cTime As TimeSpan = Now - StartTime

        If cTime.Days > 0 Then
            STime = STime & cTime.Days & "d "
        End If
        ' With days the hour field is always shown, even when the hours part is zero.
        If cTime.Hours > 0 OrElse cTime.Days > 0 Then
            STime = STime & cTime.Hours & ":"
        End If

        If STime = "" Then
            ' Minutes skip Make2 only when nothing comes before them. + binds tighter than &, so
            ' ':' joins the Make2 result first.
            STime = STime & cTime.Minutes & ":" + tb.Make2(cTime.Seconds)
        Else
            STime = STime + tb.Make2(cTime.Minutes) & ":" + tb.Make2(cTime.Seconds)
        End If

        If ShowTenths = True Then
            ' Only the first character of the Make3 result is kept, written right after the
            ' seconds with no separator.
            STime += Mid(tb.Make3(cTime.Milliseconds), 1, 1)
        End If
        ' Set through the property so bound views get a ClockTime PropertyChanged.
        ClockTime = STime
    End Sub

    Public Overrides Function ToString() As String

        Return ClockName + " - " + ClockTime

    End Function

#End Region

#Region "Normal Private Variables"

    Private _ClockName As String = "Race"
    Private _ClockTime As String
    Private _StartTime As Date = Now
    Private _ShowTenths As Boolean = False

#End Region

#Region "INotofy Interface"

    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public Sub OnPropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(PropertyName))

    End Sub

#End Region

End Class
End Namespace
