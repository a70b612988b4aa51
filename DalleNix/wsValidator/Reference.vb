Option Strict On
Option Explicit On


Namespace wsValidator
    
    '''<remarks/>
    <Global.System.SerializableAttribute(),  _
     Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     Global.System.Runtime.Serialization.DataContractAttribute(Name:="mValidateReturnObject", [Namespace]:="http://schemas.datacontract.org/2004/07/Validator")>  _
    Public Class mValidateReturnObject
        Inherits Object
        Implements Global.System.Runtime.Serialization.IExtensibleDataObject, Global.System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Holds data-contract members sent by the service that this class does not declare, so
        ''' they survive being deserialized and serialized again; it is excluded from binary
        ''' serialization.
        ''' </summary>
        <Global.System.NonSerializedAttribute()>  _
        Private extensionDataField As Global.System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField lets a serialized form that lacks this member still deserialize; the
        ''' fields below carry the same attribute for the same reason.
        ''' </summary>
        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CurrentBuildField As Integer
        
        ''' <summary>
        ''' Diagnostic text; vmLicenceValidator adds its own errors here after a new line.
        ''' </summary>
        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DebugInfoField As String
        
        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DownloadURLField As String
        
        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ExpireDateField As Long
        
        ''' <summary>
        ''' Read by vmLicenceValidator as "Name;Value" pairs, such as "LicType;x", or as bare flags
        ''' such as "HasWeb".
        ''' </summary>
        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ExtraLicencesField() As String
        
        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LicenceInfoField As String
        
        ''' <summary>
        ''' vmLicenceValidator compares this with LicenceOk and Warning to decide whether the key
        ''' file keeps the licence or falls back to evaluation.
        ''' </summary>
        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private StateField As ReturnState
        
        ''' <summary>
        ''' Replaces vmLicenceValidator's WarningText after a successful call.
        ''' </summary>
        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private WarningTextField As String
        
        ''' <summary>
        ''' Copied into vmLicenceValidator's Webkey after a successful call.
        ''' </summary>
        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private WebKeyField As String
        
        ''' <summary>
        ''' Used by the DataContractSerializer to carry the members that are not declared here.
        ''' </summary>
        Public Property ExtensionData() As Global.System.Runtime.Serialization.ExtensionDataObject Implements Global.System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        '''<remarks/>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CurrentBuild() As Integer
            Get
                Return Me.CurrentBuildField
            End Get
            Set
                ' Numbers are compared with Equals, so assigning the same value raises no
                ' PropertyChanged.
                If (Me.CurrentBuildField.Equals(value) <> true) Then
                    Me.CurrentBuildField = value
                    Me.RaisePropertyChanged("CurrentBuild")
                End If
            End Set
        End Property
        
        '''<remarks/>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DebugInfo() As String
            Get
                Return Me.DebugInfoField
            End Get
            Set
                ' Strings are compared by reference, so a new string with the same text still
                ' raises PropertyChanged, while assigning the same instance does not.
                If (Object.ReferenceEquals(Me.DebugInfoField, value) <> true) Then
                    Me.DebugInfoField = value
                    Me.RaisePropertyChanged("DebugInfo")
                End If
            End Set
        End Property
        
        '''<remarks/>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DownloadURL() As String
            Get
                Return Me.DownloadURLField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DownloadURLField, value) <> true) Then
                    Me.DownloadURLField = value
                    Me.RaisePropertyChanged("DownloadURL")
                End If
            End Set
        End Property
        
        '''<remarks/>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ExpireDate() As Long
            Get
                Return Me.ExpireDateField
            End Get
            Set
                ' Assigning the same number raises no notification.
                If (Me.ExpireDateField.Equals(value) <> true) Then
                    Me.ExpireDateField = value
                    Me.RaisePropertyChanged("ExpireDate")
                End If
            End Set
        End Property
        
        '''<remarks/>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ExtraLicences() As String()
            Get
                Return Me.ExtraLicencesField
            End Get
            Set
                ' The array is compared by reference. A new array raises the event even if its
                ' contents match, while changing an element in place raises nothing.
                If (Object.ReferenceEquals(Me.ExtraLicencesField, value) <> true) Then
                    Me.ExtraLicencesField = value
                    Me.RaisePropertyChanged("ExtraLicences")
                End If
            End Set
        End Property
        
        '''<remarks/>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LicenceInfo() As String
            Get
                Return Me.LicenceInfoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.LicenceInfoField, value) <> true) Then
                    Me.LicenceInfoField = value
                    Me.RaisePropertyChanged("LicenceInfo")
                End If
            End Set
        End Property
        
        '''<remarks/>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property State() As ReturnState
            Get
                Return Me.StateField
            End Get
            Set
                ' Enum values are compared with Equals; assigning the current state raises
                ' nothing.
                If (Me.StateField.Equals(value) <> true) Then
                    Me.StateField = value
                    Me.RaisePropertyChanged("State")
                End If
            End Set
        End Property
        
        '''<remarks/>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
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
        
        '''<remarks/>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property WebKey() As String
            Get
                Return Me.WebKeyField
            End Get
            Set
                If (Object.ReferenceEquals(Me.WebKeyField, value) <> true) Then
                    Me.WebKeyField = value
                    Me.RaisePropertyChanged("WebKey")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Raised by a property setter only when its comparison finds a changed value.
        ''' </summary>
        Public Event PropertyChanged As Global.System.ComponentModel.PropertyChangedEventHandler Implements Global.System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' The sender is always this instance, and listeners tell the properties apart by name.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New Global.System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    '''<remarks/>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class ValidatorServiceClient
        Inherits Global.System.ServiceModel.ClientBase(Of IValidatorService)
        Implements IValidatorService
        
        ''' <summary>
        ''' Takes its endpoint from application configuration, which must define exactly one
        ''' endpoint for this contract.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Selects a named endpoint from application configuration.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' Uses a named configuration endpoint but replaces its address with the given string.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As Global.System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Builds the endpoint entirely in code, so no configuration entry is needed.
        ''' </summary>
        Public Sub New(ByVal binding As Global.System.ServiceModel.Channels.Binding, ByVal remoteAddress As Global.System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Forwards the call to the channel. A communication failure surfaces as an exception,
        ''' which vmLicenceValidator's DoWork treats as the service being unreachable.
        ''' </summary>
        Public Function ValidateLicence(ByVal Licence As String, ByVal AppKey As String, ByVal ComputerName As String, ByVal iBuildNo As Integer) As mValidateReturnObject Implements IValidatorService.ValidateLicence
            Return MyBase.Channel.ValidateLicence(Licence, AppKey, ComputerName, iBuildNo)
        End Function
        
        ''' <summary>
        ''' Forwards the call to the service and returns its reply string; a failed call throws.
        ''' </summary>
        Public Function Ping() As String Implements IValidatorService.Ping
            Return MyBase.Channel.Ping
        End Function
    End Class
End Namespace
