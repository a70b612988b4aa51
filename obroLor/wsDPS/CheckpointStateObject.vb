Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace wsDPS
    ''' <summary>
    ''' One checkpoint of a remote station's state (RemoteStationStateObject.StationCheckpoints):
    ''' its name and the readers that serve it.
    ''' </summary>
    <DataContract([Namespace]:="http://schemas.datacontract.org/2004/07/pelviRiaDPS", Name:="CheckpointStateObject")>
    <Serializable(), DebuggerStepThrough()>
    <System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0")>
    Public Class CheckpointStateObject
        Implements IExtensibleDataObject, INotifyPropertyChanged

        ''' <summary>
        ''' Holds XML elements the service sent that this class has no member for, so an object that
        ''' is deserialized and sent again keeps them. NonSerialized leaves it out of binary
        ''' serialization, and after binary deserialization it comes back as Nothing.
        ''' </summary>
        <NonSerialized()>
        Private extensionDataField As ExtensionDataObject

        ''' <summary>
        ''' OptionalField lets binary deserialization of a stream that lacks this field succeed, and
        ''' the field is then left as Nothing.
        ''' </summary>
        <OptionalField()>
        Private CheckpointNameField As String

        ''' <summary>
        ''' A reply can give either Nothing or an empty array here, and the two stay distinct, so
        ''' code that reads Readers must allow for both.
        ''' </summary>
        <OptionalField()>
        Private ReadersField() As ReaderStateObject

        Public Property ExtensionData() As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set(value As ExtensionDataObject)
                Me.extensionDataField = value
            End Set
        End Property

        ''' <summary>
        ''' This DataMember has no Order, and IsRequired defaults to False. If the reply lacks it,
        ''' the property stays Nothing and deserialization does not fail.
        ''' </summary>
        <DataMember()>
        Public Property CheckpointName() As String
            Get
                Return Me.CheckpointNameField
            End Get
            Set(value As String)
                ' The check compares references, not text. An equal string held in a different
                ' instance still counts as a change and raises the event.
                If (Object.ReferenceEquals(Me.CheckpointNameField, value) <> True) Then
                    Me.CheckpointNameField = value
                    Me.RaisePropertyChanged("CheckpointName")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property Readers() As ReaderStateObject()
            Get
                Return Me.ReadersField
            End Get
            Set(value As ReaderStateObject())
                ' Only assigning another array raises the event. Changing elements inside the
                ' current array raises nothing, so bound views do not see that edit.
                If (Object.ReferenceEquals(Me.ReadersField, value) <> True) Then
                    Me.ReadersField = value
                    Me.RaisePropertyChanged("Readers")
                End If
            End Set
        End Property

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' VB's RaiseEvent does nothing when no handler is attached. Handlers run on the setter's
        ''' thread before the setter returns.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub

    End Class

End Namespace
