' Reports the state of one station: when it was last seen, its readers as ReaderStateObject
' elements, its checkpoints as CheckpointStateObject elements, its GUID and name strings, and
' three Integer tag counters. It sits between GetRemoteDataResponseObject, whose
' RemoteStationStates array holds these objects, and ReaderStateObject, so one response
' deserializes into a tree of response, station states and readers. Each setter raises
' PropertyChanged only for a changed value, which for the two arrays means a different array
' instance.
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace wsDPS
    <DataContract([Namespace]:="http://schemas.datacontract.org/2004/07/pelviRiaDPS", Name:="RemoteStationStateObject")>
    <Serializable(), DebuggerStepThrough()>
    <System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0")>
    Public Class RemoteStationStateObject
        Implements IExtensibleDataObject, INotifyPropertyChanged

        ''' <summary>
        ''' Keeps XML members unknown to this contract, so a received station state can be
        ''' serialized again without losing them; binary serialization skips this field.
        ''' </summary>
        <NonSerialized()>
        Private extensionDataField As ExtensionDataObject

        <OptionalField()>
        Private LastSeenField As Long

        ''' <summary>
        ''' Stays Nothing after deserialization if the incoming XML omits Readers, so callers must
        ''' test for Nothing before looping over it.
        ''' </summary>
        <OptionalField()>
        Private ReadersField() As ReaderStateObject

        <OptionalField()>
        Private StationCheckpointsField() As CheckpointStateObject

        <OptionalField()>
        Private StationGUIDField As String

        <OptionalField()>
        Private StationNameField As String

        <OptionalField()>
        Private TagsReceivedField As Integer

        <OptionalField()>
        Private TagsSendField As Integer

        <OptionalField()>
        Private TagsSendingField As Integer

        Public Property ExtensionData() As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set(value As ExtensionDataObject)
                Me.extensionDataField = value
            End Set
        End Property

        ''' <summary>
        ''' A plain Long with numeric equality, so setting the same LastSeen value again raises
        ''' nothing.
        ''' </summary>
        <DataMember()>
        Public Property LastSeen() As Long
            Get
                Return Me.LastSeenField
            End Get
            Set(value As Long)
                If (Me.LastSeenField.Equals(value) <> True) Then
                    Me.LastSeenField = value
                    Me.RaisePropertyChanged("LastSeen")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property Readers() As ReaderStateObject()
            Get
                ' Returns the stored array itself, so a caller that edits an element changes this
                ' object without raising any PropertyChanged.
                Return Me.ReadersField
            End Get
            Set(value As ReaderStateObject())
                If (Object.ReferenceEquals(Me.ReadersField, value) <> True) Then
                    Me.ReadersField = value
                    Me.RaisePropertyChanged("Readers")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property StationCheckpoints() As CheckpointStateObject()
            Get
                Return Me.StationCheckpointsField
            End Get
            Set(value As CheckpointStateObject())
                If (Object.ReferenceEquals(Me.StationCheckpointsField, value) <> True) Then
                    Me.StationCheckpointsField = value
                    Me.RaisePropertyChanged("StationCheckpoints")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property StationGUID() As String
            Get
                Return Me.StationGUIDField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.StationGUIDField, value) <> True) Then
                    Me.StationGUIDField = value
                    Me.RaisePropertyChanged("StationGUID")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property StationName() As String
            Get
                Return Me.StationNameField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.StationNameField, value) <> True) Then
                    Me.StationNameField = value
                    Me.RaisePropertyChanged("StationName")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property TagsReceived() As Integer
            Get
                Return Me.TagsReceivedField
            End Get
            Set(value As Integer)
                If (Me.TagsReceivedField.Equals(value) <> True) Then
                    Me.TagsReceivedField = value
                    Me.RaisePropertyChanged("TagsReceived")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property TagsSend() As Integer
            Get
                Return Me.TagsSendField
            End Get
            Set(value As Integer)
                ' TagsSend and TagsSending are separate members, each with its own name in
                ' RaisePropertyChanged; swapping the strings would notify listeners about the
                ' wrong property.
                If (Me.TagsSendField.Equals(value) <> True) Then
                    Me.TagsSendField = value
                    Me.RaisePropertyChanged("TagsSend")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property TagsSending() As Integer
            Get
                Return Me.TagsSendingField
            End Get
            Set(value As Integer)
                If (Me.TagsSendingField.Equals(value) <> True) Then
                    Me.TagsSendingField = value
                    Me.RaisePropertyChanged("TagsSending")
                End If
            End Set
        End Property

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub

    End Class

End Namespace
