' Models one race contestant: name parts, official and gun times, and a collection of checkpoint
' times. Each property raises a change notification through the base class when it is set.
' Contestants travel as text. CreatePayload flattens the fields and checkpoints into a semicolon
' list, ToSyncString and ToAddString wrap that list in the header/footer frame with an update or
' add command, and the string constructor parses a payload back. Whenever checkpoints are
' refilled, through Merge or parsing, GenerateLapsString recomputes the lap counters and summary
' text, and their setters in turn notify LapcounterDisplayString.
Imports System.Collections.ObjectModel
Namespace Common
Public Class mContestantObject : Inherits mBase

    ''' <summary>
    ''' These are the frame markers of a command string: header, command word, separator, payload,
    ''' footer. ToSyncString and ToAddString insert the same "#" as a literal rather than reading
    ''' CommandPayloadSeperator.
    ''' </summary>
    Public Const CommandHeader = "*#%"
    Public Const CommandFooter = "%*#"
    Public Const CommandPayloadSeperator = "#"

#Region " Properties "
    Private _DisplayLapcounter As Boolean = False
    Private _Place As Integer = 0
    ''' <summary>
    ''' Starts at -1 until it is set; the parsing constructor always overwrites it from the first
    ''' field.
    ''' </summary>
    Private _BibNumber As Integer = -1
    Private _FirstName As String = ""
    Private _LastName As String = ""
    Private _MiddelName As String = ""
    Private _Affiliation As String = ""
    Private _Categorie As String = ""
    Private _Distance As String = ""
    Private _LapDistance As Integer = 0
    Private _GunResult As String
    Private _Result As String
    Private _GunResultTimespan As TimeSpan
    Private _ResultTimespan As TimeSpan
    ''' <summary>
    ''' Created empty for each instance. Merge clears and refills this same collection instead of
    ''' replacing it, so whatever holds the collection keeps seeing the current checkpoints.
    ''' </summary>
    Private _Checkpoints As New ObservableCollection(Of mCheckpointObject)
    Private _bRemove As Boolean = False
    Private _DebugData As String = ""
    Private _LapsString As String = ""
    Private _LastLapTime As String = ""
    ''' <summary>
    ''' Both lap counters start at 1, so LapcounterDisplayString shows FINISH until
    ''' GenerateLapsString has run.
    ''' </summary>
    Private _CurrentLap As Integer = 1
    Private _TotalLaps As Integer = 1
    Private _LapCorrection As Integer = 0
    Public Property Place() As Integer
        Get
            Return _Place
        End Get
        Set(ByVal Value As Integer)
            _Place = Value
            OnPropertyChanged("Place")
        End Set
    End Property
    Public Property BibNumber() As Integer
        Get
            Return _BibNumber
        End Get
        Set(ByVal Value As Integer)
            _BibNumber = Value
            OnPropertyChanged("BibNumber")
        End Set
    End Property
    Public Property FirstName() As String
        Get
            Return _FirstName
        End Get
        Set(ByVal Value As String)
            _FirstName = Value
            OnPropertyChanged("FirstName")
        End Set
    End Property
    Public Property LastName() As String
        Get
            Return _LastName
        End Get
        Set(ByVal value As String)
            _LastName = value
            OnPropertyChanged("LastName")
        End Set
    End Property
    Public Property MiddelName() As String
        Get
            Return _MiddelName
        End Get
        Set(ByVal value As String)
            _MiddelName = value
            OnPropertyChanged("MiddelName")
        End Set
    End Property
    Public ReadOnly Property FullName() As String
        Get

            ' Joins the non-empty name parts with single spaces, e.g. "F", "", "L" gives "F L",
            ' and a first name alone gives "F".
            Dim sFullname As String = ""
            'Voornaam
            If _FirstName <> "" Then
                sFullname &= _FirstName & " "
            End If
            'Tussenvoegsel
            If _MiddelName <> "" Then
                sFullname &= _MiddelName & " "
            End If
            'Achternaam
            If _LastName <> "" Then
                sFullname &= _LastName
            End If

            'Trim node soms komen mensen zonder achternaam door.
            Return Trim(sFullname)

        End Get
    End Property
    Public Property Affiliation() As String
        Get
            Return _Affiliation
        End Get
        Set(ByVal Value As String)
            _Affiliation = Value
            OnPropertyChanged("Affiliation")
        End Set
    End Property
    Public Property Categorie() As String
        Get
            Return _Categorie
        End Get
        Set(ByVal Value As String)
            _Categorie = Value
            OnPropertyChanged("Categorie")
        End Set
    End Property
    Public Property Distance() As String
        Get
            Return _Distance
        End Get
        Set(ByVal Value As String)
            _Distance = Value
            OnPropertyChanged("Distance")
        End Set
    End Property
    Public Property GunResult() As String
        Get
            Return _GunResult
        End Get
        Set(ByVal Value As String)
            _GunResult = Value
            OnPropertyChanged("GunResult")
        End Set
    End Property
    Public Property GunResultTimespan() As TimeSpan
        Get
            Return _GunResultTimespan
        End Get
        Set(ByVal Value As TimeSpan)
            _GunResultTimespan = Value
            OnPropertyChanged("GunResultTimespan")
        End Set
    End Property
    Public Property Result() As String
        Get
            Return _Result
        End Get
        Set(ByVal Value As String)
            _Result = Value
            OnPropertyChanged("Result")
        End Set
    End Property
    Public Property ResultTimespan() As TimeSpan
        Get
            Return _ResultTimespan
        End Get
        Set(ByVal Value As TimeSpan)
            _ResultTimespan = Value
            OnPropertyChanged("ResultTimespan")
        End Set
    End Property
    Public Property Checkpoints() As ObservableCollection(Of mCheckpointObject)
        Get
            Return _Checkpoints
        End Get
        Set(ByVal Value As ObservableCollection(Of mCheckpointObject))
            ' Replacing the collection also notifies LapsString, but the text itself is recomputed
            ' only by GenerateLapsString.
            _Checkpoints = Value
            OnPropertyChanged("Checkpoints")
            OnPropertyChanged("LapsString")
        End Set
    End Property
    Public Property LapsString() As String
        Get
            Return _LapsString
        End Get
        Set(ByVal value As String)
            _LapsString = value
            OnPropertyChanged("LapsString")
        End Set
    End Property
    Public Property bRemove() As Boolean
        Get
            Return _bRemove
        End Get
        Set(ByVal Value As Boolean)
            _bRemove = Value
            OnPropertyChanged("bRemove")
        End Set
    End Property
    Public Property DebugData() As String
        Get
            Return _DebugData
        End Get
        Set(ByVal Value As String)
            ' Each assignment is added as a new line below the earlier text instead of replacing
            ' it, so repeated writes build up a log.
            If _DebugData = "" Then
                _DebugData = Value
            Else
                _DebugData = _DebugData & vbCrLf & Value
            End If
            OnPropertyChanged("DebugData")
        End Set
    End Property
    Public Property LapDistance() As Integer
        Get
            Return _LapDistance
        End Get
        Set(ByVal Value As Integer)
            _LapDistance = Value
            OnPropertyChanged("LapDistance")
        End Set
    End Property
    Public Property LastLapTime() As String
        Get
            Return _LastLapTime
        End Get
        Set(ByVal Value As String)
            _LastLapTime = Value
            OnPropertyChanged("LastLapTime")
            OnPropertyChanged("LapcounterDisplayString")
        End Set
    End Property
    Public Property CurrentLap() As Integer
        Get
            Return _CurrentLap
        End Get
        Set(ByVal value As Integer)
            _CurrentLap = value
            OnPropertyChanged("CurrentLap")
            OnPropertyChanged("LapcounterDisplayString")
        End Set
    End Property
    Public Property TotalLaps() As Integer
        Get
            Return _TotalLaps
        End Get
        Set(ByVal Value As Integer)
            _TotalLaps = Value
            OnPropertyChanged("TotalLaps")
            OnPropertyChanged("LapcounterDisplayString")
        End Set
    End Property
    Public ReadOnly Property LapcounterDisplayString() As String
        Get
            Dim sReturn As String = ""

            ' The text reads as finished whenever the two counters are equal, including 0/0 when
            ' no checkpoint other than "Start" exists. For example, 2 of 3 laps with last time
            ' "10:05" shows "2/3 10:05".
            If CurrentLap = TotalLaps Then
                sReturn = "FINISH: " & LastLapTime
            Else
                sReturn = CurrentLap & "/" & TotalLaps & " " & LastLapTime
            End If

            Return sReturn
        End Get
    End Property

    Public Property DisplayLapcounter() As Boolean
        Get
            Return _DisplayLapcounter
        End Get
        Set(ByVal Value As Boolean)
            ' Unlike the other setters, this one raises no change notification.
            _DisplayLapcounter = Value
        End Set
    End Property

    Public Property LapCorrection() As Integer

        Get

            Return _LapCorrection

        End Get

        Set(ByVal Value As Integer)

            _LapCorrection = Value

            OnPropertyChanged("LapCorrection")


        End Set
    End Property

#End Region


    ''' <summary>
    ''' Walks the checkpoints in collection order. Each result is added to the comma-separated
    ''' LapsString, each checkpoint not named "Start" adds one lap to the total, and each of those
    ''' with a non-empty result counts as completed and becomes the latest lap time. For example,
    ''' Start "00:00", Lap1 "05:10", Lap2 "" gives LapsString "00:00, 05:10, ", TotalLaps 2,
    ''' CurrentLap 1 and LastLapTime "05:10".
    ''' </summary>
    Private Sub GenerateLapsString()

        'generate string
        Dim CpStr As String = ""


        Dim iCurrentLap As Integer = 0
        Dim iTotalLaps As Integer = 0
        Dim sCurrentLapTime As String = ""

        For Each cp As mCheckpointObject In Checkpoints

            If CpStr = "" Then
                CpStr = cp.CheckpointResult
            Else
                CpStr = CpStr & ", " & cp.CheckpointResult
            End If

            ' A checkpoint named "Start" is left out of the lap counts, while every other
            ' checkpoint counts as one lap.
            If cp.CheckpointName <> "Start" Then
                iTotalLaps = iTotalLaps + 1
                If cp.CheckpointResult <> "" Then
                    iCurrentLap = iCurrentLap + 1
                    sCurrentLapTime = cp.CheckpointResult
                End If
            End If

        Next

        ' Each counter setter also notifies LapcounterDisplayString, so observers can briefly see
        ' the new CurrentLap together with the old TotalLaps.
        CurrentLap = iCurrentLap

        'update
        TotalLaps = iTotalLaps
        LastLapTime = sCurrentLapTime


        ' A contestant whose checkpoints all have empty results shows " - " instead of an empty
        ' string.
        If CpStr = "" Then
            CpStr = " - "
        End If

        LapsString = CpStr

    End Sub

    'IMPLODE FROM OTHER CLASS
    Public Sub Merge(ByVal cs As mContestantObject)

        ' Copies the descriptive and timing fields but not BibNumber, Place, LapDistance or
        ' DisplayLapcounter, so the target keeps its own bib and lap settings. Each assignment
        ' raises its own change notification.
        FirstName = cs.FirstName
        LastName = cs.LastName
        MiddelName = cs.MiddelName
        Affiliation = cs.Affiliation
        Categorie = cs.Categorie
        Distance = cs.Distance
        GunResultTimespan = cs.GunResultTimespan
        GunResult = cs.GunResult
        ResultTimespan = cs.ResultTimespan
        Result = cs.Result
        LapCorrection = cs.LapCorrection


        ' Each checkpoint is copied into a new mCheckpointObject, so the two contestants never
        ' share checkpoint instances. The laps text is then rebuilt from the copied list.
        Checkpoints.Clear()
        For Each mCheckpoint As mCheckpointObject In cs.Checkpoints
            Checkpoints.Add(New mCheckpointObject(mCheckpoint.CheckpointName, mCheckpoint.CheckpointResult, mCheckpoint.CheckpointResultTimespan))
        Next

        GenerateLapsString()

    End Sub

    'EXPLODE TO OTHER CLASS
    Public Function ToSyncString() As String

        Dim sSyncString As String

        Dim sCommand As String = "UPDATECONTESTANT"
        Dim sPayload As String = CreatePayload()

        ' The update and add frames differ only in the command word, e.g. "*#%UPDATECONTESTANT#" +
        ' payload + "%*#".
        sSyncString = CommandHeader & sCommand & "#" & sPayload & CommandFooter

        Return sSyncString
    End Function

    Public Function ToAddString() As String

        Dim sSyncString As String

        Dim sCommand As String = "ADDCONTESTANT"
        Dim sPayload As String = CreatePayload()

        ' Produces the same frame as ToSyncString, but with the ADDCONTESTANT command.
        sSyncString = CommandHeader & sCommand & "#" & sPayload & CommandFooter

        Return sSyncString

    End Function

    ''' <summary>
    ''' Lays out eleven semicolon-terminated fields in the order the string constructor reads them:
    ''' bib, lap correction, first, middle and last name, distance, category, affiliation, result
    ''' ticks, gun ticks and lap distance. The checkpoints follow as name^milliseconds joined by
    ''' "$", e.g. "12;0;F;;L;10K;M;C;0;0;400;Start^0$Lap1^95000". Field values must not contain ";",
    ''' "$" or "^", or the parser will split them wrongly.
    ''' </summary>
    Public Function CreatePayload() As String

        Dim sRuturn As String = ""

        sRuturn = BibNumber & ";" & LapCorrection & ";" & FirstName & ";" & MiddelName & ";" & LastName & ";" & Distance & ";" & Categorie & ";" & Affiliation & ";" & ResultTimespan.Ticks & ";" & GunResultTimespan.Ticks & ";" & LapDistance & ";"

        ' iCount starts at the default 0, so the first checkpoint gets no leading "$".
        Dim iCount As Integer

        For Each cp As mCheckpointObject In Checkpoints

            Dim iTotalMillis As Integer = 0

            Try
                ' Ticks are divided down to whole milliseconds to fit an Integer. If the
                ' conversion throws, for instance on overflow beyond about 24.8 days, the
                ' checkpoint is sent as 0.
                iTotalMillis = cp.CheckpointResultTimespan.Ticks / 10000
            Catch ex As Exception

            End Try

            If iCount = 0 Then
                sRuturn = sRuturn & cp.CheckpointName & "^" & iTotalMillis
            Else
                sRuturn = sRuturn & "$" & cp.CheckpointName & "^" & iTotalMillis
            End If

            iCount = iCount + 1

        Next

        Return sRuturn
    End Function

    ''' <summary>
    ''' Renders a time as [d ][h:]mm:ss and rounds any fractional second up. For example,
    ''' 1:02:03.250 becomes "1:02:04", 4 minutes 7 seconds becomes "04:07", and 1 day 2 h 3 min 4 s
    ''' becomes "1d 02:03:04". A zero or negative time gives "" when bShowNoTime is False; with the
    ''' default True, zero shows "00:00".
    ''' </summary>
    Public Function FormatResult(ByVal tsResultTimespan As TimeSpan, Optional ByVal bShowNoTime As Boolean = True) As String

        Dim sResult As String = ""

        If tsResultTimespan.Ticks > 0 Or bShowNoTime Then

            Dim sHours As String = ""

            Dim tsResult = tsResultTimespan

            If tsResult.Milliseconds > 0 Then
                tsResult = tsResult.Add(New TimeSpan(0, 0, 1))
            End If

            If tsResult.Days = 0 Then
                If tsResult.Hours > 0 Then
                    sHours = tsResult.Hours & ":"
                End If
            Else
                sHours = tsResult.Days & "d " & Make2(tsResult.Hours) & ":"
            End If

            sResult = sHours & Make2(tsResult.Minutes) & ":" & Make2(tsResult.Seconds)

        End If

        Return sResult

    End Function
    Private Function GetMiliSeconds(ByVal Milli As Integer) As String

        Return ""
    End Function
    Private Function Make3(ByVal sIn As String) As String
        Dim sRuturn As String = sIn
        Do While Len(sRuturn) < 3
            sRuturn = "0" & sRuturn
        Loop
        Return sRuturn
    End Function
    Private Function Make2(ByVal sIn As String) As String
        ' Pads to two digits. The Integer arguments passed in by FormatResult are converted to
        ' strings implicitly.
        Dim sRuturn As String = sIn
        If Len(sRuturn) < 2 Then
            sRuturn = "0" & sRuturn
        End If
        Return sRuturn
    End Function

    Public Sub New()
        MyBase.New()

    End Sub

    Public Sub New(ByVal StringToParse As String)
        MyBase.New()

        ' Expects a CreatePayload string without the command frame and with at least twelve
        ' fields. A bad bib, time or lap distance throws out of the constructor, while a
        ' non-numeric or missing lap correction is ignored.
        Dim s() As String = StringToParse.Split(";")

        BibNumber = CInt(s(0))

        Try
            If IsNumeric(s(1)) Then
                LapCorrection = CInt(s(1))
            End If
        Catch ex As Exception

        End Try

        FirstName = s(2)
        MiddelName = s(3)
        LastName = s(4)
        Distance = s(5)
        Categorie = s(6)
        Affiliation = s(7)
        ResultTimespan = New TimeSpan(CLng(s(8)))
        GunResultTimespan = New TimeSpan(CLng(s(9)))
        LapDistance = CInt(s(10))

        ' The display texts are rebuilt from the times with bShowNoTime False, so a zero time
        ' gives an empty result.
        Result = FormatResult(ResultTimespan, False)
        GunResult = FormatResult(GunResultTimespan, False)

        Try

            Dim sLaps() As String = s(11).Split("$")

            For Each str As String In sLaps
                If str <> "" Then

                    ' Entries arrive as name^millis (see CreatePayload); the result text is rebuilt
                    ' from the time.
                    Dim sCP() As String = str.Split("^")
                    ' Milliseconds are turned back into ticks at 10000 per millisecond, so 95000
                    ' becomes 1:35.
                    Dim tsCP As New TimeSpan(CLng(sCP(1)) * 10000)
                    Checkpoints.Add(New mCheckpointObject(sCP(0), FormatResult(tsCP, False), tsCP))
                End If
            Next

            DebugData = LapsString

        Catch ex As Exception
            ' A parse failure stops reading any further checkpoints, keeps those already added,
            ' and records the exception message in DebugData.
            DebugData = ex.Message
        End Try

        ' Runs even after a parse failure, so the lap counters reflect whatever checkpoints were
        ' read.
        GenerateLapsString()


    End Sub

    Public Overrides Function ToString() As String
        ' For example, bib 12 with full name "F L" gives "12 F L".
        Return BibNumber & " " & FullName
    End Function


End Class
End Namespace
