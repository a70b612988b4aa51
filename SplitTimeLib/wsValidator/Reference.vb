Option Strict On
Option Explicit On


Namespace wsValidator
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="CompositeType", [Namespace]:="http://schemas.datacontract.org/2004/07/SplitTimeValidator"),  _
     System.SerializableAttribute()>  _
    Partial Public Class CompositeType
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Not written by [Serializable] formatters. It keeps contract members unknown to this
        ''' class so DataContractSerializer can return them to the service.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField lets formatter deserialization of data lacking this field succeed, with
        ''' the field left at its default.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BoolValueField As Boolean
        
        ''' <summary>
        ''' Left at 0 when deserialized data lacks it, so a zero that was sent and a value that was
        ''' never sent look the same to callers.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IntegerValueField As Integer
        
        ''' <summary>
        ''' Left as Nothing, not an empty string, when absent, so code reading StringValue must
        ''' allow for Nothing.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private StringValueField As String
        
        ''' <summary>
        ''' Browsable(False) hides the extension bag from property grids. The bag exists for the
        ''' serializer, which fills it on read and writes it back on write.
        ''' </summary>
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                ' Replacing or clearing this object drops any unknown members kept from the last
                ' read, so they are no longer sent back.
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' With no Name given, the property name is the wire name. With no Order given,
        ''' DataContractSerializer writes members alphabetically, so renaming a property changes
        ''' both its wire name and possibly its position.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BoolValue() As Boolean
            Get
                Return Me.BoolValueField
            End Get
            Set
                ' Value types compare by Equals, so PropertyChanged fires only when the value
                ' really changes.
                If (Me.BoolValueField.Equals(value) <> true) Then
                    ' The field is written before the event is raised, so handlers that read
                    ' BoolValue see the new value.
                    Me.BoolValueField = value
                    Me.RaisePropertyChanged("BoolValue")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IntegerValue() As Integer
            Get
                Return Me.IntegerValueField
            End Get
            Set
                ' Uses the same Equals test as BoolValue. Assigning 5 when the field already holds
                ' 5 changes nothing and raises no event.
                If (Me.IntegerValueField.Equals(value) <> true) Then
                    Me.IntegerValueField = value
                    Me.RaisePropertyChanged("IntegerValue")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property StringValue() As String
            Get
                Return Me.StringValueField
            End Get
            Set
                ' Strings compare by reference, so the same text in a new instance still raises
                ' PropertyChanged.
                If (Object.ReferenceEquals(Me.StringValueField, value) <> true) Then
                    Me.StringValueField = value
                    Me.RaisePropertyChanged("StringValue")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' VB backs this event with a hidden field named PropertyChangedEvent, which
        ''' RaisePropertyChanged reads directly.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Protected, so only this class, its other partial parts or derived classes can raise the
        ''' event. Each setter passes its own property name as a literal, which must match the
        ''' property or bindings will not refresh.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' The handler is copied first so one removed on another thread between the test and
            ' the call cannot cause a null reference.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            ' DataContractSerializer fills members through these setters, but a freshly read
            ' object has no handlers yet, so this test makes those calls raise nothing.
            If (Not (propertyChanged) Is Nothing) Then
                ' Handlers run synchronously on whichever thread set the property.
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="csCustomer", [Namespace]:="http://schemas.datacontract.org/2004/07/SplitTimeValidator"),  _
     System.SerializableAttribute()>  _
    Partial Public Class csCustomer
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Plays the same role as in CompositeType. Members the service sends that this class does
        ''' not know survive a GetCustomers, edit, SaveCustomer round trip.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Named CustAddress here but CustAddess in the licence response contract. Each name must
        ''' match its own service, as the property name is the wire name.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CustAddressField As String
        
        ''' <summary>
        ''' Booleans default to False when absent, so a payload without CustDisabled reads as not
        ''' disabled.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CustDisabledField As Boolean
        
        ''' <summary>
        ''' Is 0 when the payload has no CustId, the same as the Integer default.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CustIdField As Integer
        
        ''' <summary>
        ''' CustLicence, CustMemo and CustName stay Nothing when absent, like CustAddress.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CustLicenceField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CustMemoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CustNameField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CustWarningField As Boolean
        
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
        Public Property CustAddress() As String
            Get
                Return Me.CustAddressField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CustAddressField, value) <> true) Then
                    Me.CustAddressField = value
                    Me.RaisePropertyChanged("CustAddress")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CustDisabled() As Boolean
            Get
                Return Me.CustDisabledField
            End Get
            Set
                ' CustDisabled and CustWarning use the value test, so setting True over True is
                ' silent, unlike the string properties.
                If (Me.CustDisabledField.Equals(value) <> true) Then
                    Me.CustDisabledField = value
                    Me.RaisePropertyChanged("CustDisabled")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CustId() As Integer
            Get
                Return Me.CustIdField
            End Get
            Set
                If (Me.CustIdField.Equals(value) <> true) Then
                    Me.CustIdField = value
                    Me.RaisePropertyChanged("CustId")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CustLicence() As String
            Get
                Return Me.CustLicenceField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CustLicenceField, value) <> true) Then
                    Me.CustLicenceField = value
                    Me.RaisePropertyChanged("CustLicence")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CustMemo() As String
            Get
                Return Me.CustMemoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CustMemoField, value) <> true) Then
                    Me.CustMemoField = value
                    Me.RaisePropertyChanged("CustMemo")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CustName() As String
            Get
                Return Me.CustNameField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CustNameField, value) <> true) Then
                    Me.CustNameField = value
                    Me.RaisePropertyChanged("CustName")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CustWarning() As Boolean
            Get
                Return Me.CustWarningField
            End Get
            Set
                If (Me.CustWarningField.Equals(value) <> true) Then
                    Me.CustWarningField = value
                    Me.RaisePropertyChanged("CustWarning")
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
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Partial Public Class SplitTimeValidatorClient
        Inherits System.ServiceModel.ClientBase(Of ISplitTimeValidator)
        Implements ISplitTimeValidator
        
        ''' <summary>
        ''' Needs exactly one client endpoint for ISplitTimeValidator in the application
        ''' configuration.
        ''' </summary>
        Public Sub New()
            ' Nothing is opened here. The channel is built when Channel is first read, by the
            ' first service call.
            MyBase.New
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String)
            ' Selects a named endpoint element. This is needed when the configuration holds more
            ' than one endpoint for this contract, where the parameterless constructor cannot
            ' choose.
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' The given address replaces the configured one. Binding and behaviours come from the
        ''' named configuration.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            ' Works like the string overload, but an EndpointAddress can also carry identity and
            ' headers.
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Builds the channel from code alone, without configuration.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Returns whatever string the service builds from value. A service fault arrives as a
        ''' FaultException, and a failed connection as a CommunicationException or TimeoutException.
        ''' </summary>
        Public Function GetData(ByVal value As Integer) As String Implements ISplitTimeValidator.GetData
            ' All calls share one channel. After it faults, every call throws until a new client
            ' is created.
            Return MyBase.Channel.GetData(value)
        End Function
        
        ''' <summary>
        ''' Handlers attached to composite are not attached to the result, since events are not
        ''' serialized.
        ''' </summary>
        Public Function GetDataUsingDataContract(ByVal composite As SplitTimeLib.wsValidator.CompositeType) As SplitTimeLib.wsValidator.CompositeType Implements ISplitTimeValidator.GetDataUsingDataContract
            ' Returns a newly deserialized object, not the argument that was sent.
            Return MyBase.Channel.GetDataUsingDataContract(composite)
        End Function
        
        ''' <summary>
        ''' Blocks until the service replies or the binding times out. The meaning of the returned
        ''' Integer is set by the service. ValidateLicenseV2 is the same call with BuildNo added,
        ''' and both remain in the contract.
        ''' </summary>
        Public Function ValidateLicense(ByVal AppString As String, ByVal LicenseString As String, ByVal ComputerName As String) As Integer Implements ISplitTimeValidator.ValidateLicense
            ' The three strings are passed through untouched, and any checking of them happens at
            ' the service.
            Return MyBase.Channel.ValidateLicense(AppString, LicenseString, ComputerName)
        End Function
        
        Public Function ValidateLicenseV2(ByVal AppString As String, ByVal LicenseString As String, ByVal ComputerName As String, ByVal BuildNo As Integer) As Integer Implements ISplitTimeValidator.ValidateLicenseV2
            ' Takes the same parameters in the same order as ValidateLicense, with BuildNo added
            ' last. As there, only the service defines what the Integer result means.
            Return MyBase.Channel.ValidateLicenseV2(AppString, LicenseString, ComputerName, BuildNo)
        End Function
        
        Public Function CheckBuild(ByVal AppString As String, ByVal BuildNo As Integer) As String Implements ISplitTimeValidator.CheckBuild
            ' Sends only the application string and build number, with no licence, and returns the
            ' service's String reply unchanged.
            Return MyBase.Channel.CheckBuild(AppString, BuildNo)
        End Function
        
        Public Function GetDetails(ByVal LicenceString As String) As String Implements ISplitTimeValidator.GetDetails
            ' Takes one licence string and hands back the service's text reply unchanged. No
            ' parsing happens on this side.
            Return MyBase.Channel.GetDetails(LicenceString)
        End Function
        
        ''' <summary>
        ''' The returned customers are deserialized copies, and edits to them stay local until one
        ''' is passed to SaveCustomer.
        ''' </summary>
        Public Function GetCustomers(ByVal SecurityToken As String) As SplitTimeLib.wsValidator.csCustomer() Implements ISplitTimeValidator.GetCustomers
            ' The token is sent as an ordinary message parameter. Whether a bad token yields an
            ' empty array or a fault is decided by the service.
            Return MyBase.Channel.GetCustomers(SecurityToken)
        End Function
        
        Public Sub SaveCustomer(ByVal SecurityToken As String, ByVal Customer As SplitTimeLib.wsValidator.csCustomer) Implements ISplitTimeValidator.SaveCustomer
            ' Serializes Customer together with its ExtensionData, so members the service sent but
            ' this class lacks go back as well. The local object is not refreshed from the service
            ' afterwards.
            MyBase.Channel.SaveCustomer(SecurityToken, Customer)
        End Sub
        
        Public Function Echo(ByVal StuffToEcho As String) As String Implements ISplitTimeValidator.Echo
            ' Sends a string through the service and returns the reply, so it can check that the
            ' endpoint, binding and channel work before heavier calls are made.
            Return MyBase.Channel.Echo(StuffToEcho)
        End Function
    End Class
End Namespace
