' Client-side proxy for a licence validation web service, made of two data contracts carried in
' its messages and a client class that forwards each call over a WCF channel. The
' DataContractSerializer reads and writes the contract classes through their DataMember
' properties. It keeps unrecognised incoming elements in ExtensionData so they can be written back
' out unchanged. Property setters raise PropertyChanged only when the value differs, so the
' objects can be bound to a UI. ValidatorClient gets its endpoint either from configuration or
' from an explicit binding and address, and each call blocks until the service replies.
Option Strict On
Option Explicit On


Namespace wsAmazon
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="CompositeType", [Namespace]:="http://schemas.datacontract.org/2004/07/SplitTimeLibWebService"),  _
     System.SerializableAttribute()>  _
    Partial Public Class CompositeType
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Excluded from Serializable binary serialization. Only the data contract serializer fills
        ''' it, with members this class does not declare.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField lets binary deserialization accept streams where this field is missing,
        ''' leaving it at its default.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BoolValueField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private StringValueField As String
        
        ''' <summary>
        ''' Hidden from property grids and designers, since it holds serializer state rather than
        ''' data to edit.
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
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BoolValue() As Boolean
            Get
                Return Me.BoolValueField
            End Get
            Set
                ' A value type, so it is compared with Equals. Setting the same value again raises
                ' no event.
                If (Me.BoolValueField.Equals(value) <> true) Then
                    Me.BoolValueField = value
                    Me.RaisePropertyChanged("BoolValue")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property StringValue() As String
            Get
                Return Me.StringValueField
            End Get
            Set
                ' Strings are compared by reference, not by content. Assigning an equal but
                ' distinct string still counts as a change and raises the event.
                If (Object.ReferenceEquals(Me.StringValueField, value) <> true) Then
                    Me.StringValueField = value
                    Me.RaisePropertyChanged("StringValue")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' PropertyChangedEvent is the hidden field behind the event. Copying it to a local
            ' means a handler removed on another thread between the test and the call cannot make
            ' the call hit Nothing.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="mLicenceResponse", [Namespace]:="http://schemas.datacontract.org/2004/07/SplitTimeLibWebService"),  _
     System.SerializableAttribute()>  _
    Partial Public Class mLicenceResponse
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' As in CompositeType, this holds elements from incoming messages that this contract does
        ''' not declare.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BuildNoField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CustAddessField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CustNameField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DownLoadURLField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LicenceStateField As LicenceStateList
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private WarningTextField As String
        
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
        ''' Each DataMember is serialized under its property name, so renaming one stops it matching
        ''' the service's messages.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BuildNo() As Integer
            Get
                Return Me.BuildNoField
            End Get
            Set
                If (Me.BuildNoField.Equals(value) <> true) Then
                    Me.BuildNoField = value
                    Me.RaisePropertyChanged("BuildNo")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CustAddess() As String
            Get
                Return Me.CustAddessField
            End Get
            Set
                ' Like the other string members, change is detected by reference. A freshly built
                ' string with the same text still raises the event.
                If (Object.ReferenceEquals(Me.CustAddessField, value) <> true) Then
                    Me.CustAddessField = value
                    Me.RaisePropertyChanged("CustAddess")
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
        Public Property DownLoadURL() As String
            Get
                Return Me.DownLoadURLField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DownLoadURLField, value) <> true) Then
                    Me.DownLoadURLField = value
                    Me.RaisePropertyChanged("DownLoadURL")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LicenceState() As LicenceStateList
            Get
                Return Me.LicenceStateField
            End Get
            Set
                ' Compared with Equals like the other value members, so reassigning the same state
                ' raises nothing.
                If (Me.LicenceStateField.Equals(value) <> true) Then
                    Me.LicenceStateField = value
                    Me.RaisePropertyChanged("LicenceState")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property WarningText() As String
            Get
                Return Me.WarningTextField
            End Get
            Set
                If (Object.ReferenceEquals(Me.WarningTextField, value) <> true) Then
                    Me.WarningTextField = value
                    Me.RaisePropertyChanged("WarningText")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Subscribers receive the property name exactly as written in each setter, which must
        ''' match the property for bindings to refresh.
        ''' </summary>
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
    Partial Public Class ValidatorClient
        Inherits System.ServiceModel.ClientBase(Of SplitTimeLib.wsAmazon.Validator)
        Implements SplitTimeLib.wsAmazon.Validator
        
        ''' <summary>
        ''' Uses the endpoint in the application's configuration that implements the Validator
        ''' contract. Construction fails if none or more than one matches.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Selects a named endpoint element from configuration, for use when several are defined
        ''' for this contract.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' Takes the binding and behaviour from the named configuration but sends to the given
        ''' address instead of the configured one.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Needs no configuration file, because the binding and address are supplied in code.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Channel opens the proxy on first use. The call blocks until the reply arrives, and
        ''' communication failures or service faults surface as exceptions.
        ''' </summary>
        Public Function GetData(ByVal value As Integer) As String Implements SplitTimeLib.wsAmazon.Validator.GetData
            Return MyBase.Channel.GetData(value)
        End Function
        
        ''' <summary>
        ''' Sends the composite and returns the reply as a separately deserialized instance. Changes
        ''' to the returned object do not reach the service.
        ''' </summary>
        Public Function GetDataUsingDataContract(ByVal composite As SplitTimeLib.wsAmazon.CompositeType) As SplitTimeLib.wsAmazon.CompositeType Implements SplitTimeLib.wsAmazon.Validator.GetDataUsingDataContract
            Return MyBase.Channel.GetDataUsingDataContract(composite)
        End Function
        
        ''' <summary>
        ''' Sends the four values in one request and returns the deserialized licence response. Its
        ''' fields stay at their defaults when the reply omits them.
        ''' </summary>
        Public Function ValidateLicence(ByVal AppString As String, ByVal LicenseString As String, ByVal ComputerName As String, ByVal BuildNo As Integer) As SplitTimeLib.wsAmazon.mLicenceResponse Implements SplitTimeLib.wsAmazon.Validator.ValidateLicence
            Return MyBase.Channel.ValidateLicence(AppString, LicenseString, ComputerName, BuildNo)
        End Function
    End Class
End Namespace
