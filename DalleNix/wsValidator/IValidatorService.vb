' Declares the WCF contract used to call a licence validator service. ValidateLicence sends the
' licence, application key, computer name and build number and gets back an mValidateReturnObject.
' Ping takes no arguments and returns a string. ReturnState mirrors the service's data contract
' enum.
Option Strict On
Option Explicit On


Namespace wsValidator
    
    ''' <summary>
    ''' Endpoint entries in the application configuration must reference this ConfigurationName.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="wsValidator.IValidatorService")>  _
    Public Interface IValidatorService
        
        ''' <summary>
        ''' Action and ReplyAction must equal the service's SOAP action URIs for messages to be
        ''' matched.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IValidatorService/ValidateLicence", ReplyAction:="http://tempuri.org/IValidatorService/ValidateLicenceResponse")>  _
        Function ValidateLicence(ByVal Licence As String, ByVal AppKey As String, ByVal ComputerName As String, ByVal iBuildNo As Integer) As mValidateReturnObject
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IValidatorService/Ping", ReplyAction:="http://tempuri.org/IValidatorService/PingResponse")>  _
        Function Ping() As String
    End Interface
    
    ''' <summary>
    ''' Name and Namespace must match the service's data contract so that replies deserialize into
    ''' this enum.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute(Name:="ReturnState", [Namespace]:="http://schemas.datacontract.org/2004/07/Validator"),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    Public Enum ReturnState As Integer
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        NotChecked = 0
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        LicenceOk = 1
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Expired = 2
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Warning = 3
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Disabled = 4
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        NotFound = 5
    End Enum
End Namespace
