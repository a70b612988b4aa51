Option Strict On
Option Explicit On

Namespace wsValidator
    
    ''' <summary>
    ''' Client contract for a separate validator service; ValidatorV2 calls the wsAmazon contract's
    ''' ValidateLicence, not the operations declared here.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="wsValidator.ISplitTimeValidator")>  _
    Public Interface ISplitTimeValidator
        
        ''' <summary>
        ''' GetData and GetDataUsingDataContract have the same signatures as in the wsAmazon
        ''' contract, but their Action strings use this contract's name, so each goes to its own
        ''' service.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISplitTimeValidator/GetData", ReplyAction:="http://tempuri.org/ISplitTimeValidator/GetDataResponse")>  _
        Function GetData(ByVal value As Integer) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISplitTimeValidator/GetDataUsingDataContract", ReplyAction:="http://tempuri.org/ISplitTimeValidator/GetDataUsingDataContractResponse")>  _
        Function GetDataUsingDataContract(ByVal composite As CompositeType) As CompositeType
        
        ''' <summary>
        ''' ValidateLicense and ValidateLicenseV2 return a bare integer code, unlike wsAmazon's
        ''' ValidateLicence, which returns a full response record; only the V2 form also sends the
        ''' build number.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISplitTimeValidator/ValidateLicense", ReplyAction:="http://tempuri.org/ISplitTimeValidator/ValidateLicenseResponse")>  _
        Function ValidateLicense(ByVal AppString As String, ByVal LicenseString As String, ByVal ComputerName As String) As Integer
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISplitTimeValidator/ValidateLicenseV2", ReplyAction:="http://tempuri.org/ISplitTimeValidator/ValidateLicenseV2Response")>  _
        Function ValidateLicenseV2(ByVal AppString As String, ByVal LicenseString As String, ByVal ComputerName As String, ByVal BuildNo As Integer) As Integer
        
        ''' <summary>
        ''' Takes the application string and a build number and returns a string; the contract alone
        ''' does not fix that string's format.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISplitTimeValidator/CheckBuild", ReplyAction:="http://tempuri.org/ISplitTimeValidator/CheckBuildResponse")>  _
        Function CheckBuild(ByVal AppString As String, ByVal BuildNo As Integer) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISplitTimeValidator/GetDetails", ReplyAction:="http://tempuri.org/ISplitTimeValidator/GetDetailsResponse")>  _
        Function GetDetails(ByVal LicenceString As String) As String
        
        ''' <summary>
        ''' Customer listing and saving both take a security token as their first argument, and
        ''' csCustomer is the record exchanged in both directions.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISplitTimeValidator/GetCustomers", ReplyAction:="http://tempuri.org/ISplitTimeValidator/GetCustomersResponse")>  _
        Function GetCustomers(ByVal SecurityToken As String) As csCustomer()
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISplitTimeValidator/SaveCustomer", ReplyAction:="http://tempuri.org/ISplitTimeValidator/SaveCustomerResponse")>  _
        Sub SaveCustomer(ByVal SecurityToken As String, ByVal Customer As csCustomer)
        
        ''' <summary>
        ''' Takes one string and returns one string, with no licence, application or token argument.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISplitTimeValidator/Echo", ReplyAction:="http://tempuri.org/ISplitTimeValidator/EchoResponse")> _
        Function Echo(ByVal StuffToEcho As String) As String
    End Interface
End Namespace
