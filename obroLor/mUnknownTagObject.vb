' Groups the reads that share one tag ID, keeping every read, a count, and the first and last
' times the ID was seen. The constructor that takes a tag starts the group from that read, and
' AddTag extends it. TagIDString presents the ID as padded lowercase hex for display and for
' ToString.
Imports System.Collections.ObjectModel
Public Class mUnknownTagObject
    Inherits mBase
    Private _TagID As Long
    Public Property TagID() As Long
        Get
            Return _TagID
        End Get
        Set(ByVal value As Long)
            _TagID = value
            OnPropertyChanged("TagID")
            OnPropertyChanged("TagIDString")
        End Set
    End Property

    Public ReadOnly Property TagIDString() As String
        Get
            ' Hex digits are lowercased and then left-padded to 12 characters, e.g. TagID 255
            ' gives "ff" and then "0000000000ff".
            Return FormatTag(TagID.ToString("X").ToLower())
        End Get
    End Property

    Private _AllTags As New ObservableCollection(Of mBaseTag)

    Public Property AllTags() As ObservableCollection(Of mBaseTag)
        Get
            Return _AllTags
        End Get
        Set(ByVal value As ObservableCollection(Of mBaseTag))
            _AllTags = value
            OnPropertyChanged("AllTags")
        End Set
    End Property

    Private _TagCount As Integer
    Public Property TagCount() As Integer
        Get
            Return _TagCount
        End Get
        Set(ByVal value As Integer)
            _TagCount = value
            OnPropertyChanged("TagCount")
        End Set
    End Property


    Private _FirstSeen As DateTime
    Public Property FirstSeen() As DateTime
        Get
            Return _FirstSeen
        End Get
        Set(ByVal value As DateTime)
            _FirstSeen = value
            OnPropertyChanged("FirstSeen")
        End Set
    End Property

    Private _LastSeen As DateTime

    Public Property LastSeen() As DateTime
        Get
            Return _LastSeen
        End Get
        Set(ByVal value As DateTime)
            _LastSeen = value
            OnPropertyChanged("LastSeen")
        End Set
    End Property

    ''' <summary>
    ''' FirstSeen is left as the constructor set it; only LastSeen and TagCount change, and TagCount
    ''' notifies through its setter. The list stores cs.Clone rather than cs.
    ''' </summary>
    Public Sub AddTag(cs As mBaseTag)
        AllTags.Add(cs.Clone)
        LastSeen = cs.TagTime
        TagCount += 1
    End Sub

    ''' <summary>
    ''' Strings of 12 or more characters are returned unchanged; shorter ones get leading zeros.
    ''' </summary>
    Private Function FormatTag(ByVal sIn As String) As String
        Dim sOut As String = sIn
        While Len(sOut) < 12
            sOut = "0" & sOut
        End While
        Return sOut
    End Function
    Private Function ConvertHextToInt(ByVal sIn As String) As Int64
        Dim toReturn As Int64 = -1
        Try
            toReturn = Convert.ToInt64(sIn, 16)
        Catch ex As Exception

        End Try
        Return toReturn
    End Function

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Fields are written directly, so no notifications fire. FirstSeen and LastSeen both start at
    ''' this read's time, and TagCount starts at 1.
    ''' </summary>
    Public Sub New(cs As mBaseTag)
        _TagID = cs.TagID
        _AllTags.Add(cs.Clone)
        _TagCount += 1
        _FirstSeen = cs.TagTime
        _LastSeen = cs.TagTime
    End Sub


    Public Overrides Function ToString() As String
        Return TagIDString
    End Function
End Class
