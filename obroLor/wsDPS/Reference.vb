' Defines four data-contract classes that carry records in and out of a service: a key/licence
' record, an event record, per-race progress, and name/value pairs. They nest as follows: an
' EventObject holds an array of RaceProgressionObject, and each of those holds an array of
' KeyPairObject. WebkeyCacheObject stands alone. Every class follows the same pattern. Each
' property writes a private field and raises PropertyChanged only when its setter sees a different
' value. ExtensionData keeps any members the receiving class does not declare, so they survive a
' read-then-write round trip.
Option Strict On
Option Explicit On


Namespace wsDPS
    
    ''' <summary>
    ''' Carries one key record made of three strings and three integers. The data-contract name
    ''' fixes the element name used on the wire, so renaming the class leaves the wire format
    ''' intact. Renaming a property changes it. Because no Order is given on the members, the
    ''' DataContractSerializer writes them alphabetically.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="WebkeyCacheObject", [Namespace]:="http://schemas.datacontract.org/2004/07/pelviRiaDPS"),  _
     System.SerializableAttribute()>  _
    Public Class WebkeyCacheObject
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Excluded from the Serializable (formatter) path. Unknown members therefore round-trip
        ''' only through data-contract serialization, via the ExtensionData property.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField lets formatter-based deserialization accept a stream that lacks this
        ''' field, leaving it at its default (Nothing here, 0 for the Integer fields).
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AppKeyField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CustIDField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private KeyTypeField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LicIDField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LicenceField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private WebkeyField As String
        
        ''' <summary>
        ''' Set by the DataContractSerializer when the incoming message contains members this class
        ''' does not declare, and read back when serializing. Replacing or clearing it drops those
        ''' members from the next outgoing message. Browsable(false) hides it from designers and
        ''' property grids.
        ''' </summary>
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' DataMember without a Name uses the property name as the wire name. IsRequired is left at
        ''' its default of False, so a missing element leaves the field as Nothing rather than
        ''' failing.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property AppKey() As String
            Get
                Return Me.AppKeyField
            End Get
            Set
                ' String setters compare references, not text. Assigning a different String
                ' instance with the same characters still stores it and raises the event.
                ' Assigning the very same instance, or Nothing over Nothing, raises nothing.
                If (Object.ReferenceEquals(Me.AppKeyField, value) <> true) Then
                    Me.AppKeyField = value
                    Me.RaisePropertyChanged("AppKey")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CustID() As Integer
            Get
                Return Me.CustIDField
            End Get
            Set
                ' Value comparison for Integer: with CustID at 5, setting 5 again does nothing,
                ' while setting 7 stores it and raises PropertyChanged with "CustID".
                If (Me.CustIDField.Equals(value) <> true) Then
                    Me.CustIDField = value
                    Me.RaisePropertyChanged("CustID")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property KeyType() As Integer
            Get
                Return Me.KeyTypeField
            End Get
            Set
                If (Me.KeyTypeField.Equals(value) <> true) Then
                    Me.KeyTypeField = value
                    Me.RaisePropertyChanged("KeyType")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LicID() As Integer
            Get
                Return Me.LicIDField
            End Get
            Set
                If (Me.LicIDField.Equals(value) <> true) Then
                    Me.LicIDField = value
                    Me.RaisePropertyChanged("LicID")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Licence() As String
            Get
                Return Me.LicenceField
            End Get
            Set
                If (Object.ReferenceEquals(Me.LicenceField, value) <> true) Then
                    Me.LicenceField = value
                    Me.RaisePropertyChanged("Licence")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Webkey() As String
            Get
                Return Me.WebkeyField
            End Get
            Set
                If (Object.ReferenceEquals(Me.WebkeyField, value) <> true) Then
                    Me.WebkeyField = value
                    Me.RaisePropertyChanged("Webkey")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Raised once per actual change, with the property name as written in the setter. A
        ''' listener that filters by name must match those literal strings, which are not checked
        ''' against the property names.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Called only from the setters after the field is already updated, so a handler reading
        ''' the property sees the new value.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' Copying the backing delegate into a local first means a handler removed on another
            ' thread between the Nothing test and the call cannot cause a null invocation.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' Describes one event, including its flags, identifiers, texts, two Long values, a Date, and
    ''' the RaceInfo array of per-race progress. The class uses the same change-notification and
    ''' extension-data scheme as WebkeyCacheObject.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="EventObject", [Namespace]:="http://schemas.datacontract.org/2004/07/pelviRiaDPS"),  _
     System.SerializableAttribute()>  _
    Public Class EventObject
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CacheInMemoryField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CurrentClockTimeField As Long
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescriptionField As String
        
        ''' <summary>
        ''' When this member is absent from incoming data, it is left at Date's default value,
        ''' Date.MinValue, not Nothing.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EventDateField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EventDateLongField As Long
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EventGUIDField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EventIDField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EventLicIDField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EventNameField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EventOrganiserField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MaxCheckpointsField As Integer
        
        ''' <summary>
        ''' Holds a reference to the array, not a copy. Callers that keep the array they passed in
        ''' can alter its contents without going through the setter.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private RaceInfoField() As RaceProgressionObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private RegionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ShowOnWebsiteField As Boolean
        
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CacheInMemory() As Boolean
            Get
                Return Me.CacheInMemoryField
            End Get
            Set
                If (Me.CacheInMemoryField.Equals(value) <> true) Then
                    Me.CacheInMemoryField = value
                    Me.RaisePropertyChanged("CacheInMemory")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CurrentClockTime() As Long
            Get
                Return Me.CurrentClockTimeField
            End Get
            Set
                If (Me.CurrentClockTimeField.Equals(value) <> true) Then
                    Me.CurrentClockTimeField = value
                    Me.RaisePropertyChanged("CurrentClockTime")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Description() As String
            Get
                Return Me.DescriptionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DescriptionField, value) <> true) Then
                    Me.DescriptionField = value
                    Me.RaisePropertyChanged("Description")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property EventDate() As Date
            Get
                Return Me.EventDateField
            End Get
            Set
                ' Date.Equals compares ticks only. Assigning the same instant with a different
                ' DateTimeKind is treated as no change, so the stored Kind stays as before and no
                ' event fires.
                If (Me.EventDateField.Equals(value) <> true) Then
                    Me.EventDateField = value
                    Me.RaisePropertyChanged("EventDate")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property EventDateLong() As Long
            Get
                Return Me.EventDateLongField
            End Get
            Set
                If (Me.EventDateLongField.Equals(value) <> true) Then
                    Me.EventDateLongField = value
                    Me.RaisePropertyChanged("EventDateLong")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property EventGUID() As String
            Get
                Return Me.EventGUIDField
            End Get
            Set
                If (Object.ReferenceEquals(Me.EventGUIDField, value) <> true) Then
                    Me.EventGUIDField = value
                    Me.RaisePropertyChanged("EventGUID")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property EventID() As Integer
            Get
                Return Me.EventIDField
            End Get
            Set
                If (Me.EventIDField.Equals(value) <> true) Then
                    Me.EventIDField = value
                    Me.RaisePropertyChanged("EventID")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property EventLicID() As Integer
            Get
                Return Me.EventLicIDField
            End Get
            Set
                If (Me.EventLicIDField.Equals(value) <> true) Then
                    Me.EventLicIDField = value
                    Me.RaisePropertyChanged("EventLicID")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property EventName() As String
            Get
                Return Me.EventNameField
            End Get
            Set
                If (Object.ReferenceEquals(Me.EventNameField, value) <> true) Then
                    Me.EventNameField = value
                    Me.RaisePropertyChanged("EventName")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property EventOrganiser() As String
            Get
                Return Me.EventOrganiserField
            End Get
            Set
                If (Object.ReferenceEquals(Me.EventOrganiserField, value) <> true) Then
                    Me.EventOrganiserField = value
                    Me.RaisePropertyChanged("EventOrganiser")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property MaxCheckpoints() As Integer
            Get
                Return Me.MaxCheckpointsField
            End Get
            Set
                If (Me.MaxCheckpointsField.Equals(value) <> true) Then
                    Me.MaxCheckpointsField = value
                    Me.RaisePropertyChanged("MaxCheckpoints")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property RaceInfo() As RaceProgressionObject()
            Get
                Return Me.RaceInfoField
            End Get
            Set
                ' Array setters compare references too. Replacing an element inside the current
                ' array, or assigning the same array again, raises no event. Only a different
                ' array instance, including Nothing, triggers "RaceInfo".
                If (Object.ReferenceEquals(Me.RaceInfoField, value) <> true) Then
                    Me.RaceInfoField = value
                    Me.RaisePropertyChanged("RaceInfo")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Region() As String
            Get
                Return Me.RegionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.RegionField, value) <> true) Then
                    Me.RegionField = value
                    Me.RaisePropertyChanged("Region")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ShowOnWebsite() As Boolean
            Get
                Return Me.ShowOnWebsiteField
            End Get
            Set
                ' Booleans compare by value, so repeated assignments of the same flag are silent.
                If (Me.ShowOnWebsiteField.Equals(value) <> true) Then
                    Me.ShowOnWebsiteField = value
                    Me.RaisePropertyChanged("ShowOnWebsite")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' One entry of an event's RaceInfo array: a Long, a Distance string, and an ordered array of
    ''' KeyPairObject name/value pairs in Raceprogression.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="RaceProgressionObject", [Namespace]:="http://schemas.datacontract.org/2004/07/pelviRiaDPS"),  _
     System.SerializableAttribute()>  _
    Public Class RaceProgressionObject
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ClockField As Long
        
        ''' <summary>
        ''' Distance is carried as text, so any numeric meaning is left to the code that reads it.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DistanceField As String
        
        ''' <summary>
        ''' Array order is preserved by serialization. An empty array and Nothing are distinct: the
        ''' setter treats replacing one with the other as a change.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private RaceprogressionField() As KeyPairObject
        
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Clock() As Long
            Get
                Return Me.ClockField
            End Get
            Set
                ' Long value comparison: only a different number, for example moving from 0 to 1,
                ' stores and notifies.
                If (Me.ClockField.Equals(value) <> true) Then
                    Me.ClockField = value
                    Me.RaisePropertyChanged("Clock")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Distance() As String
            Get
                Return Me.DistanceField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DistanceField, value) <> true) Then
                    Me.DistanceField = value
                    Me.RaisePropertyChanged("Distance")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Raceprogression() As KeyPairObject()
            Get
                Return Me.RaceprogressionField
            End Get
            Set
                ' As with RaceInfo, editing pairs inside the existing array is invisible to
                ' PropertyChanged listeners. Only assigning a new array notifies them.
                If (Object.ReferenceEquals(Me.RaceprogressionField, value) <> true) Then
                    Me.RaceprogressionField = value
                    Me.RaisePropertyChanged("Raceprogression")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' A single string name/value pair. Both parts may be Nothing. No uniqueness of KeyName within
    ''' an array is enforced here, so duplicate names can appear side by side.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="KeyPairObject", [Namespace]:="http://schemas.datacontract.org/2004/07/pelviRiaDPS"),  _
     System.SerializableAttribute()>  _
    Public Class KeyPairObject
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private KeyNameField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private KeyValueField As String
        
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property KeyName() As String
            Get
                Return Me.KeyNameField
            End Get
            Set
                ' Reference comparison again: setting KeyName to a freshly built string equal to
                ' the current one still raises "KeyName".
                If (Object.ReferenceEquals(Me.KeyNameField, value) <> true) Then
                    Me.KeyNameField = value
                    Me.RaisePropertyChanged("KeyName")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property KeyValue() As String
            Get
                Return Me.KeyValueField
            End Get
            Set
                ' Values stay strings on both sides of the wire. Any conversion to numbers or
                ' dates happens wherever the pairs are read.
                If (Object.ReferenceEquals(Me.KeyValueField, value) <> true) Then
                    Me.KeyValueField = value
                    Me.RaisePropertyChanged("KeyValue")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Same pattern as the other classes. Each class declares its own event and raiser, so a
        ''' listener must subscribe to each nested object separately to see its changes.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
End Namespace
