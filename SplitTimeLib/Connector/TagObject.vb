' Holds one reader tag (its ID, its time, a start number and a display format) and raises change
' notifications for data binding. The constructor that takes a raw string stores the line and
' calls ParseTagString. ParseTagString picks a layout by length (36 or 30 characters) and fills
' TagID and TagTime through ConvertTAGtoDate or ConvertStartTAGtoDate. Constructors write backing
' fields directly, so they raise no PropertyChanged, while property setters do. Clone gives an
' independent copy, which ConnectoriPico stores in its lists.
Imports System.ComponentModel
Imports SplitTimeLib.Common

Namespace Connector
Public Class TagObject
    Implements INotifyPropertyChanged
    Private Bag As New Toolbag

#Region "Properties"
    Private _TagID As String = "NotSet"
    Public Property TagID() As String
        Get
            Return _TagID
        End Get
        Set(ByVal value As String)
            _TagID = value
            OnPropertyChanged("TagID")
        End Set
    End Property

    ''' <summary>
    ''' Defaults to the creation time, which stays in place when the raw line has neither recognised
    ''' length.
    ''' </summary>
    Private _TagTime As Date = Now
    Public Property TagTime() As Date
        Get
            Return _TagTime
        End Get
        Set(ByVal value As Date)
            _TagTime = value
            OnPropertyChanged("TagTime")
            OnPropertyChanged("TagTimeString")
        End Set
    End Property

    ''' <summary>
    ''' Set only at creation and never changed, so a Clone gets its own creation time here.
    ''' </summary>
    Private _TagTimeStamp As Date = Now
    Public ReadOnly Property TagTimeStamp() As Date
        Get
            Return _TagTimeStamp
        End Get
    End Property

    Private _StartNumber As Int32 = -1
    Public Property StartNumber() As Int32
        Get
            Return _StartNumber
        End Get
        Set(ByVal value As Int32)
            _StartNumber = value
            OnPropertyChanged("StartNumber")
        End Set
    End Property

    Public ReadOnly Property TagTimeString() As String
        Get
            ' Formats TagTime through Bag with the HHMMSSDD style; Bag is used only here.
            Return Bag.FormatTagTime(TagTime, TagFormatStyle.HHMMSSDD)
        End Get
    End Property

    Private _TagFormatOption As TagFormatStyle = TagFormatStyle.HHMMSSDD
    Public Property TagFormatOption() As TagFormatStyle
        Get
            Return _TagFormatOption
        End Get
        Set(ByVal value As TagFormatStyle)
            _TagFormatOption = value
            OnPropertyChanged("TagFormatOption")
            OnPropertyChanged("TagTimeString")
        End Set
    End Property

    Private _OriginalTag As String = ""
    Public Property OriginalTag() As String
        Get
            Return _OriginalTag
        End Get
        Set(ByVal value As String)
            _OriginalTag = value
            OnPropertyChanged("OriginalTag")
        End Set
    End Property
#End Region

    Public Function Clone() As TagObject
        ' Copies StartNumber, TagFormatOption, TagID and TagTime only: OriginalTag is left empty
        ' and TagTimeStamp is the copy's creation time.
        Dim NewTagObject As New TagObject
        NewTagObject.StartNumber = StartNumber
        NewTagObject.TagFormatOption = TagFormatOption
        NewTagObject.TagID = TagID
        NewTagObject.TagTime = TagTime

        Return NewTagObject
    End Function
#Region "Private functions"
    Private Sub ParseTagString(Tag As String)
        Dim strDate As String
        '== if tag is a real standard tag:

        '123456789012345678901234567890123456
        '012      0000000133002 315144300000
        'Start: 4201##################01
        'Tags:  3  0057436   130 0231512012 00
        If Len(Tag) = 36 Then
            ' For a 36-character tag, the 14 characters from position 21 are the time text and the
            ' 12 from position 5 are the ID, both counted from 1 as Mid$ does.
            strDate = Mid$(Tag, 21, 14)
            _TagID = Mid$(Tag, 5, 12)
            _TagTime = ConvertTAGtoDate(strDate)
        ElseIf Len(Tag) = 30 Then
            'Start: 4209##################
            strDate = Mid$(Tag, 9, 18)
            ' For a 30-character start signal, the ID is the fixed text Start and the time text is
            ' the 18 characters from position 9; any other length leaves TagID as NotSet.
            _TagID = "Start"
            _TagTime = ConvertStartTAGtoDate(strDate)

        End If
    End Sub
    '== convert a tag string to a datetime value
    Private Function ConvertTAGtoDate(strInput As String) As Date

        'Mid(String1, Start of Mid, Count)
        '1-1-2000 - 272300155664

        '21-4-2010 - 12:38:32:65

        Dim ms As String = "0"
        Dim ThisDateString As String = strInput & " - "
        ' Every field is added to this base date; a field that fails to convert stays 0 and adds
        ' nothing.
        Dim ReturnDate As Date = "1-1-2000"
        Dim intDay As Integer = 0
        Dim intMonth As Integer = 0
        Dim intYear As Integer = 0
        Dim intHour As Integer = 0
        Dim intMinute As Integer = 0
        Dim intSecond As Integer = 0
        Dim intMillisecond As Integer = 0

        '== convert microseconds to millisecond
        Try
            ' Characters 13-14 are read as hex and a 0 is appended to the decimal result: hex 1A
            ' gives 26, then the string 260, which is added as 260 milliseconds; bad or missing
            ' hex gives 0.
            ms = Mid(strInput, 13, 2)
            ms = Convert.ToInt32(ms, 16) & "0"
        Catch ex As Exception
            ms = "0"
        End Try

        Try
            ' Day and month are stored minus one because they are offsets from 1 January.
            intDay = CInt(Mid(strInput, 5, 2)) - 1
        Catch ex As Exception

        End Try
        Try
            intMonth = CInt(Mid(strInput, 3, 2)) - 1
        Catch ex As Exception

        End Try
        Try
            intYear = Mid(strInput, 1, 2)
        Catch ex As Exception

        End Try
        Try
            intHour = Mid(strInput, 7, 2)
        Catch ex As Exception

        End Try
        Try
            intMinute = Mid(strInput, 9, 2)
        Catch ex As Exception

        End Try
        Try
            intSecond = Mid(strInput, 11, 2)
        Catch ex As Exception

        End Try
        Try
            intMillisecond = ms
        Catch ex As Exception

        End Try

        ' If any step of the chain throws, ReturnDate keeps the base date.
        Try
            ' Example: text 1004211238321A gives year 10, month offset 3 and day offset 20, so 1
            ' January 2000 becomes 21 January, then 21 April, then 21 April 2010, then
            ' 12:38:32.260. Days are added before months, so a day offset up to 30 stays in
            ' January; AddMonths then clamps the day to the last day of a shorter month.
            ReturnDate = ReturnDate.AddDays(intDay).AddMonths(intMonth).AddYears(intYear).AddHours(intHour).AddMinutes(intMinute).AddSeconds(intSecond).AddMilliseconds(intMillisecond)
        Catch ex As Exception

        End Try

        Return ReturnDate
    End Function

    Private Function ConvertStartTAGtoDate(strInput As String) As Date

        'Mid(String1, Start of Mid, Count)
        '1-1-2000 - 272300155664

        '21-4-2010 - 12:38:32:65

        Dim ms As String = "0"
        Dim ThisDateString As String = strInput & " - "
        Dim ReturnDate As Date = "1-1-2000"
        Dim intDay As Integer = 0
        Dim intMonth As Integer = 0
        Dim intYear As Integer = 0
        Dim intHour As Integer = 0
        Dim intMinute As Integer = 0
        Dim intSecond As Integer = 0
        Dim intMillisecond As Integer = 0

        '== convert microseconds to millisecond
        Try
            ' This follows the same scheme as ConvertTAGtoDate, except that the hex characters are
            ' 15-16 and hour, minute and second come from 9-10, 11-12 and 13-14; characters 7-8
            ' are not read.
            ms = Mid(strInput, 15, 2)
            ms = Convert.ToInt32(ms, 16) & "0"
        Catch ex As Exception
            ms = "0"
        End Try

        Try
            intDay = CInt(Mid(strInput, 5, 2)) - 1
        Catch ex As Exception

        End Try
        Try
            intMonth = CInt(Mid(strInput, 3, 2)) - 1
        Catch ex As Exception

        End Try
        Try
            intYear = Mid(strInput, 1, 2)
        Catch ex As Exception

        End Try
        Try
            intHour = Mid(strInput, 9, 2)
        Catch ex As Exception

        End Try
        Try
            intMinute = Mid(strInput, 11, 2)
        Catch ex As Exception

        End Try
        Try
            intSecond = Mid(strInput, 13, 2)
        Catch ex As Exception

        End Try
        Try
            intMillisecond = ms
        Catch ex As Exception

        End Try

        Try
            ReturnDate = ReturnDate.AddDays(intDay).AddMonths(intMonth).AddYears(intYear).AddHours(intHour).AddMinutes(intMinute).AddSeconds(intSecond).AddMilliseconds(intMillisecond)
        Catch ex As Exception

        End Try

        Return ReturnDate
    End Function
#End Region

#Region "New"
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Stores the raw line in OriginalTag before parsing, so it is kept even when its length
    ''' matches neither layout.
    ''' </summary>
    Public Sub New(TagFormat As TagFormatStyle, Tag As String)
        _TagFormatOption = TagFormat
        _OriginalTag = Tag
        Me.ParseTagString(Tag)
    End Sub

    Public Sub New(TagFormat As TagFormatStyle, TagID As String, TagTime As DateTime)
        _TagFormatOption = TagFormat
        _TagID = TagID
        _TagTime = TagTime
    End Sub

    Public Sub New(TagFormat As TagFormatStyle, TagID As String, TagTime As DateTime, Startnumber As Int32)
        _TagFormatOption = TagFormat
        _TagID = TagID
        _TagTime = TagTime
        _StartNumber = Startnumber
    End Sub
#End Region

#Region "Property Changed"
    ''' <summary>
    ''' Raised by the property setters; the constructors bypass it.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
#End Region


End Class
End Namespace
