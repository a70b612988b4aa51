' Holds one contestant's race data and turns it into a framed text command or back again.
' CreatePayload writes fifteen semicolon-separated fields in a fixed order. ToSyncString and
' ToDeleteString wrap those fields in the header, command name, separator and footer. The string
' constructor reads the same fields back by position, but it expects the bare payload without the
' framing. Merge copies another instance's data into this one.
Imports SplitTimeLib.Common

Public Class Contestant
    ''' <summary>
    ''' CommandObject.ParsePayload takes the text between the first header and the first footer, and
    ''' splits the command from the payload at the first "#".
    ''' </summary>
    Public Const CommandHeader As String = "*#%"
    Public Const CommandFooter As String = "%*#"
    Public Const CommandPayloadSeperator As String = "#"

    Public Property Tag As String = ""
    Public Property StartnumberPrefix As String = ""
    Public Property Startnumber As Integer = -1
    Public Property FirstName As String = ""
    Public Property LastName As String = ""
    Public Property MiddelName As String = ""
    ''' <summary>
    ''' Empty parts are skipped and Trim drops the trailing space, so First "Ann", Middle "" and
    ''' Last "Lee" gives "Ann Lee".
    ''' </summary>
    Public ReadOnly Property FullName As String
        Get
            Dim Sum As String = ""
            If _FirstName <> "" Then Sum = Sum & _FirstName & " "
            If _MiddelName <> "" Then Sum = Sum & _MiddelName & " "
            If _LastName <> "" Then Sum = Sum & _LastName
            Return Trim(Sum)
        End Get
    End Property
    Public Property Affiliation As String = ""
    Public Property Category As String = ""
    Public Property Distance As String = ""
    Public Property Status As ContestantState = ContestantState.Idle
    Public Property LapsTotal As Integer = 0
    Public Property LapCurrent As Integer = 0
    ''' <summary>
    ''' With LapsTotal 10 and LapCurrent 3 this gives 7. Nothing clamps it, so it goes negative once
    ''' LapCurrent passes LapsTotal.
    ''' </summary>
    Public ReadOnly Property LapsCountDown As Integer
        Get
            Return LapsTotal - LapCurrent
        End Get
    End Property
    Public Property TimeFormat As TagFormatStyle = TagFormatStyle.IAAFRules
    Public Property LapTimes As List(Of String) = New List(Of String)
    ''' <summary>
    ''' Joins the entries with ", ", so "1:02" and "1:05" give "1:02, 1:05". The string constructor
    ''' splits on the same joiner, so a lap time that itself contains ", " comes back as two
    ''' entries.
    ''' </summary>
    Public ReadOnly Property LapTimesString As String
        Get
            Dim R As String = ""
            For Each Value As String In LapTimes
                If R = "" Then
                    R = Value
                Else
                    R = R & ", " & Value
                End If
            Next
            Return R
        End Get
    End Property
    Public Property Starttime As DateTime
    Public Property FinishTime As DateTime
    Public Property ResultString As String = ""
    Public Property OriginalString As String = ""

    ''' <summary>
    ''' Startnumber and OriginalString are not copied, so this instance keeps its own values for
    ''' them.
    ''' </summary>
    Public Sub Merge(ByVal cs As Contestant)
        Me.Tag = cs.Tag
        Me.StartnumberPrefix = cs.StartnumberPrefix
        Me.FirstName = cs.FirstName
        Me.LastName = cs.LastName
        Me.MiddelName = cs.MiddelName
        Me.Affiliation = cs.Affiliation
        Me.Category = cs.Category
        Me.Distance = cs.Distance
        Me.Status = cs.Status
        Me.LapsTotal = cs.LapsTotal
        Me.LapCurrent = cs.LapCurrent
        Me.TimeFormat = cs.TimeFormat
        ' Copying entry by entry keeps this instance's own list object instead of taking a
        ' reference to the list held by cs.
        Me.LapTimes.Clear()
        For Each Value As String In cs.LapTimes
            Me.LapTimes.Add(Value)
        Next
        Me.Starttime = cs.Starttime
        Me.FinishTime = cs.FinishTime
        Me.ResultString = cs.ResultString
    End Sub

    Public Function ToSyncString() As String
        Dim Cmd As String = "UPDATECONTESTANT"
        Dim Payload As String = CreatePayload()
        Return CommandHeader & Cmd & CommandPayloadSeperator & Payload & CommandFooter
    End Function

    Public Function ToDeleteString() As String
        Dim Cmd As String = "DELETECONTESTANT"
        Dim Payload As String = CreatePayload()
        Return CommandHeader & Cmd & CommandPayloadSeperator & Payload & CommandFooter
    End Function

    ''' <summary>
    ''' Fields are located only by their position after splitting on ";". A text field that contains
    ''' ";" shifts every later field when it is parsed.
    ''' </summary>
    Private Function CreatePayload() As String
        'Startnumber(int);Tag(string);FirstName(string);MiddelName(string);LastName(string);Distance(string);Category(string);Affiliation(string);Status(int);ResultString(string);LapCurrent(int);LapsTotal(int);LapTimes(string);Starttime(Timeticks);Status(int)
        Dim SendString As String = ""
        ' Status appears twice, at position 8 and again at position 14. Starttime is written as
        ' raw Ticks so the constructor can rebuild it exactly.
        SendString = CStr(Startnumber) & ";" & _
            Tag & ";" & _
            FirstName & ";" & _
            MiddelName & ";" & _
            LastName & ";" & _
            Distance & ";" & _
            Category & ";" & _
            Affiliation & ";" & _
            CStr(Status) & ";" & _
            ResultString & ";" & _
            CStr(LapCurrent) & ";" & _
            CStr(LapsTotal) & ";" & _
            LapTimesString & ";" & _
            Starttime.Ticks & ";" & _
            Status
        Return SendString
    End Function

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Convertion form UpdateContestant command retohex async object
    ''' </summary>
    Public Sub New(ByVal StringToParse As String)
        ' Startnumber(int);Tag(string);FirstName(string);MiddelName(string);LastName(string);Distance(string);Category(string);
        'Affiliation(string);Status(int);ResultString(string);LapCurrent(int);LapsTotal(int);LapTimes(string);Starttime(Timeticks);Status(int)
        Dim ParsedStrings() As String = StringToParse.Split(New Char() {";"c})
        ' Fields 0 to 12 are converted implicitly and are not guarded. Text that has fewer than 13
        ' fields, or non-numeric text in a numeric field, throws out of the constructor.
        Me.Startnumber = ParsedStrings(0)
        Me.Tag = ParsedStrings(1)
        Me.FirstName = ParsedStrings(2)
        Me.MiddelName = ParsedStrings(3)
        Me.LastName = ParsedStrings(4)
        Me.Distance = ParsedStrings(5)
        Me.Category = ParsedStrings(6)
        Me.Affiliation = ParsedStrings(7)
        Me.Status = ParsedStrings(8)
        Me.ResultString = ParsedStrings(9)
        Me.LapCurrent = ParsedStrings(10)
        Me.LapsTotal = ParsedStrings(11)
        Dim CurrentLapTimes As String = ParsedStrings(12)
        ' Splitting on ", " matches the joiner used by LapTimesString. An empty field yields no
        ' entries.
        Dim StringLapsParsed() As String = If(CurrentLapTimes = "", New String() {}, CurrentLapTimes.Split(New String() {", "}, StringSplitOptions.None))
        Me.LapTimes.Clear()
        For Each StringValue As String In StringLapsParsed
            Me.LapTimes.Add(StringValue)
        Next
        Try
            ' The ticks string is converted to a Long. If the field is missing or invalid, the
            ' exception is swallowed and Starttime keeps its default value.
            Me.Starttime = New DateTime(ParsedStrings(13))
        Catch ex As Exception

        End Try
        ' Field 14 overrides the status already read from field 8. If field 14 is missing or
        ' cannot be converted, the error is swallowed and the field 8 value stays.
        Try
            If IsNumeric(ParsedStrings(14)) Then
                ' Each Case compares against the enum's number as a string, so "2" can match but
                ' "02" cannot.
                Select Case ParsedStrings(14)
                    Case CStr(ContestantState.Idle)
                        Me.Status = ContestantState.Idle
                    Case CStr(ContestantState.Started)
                        Me.Status = ContestantState.Started
                    Case CStr(ContestantState.Finished)
                        Me.Status = ContestantState.Finished
                    Case CStr(ContestantState.DQ)
                        Me.Status = ContestantState.DQ
                    Case CStr(ContestantState.DNS)
                        Me.Status = ContestantState.DNS
                    Case CStr(ContestantState.DNF)
                        Me.Status = ContestantState.DNF
                    ' A number that matches no known state falls back to Idle rather than being
                    ' stored as given.
                    Case Else
                        Me.Status = ContestantState.Idle
                End Select
            Else
                Me.Status = ParsedStrings(14)
            End If
        Catch ex As Exception

        End Try
        ' Keeps the exact text that was parsed. Merge does not copy this field.
        Me.OriginalString = StringToParse
    End Sub

End Class
