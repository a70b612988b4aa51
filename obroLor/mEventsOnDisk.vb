' Describes one event found on disk: its name, folder and counts of tag map entries, distances and
' contestants. Each is a change-notifying property for binding. A DoLoad command is built for the
' instance, and the constructor writes name and folder straight to their fields, so no change
' notification fires then.
Partial Public Class mEventsOnDisk
    Inherits mBase
    ''' <summary>
    ''' Kept from the constructor. No code in this class reads it.
    ''' </summary>
    Dim MyData As vmLoadEvent

#Region "Fields"

    Private _EventName As String
    Private _EventFolder As String
    Private _TagMap As Integer
    Private _Distances As Integer
    Private _Contestants As Integer

#End Region


    Public Property EventName As String
        Get
            Return _EventName
        End Get
        Set(value As String)
            _EventName = value
            OnPropertyChanged("EventName")
        End Set
    End Property


    Public Property EventFolder As String
        Get
            Return _EventFolder
        End Get
        Set(value As String)
            _EventFolder = value
            OnPropertyChanged("EventFolder")
        End Set
    End Property


    Public Property TagMap As Integer
        Get
            Return _TagMap
        End Get
        Set(value As Integer)
            _TagMap = value
            OnPropertyChanged("TagMap")
        End Set
    End Property


    Public Property Distances As Integer
        Get
            Return _Distances
        End Get
        Set(value As Integer)
            _Distances = value
            OnPropertyChanged("Distances")
        End Set
    End Property


    Public Property Contestants As Integer
        Get
            Return _Contestants
        End Get
        Set(value As Integer)
            _Contestants = value
            OnPropertyChanged("Contestants")
        End Set
    End Property

#Region "Commands"
    Public Property DoLoad As DoLoadCommand

    Private Sub WireUpCommands()
        DoLoad = New DoLoadCommand(Me)

    End Sub


#End Region

    ''' <summary>
    ''' WireUpCommands runs last, so DoLoad is created with name and folder already set. The three
    ''' counts stay 0 until assigned.
    ''' </summary>
    Public Sub New(ByVal DF As vmLoadEvent, Name As String, Folder As String)
        MyData = DF
        _EventFolder = Folder
        _EventName = Name
        WireUpCommands()

    End Sub
    Public Overrides Function ToString() As String
        Return EventName
    End Function
End Class
