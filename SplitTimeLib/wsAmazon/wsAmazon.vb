Option Strict On
Option Explicit On

Imports System.Runtime.Serialization

Namespace wsAmazon

    ''' <summary>
    ''' These integer values are the service's licence states as sent on the wire; ValidatorV2 maps
    ''' each of the six to its own ValidatorResponse.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     DataContractAttribute(Name:="LicenceStateList", [Namespace]:="http://schemas.datacontract.org/2004/07/SplitTimeLibWebService")>  _
    Public Enum LicenceStateList As Integer

        <EnumMemberAttribute()>  _
        NotChecked = 0

        <EnumMemberAttribute()>  _
        LicenceOk = 1

        <EnumMemberAttribute()>  _
        LicenceNotOk = 2

        <EnumMemberAttribute()>  _
        LicenceExpired = 3

        ''' <summary>
        ''' LicenceWarning is the one online answer for which ValidatorV2 leaves the key file
        ''' unchanged.
        ''' </summary>
        <EnumMemberAttribute()>  _
        LicenceWarning = 4

        <EnumMemberAttribute()>  _
        LicenceDisabled = 5
    End Enum

    ''' <summary>
    ''' Contract that ValidatorV2 calls through ValidatorClient; each Action and ReplyAction string
    ''' must match the service's, or calls are not routed to the right operation.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="wsAmazon.Validator")>  _
    Public Interface Validator
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/Validator/GetData", ReplyAction:="http://tempuri.org/Validator/GetDataResponse")>  _
        Function GetData(ByVal value As Integer) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/Validator/GetDataUsingDataContract", ReplyAction:="http://tempuri.org/Validator/GetDataUsingDataContractResponse")>  _
        Function GetDataUsingDataContract(ByVal composite As CompositeType) As CompositeType
        
        ''' <summary>
        ''' Returns a response record holding state, customer name and address, build number,
        ''' download URL and warning text, rather than a bare code.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/Validator/ValidateLicence", ReplyAction:="http://tempuri.org/Validator/ValidateLicenceResponse")>  _
        Function ValidateLicence(ByVal AppString As String, ByVal LicenseString As String, ByVal ComputerName As String, ByVal BuildNo As Integer) As mLicenceResponse
        
    End Interface
    
End Namespace
