' A named elapsed-time clock for display. The two-argument constructor sets StartTime from the
' current time shifted by Offset ticks, marks the clock running and formats the first reading.
' Each UpdateTime call re-formats the time since StartTime into cached text and raises
' PropertyChanged for DisplayTime, so a caller must call it repeatedly to make the clock tick.
' DisplayTime shows 0:00:00 while the clock is not running.
Imports DalleNix.Common

Namespace Common
Public Class mClockObject
    Inherits mBase

#Region "Properties"
    Private _ClockName As String
    Private _StartTime As DateTime

    ''' <summary>
    ''' The shift in DateTime ticks applied to Now when the clock is built. Setting it later does
    ''' not move StartTime.
    ''' </summary>
    Private _Offset As Long

    ''' <summary>
    ''' Cached text from the last UpdateTime. It stays Nothing until the first call, so setting
    ''' isRunning to True without calling UpdateTime makes DisplayTime return Nothing.
    ''' </summary>
    Private _DisplayTime As String

    Private _isRunning As Boolean
#End Region
#Region "get/set"

    Public Property ClockName() As String
        Get
            Return Me._ClockName
        End Get
        Set(ByVal Value As String)
            _ClockName = Value
            OnPropertyChanged("ClockName")
        End Set
    End Property
    Public Property Offset() As Long
        Get
            Return Me._Offset
        End Get
        Set(ByVal Value As Long)
            Me._Offset = Value
            OnPropertyChanged("Offset")
        End Set
    End Property

    Public ReadOnly Property DisplayTime() As String
        Get
            If Not Me.isRunning Then
                Return "0:00:00"
            Else
                Return Me._DisplayTime
            End If
        End Get
    End Property

    ''' <summary>
    ''' The StartTime and isRunning setters raise no PropertyChanged, so a change shows in
    ''' DisplayTime only after the next UpdateTime.
    ''' </summary>
    Public Property StartTime() As DateTime
        Get
            Return Me._StartTime
        End Get
        Set(ByVal Value As DateTime)
            Me._StartTime = Value
        End Set
    End Property
    Public Property isRunning() As Boolean
        Get
            Return Me._isRunning
        End Get
        Set(ByVal Value As Boolean)
            Me._isRunning = Value
        End Set
    End Property
#End Region

#Region "object"
    Public Sub UpdateTime()
        Me._DisplayTime = FormatResults(StartTime, Now)
        OnPropertyChanged("DisplayTime")
    End Sub

    ''' <summary>
    ''' Examples: 1 day 2 h 5 min 7 s gives "1d 2:05:07". 45 min 3 s gives "45:03". Hours are not
    ''' padded and are left out when zero, unless days are shown. On an exception, the text built
    ''' so far is returned.
    ''' </summary>
    Private Function FormatResults(ByVal MyStartTime As DateTime, ByVal MyEndTime As DateTime) As String
        Dim strRes As String = ""
        Try

            Dim TS As TimeSpan = MyEndTime - MyStartTime

            If TS.Days >= 1 Then
                strRes = CStr(TS.Days) & "d "
                ' Measured again from StartTime moved forward by the whole days, which leaves only
                ' the remainder below one day.
                TS = MyEndTime - MyStartTime.AddDays(TS.Days)
            End If

            If TS.Hours > 0 OrElse strRes <> "" Then
                strRes = strRes & CStr(TS.Hours) & ":"
            End If

            strRes = strRes & (Make2(CStr(TS.Minutes))) & ":" & (Make2(CStr(TS.Seconds)))
        Catch ex As Exception

        End Try
        Return strRes
    End Function
    ''' <summary>
    ''' Trims the input, keeps at most the first two characters and left-pads to two; for example,
    ''' "123" gives "12" and "7" gives "07".
    ''' </summary>
    Private Function Make3(ByVal strInput As String) As String
        Dim strRes As String = Trim(strInput)
        If Len(strRes) > 2 Then
            strRes = Mid(strRes, 1, 2)
        End If
        Do While Len(strRes) < 2
            strRes = "0" & strRes
        Loop
        Return strRes
    End Function
    ''' <summary>
    ''' Pads only one-character text: "7" gives "07" and "" gives "0". Text of two or more
    ''' characters is returned as trimmed.
    ''' </summary>
    Private Function Make2(ByVal strInput As String) As String
        Dim strRes As String = Trim(strInput)
        If Len(strRes) < 2 Then
            strRes = "0" & strRes
        End If
        Return strRes
    End Function
#End Region

    ''' <summary>
    ''' Builds a stopped clock with no name and offset 0. StartTime keeps its default, and
    ''' DisplayTime reads 0:00:00.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        isRunning = False
        Me._Offset = 0
    End Sub

    ''' <summary>
    ''' A running clock named ClockName, started at Now + Offset (in ticks) as the server's SetClock
    ''' sets it.
    ''' </summary>
    Public Sub New(ByVal ClockName As String, ByVal Offset As Long)
        MyBase.New()
        Me._ClockName = ClockName
        Me._Offset = Offset
        ' The sum is used as an absolute tick count. For example, an Offset of -600000000, one
        ' minute in ticks, starts the clock a minute ago, so it reads "01:00" at once. A sum
        ' outside the DateTime range throws here.
        Me.StartTime = New Date(Now.Ticks + Offset)
        isRunning = True
        UpdateTime()
    End Sub
End Class
End Namespace
