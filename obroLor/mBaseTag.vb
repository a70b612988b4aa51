' Turns one raw reader string into a tag ID, a tag time and a tag type, and offers formatted text
' of these for data binding through the OnPropertyChanged notifications inherited from mBase.
' Every constructor stores the raw string in the backing fields first and then calls DoParse.
' DoParse chooses the layout by string length: 36 characters give a finish tag, 30 give a start
' tag, and any other length leaves the type Unknown. The two date converters read fixed character
' positions and add them to 1 January 2000. Clone and the copy constructor both re-parse
' OriginalTag rather than copying the parsed values.
Imports System.Windows

' The one tag class of the suite: built into DalleNix (DalleNix.vbproj links this file) as
' DalleNix.Common.mBaseTag, which obroLor uses through its DalleNix.Common import.
Namespace Common
Public Class mBaseTag
    Inherits mBase

#Region "Properties"

    ''' <summary>
    ''' Holds the raw string exactly as given; setting it later does not re-run DoParse, so TagID,
    ''' TagTime and TagType keep their old values.
    ''' </summary>
    Public Property OriginalTag() As String
        Get
            Return _OriginalTag
        End Get
        Set(ByVal value As String)
            _OriginalTag = value
            OnPropertyChanged("OriginalTag")
        End Set
    End Property
    Private _OriginalTag As String


    ''' <summary>
    ''' DoParse writes _TagID directly, so parsing raises no notification; this setter notifies
    ''' TagIDString so that bound formatted text refreshes.
    ''' </summary>
    Public Property TagID() As Long
        Get
            Return _TagID
        End Get
        Set(ByVal value As Long)
            _TagID = value
            OnPropertyChanged("TagIDString")
        End Set
    End Property
    Private _TagID As Long

    Public ReadOnly Property TagIDString() As String
        Get
            ' Lower-case hex, left-padded to 12 characters, so 255 gives "0000000000ff"; the -1
            ' returned by a failed hex parse gives "ffffffffffffffff", since padding never
            ' truncates.
            Return FormatTag(TagID.ToString("X").ToLower)
        End Get
    End Property

    Public Property TagTime() As DateTime
        Get
            Return _TagTime
        End Get
        Set(ByVal value As DateTime)
            _TagTime = value
            OnPropertyChanged("TagTimeString")
        End Set
    End Property
    Private _TagTime As DateTime

    Public ReadOnly Property TagTimeString() As String
        Get
            Return ConvertDateToTime(TagTime)
        End Get
    End Property

    Public Property TagType() As enumTagType
        Get
            Return _TagType
        End Get
        Set(ByVal value As enumTagType)
            _TagType = value
            OnPropertyChanged("TagType")
        End Set
    End Property
    ''' <summary>
    ''' Stays Unknown when the parsed string is neither 30 nor 36 characters long, and ToString then
    ''' returns "Unknown Tag".
    ''' </summary>
    Private _TagType As enumTagType = enumTagType.Unknown

    Public Property Checkpoint() As String
        Get
            Return _Checkpoint
        End Get
        Set(ByVal value As String)
            _Checkpoint = value
            OnPropertyChanged("Checkpoint")
        End Set
    End Property
    Private _Checkpoint As String = ""

    Public Property IsManualTag() As Boolean
        Get
            Return _IsManualTag
        End Get
        Set(ByVal value As Boolean)
            _IsManualTag = value
            OnPropertyChanged("IsManualTag")
            ' ManualTagVisibility has no setter of its own, so it is notified here.
            OnPropertyChanged("ManualTagVisibility")
        End Set
    End Property
    Private _IsManualTag As Boolean = False

    Public ReadOnly Property ManualTagVisibility() As Visibility
        Get
            If (IsManualTag) Then Return Visibility.Visible Else Return Visibility.Collapsed
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Left-pads with zeros up to 12 characters; input already 12 or more characters long is
    ''' returned unchanged.
    ''' </summary>
    Private Function FormatTag(ByVal sIn As String) As String
        Dim sTemp As String = sIn
        While (Len(sTemp) < 12)
            sTemp = "0" + sTemp
        End While
        Return sTemp
    End Function

    ''' <summary>
    ''' Parses base-16 text; any exception from Convert.ToInt64, such as one caused by non-hex
    ''' characters, yields -1 instead.
    ''' </summary>
    Private Function ConvertHextToInt(ByVal sIn As String) As Long
        Dim i As Long = -1
        Try
            i = Convert.ToInt64(sIn, 16)
        Catch ex As Exception

        End Try
        Return i
    End Function

    ''' <summary>
    ''' Mid is 1-based. For 36 characters the ID is characters 5 to 16 and the time is characters 21
    ''' to 34; for 30 characters only the time is read, from characters 9 to 26, and TagID stays 0.
    ''' </summary>
    Private Sub DoParse(ByVal StringToParse As String)
        Dim d1 As Long
        Dim TagString As String
        Select Case Len(StringToParse)
            Case 36 'Finish
                TagString = Mid(StringToParse, 21, 14)
                _TagID = ConvertHextToInt(Mid(StringToParse, 5, 12))
                _TagTime = ConvertTAGtoDate((TagString))
                _TagType = enumTagType.FinishTag
                If Mid(StringToParse, 3, 2) = "99" Then
                    ' Goes through the property so the manual-tag visibility is notified; nothing
                    ' here ever sets the flag back to False, so a value set beforehand survives
                    ' parsing.
                    IsManualTag() = True
                End If
            Case 30
                TagString = Mid(StringToParse, 9, 18)
                _TagType = enumTagType.StartTag
                _TagTime = ConvertStartTAGtoDate((TagString))
        End Select
    End Sub

    ''' <summary>
    ''' Reads the 14-character time as year (1-2), month (3-4), day (5-6), hour (7-8), minute
    ''' (9-10), second (11-12) and two hex digits (13-14). A field that fails to convert stays 0, so
    ''' the date falls back to January, the 1st, year 2000 or midnight for that part.
    ''' </summary>
    Private Function ConvertTAGtoDate(ByVal strInput As String) As DateTime
        Dim strMillisec As String = "0"
        Dim MyTime As String = strInput & " - "

        ' 1-1-2000 reads the same whether the culture puts day or month first.
        Dim tDate As DateTime = CDate("1-1-2000")
        Dim iDay As Integer = 0
        Dim iMonth As Integer = 0
        Dim iYear As Integer = 0
        Dim iHour As Integer = 0
        Dim iMin As Integer = 0
        Dim iSec As Integer = 0
        Dim iMilliSec As Integer = 0

        'Get Milliseconds
        Try
            strMillisec = Mid(strInput, 13, 2)
            ' Appends "0" to the decimal value of the hex pair, multiplying by ten: "1A" gives 26,
            ' then "260", which is 260 milliseconds.
            strMillisec = CInt(Convert.ToInt32(strMillisec, 16) & "0")
        Catch ex As Exception
            strMillisec = "0"
        End Try

        'Day
        Try
            iDay = CInt(Mid(strInput, 5, 2)) - 1
        Catch ex As Exception
            'Not possible
        End Try

        'Month
        Try
            iMonth = CInt(Mid(strInput, 3, 2)) - 1
        Catch ex As Exception
            'Not possible
        End Try

        'Year
        Try
            iYear = CInt(Mid(strInput, 1, 2))
        Catch ex As Exception
            'Not possible
        End Try

        'Hour
        Try
            iHour = CInt(Mid(strInput, 7, 2))
        Catch ex As Exception
            'Not possible
        End Try

        'Min
        Try
            iMin = CInt(Mid(strInput, 9, 2))
        Catch ex As Exception
            'Not possible
        End Try

        'Sec
        Try
            iSec = CInt(Mid(strInput, 11, 2))
        Catch ex As Exception
            'Not possible
        End Try

        'MilliSec
        Try
            iMilliSec = CInt(strMillisec)
        Catch ex As Exception
            'Not possible
        End Try

        'Now create the Date
        Try
            ' Days are added before months, so "240315" goes 1 Jan 2000, then +14 days to 15 Jan,
            ' +2 months to 15 Mar, +24 years to 15 Mar 2024. If an add throws, the date built so
            ' far is returned.
            tDate = tDate.AddDays(iDay)
            tDate = tDate.AddMonths(iMonth)
            tDate = tDate.AddYears(iYear)
            tDate = tDate.AddHours(iHour)
            tDate = tDate.AddMinutes(iMin)
            tDate = tDate.AddSeconds(iSec)
            tDate = tDate.AddMilliseconds(iMilliSec)
        Catch ex As Exception
            'Not possible
        End Try

        Return tDate
    End Function


    ''' <summary>
    ''' Same method as ConvertTAGtoDate over the 18-character start layout: date in characters 1 to
    ''' 6, characters 7 and 8 skipped, hour, minute and second in 9 to 14, hex pair in 15 and 16,
    ''' and characters 17 and 18 unread.
    ''' </summary>
    Private Function ConvertStartTAGtoDate(ByVal strInput As String) As DateTime
        Dim strMillisec As String = "0"
        Dim MyTime As String = strInput & " - "

        Dim tDate As DateTime = CDate("1-1-2000")
        Dim iDay As Integer = 0
        Dim iMonth As Integer = 0
        Dim iYear As Integer = 0
        Dim iHour As Integer = 0
        Dim iMin As Integer = 0
        Dim iSec As Integer = 0
        Dim iMilliSec As Integer = 0

        'Get Milliseconds
        Try
            strMillisec = Mid(strInput, 15, 2)
            strMillisec = CInt(Convert.ToInt32(strMillisec, 16) & "0")
        Catch ex As Exception
            strMillisec = "0"
        End Try

        'Day
        Try
            iDay = CInt(Mid(strInput, 5, 2)) - 1
        Catch ex As Exception
            'Not possible
        End Try

        'Month
        Try
            iMonth = CInt(Mid(strInput, 3, 2)) - 1
        Catch ex As Exception
            'Not possible
        End Try

        'Year
        Try
            iYear = CInt(Mid(strInput, 1, 2))
        Catch ex As Exception
            'Not possible
        End Try

        'Hour
        Try
            iHour = CInt(Mid(strInput, 9, 2))
        Catch ex As Exception
            'Not possible
        End Try

        'Min
        Try
            iMin = CInt(Mid(strInput, 11, 2))
        Catch ex As Exception
            'Not possible
        End Try

        'Sec
        Try
            iSec = CInt(Mid(strInput, 13, 2))
        Catch ex As Exception
            'Not possible
        End Try

        'MilliSec
        Try
            iMilliSec = CInt(strMillisec)
        Catch ex As Exception
            'Not possible
        End Try

        'Now create the Date
        Try
            tDate = tDate.AddDays(iDay)
            tDate = tDate.AddMonths(iMonth)
            tDate = tDate.AddYears(iYear)
            tDate = tDate.AddHours(iHour)
            tDate = tDate.AddMinutes(iMin)
            tDate = tDate.AddSeconds(iSec)
            tDate = tDate.AddMilliseconds(iMilliSec)
        Catch ex As Exception
            'Not possible
        End Try

        Return tDate
    End Function

    Private Function ConvertDateToTime(ByVal tDate As DateTime) As String
        ' "d" is the culture's short date pattern, so the date part varies by locale while the
        ' time is always 24-hour with three fractional digits, for example "15/03/2024
        ' 10:20:30.260".
        Return Format(tDate, "d") & " " & Format(tDate, "HH:mm:ss") & "." & Format(tDate, "fff")
    End Function

    Public Overloads Function Clone() As mBaseTag
        ' Re-parses from the raw string and checkpoint; IsManualTag is copied afterwards because
        ' it may have been set through the property and not by parsing.
        Return New mBaseTag(Me.OriginalTag, Me.Checkpoint) With {.IsManualTag = Me.IsManualTag}
    End Function


    ''' <summary>
    ''' Backing fields are set directly so that no change notifications fire before parsing.
    ''' </summary>
    Public Sub New(ByVal ParseString As String)
        _OriginalTag = ParseString
        DoParse(ParseString)
    End Sub

    Public Sub New(ByVal ParseString As String, ByVal sCheckPoint As String)
        _OriginalTag = ParseString
        _Checkpoint = sCheckPoint
        DoParse(ParseString)
    End Sub

    Public Sub New(ByVal LibTag As DalleNix.Common.mBaseTag)
        _OriginalTag = LibTag.OriginalTag
        _Checkpoint = LibTag.Checkpoint
        ' Set before DoParse, which can only turn the flag on, so the copied value is kept.
        IsManualTag = LibTag.IsManualTag
        DoParse(_OriginalTag) 'This way we can take ownership of this object in saying that it is ours.
    End Sub


    ''' <summary>
    ''' Finish tags give "id::time" or "id::checkpoint::time", start tags give "Start::time", and
    ''' anything else gives "Unknown Tag".
    ''' </summary>
    Public Overrides Function ToString() As String
        ToString = ""
        Select Case _TagType
            Case enumTagType.FinishTag
                If Checkpoint = "" Then
                    ToString = TagIDString & "::" & TagTimeString
                Else
                    ToString = TagIDString & "::" & Checkpoint & "::" & TagTimeString
                End If
            Case enumTagType.StartTag
                ToString = "Start::" & TagTimeString
            Case Else
                ToString = "Unknown Tag"
        End Select
    End Function


End Class
End Namespace
