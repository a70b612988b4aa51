' Declares the client-side WCF contract for uploading and downloading event images and logos. Each
' operation comes in a blocking form and a Task-based form. Both forms carry the same Action and
' ReplyAction, so they send the same message and either one can be called. Uploads send a
' RemoteFileInfo, and downloads send a DownloadLogoRequest and receive a RemoteFileInfo.
Option Strict On
Option Explicit On


Namespace wsWebsiteImageService
    
    ''' <summary>
    ''' ConfigurationName is the key used to find this contract's endpoint settings in the
    ''' application configuration.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="wsWebsiteImageService.IMyImageFileService")>  _
    Public Interface IMyImageFileService
        
        ''' <summary>
        ''' Uses the same request type as DownloadLogo; only the Action string tells the two
        ''' operations apart on the server.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyImageFileService/DownloadEventImage", ReplyAction:="http://tempuri.org/IMyImageFileService/DownloadEventImageResponse")>  _
        Function DownloadEventImage(ByVal request As DownloadLogoRequest) As RemoteFileInfo
        
        ''' <summary>
        ''' Task-based form of DownloadEventImage; the attribute matches the one above, so both send
        ''' the same message.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyImageFileService/DownloadEventImage", ReplyAction:="http://tempuri.org/IMyImageFileService/DownloadEventImageResponse")>  _
        Function DownloadEventImageAsync(ByVal request As DownloadLogoRequest) As System.Threading.Tasks.Task(Of RemoteFileInfo)
        
        ''' <summary>
        ''' The response type is separate from the one UploadLogo returns, even though both
        ''' operations take a RemoteFileInfo.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyImageFileService/UploadEventImage", ReplyAction:="http://tempuri.org/IMyImageFileService/UploadEventImageResponse")>  _
        Function UploadEventImage(ByVal request As RemoteFileInfo) As UploadEventImageResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyImageFileService/UploadEventImage", ReplyAction:="http://tempuri.org/IMyImageFileService/UploadEventImageResponse")>  _
        Function UploadEventImageAsync(ByVal request As RemoteFileInfo) As System.Threading.Tasks.Task(Of UploadEventImageResponse)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyImageFileService/DownloadLogo", ReplyAction:="http://tempuri.org/IMyImageFileService/DownloadLogoResponse")>  _
        Function DownloadLogo(ByVal request As DownloadLogoRequest) As RemoteFileInfo
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyImageFileService/DownloadLogo", ReplyAction:="http://tempuri.org/IMyImageFileService/DownloadLogoResponse")>  _
        Function DownloadLogoAsync(ByVal request As DownloadLogoRequest) As System.Threading.Tasks.Task(Of RemoteFileInfo)
        
        ''' <summary>
        ''' Takes the same RemoteFileInfo shape as UploadEventImage; only the Action decides which
        ''' operation the server runs.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyImageFileService/UploadLogo", ReplyAction:="http://tempuri.org/IMyImageFileService/UploadLogoResponse")>  _
        Function UploadLogo(ByVal request As RemoteFileInfo) As UploadLogoResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyImageFileService/UploadLogo", ReplyAction:="http://tempuri.org/IMyImageFileService/UploadLogoResponse")>  _
        Function UploadLogoAsync(ByVal request As RemoteFileInfo) As System.Threading.Tasks.Task(Of UploadLogoResponse)
        
    End Interface
    
End Namespace
