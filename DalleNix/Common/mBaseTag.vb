' Represents one timing tag built from its raw string. Each constructor stores that string, and
' optionally a checkpoint, and then passes the string to DoParse. TagID and TagTime are shown
' through derived text properties: TagIDString is 12-digit lowercase hex, and TagTimeString is the
' date and time with milliseconds. The setters for TagID and TagTime notify those derived names so
' bound views refresh. ToString combines the parts according to TagType, and Clone rebuilds a tag
' from the raw string and the checkpoint.
Namespace Common
Partial Public Class mBaseTag : Inherits mBase

#Region "Properties"
    Private _OriginalTag As String
    Private _TagID As Long
    Private _TagTime As DateTime

    ''' <summary>
    ''' Stays Unknown until set. ToString shows "Unknown Tag" for this value and for any type other
    ''' than FinishTag and StartTag.
    ''' </summary>
    Private _TagType As enumTagType = enumTagType.Unknown
    ''' <summary>
    ''' ToString leaves the checkpoint part out while this is still empty.
    ''' </summary>
    Private _Checkpoint As String = ""
    Private _IsManualTag As Boolean = False

    Public Property OriginalTag() As String
        Get
            Return Me._OriginalTag
        End Get
        Set(ByVal Value As String)
            Me._OriginalTag = Value
            Me.OnPropertyChanged("OriginalTag")
        End Set
    End Property
    ''' <summary>
    ''' The setter raises PropertyChanged for TagIDString, not TagID, so bindings to the hex text
    ''' refresh.
    ''' </summary>
    Public Property TagID() As Long
        Get
            Return Me._TagID
        End Get
        Set(ByVal Value As Long)
            Me._TagID = Value
            Me.OnPropertyChanged("TagIDString")
        End Set
    End Property
    ''' <summary>
    ''' Example: TagID 255 gives "ff", which is padded to "0000000000ff". Hex longer than 12 digits,
    ''' such as the 16 digits of a negative ID, is not cut.
    ''' </summary>
    Public ReadOnly Property TagIDString() As String
        Get
            Return Me.FormatTag(Me.TagID.ToString("X").ToLower) 'Convert to hex
        End Get
    End Property
    ''' <summary>
    ''' The setter notifies TagTimeString, the formatted text that views bind to.
    ''' </summary>
    Public Property TagTime() As DateTime
        Get
            Return Me._TagTime
        End Get
        Set(ByVal Value As DateTime)
            Me._TagTime = Value
            Me.OnPropertyChanged("TagTimeString")
        End Set
    End Property
    Public ReadOnly Property TagTimeString() As String
        Get
            Return Me.ConvertDateToTime(Me.TagTime)
        End Get
    End Property
    Public Property TagType() As enumTagType
        Get
            Return Me._TagType
        End Get
        Set(ByVal Value As enumTagType)
            Me._TagType = Value
            Me.OnPropertyChanged("TagType")
        End Set
    End Property

    Public Property IsManualTag() As Boolean
        Get
            Return Me._IsManualTag
        End Get
        Set(ByVal Value As Boolean)
            Me._IsManualTag = Value
            Me.OnPropertyChanged("IsManualTag")
        End Set
    End Property

