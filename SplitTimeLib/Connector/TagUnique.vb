' Keeps one entry per distinct tag ID with a read count and first and last seen times, as an
' observable collection for UI binding. AddTag searches the items in order by TagID. A match has
' its TagLastSeen and TagCount updated; otherwise a new TagUnique starts with count 1 and
' IncreaseUniqueTagCount is raised with ReaderIndex. The event therefore fires once per new ID,
' not once per read.
Imports System.ComponentModel
Imports System.Collections.ObjectModel

Namespace Connector
Public Class TagUniqueList
    Inherits ObservableCollection(Of TagUnique)

    Public Delegate Sub IncreaseUniqueTagCountEventHandler(ReaderIndex As Int32)
    Public Event IncreaseUniqueTagCount As IncreaseUniqueTagCountEventHandler

    ''' <summary>
    ''' Passed unchanged in IncreaseUniqueTagCount so a listener can tell which list grew.
    ''' </summary>
    Public Property ReaderIndex As Int32 = 0


    Public Sub AddTag(NewTag As TagObject)
        Dim TagExists As Boolean = False
        ' Linear search that stops at the first match. Example: reads A, A, B leave two items, A
        ' with count 2, and raise IncreaseUniqueTagCount twice.
        For Each _Tag As TagUnique In Items
            If _Tag.TagID = NewTag.TagID Then
                TagExists = True
                '== update last seen time
                _Tag.TagLastSeen = NewTag.TagTime
                '== increase tagcount
                _Tag.TagCount += 1

                Exit For
            End If

        Next

        '== tag does not exist, create new TagUnique
        If Not TagExists Then
            Add(New TagUnique(NewTag))
            RaiseEvent IncreaseUniqueTagCount(ReaderIndex)
        End If
    End Sub
End Class
Public Class TagUnique
    Implements INotifyPropertyChanged

    Public Property TagID() As String
        Get
            Return _TagID
        End Get
        Set(ByVal value As String)
            _TagID = value
            OnPropertyChanged("TagID")
        End Set
    End Property
    Private _TagID As String = ""

    Public Property TagFirstSeen() As Date
        Get
            Return _TagFirstSeen
        End Get
        Set(ByVal value As Date)
            _TagFirstSeen = value
            OnPropertyChanged("TagFirstSeen")
        End Set
    End Property
    Private _TagFirstSeen As Date = Now

    Public Property TagLastSeen() As Date
        Get
            Return _TagLastSeen
        End Get
        Set(ByVal value As Date)
            _TagLastSeen = value
            OnPropertyChanged("TagLastSeen")
        End Set
    End Property
    Private _TagLastSeen As Date = Now


    Public Property TagCount() As Int32
        Get
            Return _TagCount
        End Get
        Set(ByVal value As Int32)
            _TagCount = value
            OnPropertyChanged("TagCount")
        End Set
    End Property
    Private _TagCount As Int32 = 0

    ''' <summary>
    ''' First and last seen both start at the tag's time; fields are set directly, so no
    ''' PropertyChanged is raised.
    ''' </summary>
    Public Sub New(NewTag As TagObject)
        _TagID = NewTag.TagID
        _TagCount = 1
        _TagFirstSeen = NewTag.TagTime
        _TagLastSeen = NewTag.TagTime
    End Sub

    ''' <summary>
    ''' Leaves TagID empty, the count at 0 and both times at the creation time.
    ''' </summary>
    Public Sub New()

    End Sub

#Region "Property Changed"
    Public Sub OnPropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
#End Region

End Class
End Namespace
