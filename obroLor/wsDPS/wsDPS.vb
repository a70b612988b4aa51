' Defines three data-contract classes that carry contestant, checkpoint and reader data in and out
' of the serializer. The object graph runs from ContestantObject.Checkpoints to CheckpointObject
' items, and from each CheckpointObject.Readers to pelviRiaReaderObject items;
' ContestantObject.ExtraData holds KeyPairObject items. Every class keeps its values in private
' backing fields and exposes them through DataMember properties whose setters raise
' PropertyChanged only when the stored value differs. Members the contract does not declare are
' kept in ExtensionData so they are written back out on the next serialization. No member
' computes, validates or cross-checks anything, so paired text and numeric forms of one quantity
' are set independently.
Option Strict On
Option Explicit On


Namespace wsDPS
    
    ''' <summary>
    ''' The DataContract Name and Namespace are what the data contract serializer writes and
    ''' matches, not the class name, so changing either breaks exchange with the other side.
    ''' Serializable also lets field-based formatters handle the class, and those formatters read
    ''' the private fields directly rather than the properties. DebuggerStepThrough makes the
    ''' debugger step over these accessors.
    ''' </summary>
    <System.Serializable(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="ContestantObject", [Namespace]:="http://schemas.datacontract.org/2004/07/pelviRiaDPS")>  _
    Public Class ContestantObject
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' NonSerialized keeps the extension data out of field-based serialization, so unknown
        ''' members survive a round trip only through the data contract serializer and its
        ''' ExtensionData property.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField, repeated on every data field below, lets field-based deserialization
        ''' accept a stream that lacks the field. The field is then left at its default (Nothing, 0,
        ''' False or TimeSpan.Zero) instead of the read failing.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AffiliationField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BibNumberField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CategoryField As String
        
        ''' <summary>
        ''' When the member is absent from the incoming data, this stays Nothing rather than an
        ''' empty array, so callers must check for Nothing before taking Length or looping.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CheckpointsField() As obroLor.wsDPS.CheckpointObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ContestantStateField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DistanceField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EmailField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EventIDField As Integer
        
        ''' <summary>
        ''' Follows the same rule as Checkpoints: an absent member leaves Nothing, not an empty
        ''' array.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ExtraDataField() As obroLor.wsDPS.KeyPairObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FirstNameField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FullNameField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private GunResultField As String
        
        ''' <summary>
        ''' An absent member leaves TimeSpan.Zero, which cannot be told apart from a real zero
        ''' duration.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private GunResultTimespanField As System.TimeSpan
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LapCorrectionField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LapDistanceField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LastCheckpointIndexField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LastCheckpointNameField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LastCheckpointTimeField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LastCheckpointTimespanField As System.TimeSpan
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LastNameField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MatResultField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MatResultTimespanField As System.TimeSpan
        
        ''' <summary>
        ''' The property name derived from this field is also the member name on the wire, so its
        ''' spelling must match the other side exactly.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MiddelNameField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PhoneNoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PlaceField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TotalDistanceField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TotalDistanceStringField As String
        
        ''' <summary>
        ''' On read, the serializer stores here any members that this contract does not declare, and
        ''' on write it emits them again. The setter has no change check and raises no event, so
        ''' listeners never see this member.
        ''' </summary>
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set(value As System.Runtime.Serialization.ExtensionDataObject)
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' With no Name or Order given, the member's wire name is the property name, and the data
        ''' contract serializer writes members in alphabetical order. Renaming a property therefore
        ''' changes the contract.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Affiliation() As String
            Get
                Return Me.AffiliationField
            End Get
            Set(value As String)
                ' ReferenceEquals compares string instances, not text. Assigning a distinct string
                ' that holds the same text still stores it and raises PropertyChanged, while
                ' assigning the same instance, or Nothing over Nothing, raises nothing.
                If (Object.ReferenceEquals(Me.AffiliationField, value) = false) Then
                    Me.AffiliationField = value
                    Me.RaisePropertyChanged("Affiliation")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BibNumber() As Integer
            Get
                Return Me.BibNumberField
            End Get
            Set(value As Integer)
                ' Integer.Equals compares values, so setting BibNumber to 42 when it already holds
                ' 42 raises no event. A value of 0 is also what an absent member leaves.
                If (Me.BibNumberField.Equals(value) <> true) Then
                    Me.BibNumberField = value
                    Me.RaisePropertyChanged("BibNumber")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Category() As String
            Get
                Return Me.CategoryField
            End Get
            Set(value As String)
                ' Like every text member here, the value is stored exactly as given, with no
                ' trimming, case change or check against a known set.
                If (Object.ReferenceEquals(Me.CategoryField, value) = false) Then
                    Me.CategoryField = value
                    Me.RaisePropertyChanged("Category")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Checkpoints() As obroLor.wsDPS.CheckpointObject()
            Get
                Return Me.CheckpointsField
            End Get
            Set(value As obroLor.wsDPS.CheckpointObject())
                ' The getter hands out the stored array itself, so writing Checkpoints(i) = x on
                ' the returned array replaces an element without any notification. Only assigning
                ' a different array instance raises PropertyChanged.
                If (Object.ReferenceEquals(Me.CheckpointsField, value) = false) Then
                    Me.CheckpointsField = value
                    Me.RaisePropertyChanged("Checkpoints")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ContestantState() As String
            Get
                Return Me.ContestantStateField
            End Get
            Set(value As String)
                ' The value is free text; nothing here restricts it to particular states or reacts
                ' when it changes.
                If (Object.ReferenceEquals(Me.ContestantStateField, value) = false) Then
                    Me.ContestantStateField = value
                    Me.RaisePropertyChanged("ContestantState")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Distance() As String
            Get
                Return Me.DistanceField
            End Get
            Set(value As String)
                ' This is independent of TotalDistance and TotalDistanceString, so setting one
                ' leaves the other two unchanged and raises no event for them.
                If (Object.ReferenceEquals(Me.DistanceField, value) = false) Then
                    Me.DistanceField = value
                    Me.RaisePropertyChanged("Distance")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Email() As String
            Get
                Return Me.EmailField
            End Get
            Set(value As String)
                ' The value is stored as received, with no format check.
                If (Object.ReferenceEquals(Me.EmailField, value) = false) Then
                    Me.EmailField = value
                    Me.RaisePropertyChanged("Email")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property EventID() As Integer
            Get
                Return Me.EventIDField
            End Get
            Set(value As Integer)
                ' The value is not checked against any event list; 0 is also what an absent member
                ' leaves.
                If (Me.EventIDField.Equals(value) <> true) Then
                    Me.EventIDField = value
                    Me.RaisePropertyChanged("EventID")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ExtraData() As obroLor.wsDPS.KeyPairObject()
            Get
                Return Me.ExtraDataField
            End Get
            Set(value As obroLor.wsDPS.KeyPairObject())
                ' Array elements are exposed the same way as Checkpoints: in-place element edits
                ' raise nothing, and only a new array instance notifies.
                If (Object.ReferenceEquals(Me.ExtraDataField, value) = false) Then
                    Me.ExtraDataField = value
                    Me.RaisePropertyChanged("ExtraData")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FirstName() As String
            Get
                Return Me.FirstNameField
            End Get
            Set(value As String)
                ' FirstName, MiddelName and LastName do not feed FullName, so changing a part
                ' neither updates FullName nor raises a change for it.
                If (Object.ReferenceEquals(Me.FirstNameField, value) = false) Then
                    Me.FirstNameField = value
                    Me.RaisePropertyChanged("FirstName")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FullName() As String
            Get
                Return Me.FullNameField
            End Get
            Set(value As String)
                ' FullName is stored separately from the name parts and is never rebuilt from
                ' them, so the two can disagree.
                If (Object.ReferenceEquals(Me.FullNameField, value) = false) Then
                    Me.FullNameField = value
                    Me.RaisePropertyChanged("FullName")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property GunResult() As String
            Get
                Return Me.GunResultField
            End Get
            Set(value As String)
                ' GunResult and GunResultTimespan are set independently, so the text and the
                ' TimeSpan can disagree unless the caller sets both.
                If (Object.ReferenceEquals(Me.GunResultField, value) = false) Then
                    Me.GunResultField = value
                    Me.RaisePropertyChanged("GunResult")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property GunResultTimespan() As System.TimeSpan
            Get
                Return Me.GunResultTimespanField
            End Get
            Set(value As System.TimeSpan)
                ' TimeSpan.Equals compares tick counts. TimeSpan.FromSeconds(90) followed by
                ' TimeSpan.FromMinutes(1.5) is therefore the same value, and the second assignment
                ' raises nothing.
                If (Me.GunResultTimespanField.Equals(value) <> true) Then
                    Me.GunResultTimespanField = value
                    Me.RaisePropertyChanged("GunResultTimespan")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LapCorrection() As Integer
            Get
                Return Me.LapCorrectionField
            End Get
            Set(value As Integer)
                ' The value is a signed Integer, so negative values are stored as given; nothing
                ' applies it to any lap or distance value.
                If (Me.LapCorrectionField.Equals(value) <> true) Then
                    Me.LapCorrectionField = value
                    Me.RaisePropertyChanged("LapCorrection")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LapDistance() As Integer
            Get
                Return Me.LapDistanceField
            End Get
            Set(value As Integer)
                ' The value is stored only and is not used to compute TotalDistance or anything
                ' else in these classes.
                If (Me.LapDistanceField.Equals(value) <> true) Then
                    Me.LapDistanceField = value
                    Me.RaisePropertyChanged("LapDistance")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LastCheckpointIndex() As Integer
            Get
                Return Me.LastCheckpointIndexField
            End Get
            Set(value As Integer)
                ' Nothing ties this index to the Checkpoints array, so code that indexes
                ' Checkpoints with it must check for Nothing and for bounds itself.
                If (Me.LastCheckpointIndexField.Equals(value) <> true) Then
                    Me.LastCheckpointIndexField = value
                    Me.RaisePropertyChanged("LastCheckpointIndex")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LastCheckpointName() As String
            Get
                Return Me.LastCheckpointNameField
            End Get
            Set(value As String)
                ' The value is not looked up from Checkpoints or LastCheckpointIndex; it is
                ' whatever was assigned or received.
                If (Object.ReferenceEquals(Me.LastCheckpointNameField, value) = false) Then
                    Me.LastCheckpointNameField = value
                    Me.RaisePropertyChanged("LastCheckpointName")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LastCheckpointTime() As String
            Get
                Return Me.LastCheckpointTimeField
            End Get
            Set(value As String)
                ' The text is held separately from LastCheckpointTimespan, and neither is parsed
                ' or formatted from the other.
                If (Object.ReferenceEquals(Me.LastCheckpointTimeField, value) = false) Then
                    Me.LastCheckpointTimeField = value
                    Me.RaisePropertyChanged("LastCheckpointTime")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LastCheckpointTimespan() As System.TimeSpan
            Get
                Return Me.LastCheckpointTimespanField
            End Get
            Set(value As System.TimeSpan)
                ' An absent member leaves TimeSpan.Zero, and equality uses ticks as in
                ' GunResultTimespan.
                If (Me.LastCheckpointTimespanField.Equals(value) <> true) Then
                    Me.LastCheckpointTimespanField = value
                    Me.RaisePropertyChanged("LastCheckpointTimespan")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LastName() As String
            Get
                Return Me.LastNameField
            End Get
            Set(value As String)
                ' The value is stored verbatim and does not affect FullName.
                If (Object.ReferenceEquals(Me.LastNameField, value) = false) Then
                    Me.LastNameField = value
                    Me.RaisePropertyChanged("LastName")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property MatResult() As String
            Get
                Return Me.MatResultField
            End Get
            Set(value As String)
                ' MatResult and MatResultTimespan are a text/TimeSpan pair kept independently,
                ' just like the gun pair.
                If (Object.ReferenceEquals(Me.MatResultField, value) = false) Then
                    Me.MatResultField = value
                    Me.RaisePropertyChanged("MatResult")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property MatResultTimespan() As System.TimeSpan
            Get
                Return Me.MatResultTimespanField
            End Get
            Set(value As System.TimeSpan)
                ' Setting a TimeSpan with the same tick count as the stored one raises no event.
                If (Me.MatResultTimespanField.Equals(value) <> true) Then
                    Me.MatResultTimespanField = value
                    Me.RaisePropertyChanged("MatResultTimespan")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property MiddelName() As String
            Get
                Return Me.MiddelNameField
            End Get
            Set(value As String)
                ' This name is on the wire as spelled, so renaming the property breaks the
                ' contract.
                If (Object.ReferenceEquals(Me.MiddelNameField, value) = false) Then
                    Me.MiddelNameField = value
                    Me.RaisePropertyChanged("MiddelName")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PhoneNo() As String
            Get
                Return Me.PhoneNoField
            End Get
            Set(value As String)
                ' Because the value is held as a String, leading zeros, plus signs and spaces are
                ' kept exactly as supplied.
                If (Object.ReferenceEquals(Me.PhoneNoField, value) = false) Then
                    Me.PhoneNoField = value
                    Me.RaisePropertyChanged("PhoneNo")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Place() As Integer
            Get
                Return Me.PlaceField
            End Get
            Set(value As Integer)
                ' The value is not computed from any result here; 0 is also the value when the
                ' member is absent.
                If (Me.PlaceField.Equals(value) <> true) Then
                    Me.PlaceField = value
                    Me.RaisePropertyChanged("Place")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TotalDistance() As Integer
            Get
                Return Me.TotalDistanceField
            End Get
            Set(value As Integer)
                ' This Integer is not converted to or from TotalDistanceString or Distance.
                If (Me.TotalDistanceField.Equals(value) <> true) Then
                    Me.TotalDistanceField = value
                    Me.RaisePropertyChanged("TotalDistance")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TotalDistanceString() As String
            Get
                Return Me.TotalDistanceStringField
            End Get
            Set(value As String)
                ' The text form is stored separately, so setting TotalDistance does not refresh
                ' it.
                If (Object.ReferenceEquals(Me.TotalDistanceStringField, value) = false) Then
                    Me.TotalDistanceStringField = value
                    Me.RaisePropertyChanged("TotalDistanceString")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Subscribers run synchronously on whichever thread calls a setter, before that setter
        ''' returns.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' RaiseEvent does nothing when no handler is attached, so setters work with no
        ''' subscribers. Every caller passes a literal property name, so renaming a property without
        ''' updating its string leaves listeners hearing the old name. Being Protected, it lets a
        ''' subclass raise notifications for its own members.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' A fresh PropertyChangedEventArgs is built on each call, with the sender always this
            ' instance.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' The contract Name must match the name the other side uses for checkpoint items, inside the
    ''' same contract namespace as ContestantObject.
    ''' </summary>
    <System.Serializable(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="CheckpointObject", [Namespace]:="http://schemas.datacontract.org/2004/07/pelviRiaDPS")>  _
    Public Class CheckpointObject
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CheckpointNameField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CheckpointResultField As String
        
        ''' <summary>
        ''' This field and the CummulativeString and CummulativeTimespan properties keep this
        ''' spelling because the property names are the wire names.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CummulativeStringField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CummulativeTimespanField As System.TimeSpan
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LapTimeStringField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LapTimespanField As System.TimeSpan
        
        ''' <summary>
        ''' Like the other array fields, this is Nothing, not an empty array, when the member is
        ''' absent.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ReadersField() As obroLor.wsDPS.pelviRiaReaderObject
        
        ''' <summary>
        ''' The serializer fills and re-emits unknown checkpoint members here. No event is raised
        ''' when it is set.
        ''' </summary>
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set(value As System.Runtime.Serialization.ExtensionDataObject)
                Me.extensionDataField = value
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CheckpointName() As String
            Get
                Return Me.CheckpointNameField
            End Get
            Set(value As String)
                ' The value is not matched against ContestantObject.LastCheckpointName; each is
                ' set on its own.
                If (Object.ReferenceEquals(Me.CheckpointNameField, value) = false) Then
                    Me.CheckpointNameField = value
                    Me.RaisePropertyChanged("CheckpointName")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CheckpointResult() As String
            Get
                Return Me.CheckpointResultField
            End Get
            Set(value As String)
                ' The result text is stored as given and is never parsed into any TimeSpan member.
                If (Object.ReferenceEquals(Me.CheckpointResultField, value) = false) Then
                    Me.CheckpointResultField = value
                    Me.RaisePropertyChanged("CheckpointResult")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CummulativeString() As String
            Get
                Return Me.CummulativeStringField
            End Get
            Set(value As String)
                ' The cumulative text and the cumulative TimeSpan are independent, so callers that
                ' change one must set the other to keep them consistent.
                If (Object.ReferenceEquals(Me.CummulativeStringField, value) = false) Then
                    Me.CummulativeStringField = value
                    Me.RaisePropertyChanged("CummulativeString")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CummulativeTimespan() As System.TimeSpan
            Get
                Return Me.CummulativeTimespanField
            End Get
            Set(value As System.TimeSpan)
                ' Equality is by ticks, so an identical duration raises no event; an absent member
                ' leaves TimeSpan.Zero.
                If (Me.CummulativeTimespanField.Equals(value) <> true) Then
                    Me.CummulativeTimespanField = value
                    Me.RaisePropertyChanged("CummulativeTimespan")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LapTimeString() As String
            Get
                Return Me.LapTimeStringField
            End Get
            Set(value As String)
                ' The lap text is not derived from LapTimespan or the cumulative values.
                If (Object.ReferenceEquals(Me.LapTimeStringField, value) = false) Then
                    Me.LapTimeStringField = value
                    Me.RaisePropertyChanged("LapTimeString")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LapTimespan() As System.TimeSpan
            Get
                Return Me.LapTimespanField
            End Get
            Set(value As System.TimeSpan)
                ' Nothing computes this from neighbouring checkpoints' CummulativeTimespan; it
                ' holds whatever was assigned.
                If (Me.LapTimespanField.Equals(value) <> true) Then
                    Me.LapTimespanField = value
                    Me.RaisePropertyChanged("LapTimespan")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' The serializer assigns a whole new array when deserializing, which raises the event.
        ''' Changes to a pelviRiaReaderObject inside the array notify only through that reader's own
        ''' PropertyChanged, not through Readers.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Readers() As obroLor.wsDPS.pelviRiaReaderObject()
            Get
                Return Me.ReadersField
            End Get
            Set(value As obroLor.wsDPS.pelviRiaReaderObject())
                ' Editing the array and then assigning the same instance back raises nothing,
                ' because ReferenceEquals sees no change; assign a new array to notify.
                If (Object.ReferenceEquals(Me.ReadersField, value) = false) Then
                    Me.ReadersField = value
                    Me.RaisePropertyChanged("Readers")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' This event covers only this checkpoint's own properties, not changes inside its Readers
        ''' elements.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Works like ContestantObject.RaisePropertyChanged: it is a no-op without subscribers and
        ''' depends on matching literal names.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' The contract Name is pelviRiaReaderObject, which must match the element type the other side
    ''' writes into Readers.
    ''' </summary>
    <System.Serializable(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="pelviRiaReaderObject", [Namespace]:="http://schemas.datacontract.org/2004/07/pelviRiaDPS")>  _
    Public Class pelviRiaReaderObject
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Double fields default to 0.0 when the member is absent, so a genuine zero reading cannot
        ''' be told apart from a missing one.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ReaderBatteryCurrentField As Double
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ReaderBatteryVoltageField As Double
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ReaderChannelAVoltageField As Double
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ReaderChannelBVoltageField As Double
        
        ''' <summary>
        ''' An absent member leaves False, which looks the same as a reported False.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ReaderChargerConnectedField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ReaderConnectionStateField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ReaderDeltaBatteryVoltageField As Double
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ReaderIPField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ReaderModeField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ReaderNameField As String
        
        ''' <summary>
        ''' The Integer default of 0 also stands in for an absent member.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ReaderTagsReadField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ReaderTypeField As String
        
        ''' <summary>
        ''' The serializer fills and re-emits unknown reader members here. No change event is raised
        ''' when it is set.
        ''' </summary>
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set(value As System.Runtime.Serialization.ExtensionDataObject)
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Double.Equals, unlike the = operator, treats NaN as equal to NaN, so assigning NaN twice
        ''' raises only once. It also treats 0.0 and -0.0 as equal.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ReaderBatteryCurrent() As Double
            Get
                Return Me.ReaderBatteryCurrentField
            End Get
            Set(value As Double)
                If (Me.ReaderBatteryCurrentField.Equals(value) <> true) Then
                    Me.ReaderBatteryCurrentField = value
                    Me.RaisePropertyChanged("ReaderBatteryCurrent")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Comparison is exact, so 12.3 followed by 12.300000001 stores the new value and raises
        ''' PropertyChanged; no tolerance is applied.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ReaderBatteryVoltage() As Double
            Get
                Return Me.ReaderBatteryVoltageField
            End Get
            Set(value As Double)
                If (Me.ReaderBatteryVoltageField.Equals(value) <> true) Then
                    Me.ReaderBatteryVoltageField = value
                    Me.RaisePropertyChanged("ReaderBatteryVoltage")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ReaderChannelAVoltage() As Double
            Get
                Return Me.ReaderChannelAVoltageField
            End Get
            Set(value As Double)
                ' The same exact Double comparison applies, so every small fluctuation in the
                ' value raises an event.
                If (Me.ReaderChannelAVoltageField.Equals(value) <> true) Then
                    Me.ReaderChannelAVoltageField = value
                    Me.RaisePropertyChanged("ReaderChannelAVoltage")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ReaderChannelBVoltage() As Double
            Get
                Return Me.ReaderChannelBVoltageField
            End Get
            Set(value As Double)
                ' Channel B is handled exactly like channel A, with no link between the two
                ' values.
                If (Me.ReaderChannelBVoltageField.Equals(value) <> true) Then
                    Me.ReaderChannelBVoltageField = value
                    Me.RaisePropertyChanged("ReaderChannelBVoltage")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ReaderChargerConnected() As Boolean
            Get
                Return Me.ReaderChargerConnectedField
            End Get
            Set(value As Boolean)
                ' Boolean.Equals means only a real flip between True and False raises the event.
                If (Me.ReaderChargerConnectedField.Equals(value) <> true) Then
                    Me.ReaderChargerConnectedField = value
                    Me.RaisePropertyChanged("ReaderChargerConnected")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ReaderConnectionState() As String
            Get
                Return Me.ReaderConnectionStateField
            End Get
            Set(value As String)
                ' The text is free-form and is not checked against any set of states.
                If (Object.ReferenceEquals(Me.ReaderConnectionStateField, value) = false) Then
                    Me.ReaderConnectionStateField = value
                    Me.RaisePropertyChanged("ReaderConnectionState")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ReaderDeltaBatteryVoltage() As Double
            Get
                Return Me.ReaderDeltaBatteryVoltageField
            End Get
            Set(value As Double)
                ' This value is not computed from ReaderBatteryVoltage; a caller must supply it.
                If (Me.ReaderDeltaBatteryVoltageField.Equals(value) <> true) Then
                    Me.ReaderDeltaBatteryVoltageField = value
                    Me.RaisePropertyChanged("ReaderDeltaBatteryVoltage")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ReaderIP() As String
            Get
                Return Me.ReaderIPField
            End Get
            Set(value As String)
                ' The address is kept as a String and is never parsed or validated, so any text is
                ' accepted.
                If (Object.ReferenceEquals(Me.ReaderIPField, value) = false) Then
                    Me.ReaderIPField = value
                    Me.RaisePropertyChanged("ReaderIP")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ReaderMode() As String
            Get
                Return Me.ReaderModeField
            End Get
            Set(value As String)
                ' The value is free text, and nothing here changes behaviour based on it.
                If (Object.ReferenceEquals(Me.ReaderModeField, value) = false) Then
                    Me.ReaderModeField = value
                    Me.RaisePropertyChanged("ReaderMode")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ReaderName() As String
            Get
                Return Me.ReaderNameField
            End Get
            Set(value As String)
                ' Nothing enforces that reader names are unique within a checkpoint's Readers
                ' array.
                If (Object.ReferenceEquals(Me.ReaderNameField, value) = false) Then
                    Me.ReaderNameField = value
                    Me.RaisePropertyChanged("ReaderName")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ReaderTagsRead() As Integer
            Get
                Return Me.ReaderTagsReadField
            End Get
            Set(value As Integer)
                ' The count is a signed Integer with no range check, so negative values are stored
                ' as given.
                If (Me.ReaderTagsReadField.Equals(value) <> true) Then
                    Me.ReaderTagsReadField = value
                    Me.RaisePropertyChanged("ReaderTagsRead")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ReaderType() As String
            Get
                Return Me.ReaderTypeField
            End Get
            Set(value As String)
                ' The value is stored as given and is never compared with ReaderMode or any other
                ' member.
                If (Object.ReferenceEquals(Me.ReaderTypeField, value) = false) Then
                    Me.ReaderTypeField = value
                    Me.RaisePropertyChanged("ReaderType")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Listeners here hear only this reader's own changes; its containing CheckpointObject
        ''' raises nothing for them.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Every setter above calls this only after storing the new value, so a handler that reads
        ''' the property sees the updated value.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
End Namespace