#Region "Helper object"
    ''' <summary>
    ''' Left-pads with zeros up to 12 characters. Input that is already 12 or longer is returned
    ''' unchanged.
    ''' </summary>
    Private Function FormatTag(ByVal sIn As String) As String
        Dim strRes As String = sIn
        Do While Len(strRes) < 12
            strRes = "0" & strRes
        Loop
        Return strRes
    End Function
    ''' <summary>
    ''' Parses base-16 text; for example, "1A" gives 26. Any conversion failure returns -1.
    ''' </summary>
    Private Function ConvertHextToInt(ByVal sIn As String) As Long
        Dim ResLong As Long = -1
        Try
            ResLong = Convert.ToInt64(sIn, 16)
        Catch ex As Exception

        End Try

        Return ResLong
    End Function
    ''' <summary>
    ''' Reads fixed two-character fields: years after 2000 (chars 1-2), month (3-4), day (5-6), hour
    ''' (7-8), minute (9-10) and second (11-12). Chars 13-14 hold a hex value that becomes
    ''' milliseconds. Each field that fails to parse stays 0, so short or empty input yields 1 Jan
    ''' 2000 plus whatever fields did parse.
    ''' </summary>
    Private Function ConvertTAGtoDate(ByVal strInput As String) As DateTime
        Dim DateRes As DateTime
        Dim iDay, iHour, iMonth, iYear, iMinute, iSecond, iMillisecond As Integer
        Dim sMilliSec As String = "0"

        Dim strX As String = strInput + " - "
        ' Both parts of this base date are 1, so the culture's day/month order does not change it.
        ' Month and day are added as offsets from it, which is why both are reduced by 1 below.
        DateRes = "1-1-2000"
        iDay = 0
        iMonth = 0
        iYear = 0
        iHour = 0
        iMinute = 0
        iSecond = 0
        iMillisecond = 0

        'Get milliseconds
        Try
            sMilliSec = Mid(strInput, 13, 2)
            ' Appending "0" multiplies the hex value by ten; for example, "0C" is 12, which gives
            ' 120 ms.
            sMilliSec = CInt(Convert.ToInt32(sMilliSec, 16) & "0")
        Catch ex As Exception
            sMilliSec = "0"
        End Try

        Try 'Get the int Values of days, months.. etc
            iDay = CInt(Mid(strInput, 5, 2)) - 1
        Catch ex As Exception
        End Try
        Try
            iMonth = CInt(Mid(strInput, 3, 2)) - 1
        Catch ex As Exception

        End Try
        Try
            iYear = CInt(Mid(strInput, 1, 2))
        Catch ex As Exception

        End Try
        Try
            iHour = CInt(Mid(strInput, 7, 2))
        Catch ex As Exception

        End Try
        Try
            iMinute = CInt(Mid(strInput, 9, 2))
        Catch ex As Exception

        End Try
        Try
            iSecond = CInt(Mid(strInput, 11, 2))
        Catch ex As Exception

        End Try
        Try
            iMillisecond = CInt(sMilliSec)
        Catch ex As Exception

        End Try
        'Now add Dates
        Try
            ' Example: "2403150930450C" adds 14 days, 2 months and 24 years to reach 15 Mar 2024,
            ' then the time 09:30:45.120. If any step throws, the assignment never happens and the
            ' base date is returned.
            DateRes = DateRes.AddDays(iDay).AddMonths(iMonth).AddYears(iYear).AddHours(iHour).AddMinutes(iMinute).AddSeconds(iSecond).AddMilliseconds(iMillisecond)
        Catch ex As Exception

        End Try
        Return DateRes
    End Function
    ''' <summary>
    ''' Works like ConvertTAGtoDate, except that chars 7-8 are not read and the time fields move two
    ''' places: hour (9-10), minute (11-12), second (13-14) and hex milliseconds (15-16).
    ''' </summary>
    Private Function ConvertStartTAGtoDate(ByVal strInput As String) As DateTime
        Dim DateRes As DateTime
        Dim iDay, iHour, iMonth, iYear, iMinute, iSecond, iMillisecond As Integer
        Dim sMilliSec As String = "0"

        Dim strX As String = strInput + " - "
        DateRes = "1-1-2000"
        iDay = 0
        iMonth = 0
        iYear = 0
        iHour = 0
        iMinute = 0
        iSecond = 0
        iMillisecond = 0

        'Get milliseconds
        Try
            sMilliSec = Mid(strInput, 15, 2)
            sMilliSec = CInt(Convert.ToInt32(sMilliSec, 16) & "0")
        Catch ex As Exception
            sMilliSec = "0"
        End Try

        Try 'Get the int Values of days, months.. etc
            iDay = CInt(Mid(strInput, 5, 2)) - 1
        Catch ex As Exception
        End Try
        Try
            iMonth = CInt(Mid(strInput, 3, 2)) - 1
        Catch ex As Exception

        End Try
        Try
            iYear = CInt(Mid(strInput, 1, 2))
        Catch ex As Exception

        End Try
        Try
            iHour = CInt(Mid(strInput, 9, 2))
        Catch ex As Exception

        End Try
        Try
            iMinute = CInt(Mid(strInput, 11, 2))
        Catch ex As Exception

        End Try
        Try
            iSecond = CInt(Mid(strInput, 13, 2))
        Catch ex As Exception

        End Try
        Try
            iMillisecond = CInt(sMilliSec)
        Catch ex As Exception

        End Try
        'Now add Dates
        Try
            DateRes = DateRes.AddDays(iDay).AddMonths(iMonth).AddYears(iYear).AddHours(iHour).AddMinutes(iMinute).AddSeconds(iSecond).AddMilliseconds(iMillisecond)
        Catch ex As Exception

        End Try
        Return DateRes
    End Function
    ''' <summary>
    ''' Example: 15 Mar 2024 09:30:45.120 gives the current culture's short date followed by "
    ''' 09:30:45.120", using a 24-hour clock.
    ''' </summary>
    Private Function ConvertDateToTime(ByVal tDate As DateTime) As String
        Return Format(tDate, "d") + " " + Format(tDate, "HH:mm:ss") + "." + Format(tDate, "fff")
    End Function
#End Region

    Public Property Checkpoint() As String
        Get
            Return Me._Checkpoint
        End Get
        Set(ByVal Value As String)
            Me._Checkpoint = Value
            Me.OnPropertyChanged("Checkpoint")
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Rebuilds the tag from OriginalTag and Checkpoint rather than copying fields. Values assigned
    ''' after construction, such as IsManualTag, carry over only if the parse sets them again.
    ''' </summary>
    Public Function Clone() As Common.mBaseTag
        Return (New mBaseTag(Me.OriginalTag, Me.Checkpoint))
    End Function

    ''' <summary>
    ''' Sets the field directly, so no PropertyChanged fires before the parse.
    ''' </summary>
    Public Sub New(ByVal ParseString As String)
        MyBase.New()
        Me._OriginalTag = ParseString
        Me.DoParse(ParseString)
    End Sub

    Public Sub New(ByVal ParseString As String, ByVal sCheckPoint As String)
        MyBase.New()
        Me._OriginalTag = ParseString
        Me._Checkpoint = sCheckPoint 'give it a checkpoint if available
        Me.DoParse(ParseString)
    End Sub

    ''' <summary>
    ''' Example: a FinishTag with TagID 255 and checkpoint "CP1" gives "0000000000ff::CP1::"
    ''' followed by the time text. A StartTag gives "Start::" followed by the time text.
    ''' </summary>
    Public Overrides Function ToString() As String
        Select Case _TagType
            Case enumTagType.FinishTag
                If Checkpoint = "" Then
                    Return Me.TagIDString + "::" + Me.TagTimeString
                Else
                    Return Me.TagIDString + "::" + Checkpoint + "::" + Me.TagTimeString
                End If
            Case enumTagType.StartTag
                Return "Start::" + TagTimeString
            Case Else
                Return "Unknown Tag"
        End Select
    End Function

End Class
End Namespace
