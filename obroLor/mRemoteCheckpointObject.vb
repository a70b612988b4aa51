' Models one checkpoint of a station as an editable list of readers for the remote management
' views. A reader is added by cloning the currently selected reader and attaching the copy to this
' checkpoint. A checkpoint removes itself from its station's Checkpoints by matching its name.
' Both changes ask the parent view model to revalidate. The constructor sets MyParent, but
' MyStation must be set by whoever places the checkpoint in a station, before RemoveMe runs.
Imports System.Collections.ObjectModel
Partial Public Class mRemoteCheckpointObject
    Inherits mBase

    Private _MyParent As vmRemoteManagement
    Public Property MyParent As vmRemoteManagement
        Get
            Return _MyParent
        End Get
        Set(value As vmRemoteManagement)
            _MyParent = value
        End Set
    End Property
    Private _MyStation As mRemoteStationObject
    Public Property MyStation As mRemoteStationObject
        Get
            Return _MyStation
        End Get
        Set(value As mRemoteStationObject)
            _MyStation = value
        End Set
    End Property


    Private _CheckpointName As String
    Public Property CheckpointName As String
        Get
            Return _CheckpointName
        End Get
        Set(value As String)
            _CheckpointName = value
            OnPropertyChanged("CheckpointName")
        End Set
    End Property

    Private _Readers As New ObservableCollection(Of mRemoteReaderObject)
    Public Property Readers As ObservableCollection(Of mRemoteReaderObject)
        Get
            Return _Readers
        End Get
        Set(value As ObservableCollection(Of mRemoteReaderObject))
            _Readers = value
            OnPropertyChanged("Readers")
        End Set
    End Property

    Private _Index As Integer
    Public Property Index As Integer
        Get
            Return _Index
        End Get
        Set(value As Integer)
            _Index = value
            OnPropertyChanged("Index")
        End Set
    End Property

    ''' <summary>
    ''' Setting it also raises ToolTip, because the tooltip text includes the count.
    ''' </summary>
    Private _TagCount As Integer = 0
    Public Property TagCount As Integer
        Get
            Return _TagCount
        End Get
        Set(value As Integer)
            _TagCount = value
            OnPropertyChanged("TagCount")
            OnPropertyChanged("ToolTip")
        End Set
    End Property
    ''' <summary>
    ''' Two lines, name and tag count, with tabs between label and value.
    ''' </summary>
    Public ReadOnly Property ToolTip As String
        Get
            Dim resp As String = ""
            resp &= "CheckpointName:" & vbTab & vbTab & CheckpointName & vbCrLf
            resp &= "Tagcount:" & vbTab & vbTab & CType(TagCount, String)
            Return resp
        End Get
    End Property

    Private _SelectedReader As mRemoteReaderObject
    Public Property SelectedReader As mRemoteReaderObject
        Get
            Return _SelectedReader
        End Get
        Set(value As mRemoteReaderObject)
            _SelectedReader = value
            OnPropertyChanged("SelectedReader")
        End Set
    End Property
    ''' <summary>
    ''' Does nothing when no reader is selected. The clone is added and attached to this checkpoint,
    ''' and the selected source object is left as it was. Clearing SelectedReader afterwards means
    ''' each further add needs a new selection.
    ''' </summary>
    Public Sub AddReader()
        If SelectedReader Is Nothing Then

        Else
            Dim ctemp As mRemoteReaderObject = SelectedReader.Clone
            ctemp.MyCheckpoint = Me
            Me.Readers.Add(ctemp)
            SelectedReader = Nothing
            MyParent.CheckValidation(False)
        End If
    End Sub

    ''' <summary>
    ''' Finds this checkpoint by CheckpointName, not by reference, counting its position in ix. With
    ''' duplicate names the first match is removed, even if it is a different object. If no name
    ''' matches, nothing is removed and no revalidation runs.
    ''' </summary>
    Private Sub RemoveMe()
        Dim ix As Integer
        Dim ct As Boolean = False
        For Each icheck As mRemoteCheckpointObject In MyStation.Checkpoints
            If icheck.CheckpointName = CheckpointName Then
                ct = True
                Exit For
            End If
            ix += 1
        Next
        If ct Then
            MyStation.Checkpoints.RemoveAt(ix)
            MyParent.CheckValidation(False)
        End If
    End Sub

    ''' <summary>
    ''' Readers are cloned one by one, with the copy as their checkpoint. MyStation, Index and
    ''' SelectedReader are not copied; the caller sets MyStation.
    ''' </summary>
    Public Function Clone() As mRemoteCheckpointObject
        ' Through the constructor, the copy gets the same parent view model and its own command
        ' objects.
        Dim resp As New mRemoteCheckpointObject(MyParent)
        resp.TagCount = TagCount
        resp.CheckpointName = CheckpointName
        For Each ireader As mRemoteReaderObject In Readers
            Dim ctemp As mRemoteReaderObject = ireader.Clone
            ctemp.MyCheckpoint = resp
            resp.Readers.Add(ctemp)
        Next

        Return resp
    End Function
    Public Property DoAddReader As DoAddReaderCommand
    Public Property DoRemoveMe As DoRemoveMeCommand
    Private Sub WireupCommands()
        DoAddReader = New DoAddReaderCommand(Me)
        DoRemoveMe = New DoRemoveMeCommand(Me)
    End Sub
    Public Sub New(DF As vmRemoteManagement)
        MyParent = DF
        WireupCommands()
    End Sub

End Class
