' Keeps a list of checkpoint entries rebuilt from plain names, together with an event web ID, an
' enabled flag, a last-read value and a start command bound to this instance. The constructor
' stores the given vmMainWindow and then creates the command, so DoStart is set once construction
' finishes. ReLoadCheckPoints empties and refills the same collection rather than replacing it.
Imports System.Collections.ObjectModel
Partial Public Class mVirtualiPico
    Inherits mBase
    Private MyData As vmMainWindow
    Private _IsEnabled As New Boolean
    Private _EventWebID As String
    Public Property EventWebID() As String
        Get
            Return _EventWebID
        End Get
        Set(ByVal value As String)
            _EventWebID = value
            OnPropertyChanged("EventWebID")
        End Set
    End Property
    Private _CheckPointList As New ObservableCollection(Of mCheckpointObject)
    Public Property CheckPointList() As ObservableCollection(Of mCheckpointObject)
        Get
            Return _CheckPointList
        End Get
        Set(ByVal value As ObservableCollection(Of mCheckpointObject))
            _CheckPointList = value
            OnPropertyChanged("CheckPointList")
        End Set
    End Property
    ''' <summary>
    ''' Each name becomes one entry, in input order, with duplicates kept: exactly "Start" gets
    ''' CheckPointType.Start, exactly "Finish" gets Finish, and anything else, such as "CP1" or
    ''' "start", gets Checkpoint. The collection is cleared in place, so anything holding this
    ''' instance receives the Clear and Add events. Checks must not be Nothing; the list is already
    ''' empty when the loop would fail.
    ''' </summary>
    Public Sub ReLoadCheckPoints(Checks As List(Of String))
        CheckPointList.Clear()
        For Each t As String In Checks
            Select Case t
                Case "Start"
                    CheckPointList.Add(New mCheckpointObject(t, CheckPointType.Start))

                Case "Finish"
                    CheckPointList.Add(New mCheckpointObject(t, CheckPointType.Finish))
                Case Else
                    CheckPointList.Add(New mCheckpointObject(t, CheckPointType.Checkpoint))
            End Select
        Next
    End Sub
    Public Property IsEnabled() As Boolean
        Get
            Return _IsEnabled
        End Get
        Set(ByVal value As Boolean)
            _IsEnabled = value
        End Set
    End Property
    Private _LastRead As Long
    Public Property LastRead() As Long
        Get
            Return _LastRead
        End Get
        Set(ByVal value As Long)
            _LastRead = value
            OnPropertyChanged("LastRead")
        End Set
    End Property

#Region "Commands"
    Public Property DoStart As DoStartCommand
        Get
            Return m_DoStart
        End Get
        Set(value As DoStartCommand)
            m_DoStart = value
        End Set
    End Property
    Private m_DoStart As DoStartCommand

#End Region
#Region "Props & Methods"
    Private Sub WireUpCommands()
        DoStart = New DoStartCommand(Me)
    End Sub
    ''' <summary>
    ''' The main window data is stored before the commands are wired, so the commands see a fully
    ''' set-up object.
    ''' </summary>
    Public Sub New(DF As vmMainWindow)
        MyData = DF
        WireUpCommands()
    End Sub

    ''' <summary>
    ''' Gives the fixed label that appears wherever the object is turned into text.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "Virtual pelviRia"
    End Function

#End Region

End Class
