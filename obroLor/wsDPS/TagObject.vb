' Represents one tag entry as a Checkpoint string, an Integer EventID and a Tag string, and
' arrives as an element of GetRemoteDataResponseObject.Tags. Setters store the value and raise
' PropertyChanged only on change, comparing EventID by value and both strings by reference.
' ExtensionData carries any undeclared XML members through a round trip.
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace wsDPS
    ''' <summary>
    ''' The Name must stay TagObject to match elements in the service's XML; DebuggerStepThrough
    ''' makes the debugger step over these accessors instead of into them.
    ''' </summary>
    <DataContract([Namespace]:="http://schemas.datacontract.org/2004/07/pelviRiaDPS", Name:="TagObject")>
    <Serializable(), DebuggerStepThrough()>
    <System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0")>
    Public Class TagObject
        Implements IExtensibleDataObject, INotifyPropertyChanged

        <NonSerialized()>
        Private extensionDataField As ExtensionDataObject

        <OptionalField()>
        Private CheckpointField As String

        <OptionalField()>
        Private EventIDField As Integer

        <OptionalField()>
        Private TagField As String

        Public Property ExtensionData() As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set(value As ExtensionDataObject)
                Me.extensionDataField = value
            End Set
        End Property

        <DataMember()>
        Public Property Checkpoint() As String
            Get
                Return Me.CheckpointField
            End Get
            Set(value As String)
                ' Assigning Nothing to a Checkpoint that already holds Nothing changes nothing,
                ' while assigning a distinct string with equal text raises the event.
                If (Object.ReferenceEquals(Me.CheckpointField, value) <> True) Then
                    Me.CheckpointField = value
                    Me.RaisePropertyChanged("Checkpoint")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property EventID() As Integer
            Get
                Return Me.EventIDField
            End Get
            Set(value As Integer)
                ' Value comparison means setting EventID 7 over a stored 7 raises nothing, and
                ' setting 8 raises one PropertyChanged named EventID.
                If (Me.EventIDField.Equals(value) <> True) Then
                    Me.EventIDField = value
                    Me.RaisePropertyChanged("EventID")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property Tag() As String
            Get
                Return Me.TagField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.TagField, value) <> True) Then
                    Me.TagField = value
                    Me.RaisePropertyChanged("Tag")
                End If
            End Set
        End Property

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Passes Me as sender, so a handler watching many tags in one collection can tell which
        ''' one changed.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub

    End Class

End Namespace
