' Describes a station as a serializable record of a Checkpoints string, two Integer identifiers
' (LicID and StationEventID), a StationGUID string and a StationName string. The five data
' properties share one pattern: a private field, a getter that returns it, and a setter that
' replaces it and raises PropertyChanged only when the new value differs, by value for Integers
' and by reference for strings. ExtensionData keeps XML members this contract does not declare.
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace wsDPS
    ''' <summary>
    ''' This type shares one contract Namespace with the other wsDPS types; changing either the
    ''' Namespace or the Name stops the serializer from matching the service's XML.
    ''' </summary>
    <DataContract([Namespace]:="http://schemas.datacontract.org/2004/07/pelviRiaDPS", Name:="RemoteStationObject")>
    <Serializable(), DebuggerStepThrough()>
    <System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0")>
    Public Class RemoteStationObject
        Implements IExtensibleDataObject, INotifyPropertyChanged


        <NonSerialized()>
        Private extensionDataField As ExtensionDataObject

        ''' <summary>
        ''' Checkpoints is a single string, not an array; this class does not parse any structure
        ''' inside it.
        ''' </summary>
        <OptionalField()>
        Private CheckpointsField As String

        <OptionalField()>
        Private LicIDField As Integer

        <OptionalField()>
        Private StationEventIDField As Integer

        <OptionalField()>
        Private StationGUIDField As String

        <OptionalField()>
        Private StationNameField As String

        Public Property ExtensionData() As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set(value As ExtensionDataObject)
                Me.extensionDataField = value
            End Set
        End Property

        <DataMember()>
        Public Property Checkpoints() As String
            Get
                Return Me.CheckpointsField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.CheckpointsField, value) <> True) Then
                    Me.CheckpointsField = value
                    Me.RaisePropertyChanged("Checkpoints")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property LicID() As Integer
            Get
                Return Me.LicIDField
            End Get
            Set(value As Integer)
                ' Integer comparison is by value: writing 0 to a newly created object raises
                ' nothing, because the field already defaults to 0.
                If (Me.LicIDField.Equals(value) <> True) Then
                    Me.LicIDField = value
                    Me.RaisePropertyChanged("LicID")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property StationEventID() As Integer
            Get
                Return Me.StationEventIDField
            End Get
            Set(value As Integer)
                If (Me.StationEventIDField.Equals(value) <> True) Then
                    Me.StationEventIDField = value
                    Me.RaisePropertyChanged("StationEventID")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property StationGUID() As String
            Get
                Return Me.StationGUIDField
            End Get
            Set(value As String)
                ' A stored Nothing and an incoming Nothing are reference-equal, so clearing an
                ' already empty StationGUID raises no event, while replacing Nothing with any
                ' string does.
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

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Every setter here uses this method; because RaiseEvent does nothing without subscribers,
        ''' an object that is filled in before any handler is attached notifies nobody.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub

    End Class

End Namespace
