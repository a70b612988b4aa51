Imports System.Windows

Partial Class mXMLStationObject

    ''' <summary>
    ''' Adds an empty checkpoint to this station; readers are added to it through its DoXMLAddReader.
    ''' </summary>
    Public Class DoXMLAddCheckpointCommand
        Inherits mBaseCommand
        Public Property MyData() As mXMLStationObject
        Public Sub New(sVM As mXMLStationObject)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' Always enabled: adding an empty checkpoint has no precondition.
            Return True
        End Function
        Public Overrides Sub Execute(parameter As Object)
            Dim newCP As New mXMLCheckpointObject
            ' The checkpoint gets the station's parent, not the station, as MyParent; its
            ' DoXMLAddReader reads XMLSelectedReader from that parent.
            newCP.MyParent = MyData.MyParent
            newCP.CheckpointName = MyData.StationName
            ' Example: a station named "Start" with no checkpoints gives "Start", and with two
            ' already present gives "Start 3".
            If MyData.Checkpoints.Count > 0 Then newCP.CheckpointName &= " " & CStr(MyData.Checkpoints.Count + 1)
            ' Index is the zero-based position the checkpoint takes once appended, e.g. 2 when two
            ' checkpoints already exist.
            newCP.Index = MyData.Checkpoints.Count
            MyData.Checkpoints.Add(newCP)
        End Sub
    End Class

    ''' <summary>
    ''' Puts a station of the list into the selected event's config, the way LoadXMLConfig shows an
    ''' assigned station: a copy in XMLConfig, the list entry hidden. Saved with DoXMLSaveEvent.
    ''' </summary>
    Public Class DoXMLAddStationCommand
        Inherits mBaseCommand
        Public Property MyData() As mXMLStationObject
        Public Sub New(sVM As mXMLStationObject)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            If MyData.MyParent Is Nothing Then Return False
            If MyData.MyParent.XMLSelectedEvent Is Nothing Then Return False
            ' Only a list entry still visible, meaning not yet assigned, can be added, and only
            ' while the config holds fewer stations than the event's MaxCheckpoints. For example,
            ' with MaxCheckpoints 2 and two stations already in XMLConfig, this is False. And
            ' evaluates both sides.
            Return MyData.StationVisibility = Visibility.Visible And MyData.MyParent.XMLConfig.Count < MyData.MyParent.XMLSelectedEvent.MaxCheckpoints
        End Function
        Public Overrides Sub Execute(parameter As Object)
            ' The config receives a copy, while the list entry itself is collapsed; that collapsed
            ' visibility is what CanExecute checks, so the same entry cannot be added twice.
            Dim CopyAdd As mXMLStationObject = MyData.Clone
            CopyAdd.MyParent = MyData.MyParent
            CopyAdd.EventID = MyData.MyParent.XMLSelectedEventID
            ' Index is the count before Add, so the copy takes the last position.
            CopyAdd.Index = MyData.MyParent.XMLConfig.Count
            MyData.MyParent.XMLConfig.Add(CopyAdd)
            MyData.StationVisibility = Visibility.Collapsed
            MyData.MyParent.RunXMLQuery()
        End Sub
    End Class

    ''' <summary>
    ''' Takes a station out of the event's config and shows it in the station list again.
    ''' </summary>
    Public Class DoXMLRemoveStationCommand
        Inherits mBaseCommand
        Public Property MyData() As mXMLStationObject
        Public Sub New(sVM As mXMLStationObject)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' Contains finds the exact object, so the command is enabled on the copy held in
            ' XMLConfig and not on the list entry it was made from.
            Return MyData.MyParent IsNot Nothing AndAlso MyData.MyParent.XMLConfig.Contains(MyData)
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.MyParent.XMLConfig.Remove(MyData)
            ' The config holds a copy rather than the list object, so the list entry is found by
            ' StationGUID, not by reference, and made visible again.
            For Each st As mXMLStationObject In MyData.MyParent.XMLStations
                If st.StationGUID = MyData.StationGUID Then st.StationVisibility = Visibility.Visible
            Next
            ' ReIndex and RunXMLQuery run after the removal, so they see the shortened config.
            MyData.MyParent.ReIndex()
            MyData.MyParent.RunXMLQuery()
        End Sub
    End Class

    ''' <summary>
    ''' Removes the station on the cloud server (RemoteServices_RemoveRemoteStation), then from both
    ''' lists.
    ''' </summary>
    Public Class DoXMLDeleteStationCommand
        Inherits mBaseCommand
        Public Property MyData() As mXMLStationObject
        Public Sub New(sVM As mXMLStationObject)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return MyData.MyParent IsNot Nothing
        End Function
        Public Overrides Sub Execute(parameter As Object)
            Dim _client As wsDPS.MyDPSWebserviceClient = Nothing
            Try
                _client = New wsDPS.MyDPSWebserviceClient
                ' The server call comes first; neither local list is changed unless it returns
                ' True.
                Dim bRemoved As Boolean = _client.RemoteServices_RemoveRemoteStation(MyData.MyParent.XMLKeyToken, MyData.ToDPSObject)
                ' The client is closed or aborted before the result is checked, so it is released
                ' on both outcomes.
                If _client.State = ServiceModel.CommunicationState.Opened Then _client.Close() Else _client.Abort()
                If Not bRemoved Then
                    MsgBox("Unable to remove station.")
                    Exit Sub
                End If
            Catch ex As Exception
                ' On an exception the client is aborted and the method exits, so both local lists
                ' stay as they were.
                If _client IsNot Nothing Then _client.Abort()
                MsgBox(ex.Message)
                Exit Sub
            End Try
            ' The matches are copied with ToList first, because removing from a collection while
            ' enumerating it would throw. Every entry with this GUID goes, in the config and then
            ' in the station list.
            For Each st As mXMLStationObject In MyData.MyParent.XMLConfig.Where(Function(x) x.StationGUID = MyData.StationGUID).ToList
                MyData.MyParent.XMLConfig.Remove(st)
            Next
            For Each st As mXMLStationObject In MyData.MyParent.XMLStations.Where(Function(x) x.StationGUID = MyData.StationGUID).ToList
                MyData.MyParent.XMLStations.Remove(st)
            Next
            ' Reindexing and the query run only once, after both lists have changed.
            MyData.MyParent.ReIndex()
            MyData.MyParent.RunXMLQuery()
        End Sub
    End Class

End Class
