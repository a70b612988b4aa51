' Defines the serializable response shape that carries a Long LastID together with arrays of
' RemoteStationStateObject and TagObject, so one deserialized instance is the root of the object
' graph the other wsDPS classes form. Each public data property wraps a private field, and its
' setter raises PropertyChanged only when the incoming value differs from the stored one, so bound
' views refresh only on real changes. XML members this contract does not declare are kept in
' ExtensionData, so they survive a read-then-write round trip.
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace wsDPS
    ''' <summary>
    ''' DataContractSerializer matches the contract Namespace and Name against incoming XML, so both
    ''' must stay equal to the service's contract even if the class itself is renamed.
    ''' </summary>
    <DataContract([Namespace]:="http://schemas.datacontract.org/2004/07/pelviRiaDPS", Name:="GetRemoteDataResponseObject")>
    <Serializable(), DebuggerStepThrough()>
    <System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0")>
    Public Class GetRemoteDataResponseObject
        Implements IExtensibleDataObject, INotifyPropertyChanged


        ''' <summary>
        ''' NonSerialized keeps the extension data out of binary serialization;
        ''' DataContractSerializer fills it through the IExtensibleDataObject property instead.
        ''' </summary>
        <NonSerialized()>
        Private extensionDataField As ExtensionDataObject

        <OptionalField()>
        Private LastIDField As Long

        <OptionalField()>
        Private RemoteStationStatesField() As RemoteStationStateObject

        <OptionalField()>
        Private TagsField() As TagObject

        Public Property ExtensionData() As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set(value As ExtensionDataObject)
                Me.extensionDataField = value
            End Set
        End Property

        <DataMember()>
        Public Property LastID() As Long
            Get
                Return Me.LastIDField
            End Get
            Set(value As Long)
                If (Me.LastIDField.Equals(value) <> True) Then
                    Me.LastIDField = value
                    Me.RaisePropertyChanged("LastID")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property RemoteStationStates() As RemoteStationStateObject()
            Get
                Return Me.RemoteStationStatesField
            End Get
            Set(value As RemoteStationStateObject())
                ' Arrays are compared by reference, so writing new values into the existing
                ' array's elements raises no PropertyChanged; only assigning a different array
                ' instance does, and assigning Nothing over Nothing does not.
                If (Object.ReferenceEquals(Me.RemoteStationStatesField, value) <> True) Then
                    Me.RemoteStationStatesField = value
                    Me.RaisePropertyChanged("RemoteStationStates")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property Tags() As TagObject()
            Get
                Return Me.TagsField
            End Get
            Set(value As TagObject())
                If (Object.ReferenceEquals(Me.TagsField, value) <> True) Then
                    Me.TagsField = value
                    Me.RaisePropertyChanged("Tags")
                End If
            End Set
        End Property

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' RaiseEvent does nothing when no handler is attached, so setters may call this before
            ' any binding exists.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub

    End Class

End Namespace
